' Stand-in for the simulator SDK's BGL compiler (bglcomp.exe): compiles the scenery XML it is
' given into <xml name>.bgl beside it. It checks what it reads (well-formed XML, known image
' complexity, model files named by ModelData) and prints an ERROR line for what it can't compile,
' as the real compiler does on standard output. The .bgl holds, per object, its kind, position,
' heading, complexity and the GUID it calls, and each model's GUID and bytes.
' Usage: bglcomp.exe "<path>.xml"
Imports System.Globalization

Module bglcomp

    Private ReadOnly aComplexity() As String = {"VERY_SPARSE", "SPARSE", "NORMAL", "DENSE", "VERY_DENSE", "EXTREMELY_DENSE"}

    Function Main(ByVal args() As String) As Integer
        Dim sXml As String = args(0).Replace("\"c, Path.DirectorySeparatorChar)
        Dim doc As New XmlDocument
        Try
            doc.Load(sXml)
        Catch ex As Exception
            Console.WriteLine(sXml & ": ERROR: " & ex.Message)
            Return 1
        End Try
        Console.WriteLine("Parsing " & sXml)

        Dim sFolder As String = Path.GetDirectoryName(Path.GetFullPath(sXml))
        Dim nErrors As Integer = 0
        Using ms As New MemoryStream, w As New BinaryWriter(ms)
            w.Write(Text.Encoding.ASCII.GetBytes("BGLS"))
            For Each e As XmlElement In doc.DocumentElement.ChildNodes.OfType(Of XmlElement)
                Select Case e.Name
                    Case "SceneryObject"
                        Dim sComplexity As String = e.GetAttribute("imageComplexity")
                        If e.HasAttribute("imageComplexity") AndAlso Not aComplexity.Contains(sComplexity) Then
                            Console.WriteLine(sXml & ": ERROR: invalid imageComplexity """ & sComplexity & """")
                            nErrors += 1
                        End If
                        w.Write("SceneryObject")
                        For Each sName As String In {"lat", "lon", "alt"}
                            w.Write(Double.Parse(e.GetAttribute(sName).TrimEnd("M"c, "F"c), CultureInfo.InvariantCulture))
                        Next
                        w.Write(Single.Parse(If(e.GetAttribute("heading"), "0"), CultureInfo.InvariantCulture))
                        w.Write(Array.IndexOf(aComplexity, sComplexity))
                        For Each eLib As XmlElement In e.GetElementsByTagName("LibraryObject")
                            w.Write(GuidOf(eLib.GetAttribute("name")).ToByteArray)
                        Next
                    Case "ModelData"
                        Dim sModel As String = Path.Combine(sFolder, e.GetAttribute("sourceFile").Replace("\"c, Path.DirectorySeparatorChar))
                        If Not File.Exists(sModel) Then
                            Console.WriteLine(sXml & ": ERROR: model file not found: " & e.GetAttribute("sourceFile"))
                            nErrors += 1
                        Else
                            Dim data() As Byte = File.ReadAllBytes(sModel)
                            w.Write("ModelData")
                            w.Write(GuidOf(e.GetAttribute("name")).ToByteArray)
                            w.Write(data.Length)
                            w.Write(data)
                        End If
                    Case Else
                        w.Write(e.Name)
                        w.Write(e.OuterXml)
                End Select
            Next
            If nErrors > 0 Then Return 1
            File.WriteAllBytes(Path.ChangeExtension(sXml, ".bgl"), ms.ToArray)
        End Using
        Console.WriteLine("Compiled " & Path.ChangeExtension(sXml, ".bgl"))
        Return 0
    End Function

    ''' <summary>A GUID in standard or FS9 form ({xxxxxxxx xxxxxxxx xxxxxxxx xxxxxxxx}).</summary>
    Private Function GuidOf(ByVal sGuid As String) As Guid
        Dim sHex As String = New String(sGuid.Where(Function(c) Uri.IsHexDigit(c)).ToArray)
        Return New Guid(sHex.PadRight(32, "0"c).Substring(0, 32))
    End Function

End Module
