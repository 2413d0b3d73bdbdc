' Stand-in for the FS9 SDK's BGL assembler (BGLC_9.exe /MDL "<file>.asm"): assembles the BGL
' source the program writes (labels, dw/dd/db/real4 data and the BGL macros it uses) into the raw
' BGL code of <file>.mdl beside the source, in two passes so that labels may be used before they
' stand. A line it can't read gets an "error" line on standard output and no .mdl is written.
' The opcodes are the ones the main program's opcode table (Common.Initialize_OpCodes) knows.
' A run can make it report an error: lines holding the text of $BGLC_9_ERROR are refused.
Imports System.Globalization
Imports System.Text.RegularExpressions

Module BGLC_9

    ''' <summary>Macro name, opcode and operand kinds: L = 16-bit label offset, R = 32-bit label
    ''' offset, w = word, d = dword, f = real4.</summary>
    Private ReadOnly aMacros(,) As String = {
        {"JUMP", "0D", "L"}, {"BGL_CALL", "23", "L"}, {"BGL_RETURN", "22", ""}, {"BGL_END", "BD", ""},
        {"IFIN1", "24", "Lwww"}, {"IFMSK", "39", "Lww"}, {"SEPARATION_PLANE", "25", "Lwwwd"},
        {"BGL_LIGHT", "2D", "wfffdffdfff"}, {"SETWRD", "33", "ww"}, {"LOCAL_BASE_32", "9F", "R"},
        {"VAR_BASE_32", "89", "d"}, {"VAR_BASE_OVERRIDE", "9D", "d"}, {"BGL_INTERPOLATE", "9E", "wwwwww"},
        {"MATERIAL", "B8", "ww"}, {"DRAW_TRI_BEGIN", "B9", "www"}, {"DRAW_TRI", "", "www"}, {"DRAW_TRI_END", "", ""}}

    ''' <summary>The BGL variables and constants the sources name.</summary>
    Private ReadOnly dictSymbols As New Dictionary(Of String, Long)(StringComparer.OrdinalIgnoreCase) From {
        {"VAR_BASE_GLOBAL", 0}, {"VAR_BASE_LOCAL", 1}, {"BGL_LIGHT_TYPE_SMALL_HALO", 2},
        {"BGL_TICK18", &H5FC}, {"BGL_ZULU_HOUR", &H38A}, {"BGL_ZULU_MINUTE", &H38C},
        {"adf_freq", &H356}, {"adf_ext_freq", &H358}, {"nvfreq", &H350}, {"pvfreq", &H352},
        {"cmfreq", &H34E}, {"trans_freq", &H354}, {"tod", &H38E}, {"TIME_ZONE_OFS", &H390}}

    Private dictLabels As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
    Private code As New List(Of Byte)
    Private bFinal As Boolean
    Private iDrawTri As Integer

    Function Main(ByVal args() As String) As Integer
        Dim sAsm As String = args(args.Length - 1).Replace("\"c, Path.DirectorySeparatorChar)
        Dim sMdl As String = Path.ChangeExtension(sAsm, ".mdl")
        If File.Exists(sMdl) Then File.Delete(sMdl)
        Dim asLines() As String = File.ReadAllLines(sAsm)
        For Each bFinal In {False, True}
            code.Clear()
            For nLine As Integer = 0 To asLines.Length - 1
                Try
                    AssembleLine(asLines(nLine))
                Catch ex As Exception
                    Console.WriteLine(sAsm & "(" & (nLine + 1) & ") : error : " & ex.Message & ": " & asLines(nLine).Trim)
                    Return 1
                End Try
            Next
        Next
        File.WriteAllBytes(sMdl, code.ToArray)
        Console.WriteLine("Assembled " & sMdl & ", " & code.Count & " bytes")
        Return 0
    End Function

    Private Sub AssembleLine(ByVal sLine As String)
        sLine = sLine.Split(";"c)(0).Trim
        If sLine = "" Then Return
        If Environment.GetEnvironmentVariable("BGLC_9_ERROR") <> "" AndAlso sLine.Contains(Environment.GetEnvironmentVariable("BGLC_9_ERROR")) Then Throw New Exception("refused for this run")
        Dim m As Match = Regex.Match(sLine, "^(\w+)\s+label\b", RegexOptions.IgnoreCase)
        If m.Success Then
            dictLabels(m.Groups(1).Value) = code.Count
            Return
        End If
        m = Regex.Match(sLine, "^(\w+)\s*(.*)$")
        Dim sName As String = m.Groups(1).Value
        Dim asArgs() As String = If(m.Groups(2).Value.Trim = "", {}, m.Groups(2).Value.Split(","c))
        Select Case sName.ToLower
            Case "dw" : For Each s As String In asArgs : Emit(Value(s), 2) : Next
            Case "dd" : For Each s As String In asArgs : Emit(Value(s), 4) : Next
            Case "db" : For Each s As String In asArgs : Emit(Value(s), 1) : Next
            Case "real4" : For Each s As String In asArgs : code.AddRange(BitConverter.GetBytes(Single.Parse(s.Trim, CultureInfo.InvariantCulture))) : Next
            Case Else
                Dim nMacro As Integer = -1
                For i As Integer = 0 To aMacros.GetUpperBound(0)
                    If aMacros(i, 0).Equals(sName, StringComparison.OrdinalIgnoreCase) Then nMacro = i
                Next
                If nMacro < 0 Then Throw New Exception("unknown instruction " & sName)
                Dim sKinds As String = aMacros(nMacro, 2)
                If asArgs.Length <> sKinds.Length Then Throw New Exception(sName & " takes " & sKinds.Length & " operands")
                Dim iStart As Integer = code.Count
                If aMacros(nMacro, 1) <> "" Then Emit(Convert.ToInt32(aMacros(nMacro, 1), 16), 2)
                If sName.Equals("DRAW_TRI_BEGIN", StringComparison.OrdinalIgnoreCase) Then iDrawTri = iStart
                For i As Integer = 0 To sKinds.Length - 1
                    Select Case sKinds(i)
                        Case "L"c : Emit(Value(asArgs(i)) - iStart, 2)
                        Case "R"c : Emit(Value(asArgs(i)) - iStart, 4)
                        Case "w"c : Emit(Value(asArgs(i)), 2)
                        Case "d"c : Emit(Value(asArgs(i)), 4)
                        Case "f"c : code.AddRange(BitConverter.GetBytes(Single.Parse(asArgs(i).Trim, CultureInfo.InvariantCulture)))
                    End Select
                Next
                If sName.Equals("DRAW_TRI_END", StringComparison.OrdinalIgnoreCase) Then
                    ' The index count of the list the begin opened: 8 header bytes, 2 per index.
                    Dim nCount() As Byte = BitConverter.GetBytes(CShort((code.Count - iDrawTri - 8) \ 2))
                    code(iDrawTri + 6) = nCount(0) : code(iDrawTri + 7) = nCount(1)
                End If
        End Select
    End Sub

    Private Sub Emit(ByVal nValue As Long, ByVal nBytes As Integer)
        code.AddRange(BitConverter.GetBytes(nValue).Take(nBytes))
    End Sub

    ''' <summary>A number (decimal, or hex ending in h), symbol or label, or a sum and difference of
    ''' them, "offset" and brackets allowed. Labels count 0 until the final pass.</summary>
    Private Function Value(ByVal sExpr As String) As Long
        Dim nTotal As Long = 0
        For Each m As Match In Regex.Matches(sExpr.Replace("(", " ").Replace(")", " "), "([+-]?)\s*(?:offset\s+)?([\w.]+)", RegexOptions.IgnoreCase)
            Dim sTerm As String = m.Groups(2).Value
            Dim nTerm As Long
            If Regex.IsMatch(sTerm, "^[0-9][0-9a-f]*h$", RegexOptions.IgnoreCase) Then
                nTerm = Long.Parse(sTerm.TrimEnd("h"c, "H"c), NumberStyles.HexNumber)
            ElseIf Regex.IsMatch(sTerm, "^[0-9]+$") Then
                nTerm = Long.Parse(sTerm)
            ElseIf dictSymbols.ContainsKey(sTerm) Then
                nTerm = dictSymbols(sTerm)
            ElseIf dictLabels.ContainsKey(sTerm) Then
                nTerm = dictLabels(sTerm)
            ElseIf Not bFinal AndAlso Regex.IsMatch(sTerm, "^[a-z_]\w*$", RegexOptions.IgnoreCase) Then
                nTerm = 0
            Else
                Throw New Exception("undefined symbol " & sTerm)
            End If
            nTotal += If(m.Groups(1).Value = "-", -nTerm, nTerm)
        Next
        Return nTotal
    End Function

End Module
