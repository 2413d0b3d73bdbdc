' Stand-in for the update server: a plain HTTP server on 127.0.0.1 that serves the files of one
' folder, for the update check. It also answers requests sent to it as a proxy (absolute URLs, as
' a client with http_proxy set sends them), serving the URL's path from the folder.
' Usage: UpdateServer.exe <folder> <port>
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

Module UpdateServer

    Sub Main(ByVal args() As String)
        Dim sRoot As String = Path.GetFullPath(args(0))
        Dim listener As New TcpListener(IPAddress.Loopback, Integer.Parse(args(1)))
        listener.Start()
        Console.WriteLine("Serving " & sRoot)
        Do
            Using client As TcpClient = listener.AcceptTcpClient(), stream As NetworkStream = client.GetStream()
                Dim reader As New StreamReader(stream, Encoding.ASCII)
                Dim sRequest As String = reader.ReadLine()
                Do While reader.ReadLine() <> ""
                Loop
                Dim sUrl As String = If(sRequest, "").Split(" "c).Skip(1).FirstOrDefault()
                If sUrl Is Nothing Then Continue Do
                If sUrl.Contains("://") Then sUrl = New Uri(sUrl).AbsolutePath
                Dim sFile As String = Path.GetFullPath(Path.Combine(sRoot, Uri.UnescapeDataString(sUrl).TrimStart("/"c)))
                Dim data() As Byte
                Dim sStatus As String = "200 OK"
                If sFile.StartsWith(sRoot) AndAlso File.Exists(sFile) Then
                    data = File.ReadAllBytes(sFile)
                Else
                    sStatus = "404 Not Found"
                    data = Encoding.ASCII.GetBytes("Not found")
                End If
                Console.WriteLine(sStatus & " " & sUrl)
                Dim header() As Byte = Encoding.ASCII.GetBytes("HTTP/1.1 " & sStatus & vbCrLf & "Content-Length: " & data.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf)
                stream.Write(header, 0, header.Length)
                stream.Write(data, 0, data.Length)
            End Using
        Loop
    End Sub

End Module
