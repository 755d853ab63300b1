' Exposes a COM-visible client that forwards card queries, file hashing, PDF signing, scanning and
' printing to a local WebSocket service on the loopback address. Each public operation opens its
' own connection through TryConnect, sends one or more JSON requests through InvokeOn, reads reply
' fields with the shared JsonCOM path getter, and closes the socket in a Finally through
' DisposeWs. Failures come back as strings prefixed "error|" built by Fail, which also stores the
' text in lastErr for the LastError property. Card reads run inside a fixed sequence on one
' connection: set the init priority, init the environment, query, then clear the environment.
Imports System.Threading
Imports System.Net.WebSockets
Imports System.Text
Imports System.IO
Imports System.Runtime.InteropServices
Imports VelreDex.JsonCOM


Namespace SwFunctionCOM
''' <summary>
''' ClassInterfaceType.None means no class interface is generated, so COM clients reach the members
''' only through ISwFunctionCOM or late binding, and the ProgId lets script hosts create the object
''' by name.
''' </summary>
<ComVisible(True)>
<Guid("2E1E8A8B-8975-4A7E-B96C-BB4594ACFE9F")>
<ProgId("VelreDex.SwFunctionCOM")>
<ClassInterface(ClassInterfaceType.None)>
Public Class SwFunctionCOM
    Implements ISwFunctionCOM

    ''' <summary>
    ''' The error texts in TryConnect hard-code port 61232, so a port change here must be repeated
    ''' in those messages.
    ''' </summary>
    Private Const WS_URL As String = "ws://127.0.0.1:61232"
    ''' <summary>
    ''' Applies to each received message separately, so one InvokeOn can wait up to MAX_DISCARD × 15
    ''' s = 300 s if non-matching messages keep arriving just inside the limit.
    ''' </summary>
    Private Const RECV_TIMEOUT_MS As Integer = 15000
    ''' <summary>
    ''' Upper bound on how many received messages InvokeOn inspects for a matching _method before
    ''' giving up.
    ''' </summary>
    Private Const MAX_DISCARD As Integer = 20
    ''' <summary>
    ''' One JsonCOM instance is shared by every call and is used only through Get_ with path
    ''' expressions such as "._args.Data[0]".
    ''' </summary>
    Private mJson As New JsonCOM.JsonCOM()
    ''' <summary>
    ''' Most public methods clear this on entry, so LastError after a call describes only that
    ''' call's failure.
    ''' </summary>
    Private lastErr As String = ""

    Public ReadOnly Property LastError As String Implements ISwFunctionCOM.LastError
        Get
            Return lastErr
        End Get
    End Property

    Public Function Version() As String Implements ISwFunctionCOM.Version
        Return "SwFunctionCOM v1.0 (2026-11-18) 单一窗口客户端控件本机通道"
    End Function

    ''' <summary>
    ''' Returns an Integer (1 or 0) rather than a string; success only means the WebSocket handshake
    ''' completed, since no service method is invoked.
    ''' </summary>
    Public Function [CardAlive]() As Integer Implements ISwFunctionCOM.CardAlive
        lastErr = ""
        Dim c As ClientWebSocket = Nothing
        Dim e = TryConnect(c)
        If e <> "" Then
            lastErr = e
            Return 0
        End If
        ' On failure TryConnect has already disposed the socket and left c as Nothing, so disposal
        ' is needed only on this path.
        DisposeWs(c)
        Return 1
    End Function

    Public Function [CardOpen]() As String Implements ISwFunctionCOM.CardOpen
        lastErr = ""
        Dim c As ClientWebSocket = Nothing
        Dim e = TryConnect(c)
        If e <> "" Then Return Fail(e)
        Try
            ' The priority reply is ignored; only the InitEnvEx reply below decides the outcome,
            ' and the priority must be sent before init.
            InvokeOn(c, "security_SpcSetInitEnvPriority", "{""szInitEnvPriority"":""cus-sec""}")
            Dim r = InvokeOn(c, "security_SpcInitEnvEx", "")
            ' An empty string means a transport failure with the reason already in lastErr; a
            ' reply whose Result is false is turned into plain error text by ExtractFirstData,
            ' without the "error|" prefix.
            If r = "" Then Return Fail(lastErr)
            Return ExtractFirstData(r)
        Finally
            DisposeWs(c)
        End Try
    End Function

    ''' <summary>
    ''' Sends only the clear-environment request, with no priority or init step, and reports the
    ''' first Data item or the service's error text.
    ''' </summary>
    Public Function [CardClose]() As String Implements ISwFunctionCOM.CardClose
        lastErr = ""
        Dim c As ClientWebSocket = Nothing
        Dim e = TryConnect(c)
        If e <> "" Then Return Fail(e)
        Try
            Dim r = InvokeOn(c, "security_SpcClearEnv", "")
            If r = "" Then Return Fail(lastErr)
            Return ExtractFirstData(r)
        Finally
            DisposeWs(c)
        End Try
    End Function

    ''' <summary>
    ''' Unlike CardOpen, init failures here do not abort: each field read reports its own failure
    ''' inline, so the method returns "error|" only when the connection itself fails.
    ''' </summary>
    Public Function [CardGetInfoText]() As String Implements ISwFunctionCOM.CardGetInfoText
        lastErr = ""
        Dim c As ClientWebSocket = Nothing
        Dim e = TryConnect(c)
        If e <> "" Then Return Fail(e)
        Try
            InvokeOn(c, "security_SpcSetInitEnvPriority", "{""szInitEnvPriority"":""cus-sec""}")
            InvokeOn(c, "security_SpcInitEnvEx", "")

            Dim sb As New StringBuilder()
            ' ReadOneField never throws or fails the whole method; a failed read becomes a
            ' bracketed note inside that line's value.
            sb.Append("【卡号】").Append(ReadOneField(c, "security_SpcGetCardID")).Append(vbCrLf)
            sb.Append("【证书编号】").Append(ReadOneField(c, "security_SpcGetCertNo")).Append(vbCrLf)
            sb.Append("【操作员】").Append(ReadOneField(c, "security_SpcGetUName")).Append(vbCrLf)
            sb.Append("【企业编码】").Append(ReadOneField(c, "security_SpcGetEntID")).Append(vbCrLf)
            sb.Append("【企业名称】").Append(ReadOneField(c, "security_SpcGetEntName")).Append(vbCrLf)
            sb.Append("【单位类别】").Append(ReadOneField(c, "security_SpcGetEntMode")).Append(vbCrLf)

            ' The end times arrive as JSON array text; equal-length yyyyMMdd digit strings sort in
            ' date order, so the smallest string found by String.Compare is the earliest expiry.
            Dim jEnd = ReadAllValidEnds(c)
            Dim endList = SplitJsonArrayStr(jEnd)
            Dim minEnd As String = ""
            Dim rawList As New List(Of String)
            For Each x In endList
                rawList.Add(x)
                If minEnd = "" OrElse String.Compare(x, minEnd) < 0 Then minEnd = x
            Next
            ' All raw end values are listed joined by "|", including ones too short to format.
            sb.Append("【有效期止】").Append(String.Join("|", rawList.ToArray())).Append(vbCrLf)
            ' Only an earliest value with at least eight characters yields the formatted date, day
            ' count and warning lines; otherwise those lines are left out.
            If minEnd.Length >= 8 Then
                Dim d8 = minEnd.Substring(0, 8)
                Dim days = DaysLeft(d8)
                sb.Append("【有效期止(格式化)】").Append(FormatYmd(d8)).Append(vbCrLf)
                sb.Append("【剩余天数】").Append(days.ToString()).Append(vbCrLf)
                ' The threshold also catches already-expired cards (negative days) and DaysLeft's
                ' -1 returned for an unparseable date.
                If days <= 30 Then sb.Append("【预警】卡即将到期，请尽快办理换卡").Append(vbCrLf)
            End If

            ' The environment is cleared before returning, and its reply is not checked.
            InvokeOn(c, "security_SpcClearEnv", "")
            ' The trim set is CR and LF, so every trailing line break left by the last Append is
            ' removed.
            Return sb.ToString().TrimEnd((vbCrLf & ControlChars.Lf).ToCharArray())
        Finally
            DisposeWs(c)
        End Try
    End Function

    ''' <summary>
    ''' Reshapes CardGetInfoText into an n×2 array whose bounds start at 1, with column 1 the label
    ''' and column 2 the value; on failure it returns the error string itself, so callers must check
    ''' the returned type.
    ''' </summary>
    Public Function [CardGetInfoData]() As Object Implements ISwFunctionCOM.CardGetInfoData
        Dim text = CardGetInfoText()
        If text.StartsWith("error|") Then
            ' Substring(6) drops the six-character "error|" prefix, leaving the bare description.
            lastErr = text.Substring(6)
            Return text
        End If
        Dim lines = text.Replace(vbCrLf, vbLf).Split(vbLf)
        Dim n = lines.Length
        Dim arr = Array.CreateInstance(GetType(Object), {n, 2}, {1, 1})
        For i As Integer = 0 To n - 1
            Dim line = lines(i)
            Dim f As String = ""
            Dim v As String = ""
            ' The label is the text between the leading 【 and the first 】; for "【卡号】【未读到：x】" the
            ' label is 卡号 and the value keeps the inline note. Lines without a leading label go to
            ' column 2 with an empty label.
            If line.StartsWith("【") AndAlso line.Contains("】") Then
                Dim idx = line.IndexOf("】")
                f = line.Substring(1, idx - 1)
                v = line.Substring(idx + 1)
            Else
                v = line
            End If
            ' Rows are offset by one because the array's lower bounds are 1.
            arr.SetValue(CObj(f), i + 1, 1)
            arr.SetValue(CObj(v), i + 1, 2)
        Next
        Return arr
    End Function

    ''' <summary>
    ''' Returns "yyyy-MM-dd|N天", with "|【预警】即将到期" appended when N ≤ 30; an expiry 30 days ahead
    ''' gives the formatted date, "|30天" and the warning.
    ''' </summary>
    Public Function [CardValidTimeText]() As String Implements ISwFunctionCOM.CardValidTimeText
        lastErr = ""
        Dim c As ClientWebSocket = Nothing
        Dim e = TryConnect(c)
        If e <> "" Then Return Fail(e)
        Try
            InvokeOn(c, "security_SpcSetInitEnvPriority", "{""szInitEnvPriority"":""cus-sec""}")
            InvokeOn(c, "security_SpcInitEnvEx", "")
            Dim jEnd = ReadAllValidEnds(c)
            Dim jBegin = ReadAllValidStarts(c)
            ' All reads finish before the environment is cleared, and the parsing below uses only
            ' the strings already captured.
            InvokeOn(c, "security_SpcClearEnv", "")

            Dim endList = SplitJsonArrayStr(jEnd)
            ' An empty list also covers a transport failure in ReadAllValidEnds, which yields
            ' "[]"; the appended lastErr may come from any earlier call on this connection or be
            ' empty.
            If endList.Count = 0 Then Return Fail("有效期读取失败：" & lastErr)
            Dim minEnd = endList(0)
            For Each x In endList
                If String.Compare(x, minEnd) < 0 Then minEnd = x
            Next
            ' The first eight characters are taken as a yyyyMMdd date for both formatting and the
            ' day count.
            Dim d8 = minEnd.Substring(0, 8)
            Dim days = DaysLeft(d8)
            Dim warn As String = ""
            If days <= 30 Then warn = "|【预警】即将到期"
            Return FormatYmd(d8) & "|" & days.ToString() & "天" & warn
        Finally
            DisposeWs(c)
        End Try
    End Function

    ''' <summary>
    ''' The hash is computed by the service, not locally; the algorithm defaults to SHA256 when
    ''' missing or blank and is sent trimmed. Unlike CardOpen, a Result of false becomes an "error|"
    ''' string.
    ''' </summary>
    Public Function [FileHash](ByVal filePath As String, Optional ByVal algorithm As String = "") As String Implements ISwFunctionCOM.FileHash
        lastErr = ""
        If IsMissingOrEmpty(filePath) Then Return Fail("参数缺失：请传入文件全路径")
        If IsMissingOrEmpty(algorithm) Then algorithm = "SHA256"
        Dim c As ClientWebSocket = Nothing
        Dim e = TryConnect(c)
        If e <> "" Then Return Fail(e)
        Try
            ' Arguments are built by hand, so every string passes through EscapeJson; a path like
            ' C:\a\b is sent as C:\\a\\b.
            Dim args = "{""path"":""" & EscapeJson(filePath) & """,""algorithm"":""" & EscapeJson(algorithm.Trim()) & """}"
            Dim r = InvokeOn(c, "base_ComputeFileHash", args)
            If r = "" Then Return Fail(lastErr)
            If Not IsOk(r) Then Return Fail("文件哈希失败：" & RespErrorInfo(r))
            Return ExtractFirstData(r)
        Finally
            DisposeWs(c)
        End Try
    End Function

    ''' <summary>
    ''' Returns the whole raw reply JSON without checking Result, and the method name is trimmed;
    ''' argsJson is inserted into the request verbatim, so it must already be valid JSON, and a
    ''' blank value becomes {}.
    ''' </summary>
    Public Function [CallRaw](ByVal methodName As String, Optional ByVal argsJson As String = "") As String Implements ISwFunctionCOM.CallRaw
        lastErr = ""
        If IsMissingOrEmpty(methodName) Then Return Fail("参数缺失：请传入方法名")
        Dim c As ClientWebSocket = Nothing
        Dim e = TryConnect(c)
        If e <> "" Then Return Fail(e)
        Try
            Dim r = InvokeOn(c, methodName.Trim(), argsJson)
            If r = "" Then Return Fail(lastErr)
            Return r
        Finally
            DisposeWs(c)
        End Try
    End Function

    '#################################################################电子签名 / 扫描 / 打印均为 SimpleCall 薄封装#################################################################

    ''' <summary>内部用：单次 call + 取首个 Data 的 provide 函数（pdf-sign / pdf-scan / pdf-print 共用）</summary>
    Private Function SimpleCall(ByVal method As String, ByVal argsJson As String) As String
        ' Shared by the signing, scanning and printer wrappers: a Result of false becomes "error|"
        ' plus the service's error text, and a missing Data[0] becomes "".
        Dim c As ClientWebSocket = Nothing
        Dim e = TryConnect(c)
        If e <> "" Then Return Fail(e)
        Try
            Dim r = InvokeOn(c, method, argsJson)
            If r = "" Then Return Fail(lastErr)
            If Not IsOk(r) Then Return Fail(RespErrorInfo(r))
            Dim d = mJson.Get_(r, "._args.Data[0]")
            If d Is Nothing Then d = ""
            Return d
        Finally
            DisposeWs(c)
        End Try
    End Function

    #Region "本地电子签名（pdf-sign）——薄封装"

    ''' <summary>扫描 PDF 目录的公章/业务章签名情况。传 argsJson 透传：{"filePath":"目录"}。</summary>
    Public Function [PdfFileBatchCheck](ByVal argsJson As String) As String Implements ISwFunctionCOM.PdfFileBatchCheck
        lastErr = ""
        ' A blank value becomes "{}" so the request stays well-formed; any other text is passed
        ' through unchecked.
        If argsJson Is Nothing OrElse argsJson.Trim() = "" Then argsJson = "{}"
        Return SimpleCall("pdf-sign_PdfFileBatchCheck", argsJson)
    End Function

    ''' <summary>批量检查并签名。传 argsJson 透传：{"filePath":"目录"}。</summary>
    Public Function [PdfFileBatchCheckAndSign](ByVal argsJson As String) As String Implements ISwFunctionCOM.PdfFileBatchCheckAndSign
        lastErr = ""
        If argsJson Is Nothing OrElse argsJson.Trim() = "" Then argsJson = "{}"
        ' Same pass-through handling as PdfFileBatchCheck; only the service method name differs.
        Return SimpleCall("pdf-sign_PdfFileBatchCheckAndSign", argsJson)
    End Function

    ''' <summary>电子签名XML文件签名。</summary>
    ''' <param name="filePath">Xml 文件全路径。</param>
    ''' <param name="fileContentNodePath">Pdf文件内容在Xml文件中的节点路径。</param>
    ''' <param name="edocCodeNodePath">单据编码在Xml文件中的节点路径。</param>
    ''' <param name="edocNameNodePath">单据名称在Xml文件中的节点路径。一般为空。</param>
    ''' <param name="signTime">签名时间。签名公章需要填写，业务章不需要填写。</param>
    ''' <param name="replaceYN">Pdf文件是否已存在，有则是否覆盖签名。取值：Y/N，默认为N。</param>
    ''' <param name="suffixRule">指定签名文件后缀。取值：byEdoc_code/byEdoc_Name/byFuzzyTime，默认byEdoc_code。</param>
    Public Function [PdfXmlFileAddSign](ByVal filePath As String, ByVal fileContentNodePath As String, ByVal edocCodeNodePath As String,
        Optional ByVal edocNameNodePath As String = "", Optional ByVal signTime As String = "", Optional ByVal replaceYN As String = "N",
        Optional ByVal suffixRule As String = "", Optional ByVal outDir As String = "", Optional ByVal passwd As String = "") As String Implements ISwFunctionCOM.PdfXmlFileAddSign
        ' Only the first three arguments are validated; the optional ones are still sent, as empty
        ' strings, except replaceYN, which defaults to "N".
        lastErr = ""
        If IsMissingOrEmpty(filePath) Then Return Fail("参数缺失：Xml 文件全路径")
        If IsMissingOrEmpty(fileContentNodePath) Then Return Fail("参数缺失：Pdf 内容节点路径")
        If IsMissingOrEmpty(edocCodeNodePath) Then Return Fail("参数缺失：Edoc_code 节点路径")
        Dim args As New StringBuilder()
        ' The first Append opens the object and every later one starts with a comma, producing one
        ' flat object in which every value is a quoted string; the key spellings are the service's
        ' wire names and must be sent as written.
        args.Append("{""filePath"":""" & EscapeJson(filePath) & """")
        args.Append(",""FileContent_nodepath"":""" & EscapeJson(fileContentNodePath) & """")
        args.Append(",""Edoc_code_nodepath"":""" & EscapeJson(edocCodeNodePath) & """")
        args.Append(",""Edoc_Name_nodepath"":""" & EscapeJson(edocNameNodePath) & """")
        args.Append(",""datetiem"":""" & EscapeJson(signTime) & """")
        args.Append(",""replace"":""" & EscapeJson(replaceYN) & """")
        args.Append(",""suffix_rule"":""" & EscapeJson(suffixRule) & """")
        args.Append(",""outDir"":""" & EscapeJson(outDir) & """")
        args.Append(",""passwd"":""" & EscapeJson(passwd) & """")
        args.Append("}")
        Return SimpleCall("pdf-sign_PdfXmlAddSign", args.ToString())
    End Function

    ''' <summary>批量处理 Xml 目录下文件的电子签名。</summary>
    ''' <param name="rootPath">Xml 文件夹全路径。</param>
    ''' <param name="fileContentNodePath">Pdf文件内容在Xml文件中的节点路径。</param>
    ''' <param name="edocCodeNodePath">单据编码在Xml文件中的节点路径。</param>
    ''' <param name="edocNameNodePath">单据名称在Xml文件中的节点路径。一般为空。</param>
    ''' <param name="signTime">签名时间。签名公章需要填写，业务章不需要填写。</param>
    ''' <param name="replaceYN">Pdf文件是否已存在，有则是否覆盖签名。取值：Y/N，默认为N。</param>
    ''' <param name="suffixRule">指定签名文件后缀。取值：byEdoc_code/byEdoc_Name/byFuzzyTime，默认byEdoc_code。</param>
    Public Function [PdfXmlDirAddSign](ByVal rootPath As String, ByVal fileContentNodePath As String, ByVal edocCodeNodePath As String,
        Optional ByVal edocNameNodePath As String = "", Optional ByVal signTime As String = "", Optional ByVal replaceYN As String = "N",
        Optional ByVal suffixRule As String = "", Optional ByVal outDir As String = "", Optional ByVal passwd As String = "") As String Implements ISwFunctionCOM.PdfXmlDirAddSign
        ' Same argument layout as PdfXmlFileAddSign, except that the directory goes under the
        ' rootPath key.
        lastErr = ""
        If IsMissingOrEmpty(rootPath) Then Return Fail("参数缺失：Xml 根目录")
        If IsMissingOrEmpty(fileContentNodePath) Then Return Fail("参数缺失：Pdf 内容节点路径")
        If IsMissingOrEmpty(edocCodeNodePath) Then Return Fail("参数缺失：Edoc_code 节点路径")
        Dim args As New StringBuilder()
        args.Append("{""rootPath"":""" & EscapeJson(rootPath) & """")
        args.Append(",""FileContent_nodepath"":""" & EscapeJson(fileContentNodePath) & """")
        args.Append(",""Edoc_code_nodepath"":""" & EscapeJson(edocCodeNodePath) & """")
        args.Append(",""Edoc_Name_nodepath"":""" & EscapeJson(edocNameNodePath) & """")
        args.Append(",""datetiem"":""" & EscapeJson(signTime) & """")
        args.Append(",""replace"":""" & EscapeJson(replaceYN) & """")
        args.Append(",""suffix_rule"":""" & EscapeJson(suffixRule) & """")
        args.Append(",""outDir"":""" & EscapeJson(outDir) & """")
        args.Append(",""passwd"":""" & EscapeJson(passwd) & """")
        args.Append("}")
        Return SimpleCall("pdf-sign_PdfXmlDirAddSign", args.ToString())
    End Function

    #End Region

    #Region "本地扫描（pdf-scan）——薄封装"

    ''' <summary>初始化本地扫描调用。</summary>
    Public Function [PdfScanInit]() As String Implements ISwFunctionCOM.PdfScanInit
        ' Sends an empty argument object; the service's reply Data[0] is returned as is.
        lastErr = ""
        Return SimpleCall("pdf-scan_PdfScanScanInitialize", "{}")
    End Function

    ''' <summary>本地扫描 PDF。</summary>
    ''' <param name="edocCode">单据编码，可为空。</param>
    ''' <param name="edocName">单据名称，可为空。</param>
    ''' <param name="fileFullPath">PDF 目标全路径（必填）。</param>
    ''' <param name="passwd">文档口令，可为空。</param>
    Public Function [PdfScan](ByVal edocCode As String, ByVal edocName As String, ByVal fileFullPath As String, ByVal passwd As String) As String Implements ISwFunctionCOM.PdfScan
        lastErr = ""
        ' Only the target path is required; Nothing for the other arguments becomes an empty
        ' string through EscapeJson.
        If IsMissingOrEmpty(fileFullPath) Then Return Fail("参数缺失：PDF 目标全路径")
        Dim args As New StringBuilder()
        args.Append("{""Edoc_code"":""" & EscapeJson(edocCode) & """")
        args.Append(",""Edoc_Name"":""" & EscapeJson(edocName) & """")
        args.Append(",""fileFullPath"":""" & EscapeJson(fileFullPath) & """")
        args.Append(",""passwd"":""" & EscapeJson(passwd) & """")
        args.Append("}")
        Return SimpleCall("pdf-scan_PdfScan", args.ToString())
    End Function

    #End Region

    #Region "本地打印（pdf-print）——薄封装"

    ''' <summary>获取本地打印机列表。</summary>
    Public Function [PrinterGetList]() As String Implements ISwFunctionCOM.PrinterGetList
        lastErr = ""
        ' The printer list is whatever Data[0] holds in the reply, returned as text without
        ' further parsing.
        Return SimpleCall("base_GetLocalPrinters", "{}")
    End Function

    ''' <summary>设置默认打印机。</summary>
    Public Function [PrinterSetDefault](ByVal printerName As String) As String Implements ISwFunctionCOM.PrinterSetDefault
        lastErr = ""
        ' The name is escaped and sent unchanged; matching it to an installed printer is left to
        ' the service.
        If IsMissingOrEmpty(printerName) Then Return Fail("参数缺失：打印机名称")
        Dim args = "{""printerName"":""" & EscapeJson(printerName) & """}"
        Return SimpleCall("base_SetDefaultPrinter", args)
    End Function

    ''' <summary>打印 PDF 文件（按文件路径）。</summary>
    Public Function [PrinterPrintPdfFile](ByVal filePath As String, ByVal printerName As String,
            Optional ByVal ranges As String = "", Optional ByVal marginLeft As Integer = 0,
            Optional ByVal marginTop As Integer = 0, Optional ByVal timeoutMs As Integer = 25000) As String Implements ISwFunctionCOM.PrinterPrintPdfFile
        lastErr = ""
        If IsMissingOrEmpty(filePath) Then Return Fail("参数缺失：PDF 文件全路径")
        If IsMissingOrEmpty(printerName) Then Return Fail("参数缺失：打印机名称")
        ' The whole file is read into memory and Base64-encoded, growing it by about 4/3 (a 3 MB
        ' PDF becomes a 4 MB string) before it is sent as one text message.
        If Not File.Exists(filePath) Then Return Fail("文件不存在：" & filePath)
        Dim base64 = Convert.ToBase64String(File.ReadAllBytes(filePath))
        Return PrinterPrintPdfBase64(base64, printerName, ranges, marginLeft, marginTop, timeoutMs)
    End Function

    ''' <summary>打印 PDF 文件（按文件内容 Base64）。</summary>
    Public Function [PrinterPrintPdfBase64](ByVal fileContentBase64 As String, ByVal printerName As String,
            Optional ByVal ranges As String = "", Optional ByVal marginLeft As Integer = 0,
            Optional ByVal marginTop As Integer = 0, Optional ByVal timeoutMs As Integer = 25000) As String Implements ISwFunctionCOM.PrinterPrintPdfBase64
        ' Margins and the timeout are sent as unquoted JSON numbers; timeoutMs reaches the service
        ' as "milliseconds" and does not change RECV_TIMEOUT_MS, the local wait for the reply.
        lastErr = ""
        If IsMissingOrEmpty(fileContentBase64) Then Return Fail("参数缺失：PDF 内容 Base64")
        If IsMissingOrEmpty(printerName) Then Return Fail("参数缺失：打印机名称")
        Dim args As New StringBuilder()
        args.Append("{""fileContent"":""" & EscapeJson(fileContentBase64) & """")
        args.Append(",""printerName"":""" & EscapeJson(printerName) & """")
        args.Append(",""ranges"":""" & EscapeJson(ranges) & """")
        args.Append(",""marginLeft"":" & marginLeft.ToString())
        args.Append(",""marginTop"":" & marginTop.ToString())
        args.Append(",""milliseconds"":" & timeoutMs.ToString())
        args.Append("}")
        Return SimpleCall("base_PrintPdf", args.ToString())
    End Function

    #End Region

    #Region "连接与通信"

    ''' <summary>
    ''' On success returns "" with an open socket in cws; on any failure returns an error text,
    ''' leaves cws as Nothing and has already disposed the socket, so callers dispose only after
    ''' success.
    ''' </summary>
    Private Function TryConnect(ByRef cws As ClientWebSocket) As String
        cws = Nothing
        Dim c As New ClientWebSocket()
        Try
            Dim cts As New CancellationTokenSource(3000)
            ' The 3-second token bounds only the handshake, and the blocking wait keeps the COM
            ' call synchronous.
            c.ConnectAsync(New Uri(WS_URL), cts.Token).GetAwaiter().GetResult()
            If c.State <> WebSocketState.Open Then
                DisposeWs(c)
                Return "连接客户端控件失败：握手未完成（端口 61232）"
            End If
            cws = c
            Return ""
        Catch ex As OperationCanceledException
            DisposeWs(c)
            Return "连接客户端控件超时（3 秒）：控件未安装或服务未启动"
        Catch ex As Exception
            DisposeWs(c)
            Return "连接客户端控件失败：" & ex.Message & "（控件未安装或服务未启动，端口 61232）"
        End Try
    End Function

    '#################################################################通信层（匹配响应 + 多值 + 防粘包）#################################################################

    Private Function InvokeOn(ByVal cws As ClientWebSocket, ByVal targetMethod As String, ByVal argsJson As String) As String
        ' Sends one request and reads messages until one whose _method equals targetMethod
        ' arrives, returning that raw JSON; any failure returns "" with the reason in lastErr.
        Try
            If argsJson Is Nothing OrElse argsJson.Trim() = "" Then argsJson = "{}"
            ' Ticks mod 1,000,000 yields an id in 0–999999; it is sent, but replies are matched on
            ' _method, not _id.
            Dim id As Long = DateTime.Now.Ticks Mod 1000000L
            ' argsJson is spliced in unescaped, so it must already be valid JSON text.
            Dim reqJson = "{""_method"":""" & EscapeJson(targetMethod) & """,""_id"":" & id.ToString() & ",""args"":" & argsJson & "}"
            Dim sendBuf = Encoding.UTF8.GetBytes(reqJson)
            cws.SendAsync(New ArraySegment(Of Byte)(sendBuf), WebSocketMessageType.Text, True, CancellationToken.None).Wait()

            ' A 65,536-byte buffer; a longer message arrives in several frames that are appended
            ' until EndOfMessage.
            Dim recvBuf = New Byte(65535) {}
            ' Messages for other methods, such as replies to earlier requests on this connection,
            ' are read and discarded.
            For i As Integer = 0 To MAX_DISCARD - 1
                Dim sb As New StringBuilder()
                ' A fresh token per message gives every read its own RECV_TIMEOUT_MS window.
                Dim cts As New CancellationTokenSource(RECV_TIMEOUT_MS)
                Dim res As WebSocketReceiveResult
                Do
                    res = cws.ReceiveAsync(New ArraySegment(Of Byte)(recvBuf), cts.Token).GetAwaiter().GetResult()
                    If res.Count > 0 Then sb.Append(Encoding.UTF8.GetString(recvBuf, 0, res.Count))
                    If res.EndOfMessage Then Exit Do
                Loop

                Dim raw = sb.ToString()
                ' A zero-byte message, such as a close frame, ends the call as a failure instead
                ' of being discarded.
                If raw = "" Then
                    lastErr = "调用 " & targetMethod & " 失败：收到空响应"
                    Return ""
                End If

                Dim respM = mJson.Get_(raw, "._method")
                If respM = targetMethod Then Return raw
            Next

            lastErr = "调用 " & targetMethod & " 失败：丢弃 " & MAX_DISCARD.ToString() & " 条消息仍未匹配到响应"
            Return ""
        Catch ex As OperationCanceledException
            ' 15000 \ 1000 gives the 15 shown in the message.
            lastErr = "调用 " & targetMethod & " 超时：" & (RECV_TIMEOUT_MS \ 1000).ToString() & " 秒内未收到匹配响应"
            Return ""
        Catch ex As Exception
            lastErr = "调用 " & targetMethod & " 异常：" & ex.Message
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Accepts either "true" or "True" as Get_ returns it; anything else, including a missing
    ''' Result, counts as failure.
    ''' </summary>
    Private Function IsOk(ByVal resp As String) As Boolean
        Dim result = mJson.Get_(resp, "._args.Result")
        Return (result = "true" OrElse result = "True")
    End Function

    ''' <summary>
    ''' On failure this returns the error description without the "error|" prefix, so CardOpen and
    ''' CardClose hand it back as if it were data; on success it returns Data[0] or "".
    ''' </summary>
    Private Function ExtractFirstData(ByVal resp As String) As String
        Dim s = mJson.Get_(resp, "._args.Data[0]")
        If s Is Nothing Then s = ""
        If Not IsOk(resp) Then
            Dim info = RespErrorInfo(resp)
            If info <> "" Then Return info
        End If
        Return s
    End Function

    ''' <summary>
    ''' Prefers Data[0], then Error, then a fixed unknown-error text; a Nothing from Get_ compares
    ''' equal to "" in VB, so this never returns an empty string.
    ''' </summary>
    Private Function RespErrorInfo(ByVal resp As String) As String
        Dim e = mJson.Get_(resp, "._args.Data[0]")
        If e IsNot Nothing AndAlso e <> "" Then Return e
        Dim e2 = mJson.Get_(resp, "._args.Error")
        If e2 = "" Then Return "未知错误"
        Return e2
    End Function

    #End Region

    #Region "卡状态+有效期一站式"

    ''' <summary>
    ''' Returns the value, "" when a failed reply carries only "成功!", or a bracketed note so that
    ''' the failure stays inside the value column of CardGetInfoData.
    ''' </summary>
    Private Function ReadOneField(ByVal cws As ClientWebSocket, ByVal method As String) As String
        Dim r = InvokeOn(cws, method, "")
        If r = "" Then Return "【未读到：" & lastErr & "】"
        If Not IsOk(r) Then
            Dim info = RespErrorInfo(r)
            If info = "成功!" OrElse info = "" Then Return ""
            Return "【未读到：" & info & "】"
        End If
        Dim v = mJson.Get_(r, "._args.Data[0]")
        If v Is Nothing Then v = ""
        Return v
    End Function

    ''' <summary>
    ''' The [*] path collects szEndTime from every Data element as array text; a transport failure
    ''' or an empty result becomes "[]", which SplitJsonArrayStr turns into an empty list.
    ''' </summary>
    Private Function ReadAllValidEnds(ByVal cws As ClientWebSocket) As String
        Dim r = InvokeOn(cws, "security_getValidTimeAll", "")
        If r = "" Then Return "[]"
        Dim s = mJson.Get_(r, "._args.Data[*].szEndTime")
        If s = "" Then s = "[]"
        Return s
    End Function

    Private Function ReadAllValidStarts(ByVal cws As ClientWebSocket) As String
        Dim r = InvokeOn(cws, "security_getValidTimeAll", "")
        If r = "" Then Return "[]"
        Dim s = mJson.Get_(r, "._args.Data[*].szEndTime")
        If s = "" Then s = "[]"
        Return s
    End Function

    ''' <summary>
    ''' Splits on every comma and strips one pair of surrounding quotes, so it suits arrays of plain
    ''' scalars such as date stamps: ' ["a", "b"] ' gives a and b, while "[]" or Nothing gives an
    ''' empty list.
    ''' </summary>
    Private Function SplitJsonArrayStr(ByVal jsonArr As String) As List(Of String)
        Dim res As New List(Of String)
        If jsonArr Is Nothing Then Return res
        Dim t = jsonArr.Trim()
        If t.StartsWith("[") Then t = t.Substring(1)
        ' The length check keeps Substring from running on an empty string.
        If t.EndsWith("]") AndAlso t.Length > 0 Then t = t.Substring(0, t.Length - 1)
        If t.Trim() = "" Then Return res
        Dim parts = t.Split(","c)
        For Each p In parts
            Dim s = p.Trim()
            If s.StartsWith("""") AndAlso s.EndsWith("""") AndAlso s.Length >= 2 Then
                s = s.Substring(1, s.Length - 2)
            End If
            If s <> "" Then res.Add(s)
        Next
        Return res
    End Function

    ''' <summary>
    ''' Turns "yyyyMMdd" into "yyyy-MM-dd"; Nothing or anything shorter than eight characters is
    ''' returned unchanged.
    ''' </summary>
    Private Function FormatYmd(ByVal d8 As String) As String
        If d8 Is Nothing OrElse d8.Length < 8 Then Return d8
        Return d8.Substring(0, 4) & "-" & d8.Substring(4, 2) & "-" & d8.Substring(6, 2)
    End Function

    ''' <summary>
    ''' Whole days from today (local date) to the given date, negative once it has passed; an
    ''' unparseable input returns -1, which cannot be told apart from an expiry one day ago.
    ''' </summary>
    Private Function DaysLeft(ByVal d8 As String) As Integer
        Try
            Dim dt = DateTime.ParseExact(d8, "yyyyMMdd", Nothing)
            ' Both sides are midnight values, so TotalDays is already a whole number and CInt does
            ' not round.
            Return CInt((dt.Date - DateTime.Today).TotalDays)
        Catch
            Return -1
        End Try
    End Function

    #End Region

    #Region "通用工具"

    ''' <summary>
    ''' Backslashes are doubled first so the ones added by later replacements are not doubled again;
    ''' a"b becomes a\"b, and Nothing becomes "".
    ''' </summary>
    Private Function EscapeJson(ByVal s As String) As String
        If s Is Nothing Then Return ""
        Dim r = s
        r = r.Replace("\", "\\")
        r = r.Replace("""", "\""")
        r = r.Replace(vbCr, "\r")
        r = r.Replace(vbLf, "\n")
        r = r.Replace(vbTab, "\t")
        Return r
    End Function

    ''' <summary>
    ''' Tries a graceful close within 1 second, aborts if that throws, then disposes; every
    ''' exception is swallowed so a call from a Finally cannot replace the method's return value.
    ''' </summary>
    Private Sub DisposeWs(ByVal cws As ClientWebSocket)
        If cws Is Nothing Then Return
        Try
            Dim cts As New CancellationTokenSource(1000)
            cws.CloseAsync(WebSocketCloseStatus.NormalClosure, "bye", cts.Token).Wait()
        Catch ex As Exception
            Try : cws.Abort() : Catch ex2 As Exception : End Try
        End Try
        Try : cws.Dispose() : Catch ex As Exception : End Try
    End Sub

    ''' <summary>
    ''' CardGetInfoData detects this exact "error|" prefix with StartsWith.
    ''' </summary>
    Private Function Fail(ByVal desc As String) As String
        lastErr = desc
        Return "error|" & desc
    End Function

    ''' <summary>
    ''' Whitespace-only strings count as missing, as does Nothing.
    ''' </summary>
    Private Function IsMissingOrEmpty(ByVal s As String) As Boolean
        If s Is Nothing Then Return True
        If s.Trim() = "" Then Return True
        Return False
    End Function

    #End Region


End Class
End Namespace
