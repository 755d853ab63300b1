' Stand-in for the customs single-window web servers: a small HTTP/HTTPS server (TcpListener + SslStream) that makes its own certificate at start.
Imports System.Net
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Security.Cryptography.X509Certificates
Imports System.Threading

Namespace CustomsSite

    Public Class Request
        Public Method As String = "GET"
        Public Host As String = ""
        Public Path As String = "/"
        Public Query As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Public Headers As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Public Body As String = ""
        Public Form As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Public Secure As Boolean
        Public RawUrl As String = "/"

        Public Function Cookie(name As String) As String
            Dim h As String = Nothing
            If Not Headers.TryGetValue("Cookie", h) Then Return ""
            For Each part In h.Split(";"c)
                Dim kv = part.Trim().Split({"="c}, 2)
                If kv.Length = 2 AndAlso kv(0) = name Then Return kv(1)
            Next
            Return ""
        End Function

        Public Function Arg(name As String) As String
            Dim v As String = Nothing
            If Query.TryGetValue(name, v) Then Return v
            If Form.TryGetValue(name, v) Then Return v
            Return ""
        End Function

        Public ReadOnly Property FullUrl As String
            Get
                Return If(Secure, "https://", "http://") & Host & RawUrl
            End Get
        End Property
    End Class

    Public Class Response
        Public Status As Integer = 200
        Public ContentType As String = "text/html; charset=utf-8"
        Public Body As Byte() = New Byte() {}
        Public Headers As New List(Of String)

        Public Shared Function Text(s As String, Optional type As String = "text/html; charset=utf-8", Optional status As Integer = 200) As Response
            Return New Response With {.Body = Encoding.UTF8.GetBytes(s), .ContentType = type, .Status = status}
        End Function

        Public Shared Function Json(o As Object) As Response
            Return Text(Newtonsoft.Json.JsonConvert.SerializeObject(o), "application/json; charset=utf-8")
        End Function

        Public Shared Function Redirect(url As String) As Response
            Dim r = Text("", "text/plain", 302)
            r.Headers.Add("Location: " & url)
            Return r
        End Function
    End Class

    Public Module Server
        Private _cert As X509Certificate2
        Private _site As Site

        ' Usage: CustomsSite [--https-port 443] [--http-port 80] [--data data.json] [--www dir] [--jquery jquery.min.js] [--cert-dir dir]
        Public Function Main(args As String()) As Integer
            Dim httpsPort = 443, httpPort = 80
            Dim baseDir = AppDomain.CurrentDomain.BaseDirectory
            Dim dataPath = Path.Combine(baseDir, "data.json"), wwwDir = Path.Combine(baseDir, "www")
            Dim jqPath = "", certDir = Path.Combine(Path.GetTempPath(), "customs-site-cert")
            For i = 0 To args.Length - 2
                Select Case args(i)
                    Case "--https-port" : httpsPort = CInt(args(i + 1))
                    Case "--http-port" : httpPort = CInt(args(i + 1))
                    Case "--data" : dataPath = args(i + 1)
                    Case "--www" : wwwDir = args(i + 1)
                    Case "--jquery" : jqPath = args(i + 1)
                    Case "--cert-dir" : certDir = args(i + 1)
                End Select
            Next
            _cert = MakeCertificate(certDir)
            _site = New Site(dataPath, wwwDir, jqPath)
            Dim ls As New List(Of TcpListener)
            For Each p In {httpsPort, httpPort}
                If p <= 0 Then Continue For
                Dim l As New TcpListener(IPAddress.Loopback, p)
                l.Start()
                ls.Add(l)
                Dim t As New Thread(Sub() AcceptLoop(l)) With {.IsBackground = True}
                t.Start()
                Console.WriteLine("customs site listening on 127.0.0.1:" & CType(l.LocalEndpoint, IPEndPoint).Port)
            Next
            Console.WriteLine("ready")
            Console.Out.Flush()
            Thread.Sleep(Timeout.Infinite)
            Return 0
        End Function

        ' Self-signed certificate for the customs host names, made with openssl on first start and kept in certDir.
        Private Function MakeCertificate(certDir As String) As X509Certificate2
            Directory.CreateDirectory(certDir)
            Dim pfx = Path.Combine(certDir, "site.pfx")
            If Not File.Exists(pfx) Then
                Dim key = Path.Combine(certDir, "site.key"), crt = Path.Combine(certDir, "site.crt")
                Dim san = "subjectAltName=DNS:swapp.singlewindow.cn,DNS:www.singlewindow.cn,DNS:app.singlewindow.cn,DNS:*.singlewindow.cn,DNS:query.customs.gov.cn,DNS:cdn.jsdelivr.net,DNS:i.chinaport.gov.cn,DNS:table-sync.example,DNS:localhost,IP:127.0.0.1"
                RunTool("openssl", "req -x509 -newkey rsa:2048 -nodes -days 3650 -subj ""/CN=swapp.singlewindow.cn"" -addext """ & san & """ -keyout """ & key & """ -out """ & crt & """")
                RunTool("openssl", "pkcs12 -export -keypbe PBE-SHA1-3DES -certpbe PBE-SHA1-3DES -macalg sha1 -passout pass:site -inkey """ & key & """ -in """ & crt & """ -out """ & pfx & """")
            End If
            Return New X509Certificate2(pfx, "site", X509KeyStorageFlags.Exportable)
        End Function

        Private Sub RunTool(exe As String, args As String)
            Dim psi As New Diagnostics.ProcessStartInfo(exe, args) With {.UseShellExecute = False, .RedirectStandardError = True, .RedirectStandardOutput = True}
            Using p = Diagnostics.Process.Start(psi)
                p.StandardOutput.ReadToEnd() : p.StandardError.ReadToEnd()
                p.WaitForExit()
                If p.ExitCode <> 0 Then Throw New Exception(exe & " failed: " & args)
            End Using
        End Sub

        Private Sub AcceptLoop(l As TcpListener)
            Do
                Dim c As TcpClient
                Try
                    c = l.AcceptTcpClient()
                Catch
                    Return
                End Try
                ThreadPool.QueueUserWorkItem(Sub() Serve(c))
            Loop
        End Sub

        ' One connection: a first byte of 0x16 is a TLS handshake, anything else plain HTTP; requests are served while the client keeps the connection.
        Private Sub Serve(c As TcpClient)
            Try
                Using c
                    c.ReceiveTimeout = 30000
                    Dim ns = c.GetStream()
                    Dim first(0) As Byte
                    If c.Client.Receive(first, SocketFlags.Peek) <= 0 Then Return
                    Dim s As Stream = ns
                    Dim secure = first(0) = &H16
                    If secure Then
                        Dim ssl As New SslStream(ns, False)
                        ssl.AuthenticateAsServer(_cert, False, System.Security.Authentication.SslProtocols.Tls12, False)
                        s = ssl
                    End If
                    Dim reader As New BufferedReader(s)
                    Do
                        Dim req = ReadRequest(reader, secure)
                        If req Is Nothing Then Exit Do
                        Dim resp As Response
                        Try
                            resp = _site.Handle(req)
                        Catch ex As Exception
                            Console.Error.WriteLine(req.Method & " " & req.RawUrl & ": " & ex.ToString())
                            resp = Response.Text("error: " & ex.Message, "text/plain; charset=utf-8", 500)
                        End Try
                        WriteResponse(s, resp)
                    Loop
                End Using
            Catch ex As Exception
            End Try
        End Sub

        Private Function ReadRequest(r As BufferedReader, secure As Boolean) As Request
            Dim line = r.ReadLine()
            If String.IsNullOrEmpty(line) Then Return Nothing
            Dim parts = line.Split(" "c)
            If parts.Length < 2 Then Return Nothing
            Dim req As New Request With {.Method = parts(0).ToUpperInvariant(), .RawUrl = parts(1), .Secure = secure}
            Do
                Dim h = r.ReadLine()
                If h Is Nothing OrElse h = "" Then Exit Do
                Dim i = h.IndexOf(":"c)
                If i > 0 Then req.Headers(h.Substring(0, i).Trim()) = h.Substring(i + 1).Trim()
            Loop
            Dim host As String = Nothing
            If req.Headers.TryGetValue("Host", host) Then req.Host = host
            Dim q = req.RawUrl.IndexOf("?"c)
            req.Path = Uri.UnescapeDataString(If(q >= 0, req.RawUrl.Substring(0, q), req.RawUrl))
            If q >= 0 Then ParseForm(req.RawUrl.Substring(q + 1), req.Query)
            Dim len As String = Nothing
            If req.Headers.TryGetValue("Content-Length", len) AndAlso CInt(len) > 0 Then
                req.Body = Encoding.UTF8.GetString(r.ReadBytes(CInt(len)))
                Dim ct As String = Nothing
                If req.Headers.TryGetValue("Content-Type", ct) AndAlso ct.Contains("x-www-form-urlencoded") Then ParseForm(req.Body, req.Form)
            End If
            Return req
        End Function

        Public Sub ParseForm(s As String, into As Dictionary(Of String, String))
            For Each kv In s.Split("&"c)
                If kv = "" Then Continue For
                Dim p = kv.Split({"="c}, 2)
                Dim k = Uri.UnescapeDataString(p(0).Replace("+", " "))
                into(k) = If(p.Length > 1, Uri.UnescapeDataString(p(1).Replace("+", " ")), "")
            Next
        End Sub

        Private Sub WriteResponse(s As Stream, resp As Response)
            Dim sb As New StringBuilder()
            sb.Append("HTTP/1.1 ").Append(resp.Status).Append(If(resp.Status = 200, " OK", If(resp.Status = 302, " Found", " Status"))).Append(vbCrLf)
            sb.Append("Content-Type: ").Append(resp.ContentType).Append(vbCrLf)
            sb.Append("Content-Length: ").Append(resp.Body.Length).Append(vbCrLf)
            sb.Append("Cache-Control: no-store").Append(vbCrLf)
            sb.Append("Access-Control-Allow-Origin: *").Append(vbCrLf)
            For Each h In resp.Headers
                sb.Append(h).Append(vbCrLf)
            Next
            sb.Append(vbCrLf)
            Dim head = Encoding.UTF8.GetBytes(sb.ToString())
            s.Write(head, 0, head.Length)
            s.Write(resp.Body, 0, resp.Body.Length)
            s.Flush()
        End Sub
    End Module

    ' Reads CRLF lines and counted bodies from a stream without losing bytes between them.
    Public Class BufferedReader
        Private ReadOnly _s As Stream
        Private ReadOnly _buf(8191) As Byte
        Private _pos, _len As Integer

        Public Sub New(s As Stream)
            _s = s
        End Sub

        Private Function Fill() As Boolean
            _pos = 0
            _len = _s.Read(_buf, 0, _buf.Length)
            Return _len > 0
        End Function

        Public Function ReadLine() As String
            Dim ms As New MemoryStream()
            Do
                If _pos >= _len AndAlso Not Fill() Then Return If(ms.Length = 0, Nothing, Encoding.UTF8.GetString(ms.ToArray()))
                Dim b = _buf(_pos) : _pos += 1
                If b = 10 Then Exit Do
                If b <> 13 Then ms.WriteByte(b)
            Loop
            Return Encoding.UTF8.GetString(ms.ToArray())
        End Function

        Public Function ReadBytes(n As Integer) As Byte()
            Dim out(n - 1) As Byte
            Dim got = 0
            While got < n
                If _pos >= _len AndAlso Not Fill() Then Exit While
                Dim k = Math.Min(n - got, _len - _pos)
                Array.Copy(_buf, _pos, out, got, k)
                _pos += k : got += k
            End While
            Return out
        End Function
    End Class
End Namespace
