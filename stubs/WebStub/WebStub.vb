''' <summary>
''' Stand-in for the two web servers DScovery downloads from (the game list and the covers),
''' which these machines cannot reach. It listens on 127.0.0.1 only and answers each GET, in
''' proxy form ("GET http://host/path") or plain, with the file under its folder whose relative
''' path is the URL's path, or 404 when there is none. Usage: WebStub.exe PORT FOLDER
''' </summary>
Public Module WebStub

    Public Sub Main(ByVal args As String())
        Dim listener As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        listener.Start()
        Serve(listener, args(1))
    End Sub

    Public Sub Serve(ByVal listener As TcpListener, ByVal folder As String)
        Do
            Using client As TcpClient = listener.AcceptTcpClient()
                Answer(client.GetStream(), folder)
            End Using
        Loop
    End Sub

    Private Sub Answer(ByVal stream As NetworkStream, ByVal folder As String)
        Dim reader As New StreamReader(stream, Encoding.ASCII)
        Dim request As String() = reader.ReadLine().Split(" "c)
        Do While reader.ReadLine() <> ""
        Loop
        Dim path As String = request(1)
        If path.StartsWith("http://") Then path = path.Substring(path.IndexOf("/", 7))
        path = Uri.UnescapeDataString(path.Split("?"c)(0)).TrimStart("/"c)
        Dim file As String = IO.Path.Combine(folder, path)
        Dim found As Boolean = IO.File.Exists(file)
        Dim body As Byte() = If(found, IO.File.ReadAllBytes(file), Encoding.ASCII.GetBytes("Not found"))
        Dim status As String = If(found, "200 OK", "404 Not Found")
        Dim head As Byte() = Encoding.ASCII.GetBytes("HTTP/1.1 " & status & vbCrLf &
            "Content-Type: application/octet-stream" & vbCrLf &
            "Content-Length: " & body.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf)
        stream.Write(head, 0, head.Length)
        stream.Write(body, 0, body.Length)
    End Sub

End Module
