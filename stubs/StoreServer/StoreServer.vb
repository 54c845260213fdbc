' Stand-in for the store's web server (the launcher info file and the login endpoint), for runs
' and tests on this machine. It is an HTTP proxy on 127.0.0.1: the launcher is started with
' http_proxy pointing here and asks it to CONNECT to the store's https hosts; this program does
' the TLS handshake itself with a certificate for the asked host, signed by a throwaway CA made at
' its start and written as ca.pem into its folder, and answers the request inside.
'
' Usage: StoreServer <port> <folder>
' The folder holds launcherinfo.dat and users.txt (a "username:password" line a user), both read
' at each request; every login request received is added as a line to received.log there.

Imports System.IO
Imports System.Net
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Text

Module StoreServer
    Private folder As String
    Private ca As X509Certificate2
    Private ReadOnly hostCerts As New Dictionary(Of String, X509Certificate2)

    Sub Main(args As String())
        folder = args(1)
        Dim caRequest = New CertificateRequest("CN=StoreServer stand-in CA", RSA.Create(2048), HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1)
        caRequest.CertificateExtensions.Add(New X509BasicConstraintsExtension(True, False, 0, True))
        caRequest.CertificateExtensions.Add(New X509KeyUsageExtension(X509KeyUsageFlags.KeyCertSign, True))
        ca = caRequest.CreateSelfSigned(DateTimeOffset.UtcNow.AddDays(-1), DateTimeOffset.UtcNow.AddDays(365))

        Dim listener = New TcpListener(IPAddress.Loopback, Integer.Parse(args(0)))
        listener.Start()
        ' ca.pem appears whole, and only once the proxy listens.
        File.WriteAllText(Path.Combine(folder, "ca.pem.new"), ca.ExportCertificatePem())
        File.Move(Path.Combine(folder, "ca.pem.new"), Path.Combine(folder, "ca.pem"), True)
        Do
            Dim client = listener.AcceptTcpClient()
            Task.Run(Sub() Serve(client))
        Loop
    End Sub

    Private Function CertificateFor(host As String) As X509Certificate2
        SyncLock hostCerts
            If Not hostCerts.ContainsKey(host) Then
                Dim key = RSA.Create(2048)
                Dim request = New CertificateRequest("CN=" & host, key, HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1)
                Dim names = New SubjectAlternativeNameBuilder()
                names.AddDnsName(host)
                request.CertificateExtensions.Add(names.Build())
                Dim cert = request.Create(ca, DateTimeOffset.UtcNow.AddDays(-1), DateTimeOffset.UtcNow.AddDays(30), RandomNumberGenerator.GetBytes(8))
                hostCerts(host) = cert.CopyWithPrivateKey(key)
            End If
            Return hostCerts(host)
        End SyncLock
    End Function

    Private Sub Serve(client As TcpClient)
        Try
            Using client
                Dim stream As Stream = client.GetStream()
                Dim head = ReadHead(stream)
                Dim host = ""
                If head(0).StartsWith("CONNECT ") Then
                    host = head(0).Split(" "c)(1).Split(":"c)(0)
                    Send(stream, "HTTP/1.1 200 Connection established" & vbCrLf & vbCrLf)
                    Dim tls = New SslStream(stream)
                    tls.AuthenticateAsServer(CertificateFor(host))
                    stream = tls
                    head = ReadHead(stream)
                End If
                Answer(stream, host, head)
            End Using
        Catch ex As Exception
            Console.Error.WriteLine("StoreServer: " & ex.Message)
        End Try
    End Sub

    ' The request line and the header lines, up to the blank line.
    Private Function ReadHead(stream As Stream) As List(Of String)
        Dim lines = New List(Of String)
        Dim line = New StringBuilder()
        Do
            Dim b = stream.ReadByte()
            If b < 0 Then Throw New EndOfStreamException("connection closed")
            If b = 10 Then
                If line.Length = 0 Then Return lines
                lines.Add(line.ToString())
                line.Clear()
            ElseIf b <> 13 Then
                line.Append(ChrW(b))
            End If
        Loop
    End Function

    Private Function Header(head As List(Of String), name As String) As String
        For Each line In head.Skip(1)
            If line.StartsWith(name & ":", StringComparison.OrdinalIgnoreCase) Then Return line.Substring(name.Length + 1).Trim()
        Next
        Return ""
    End Function

    Private Sub Answer(stream As Stream, host As String, head As List(Of String))
        Dim parts = head(0).Split(" "c)
        Dim method = parts(0)
        Dim target = parts(1).Split("?"c)(0)
        If method = "GET" AndAlso target.EndsWith("/launcherinfo.dat") Then
            Reply(stream, "200 OK", File.ReadAllText(Path.Combine(folder, "launcherinfo.dat")))
        ElseIf method = "POST" AndAlso target.EndsWith("/LoginExternal.jsp") Then
            If Header(head, "Expect").ToLower() = "100-continue" Then Send(stream, "HTTP/1.1 100 Continue" & vbCrLf & vbCrLf)
            Dim length = 0
            Integer.TryParse(Header(head, "Content-Length"), length)
            Dim body(length - 1) As Byte
            stream.ReadExactly(body)
            Dim form = Web.HttpUtility.ParseQueryString(Encoding.ASCII.GetString(body))
            If form("do") <> "login" Then
                Reply(stream, "400 Bad Request", "unknown request")
                Return
            End If
            Dim user = Encoding.ASCII.GetString(Convert.FromBase64String(form("u")))
            Dim password = Encoding.UTF8.GetString(Convert.FromBase64String(form("p")))
            Dim known = File.ReadAllLines(Path.Combine(folder, "users.txt")).Contains(user & ":" & password)
            Dim answerText = If(known, "LOGIN_" & Convert.ToHexString(RandomNumberGenerator.GetBytes(16)), "DENIED")
            SyncLock hostCerts
                File.AppendAllText(Path.Combine(folder, "received.log"),
                    $"url=https://{host}{target} u={user} s={form("s")} v={form("v")} LauncherInit={Header(head, "LauncherInit")} reply={answerText}" & vbLf)
            End SyncLock
            Reply(stream, "200 OK", answerText)
        Else
            Reply(stream, "404 Not Found", "not found")
        End If
    End Sub

    Private Sub Reply(stream As Stream, status As String, body As String)
        Send(stream, $"HTTP/1.1 {status}{vbCrLf}Content-Type: text/plain{vbCrLf}Content-Length: {Encoding.UTF8.GetByteCount(body)}{vbCrLf}Connection: close{vbCrLf}{vbCrLf}{body}")
    End Sub

    Private Sub Send(stream As Stream, text As String)
        Dim bytes = Encoding.UTF8.GetBytes(text)
        stream.Write(bytes, 0, bytes.Length)
        stream.Flush()
    End Sub
End Module
