' Stand-in for the single-window client control's local card-reader service (WebSocket at ws://127.0.0.1:61232) that SwFunctionCOM talks to.
' It holds one card record and answers the commands SwFunctionCOM sends: env setup/clear, card fields, validity times, file hash, local printers and PDF print jobs.
Imports System.Net
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports System.Text
Imports System.Threading
Imports Newtonsoft.Json.Linq

Namespace HostStubs.CardReader

    Public Class CardReaderService
        Public Property CardID As String = "CARD0001"
        Public Property CertNo As String = "CERT0001"
        Public Property UName As String = "操作员"
        Public Property EntID As String = "5000000001"
        Public Property EntName As String = "示例企业"
        Public Property EntMode As String = "报关企业"
        Public Property ValidStart As Date = Date.Today.AddYears(-1)
        Public Property ValidEnd As Date = Date.Today.AddYears(1)
        ''' <summary>False: a card is not inserted; card commands then fail as the device does.</summary>
        Public Property CardInserted As Boolean = True
        ''' <summary>Printers the machine has; the first is the default until base_SetDefaultPrinter changes it.</summary>
        Public Property Printers As New List(Of String) From {"PDF Printer"}
        Public Property DefaultPrinter As String = "PDF Printer"
        ''' <summary>Print jobs received (printer name, PDF bytes).</summary>
        Public ReadOnly Property PrintJobs As New List(Of KeyValuePair(Of String, Byte()))

        Private ReadOnly _listener As TcpListener
        Private _envOpen As Boolean
        Private _running As Boolean

        Public Sub New(Optional port As Integer = 61232)
            _listener = New TcpListener(IPAddress.Loopback, port)
        End Sub

        Public Sub Start()
            _listener.Start()
            _running = True
            Dim t As New Thread(AddressOf AcceptLoop) With {.IsBackground = True}
            t.Start()
        End Sub

        Public Sub [Stop]()
            _running = False
            Try : _listener.Stop() : Catch : End Try
        End Sub

        Private Sub AcceptLoop()
            While _running
                Try
                    Dim client As TcpClient = _listener.AcceptTcpClient()
                    Dim t As New Thread(Sub() Serve(client)) With {.IsBackground = True}
                    t.Start()
                Catch
                    Return
                End Try
            End While
        End Sub

        Private Sub Serve(client As TcpClient)
            Using client
                Dim s As NetworkStream = client.GetStream()
                ' HTTP upgrade handshake
                Dim hdr As New StringBuilder()
                While Not hdr.ToString().EndsWith(vbCrLf & vbCrLf)
                    Dim b As Integer = s.ReadByte()
                    If b < 0 Then Return
                    hdr.Append(ChrW(b))
                End While
                Dim key As String = ""
                For Each line As String In hdr.ToString().Split({vbCrLf}, StringSplitOptions.None)
                    If line.StartsWith("Sec-WebSocket-Key:", StringComparison.OrdinalIgnoreCase) Then key = line.Substring(18).Trim()
                Next
                ' The handshake is answered with 101 without checking the Upgrade, Connection or
                ' version headers, or that a key was sent at all; an RFC 6455 server refuses such
                ' a request.
                Dim accept As String = Convert.ToBase64String(SHA1.Create().ComputeHash(Encoding.ASCII.GetBytes(key & "258EAFA5-E914-47DA-95CA-C5AB0DC85B11")))
                Dim resp As Byte() = Encoding.ASCII.GetBytes("HTTP/1.1 101 Switching Protocols" & vbCrLf & "Upgrade: websocket" & vbCrLf & "Connection: Upgrade" & vbCrLf & "Sec-WebSocket-Accept: " & accept & vbCrLf & vbCrLf)
                s.Write(resp, 0, resp.Length)
                Try
                    While True
                        Dim opcode As Integer
                        Dim payload As Byte() = ReadFrame(s, opcode)
                        If payload Is Nothing OrElse opcode = 8 Then
                            WriteFrame(s, 8, New Byte() {})
                            Return
                        End If
                        ' Only text frames get an answer: a ping gets no pong, which RFC 6455
                        ' requires, and binary or continuation frames are dropped, so a fragmented
                        ' message is never joined.
                        If opcode = 1 Then WriteFrame(s, 1, Encoding.UTF8.GetBytes(Answer(Encoding.UTF8.GetString(payload))))
                    End While
                Catch
                End Try
            End Using
        End Sub

        Private Shared Function ReadExact(s As NetworkStream, n As Integer) As Byte()
            Dim buf(n - 1) As Byte
            Dim got As Integer = 0
            While got < n
                Dim r As Integer = s.Read(buf, got, n - got)
                If r <= 0 Then Return Nothing
                got += r
            End While
            Return buf
        End Function

        Private Shared Function ReadFrame(s As NetworkStream, ByRef opcode As Integer) As Byte()
            Dim h As Byte() = ReadExact(s, 2)
            If h Is Nothing Then Return Nothing
            opcode = h(0) And &HF
            Dim len As Long = h(1) And &H7F
            If len = 126 Then
                Dim e As Byte() = ReadExact(s, 2) : len = (CLng(e(0)) << 8) Or e(1)
            ElseIf len = 127 Then
                Dim e As Byte() = ReadExact(s, 8) : len = 0
                For i As Integer = 0 To 7 : len = (len << 8) Or e(i) : Next
            End If
            Dim mask As Byte() = If((h(1) And &H80) <> 0, ReadExact(s, 4), Nothing)
            Dim data As Byte() = If(len > 0, ReadExact(s, CInt(len)), New Byte() {})
            If mask IsNot Nothing Then
                For i As Integer = 0 To data.Length - 1 : data(i) = data(i) Xor mask(i Mod 4) : Next
            End If
            Return data
        End Function

        Private Shared Sub WriteFrame(s As NetworkStream, opcode As Integer, data As Byte())
            Dim head As New List(Of Byte) From {CByte(&H80 Or opcode)}
            If data.Length < 126 Then
                head.Add(CByte(data.Length))
            ElseIf data.Length < 65536 Then
                head.Add(126) : head.Add(CByte(data.Length >> 8)) : head.Add(CByte(data.Length And &HFF))
            Else
                head.Add(127)
                For i As Integer = 7 To 0 Step -1 : head.Add(CByte((CLng(data.Length) >> (8 * i)) And &HFF)) : Next
            End If
            s.Write(head.ToArray(), 0, head.Count)
            s.Write(data, 0, data.Length)
        End Sub

        ''' <summary>Builds the reply to one request {"_method","_id","args"}: {"_method","_id","_args":{"Result","Data","Error"}}.</summary>
        Private Function Answer(reqText As String) As String
            Dim req As JObject = JObject.Parse(reqText)
            Dim method As String = CStr(req("_method"))
            Dim args As JObject = If(TryCast(req("args"), JObject), New JObject())
            Dim ok As Boolean = True
            Dim data As New JArray()
            Dim err As String = ""
            Dim cardCmd As Boolean = method.StartsWith("security_Spc") AndAlso method <> "security_SpcSetInitEnvPriority" AndAlso method <> "security_SpcClearEnv"
            If (cardCmd OrElse method = "security_getValidTimeAll") AndAlso Not CardInserted Then
                ok = False : err = "未检测到卡"
            ElseIf method.StartsWith("security_SpcGet") AndAlso Not _envOpen Then
                ok = False : err = "环境未初始化"
            Else
                Select Case method
                    Case "security_SpcSetInitEnvPriority" : data.Add("0")
                    Case "security_SpcInitEnvEx" : _envOpen = True : data.Add("0")
                    Case "security_SpcClearEnv" : _envOpen = False : data.Add("0")
                    Case "security_SpcGetCardID" : data.Add(CardID)
                    Case "security_SpcGetCertNo" : data.Add(CertNo)
                    Case "security_SpcGetUName" : data.Add(UName)
                    Case "security_SpcGetEntID" : data.Add(EntID)
                    Case "security_SpcGetEntName" : data.Add(EntName)
                    Case "security_SpcGetEntMode" : data.Add(EntMode)
                    Case "security_getValidTimeAll"
                        data.Add(New JObject From {{"szStartTime", ValidStart.ToString("yyyyMMddHHmmss")}, {"szEndTime", ValidEnd.ToString("yyyyMMddHHmmss")}})
                    Case "base_ComputeFileHash"
                        Dim path As String = CStr(args("path"))
                        Dim alg As String = If(CStr(args("algorithm")), "SHA256")
                        If Not IO.File.Exists(path) Then
                            ok = False : err = "文件不存在"
                        Else
                            Using h As HashAlgorithm = HashAlgorithm.Create(alg.ToUpperInvariant())
                                If h Is Nothing Then
                                    ok = False : err = "不支持的算法：" & alg
                                Else
                                    data.Add(BitConverter.ToString(h.ComputeHash(IO.File.ReadAllBytes(path))).Replace("-", ""))
                                End If
                            End Using
                        End If
                    Case "base_GetLocalPrinters"
                        data.Add(New JArray(Printers.ToArray()).ToString(Newtonsoft.Json.Formatting.None))
                    Case "base_SetDefaultPrinter"
                        Dim pn As String = CStr(args("printerName"))
                        If Printers.Contains(pn) Then DefaultPrinter = pn : data.Add("0") Else ok = False : err = "打印机不存在：" & pn
                    Case "base_PrintPdf"
                        Dim pn As String = CStr(args("printerName"))
                        Dim bytes As Byte() = Nothing
                        Try
                            bytes = Convert.FromBase64String(CStr(args("fileContent")))
                        Catch
                        End Try
                        If Not Printers.Contains(pn) Then
                            ok = False : err = "打印机不存在：" & pn
                        ElseIf bytes Is Nothing OrElse bytes.Length < 5 OrElse Encoding.ASCII.GetString(bytes, 0, 5) <> "%PDF-" Then
                            ok = False : err = "不是 PDF 文件"
                        Else
                            SyncLock PrintJobs
                                PrintJobs.Add(New KeyValuePair(Of String, Byte())(pn, bytes))
                            End SyncLock
                            data.Add("0")
                        End If
                    Case Else
                        ok = False : err = "不支持的方法：" & method
                End Select
            End If
            Dim reply As New JObject From {{"_method", method}, {"_id", req("_id")}, {"_args", New JObject From {{"Result", ok}, {"Data", data}, {"Error", err}}}}
            Return reply.ToString(Newtonsoft.Json.Formatting.None)
        End Function
    End Class

End Namespace
