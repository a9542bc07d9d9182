' Stand-in for the update site that ClUpdateCheck reads its version page from, which can't be had
' here. A small web server on 127.0.0.1 only: a program reaches it through a proxy setting
' (http_proxy=http://127.0.0.1:PORT), so the site's fixed address stays as ClUpdateCheck names it.
' Start: mono UpdateSite.exe FOLDER PORT
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

''' <summary>
''' Answers any GET, also a proxy's absolute form (GET http://updates.example/extern/name), with
''' the file of the folder that the path's last segment names, and 404 where there is none.
''' </summary>
Public Module UpdateSite
    Sub Main(ByVal args As String())
        Dim listener As TcpListener = Start(args(0), CInt(args(1)))
        Console.WriteLine("Update site on " & listener.LocalEndpoint.ToString & ", serving " & args(0))
        Thread.Sleep(Timeout.Infinite)
    End Sub

    ''' <summary>
    ''' Listens on 127.0.0.1 (port 0 takes a free one) and answers in the background.
    ''' </summary>
    Public Function Start(ByVal folder As String, ByVal port As Integer) As TcpListener
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Dim worker As New Thread(Sub()
                                     Do
                                         Using client As TcpClient = listener.AcceptTcpClient()
                                             Try
                                                 Answer(client.GetStream(), folder)
                                             Catch ex As IOException
                                             End Try
                                         End Using
                                     Loop
                                 End Sub)
        worker.IsBackground = True
        worker.Start()
        Return listener
    End Function

    Private Sub Answer(ByVal stream As NetworkStream, ByVal folder As String)
        Dim reader As New StreamReader(stream, Encoding.ASCII)
        Dim request() As String = (If(reader.ReadLine(), String.Empty) & "  ").Split(" "c)
        Do While Not String.IsNullOrEmpty(reader.ReadLine())
        Loop
        Dim target As String = request(1).Split("?"c)(0)
        Dim name As String = target.Substring(target.LastIndexOf("/"c) + 1)
        Dim file As String = Path.Combine(folder, name)
        Dim status As String = "404 Not Found"
        Dim body() As Byte = Encoding.ASCII.GetBytes("Not found")
        If request(0) = "GET" And name <> String.Empty And IO.File.Exists(file) Then
            status = "200 OK"
            body = IO.File.ReadAllBytes(file)
        End If
        Dim contentType As String = If(Path.GetExtension(name) = String.Empty Or Path.GetExtension(name).StartsWith(".htm"), "text/html; charset=utf-8", "application/octet-stream")
        Dim head() As Byte = Encoding.ASCII.GetBytes("HTTP/1.1 " & status & vbCrLf & "Content-Type: " & contentType & vbCrLf &
                                                     "Content-Length: " & body.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf)
        stream.Write(head, 0, head.Length)
        stream.Write(body, 0, body.Length)
    End Sub
End Module
