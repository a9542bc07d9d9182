' Stand-in for the update site that ClUpdateCheck reads its version page from, which can't be had
' here. A small web server on 127.0.0.1 only: a program reaches it through a proxy setting
' (http_proxy=http://127.0.0.1:PORT), so the site's fixed address stays as ClUpdateCheck names it.
' https comes through the proxy's tunnel (CONNECT) and is answered with the site's certificate,
' site.pfx, that the build makes beside UpdateSite.exe (site.pem holds the part a client trusts).
' Start: mono UpdateSite.exe FOLDER PORT
Imports System.IO
Imports System.Net
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Text
Imports System.Security.Cryptography.X509Certificates
Imports System.Threading

''' <summary>
''' Answers any GET, also a proxy's absolute form (GET http://updates.example/extern/name), with
''' the file of the folder that the path's last segment names, and 404 where there is none.
''' </summary>
Public Module UpdateSite
    ''' <summary>
    ''' The site's certificate, from site.pfx beside this program.
    ''' </summary>
    Public ReadOnly Certificate As New X509Certificate2(Path.Combine(Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly().Location), "site.pfx"), String.Empty)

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
                                             Catch ex As Exception
                                             End Try
                                         End Using
                                     Loop
                                 End Sub)
        worker.IsBackground = True
        worker.Start()
        Return listener
    End Function

    Private Sub Answer(ByVal stream As Stream, ByVal folder As String)
        Dim reader As New StreamReader(stream, Encoding.ASCII)
        Dim request() As String = (If(reader.ReadLine(), String.Empty) & "  ").Split(" "c)
        Do While Not String.IsNullOrEmpty(reader.ReadLine())
        Loop
        If request(0) = "CONNECT" Then
            ' The tunnel for https: the request itself follows inside it, encrypted.
            Dim established() As Byte = Encoding.ASCII.GetBytes("HTTP/1.1 200 Connection established" & vbCrLf & vbCrLf)
            stream.Write(established, 0, established.Length)
            Dim tls As New SslStream(stream)
            tls.AuthenticateAsServer(Certificate)
            Answer(tls, folder)
            tls.Close()
            Return
        End If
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
