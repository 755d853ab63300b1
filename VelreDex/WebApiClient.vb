Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Runtime.InteropServices
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Namespace Global.VelreDex

    ''' <summary>
    ''' 统一的 Web API 客户端，用于访问云端数据库
    ''' 根据 API 文档 2.0.0 版本实现，支持 GET 和 POST 请求
    ''' </summary>
    <ComVisible(True)>
    <Guid("FB6ACA50-1B7D-4C76-8389-724ACE8B7DA3")>
    <ProgId("VelreDex.WebApiClient")>
    Public Class WebApiClient
        ''' <summary>
        ''' Helper instance used only by AppendCrudSignature, which reads the MAC value and the
        ''' signing value from it. No other member of this class calls it.
        ''' </summary>
        Private mapi As New Global.VelreDex.ApiHelper.ApiHelper
        ''' <summary>
        ''' Empty until Init runs. GetJson, PostJson and the query builders put this value in front
        ''' of every endpoint name, so a request made before Init builds an address with no scheme
        ''' or host.
        ''' </summary>
        Private _baseUrl As String = ""
        ''' <summary>
        ''' Milliseconds handed to each TimeoutWebClient as it is created. Init stores any value
        ''' unchecked, and TimeoutWebClient ignores 0 or negative values and keeps the default
        ''' request timeout.
        ''' </summary>
        Private _timeout As Integer = 30000
        ''' <summary>
        ''' Written only in catch blocks and never cleared after a success, so after a successful
        ''' call it can still describe an earlier failure.
        ''' </summary>
        Private _lastError As String = ""
        ''' <summary>
        ''' For GET this holds the exact URL sent. For PostJson it holds the URL plus "?" plus the
        ''' encoded body, for display only. HttpPostJson and HttpGetWithHeaders store the bare URL.
        ''' </summary>
        Private _lastRequestUrl As String = ""
        ''' <summary>
        ''' Encoded form body from PostJson, or the raw JSON body from HttpPostJson. GET calls leave
        ''' it unchanged, so after a GET the debug helpers still show the body of the last POST.
        ''' </summary>
        Private _lastPostData As String = ""
        ''' <summary>
        ''' 发送请求事件：用于调试，捕获发送的URL
        ''' </summary>
        ''' <param name="url">完整的请求URL</param>
        ''' <param name="method">HTTP方法（GET或POST）</param>
        Public Event RequestSent(ByVal url As String, ByVal method As String)

        ''' <summary>
        ''' 接收响应事件：用于调试，捕获返回的内容
        ''' </summary>
        ''' <param name="content">响应内容</param>
        ''' <param name="statusCode">HTTP状态码</param>
        Public Event ResponseReceived(ByVal content As String, ByVal statusCode As Integer)

        ' ========== 初始化 ==========

        ''' <summary>
        ''' 默认构造函数：初始化空的 API 客户端
        ''' </summary>
        ''' <remarks>
        ''' 使用此构造函数后，必须调用 Init 方法设置 API 地址才能发起请求
        ''' 示例：
        ''' Dim client As New WebApiClient()
        ''' client.Init("https://api.example.com/")
        ''' </remarks>
        Public Sub New()
            ' Restates the field defaults. _baseUrl stays empty, so Init must still be called
            ' before any request.
            _timeout = 30000
            _lastError = ""
            _lastRequestUrl = ""
        End Sub

        ''' <summary>
        ''' 使用指定 API 地址创建客户端实例
        ''' </summary>
        ''' <param name="baseUrl">API 基础 URL</param>
        ''' <param name="timeout">请求超时时间（毫秒）</param>
        Public Sub New(ByVal baseUrl As String, Optional ByVal timeout As Integer = 30000)
            ' Me.New must be the first statement. Init then validates and normalizes the address,
            ' so this overload throws ArgumentException for a blank baseUrl.
            Me.New()
            Init(baseUrl, timeout)
        End Sub

        ''' <summary>
        ''' 初始化 API 客户端配置：设置 API 地址和超时时间
        ''' </summary>
        ''' <param name="baseUrl">API 基础 URL，默认为 "https://service.example/lw/"</param>
        ''' <param name="timeout">请求超时时间（毫秒），默认为 30000</param>
        ''' <remarks>
        ''' 初始化客户端的 API 地址和超时时间
        ''' baseUrl 会被自动规范化（确保以 "/" 结尾）
        ''' </remarks>
        Public Sub Init(Optional ByVal baseUrl As String = "https://service.example/lw/", Optional ByVal timeout As Integer = 30000)
            ' Trimming before the emptiness test makes a whitespace-only address fail as well. A
            ' Nothing argument fails earlier, with NullReferenceException from Trim, not with
            ' ArgumentException.
            Dim url = baseUrl.Trim()
            If String.IsNullOrEmpty(url) Then
                Throw New ArgumentException("API地址不能为空")
            End If
            ' Appending "/" lets callers concatenate "CRUD.php" directly. For example "x/lw"
            ' becomes "x/lw/", while "x/lw/" is kept as is and does not get a double slash.
            If url.EndsWith("/") Then
                _baseUrl = url
            Else
                _baseUrl = url & "/"
            End If
            ' Not range-checked. A value of 0 or below ends up as the default request timeout,
            ' because TimeoutWebClient applies only positive values.
            _timeout = timeout
        End Sub

        ' ========== 核心请求方法 ==========

        ''' <summary>
        ''' 发送 GET 请求到指定的 API 端点
        ''' </summary>
        ''' <param name="apiFile">API 文件名（如：CRUD.php 或 logic.php）</param>
        ''' <param name="parameters">参数对象，可以是 DictionaryCOM 或 Dictionary(Of String, Object)</param>
        ''' <returns>解析后的 JSON 响应，类型为 DictionaryCOM</returns>
        ''' <remarks>
        ''' 自动处理 URL 编码，响应自动解析为字典
        ''' 使用 DictionaryCOM 作为参数容器
        ''' </remarks>
        Public Function GetJson(ByVal apiFile As String, ByVal parameters As Object) As Global.VelreDex.DictionaryCOM.DictionaryCOM
            ' Builds the query string, raises RequestSent, downloads the response, raises
            ' ResponseReceived, then parses it. Every failure is turned into a CreateErrorDict
            ' result, so callers always get a dictionary and never an exception.
            Try
                ' Only a DictionaryCOM contributes pairs. For any other parameters object the URL
                ' ends in a bare "?" and carries no query values.
                Dim fullUrl = BuildFullUrl(apiFile, parameters)
                _lastRequestUrl = fullUrl
                ' Raised before the network call, so a handler sees the URL even when the download
                ' then fails.
                RaiseEvent RequestSent(fullUrl, "GET")

                Dim responseText = HttpGet(fullUrl)
                ' The status argument is always 200. This line runs only when DownloadString
                ' returned without throwing.
                RaiseEvent ResponseReceived(responseText, 200)

                Return ParseJsonResponse(responseText)
            Catch ex As WebException
                _lastError = "网络请求失败: " & ex.Message
                Return CreateErrorDict(ex.Message)
            Catch ex As Exception
                _lastError = "GET请求异常: " & ex.Message
                Return CreateErrorDict(ex.Message)
            End Try
        End Function

        ''' <summary>
        ''' 发送 POST 请求到指定的 API 端点
        ''' </summary>
        ''' <param name="apiFile">API 文件名（如：CRUD.php 或 logic.php）</param>
        ''' <param name="parameters">POST 参数对象</param>
        ''' <returns>解析后的 JSON 响应，类型为 DictionaryCOM</returns>
        ''' <remarks>
        ''' URL 固定，不含查询参数，仅用于数据传输
        ''' 适合 CRUD 操作和复杂查询
        ''' </remarks>
        Public Function PostJson(ByVal apiFile As String, ByVal parameters As Object) As Global.VelreDex.DictionaryCOM.DictionaryCOM
            Try
                ' apiFile is appended unescaped, and no query string is added. All parameters
                ' travel in the form body built on the next line.
                Dim postUrl = _baseUrl & apiFile
                Dim postDataStr As String = BuildPostData(parameters)
                ' The URL-plus-body string exists only for the debug getters. The request itself
                ' sends postUrl and the body separately.
                _lastRequestUrl = postUrl & "?" & postDataStr
                _lastPostData = postDataStr
                ' Handlers get the bare URL, not the combined debug string. They can fetch the
                ' body through GetLastPostData.
                RaiseEvent RequestSent(postUrl, "POST")

                Dim responseText = HttpPost(postUrl, postDataStr)
                RaiseEvent ResponseReceived(responseText, 200)

                Return ParseJsonResponse(responseText)
            Catch ex As Exception
                _lastError = "POST请求失败: " & ex.Message
                Return CreateErrorDict(ex.Message)
            End Try
        End Function

        ' ========== 公共工具方法 ==========

        ''' <summary>
        ''' 获取最后一次请求的POST参数（默认自动URL解码）
        ''' </summary>
        ''' <param name="Encoding">是否返回原始URL编码的形式（默认False，自动解码）</param>
        ''' <returns>解码后的POST参数字符串</returns>
        ''' <remarks>
        ''' 用于调试目的，显示实际发送的参数内容
        ''' 示例输出：
        '''   mode=4&amp;table=corder&amp;data[order_name]=测试订单&amp;data[order_number]=27
        ''' </remarks>
        Public Function GetLastPostData(Optional ByVal Encoding As Boolean = False) As String
            ' When true, returns the body exactly as sent, still percent-encoded, for example
            ' "data%5Bname%5D=a%20b".
            If Encoding Then
                Return _lastPostData
            End If
            If String.IsNullOrEmpty(_lastPostData) Then
                Return ""
            End If
            ' 解码 _lastPostData 中的 URL 编码部分
            Return Uri.UnescapeDataString(_lastPostData)
        End Function

        ''' <summary>
        ''' 获取最后请求的完整调试信息
        ''' </summary>
        ''' <returns>包含请求URL、参数等的完整调试文本</returns>
        ''' <remarks>
        ''' 可用于日志记录或调试输出
        ''' </remarks>
        Public Function GetLastRequestDebugInfo() As String
            ' Produces a URL section and, when a body is stored, a second section with one decoded
            ' "key = value" line per pair.
            Dim sb As New StringBuilder()
            sb.AppendLine("【请求URL】")
            sb.AppendLine(_lastRequestUrl)
            If Not String.IsNullOrEmpty(_lastPostData) Then
                sb.AppendLine()
                sb.AppendLine("【POST参数】")
                ' Splitting on "&" before decoding is correct, because a literal "&" inside a key
                ' or value was sent as %26 and so never appears here.
                Dim params = _lastPostData.Split("&"c)
                For Each param In params
                    If String.IsNullOrEmpty(param) Then Continue For
                    ' The first "=" separates key and value, since any "=" inside a value is
                    ' encoded. For example "data%5Bname%5D=a%20b" prints as "  data[name] = a b".
                    ' A pair without "=", or one starting with "=", is decoded and printed whole.
                    Dim eqPos = param.IndexOf("="c)
                    If eqPos > 0 Then
                        Dim k = Uri.UnescapeDataString(param.Substring(0, eqPos))
                        Dim v = Uri.UnescapeDataString(param.Substring(eqPos + 1))
                        sb.AppendLine("  " & k & " = " & v)
                    Else
                        sb.AppendLine("  " & Uri.UnescapeDataString(param))
                    End If
                Next
            End If
            Return sb.ToString()
        End Function

        ''' <summary>
        ''' 获取最后一次请求的完整URL（用于调试）
        ''' </summary>
        ''' <returns>完整的请求URL字符串</returns>
        Public Function GetLastRequestUrl() As String
            Return _lastRequestUrl
        End Function

        ''' <summary>
        ''' 设置最后一次请求URL（供VBA测试类解决ByRef问题）
        ''' </summary>
        Public Sub SetLastRequestUrl(ByVal url As String)
            ' Replaces the value GetLastRequestUrl returns. The next request overwrites it again.
            _lastRequestUrl = url
        End Sub

        ''' <summary>
        ''' 构建一个用于调试的完整 GET URL（包含所有参数和 API 基地址）
        ''' </summary>
        ''' <param name="apiFile">API 文件名（如 CRUD.php）</param>
        ''' <param name="parameters">参数对象（DictionaryCOM 或 Dictionary(Of String, Object)）</param>
        ''' <returns>完整的 URL 字符串，可用于日志记录或调试</returns>
        Public Function BuildDebugUrl(ByVal apiFile As String, ByVal parameters As Object) As String
            ' Runs the same builder as GetJson but makes no network call and changes no state, so
            ' the result equals the URL GetJson would send for the same arguments and current base
            ' address.
            Return BuildFullUrl(apiFile, parameters)
        End Function
        ' ========== 具体业务方法 ==========

        ''' <summary>
        ''' 验证许可证（调用 logic.php）
        ''' </summary>
        ''' <param name="mac">MAC 地址</param>
        ''' <param name="app">软件标识符</param>
        ''' <param name="user">用户密码</param>
        ''' <param name="computer">电脑名</param>
        ''' <param name="pcuser">电脑用户名</param>
        ''' <param name="votes">投票数</param>
        ''' <param name="bak1">备份字段1（通常为验证时间）</param>
        ''' <param name="mode">模式标识（0=登录窗口，1=计数窗口，10=插入数据）</param>
        ''' <param name="sw">窗口显示标志（默认 True 正常显示，False 隐藏窗口但验证计费）</param>
        ''' <returns>包含验证结果的 DictionaryCOM 对象</returns>
        Public Function ValidateLicense(ByVal mac As String, ByVal app As String, ByVal user As String,
                                        ByVal computer As String, ByVal pcuser As String,
                                        Optional ByVal votes As Integer = 0,
                                        Optional ByVal bak1 As String = "20241102",
                                        Optional ByVal mode As Integer = 1,
                                        Optional ByVal sw As Boolean = True,
                                        Optional ByVal listMode As Integer = 0,
                                        Optional ByVal ieFlag As Integer = 0) As Global.VelreDex.DictionaryCOM.DictionaryCOM
            ' The license check goes out as a GET to logic.php. The query string is built from the
            ' same dictionary that ValidateLicenseParams returns, so the preview and the real
            ' request stay identical.
            Return GetJson("logic.php", ValidateLicenseParams(mac, app, user, computer, pcuser, votes, bak1, mode, sw, listMode, ieFlag))
        End Function

        ''' <summary>
        ''' logic.php 校验请求的参数（ValidateLicense 发送、ApiHelper.PreviewValidateUrl 预览的同一组）
        ''' </summary>
        Public Function ValidateLicenseParams(ByVal mac As String, ByVal app As String, ByVal user As String,
                                        ByVal computer As String, ByVal pcuser As String,
                                        Optional ByVal votes As Integer = 0,
                                        Optional ByVal bak1 As String = "20241102",
                                        Optional ByVal mode As Integer = 1,
                                        Optional ByVal sw As Boolean = True,
                                        Optional ByVal listMode As Integer = 0,
                                        Optional ByVal ieFlag As Integer = 0) As Global.VelreDex.DictionaryCOM.DictionaryCOM
            ' Every value is added as a string, so the query string carries text forms such as
            ' "0", "1" and "True".
            Dim params As New Global.VelreDex.DictionaryCOM.DictionaryCOM()
            ' With sw False, the fixed placeholder text replaces the caller's user value before it
            ' is added, so that value is not sent.
            If Not sw Then
                user = "未提取使用帐户"
            End If
            params.Add("mac", mac, False)
            params.Add("app", app, False)
            params.Add("user", user, False)
            params.Add("computer", computer, False)
            params.Add("pcuser", pcuser, False)
            ' Numbers and the flag are stringified here; Boolean.ToString gives "True" or "False".
            params.Add("votes", votes.ToString(), False)
            params.Add("bak1", bak1, False)
            ' bak2 and bak3 are always sent, always empty.
            params.Add("bak2", "", False)
            params.Add("bak3", "", False)
            params.Add("mode", mode.ToString(), False)
            params.Add("sw", sw.ToString(), False)
            ' list_mode and ie appear only for positive values. A value of 0 or below omits the
            ' key altogether rather than sending "0".
            If listMode > 0 Then
                params.Add("list_mode", listMode.ToString(), False)
            End If
            If ieFlag > 0 Then
                params.Add("ie", ieFlag.ToString(), False)
            End If
            Return params
        End Function

        ''' <summary>
        ''' 获取单条记录（使用 mode=2）
        ''' </summary>
        ''' <param name="table">表名</param>
        ''' <param name="conditions">查询条件字典（key=字段名，value=值）</param>
        ''' <param name="fields">要返回的字段，逗号分隔，默认为全部字段（"*"）</param>
        ''' <returns>包含单条记录的字典，无记录则返回空字典</returns>
        Public Function GetRecord(ByVal table As String, ByVal conditions As Global.VelreDex.DictionaryCOM.DictionaryCOM, Optional ByVal fields As String = "*", Optional ByVal mode2 As Integer = 1) As Global.VelreDex.DictionaryCOM.DictionaryCOM
            ' mode "2" goes to CRUD.php as a POST. The parsed response dictionary is returned as
            ' is, without extracting "data".
            Dim params As New Global.VelreDex.DictionaryCOM.DictionaryCOM()
            params.Add("mode", "2", False)
            params.Add("table", table, False)
            params.Add("fields", fields, False)
            params.Add("mode2", mode2.ToString(), False)
            ' Each condition becomes a bracketed key. For example {id=5} turns into
            ' "conditions[id]"=5, which BuildPostData then sends as "conditions%5Bid%5D=5".
            MergeConditions(params, conditions, "conditions")
            Return PostJson("CRUD.php", params)
        End Function

        ''' <summary>
        ''' IN 条件查询单条记录（使用 mode=2, mode2=5）
        ''' </summary>
        ''' <param name="table">表名</param>
        ''' <param name="field">查询字段名</param>
        ''' <param name="values">值列表（ListCOM，每个元素为一个可能的值）</param>
        ''' <param name="fields">要返回的字段，逗号分隔，默认为全部字段（"*"）</param>
        ''' <returns>包含单条记录的字典，无记录则返回空字典</returns>
        ''' <remarks>
        ''' 底层 CSV 处理：
        ''' - ListCOM 对象自动转换为逗号分隔的字符串
        ''' - 每个值都会自动转义（removing commas）
        ''' 示例用法：
        '''   Dim values As New ListCOM
        '''   values.Add("8960394")
        '''   values.Add("6631125")
        '''   Dim record = client.GetRecordIn("users", "id_number", values)
        ''' </remarks>
        Public Function GetRecordIn(ByVal table As String, ByVal field As String, ByVal values As Global.VelreDex.ListCOM.ListCOM, Optional ByVal fields As String = "*") As Global.VelreDex.DictionaryCOM.DictionaryCOM
            Try
                ' 将 ListCOM 转换为逗号分隔的 CSV 字符串
                Dim valueStr As String = ConvertListToCsv(values)
                ' An empty string results when the list is Nothing or empty, or when every item is
                ' blank. In that case an error dictionary is returned and no request is made.
                If String.IsNullOrEmpty(valueStr) Then
                    Return CreateErrorDict("IN查询的值列表不能为空")
                End If

                Dim params As New Global.VelreDex.DictionaryCOM.DictionaryCOM()
                params.Add("mode", "2", False)
                params.Add("table", table, False)
                params.Add("fields", fields, False)
                params.Add("mode2", "5", False)
                ' 直接传递条件字段名与值列表
                params.Add("conditions[" & field & "]", valueStr, False)

                Return PostJson("CRUD.php", params)
            Catch ex As Exception
                _lastError = "GetRecordIn 执行失败: " & ex.Message
                Return CreateErrorDict(ex.Message)
            End Try
        End Function

        ''' <summary>
        ''' 获取多条记录（支持分页、排序、多种查询模式）
        ''' </summary>
        ''' <param name="table">表名</param>
        ''' <param name="conditions">查询条件字典（key=字段名，value=值）</param>
        ''' <param name="fields">要返回的字段，逗号分隔，默认为全部字段（"*"）</param>
        ''' <param name="orderBy">排序规则（如 "id ASC"）</param>
        ''' <param name="limit">返回记录数上限（默认 0 表示不限制）</param>
        ''' <param name="offset">偏移量（用于分页）</param>
        ''' <param name="mode2">查询条件模式（默认 1 = 按条件、等于查询）。传入 5 时会使用 IN 查询，`conditions` 的值应传入 CSV 字符串或处理为逗号分隔的列表</param>
        ''' <returns>包含多条记录的 ListCOM，若无数据则返回空列表</returns>
        ''' <remarks>
        ''' 返回的记录数组自动从 result["data"] 中提取
        ''' mode2 参数说明：
        ''' - 1: 按条件查询，默认值（查询条件为等于）
        ''' - 5: IN 条件查询（字段值会与传入的值列表做包含式匹配），此时 `conditions` 的值应该为逗号分隔的字符串或用户先自行构造 CSV 字符串
        ''' </remarks>
        Public Function GetRecords(ByVal table As String, ByVal conditions As Global.VelreDex.DictionaryCOM.DictionaryCOM,
                               Optional ByVal fields As String = "*", Optional ByVal orderBy As String = "",
                               Optional ByVal limit As Integer = 0, Optional ByVal offset As Integer = 0,
                               Optional ByVal mode2 As Integer = 1) As Global.VelreDex.ListCOM.ListCOM
            ' mode "3" with paging and ordering. The defaults are sent literally: limit "0",
            ' offset "0", orderBy "".
            Dim params As New Global.VelreDex.DictionaryCOM.DictionaryCOM()
            params.Add("mode", "3", False)
            params.Add("table", table, False)
            params.Add("fields", fields, False)
            params.Add("orderBy", orderBy, False)
            params.Add("limit", limit.ToString(), False)
            params.Add("offset", offset.ToString(), False)
            params.Add("mode2", mode2.ToString(), False)
            MergeConditions(params, conditions, "conditions")
            Dim result = PostJson("CRUD.php", params)
            ' The records are returned through ExtractListFromResult, so an error response gives
            ' an empty list rather than an error dictionary.
            Return ExtractListFromResult(result)
        End Function

        ''' <summary>
        ''' IN 条件查询多条记录（支持分页、排序）
        ''' </summary>
        ''' <param name="table">表名</param>
        ''' <param name="field">查询字段名</param>
        ''' <param name="values">值列表（ListCOM，每个元素为一个可能的值）</param>
        ''' <param name="fields">要返回的字段，逗号分隔，默认为全部字段（"*"）</param>
        ''' <param name="orderBy">排序规则（如 "id ASC"）</param>
        ''' <param name="limit">返回记录数上限（默认 0 表示不限制）</param>
        ''' <param name="offset">偏移量（用于分页）</param>
        ''' <returns>包含多条记录的 ListCOM，若无数据则返回空列表</returns>
        ''' <remarks>
        ''' 底层会自动将 ListCOM 转换为 CSV 字符串（逗号分隔）
        ''' 此方法是 GetRecordIn 的多条记录版本，支持分页和排序
        ''' 示例用法：
        '''   Dim values As New ListCOM
        '''   values.Add("张三")
        '''   values.Add("李四")
        '''   values.Add("王五")
        '''   Dim records = client.GetRecordsIn("users", "name", values, "*", "id DESC", 10, 0)
        ''' </remarks>
        Public Function GetRecordsIn(ByVal table As String, ByVal field As String, ByVal values As Global.VelreDex.ListCOM.ListCOM,
                                 Optional ByVal fields As String = "*", Optional ByVal orderBy As String = "",
                                 Optional ByVal limit As Integer = 0, Optional ByVal offset As Integer = 0) As Global.VelreDex.ListCOM.ListCOM
            Try

                ' 将 ListCOM 转换为逗号分隔的 CSV 字符串
                Dim valueStr As String = ConvertListToCsv(values)
                ' An empty value list returns an empty list without a request. GetRecordIn returns
                ' an error dictionary in the same case.
                If String.IsNullOrEmpty(valueStr) Then
                    Return New Global.VelreDex.ListCOM.ListCOM()
                End If

                Dim params As New Global.VelreDex.DictionaryCOM.DictionaryCOM()
                params.Add("mode", "3", False)
                params.Add("table", table, False)
                params.Add("fields", fields, False)
                params.Add("orderBy", orderBy, False)
                params.Add("limit", limit.ToString(), False)
                params.Add("offset", offset.ToString(), False)
                ' mode2 is fixed to "5" here. In GetRecords it is taken from the caller.
                params.Add("mode2", "5", False)
                ' 直接传递条件字段名与值列表
                params.Add("conditions[" & field & "]", valueStr, False)

                Dim result = PostJson("CRUD.php", params)
                Return ExtractListFromResult(result)
            Catch ex As Exception
                _lastError = "GetRecordsIn 执行失败: " & ex.Message
                ' Failures before the request are reduced to an empty list, with the reason kept
                ' only in LastError.
                Return New Global.VelreDex.ListCOM.ListCOM()
            End Try
        End Function

        ''' <summary>
        ''' 将 ListCOM 转换为逗号分隔的 CSV 字符串
        ''' </summary>
        ''' <param name="list">ListCOM 对象</param>
        ''' <returns>逗号分隔的字符串</returns>
        ''' <remarks>
        ''' 示例：List("张三"、"李四")  → "张三,李四"
        ''' 自动过滤空值，防止注入：删除字符串中的逗号
        ''' </remarks>
        Private Function ConvertListToCsv(ByVal list As Global.VelreDex.ListCOM.ListCOM) As String
            ' A Nothing list and an empty list both give "", which the IN helpers treat as "no
            ' values".
            If list Is Nothing OrElse list.Count = 0 Then
                Return ""
            End If

            Dim sb As New System.Text.StringBuilder()
            For i As Integer = 0 To list.Count - 1
                ' Items can be any object. Each is stringified and trimmed; a Nothing item becomes
                ' "" and is skipped below.
                Dim item = list(i)
                Dim itemStr As String = ""

                If Not item Is Nothing Then
                    itemStr = item.ToString().Trim()
                End If

                ' 跳过空值
                If String.IsNullOrEmpty(itemStr) Then
                    Continue For
                End If

                ' 防止 ","注入：删除字符串中的逗号
                itemStr = itemStr.Replace(",", "")

                ' The separator goes only between kept items, so skipped blanks never leave a
                ' leading, trailing or doubled comma.
                If sb.Length > 0 Then
                    sb.Append(",")
                End If
                sb.Append(itemStr)
            Next

            Return sb.ToString()
        End Function

        ''' <summary>
        ''' 插入单条记录
        ''' </summary>
        ''' <param name="table">表名</param>
        ''' <param name="data">要插入的数据字典（key=字段名，value=字段值）</param>
        ''' <returns>新插入的记录 ID，失败返回 -1</returns>
        Public Function InsertRecord(ByVal table As String, ByVal data As Global.VelreDex.DictionaryCOM.DictionaryCOM) As Integer
            ' mode "4". The columns are sent as "data[column]" keys built by MergeConditions.
            Dim params As New Global.VelreDex.DictionaryCOM.DictionaryCOM()
            params.Add("mode", "4", False)
            params.Add("table", table, False)
            MergeConditions(params, data, "data")
            Dim result = PostJson("CRUD.php", params)
            ' An error dictionary has no insertId, so failures fall through to -1. CInt rounds
            ' numeric text such as "12.5" to 12, and a number outside Integer range makes CInt
            ' throw, which is not caught here.
            If result.Exists("insertId") Then
                Dim id = result("insertId")
                If IsNumeric(id) Then
                    Return CInt(id)
                End If
            End If
            Return -1
        End Function

        ''' <summary>
        ''' 更新记录
        ''' </summary>
        ''' <param name="table">表名</param>
        ''' <param name="data">要更新的数据字典（key=字段名，value=新值）</param>
        ''' <param name="conditions">更新条件字典（key=字段名，value=比对值）</param>
        ''' <returns>受影响的记录行数</returns>
        Public Function UpdateRecord(ByVal table As String, ByVal data As Global.VelreDex.DictionaryCOM.DictionaryCOM, ByVal conditions As Global.VelreDex.DictionaryCOM.DictionaryCOM) As Integer
            ' mode "5". Data and conditions go under different prefixes, so the same column can
            ' appear in both without a key collision.
            Dim params As New Global.VelreDex.DictionaryCOM.DictionaryCOM()
            params.Add("mode", "5", False)
            params.Add("table", table, False)
            MergeConditions(params, data, "data")
            MergeConditions(params, conditions, "conditions")
            Dim result = PostJson("CRUD.php", params)
            If result.Exists("affectedRows") Then
                ' No IsNumeric check here, unlike InsertRecord. A non-numeric affectedRows makes
                ' CInt throw InvalidCastException.
                Return CInt(result("affectedRows"))
            End If
            ' A failed request also returns 0 here, the same value as an update that matched no
            ' rows; LastError is what tells them apart.
            Return 0
        End Function

        ''' <summary>
        ''' 删除记录
        ''' </summary>
        ''' <param name="table">表名</param>
        ''' <param name="conditions">删除条件字典（key=字段名，value=比对值）</param>
        ''' <returns>受影响的记录行数</returns>
        Public Function DeleteRecord(ByVal table As String, ByVal conditions As Global.VelreDex.DictionaryCOM.DictionaryCOM) As Integer
            ' mode "6". When conditions is Nothing, MergeConditions adds nothing, and the request
            ' carries only mode and table.
            Dim params As New Global.VelreDex.DictionaryCOM.DictionaryCOM()
            params.Add("mode", "6", False)
            params.Add("table", table, False)
            MergeConditions(params, conditions, "conditions")
            Dim result = PostJson("CRUD.php", params)
            If result.Exists("affectedRows") Then
                Return CInt(result("affectedRows"))
            End If
            Return 0
        End Function

        ''' <summary>
        ''' 执行自定义 SQL 查询（使用参数化 SQL，防止 SQL 注入）
        ''' </summary>
        ''' <param name="sql">参数化 SQL 语句（占位符为 ?）</param>
        ''' <param name="params">参数字典，支持两种key： "p0"、"params[0]"，值为要替换到 SQL 的值
        ''' </param>
        ''' <returns>查询结果 ListCOM</returns>
        ''' <remarks>
        ''' params 示例：
        '''   params.Add("p0", 36)
        '''   params.Add("params[1]", "001")
        ''' </remarks>
        Public Function ExecuteQuery(ByVal sql As String, ByVal params As Global.VelreDex.DictionaryCOM.DictionaryCOM, Optional ByVal mode2 As Integer = 1) As Global.VelreDex.ListCOM.ListCOM
            ' mode "7". The signature fields are added before the SQL parameters.
            Dim postParams As New Global.VelreDex.DictionaryCOM.DictionaryCOM()
            postParams.Add("mode", "7", False)
            postParams.Add("sql", sql, False)
            postParams.Add("mode2", mode2.ToString(), False)
            AppendCrudSignature(postParams)

            ' 添加参数（支持 p0.. 和 params[0..n] 两种形式）
            If params IsNot Nothing AndAlso params.Count > 0 Then
                For i As Integer = 0 To 999
                    Dim key1 = "p" & i
                    If params.Exists(key1) Then
                        postParams.Add("params[" & i & "]", params(key1), False)
                        Continue For
                    End If
                    Dim key2 = "params[" & i & "]"
                    If params.Exists(key2) Then
                        postParams.Add("params[" & i & "]", params(key2), False)
                        Continue For
                    End If
                    Exit For
                Next
            End If

            Dim result = PostJson("CRUD.php", postParams)
            ' Rows come from the response's "data" array. An error response yields an empty list.
            Return ExtractListFromResult(result)
        End Function

        ''' <summary>
        ''' 执行自定义 SQL 非查询语句（INSERT/UPDATE/DELETE，使用参数化 SQL）
        ''' </summary>
        ''' <param name="sql">参数化 SQL 语句（占位符为 ?）</param>
        ''' <param name="params">参数字典，支持 key = "p0", "p1", ... 或 key = "params[0]", ...，值为要替换到 SQL 的值</param>
        ''' <returns>受影响的记录行数，失败返回 -1</returns>
        ''' <remarks>
        ''' 适用于 INSERT/UPDATE/DELETE 等修改数据的操作
        ''' </remarks>
        Public Function ExecuteNonQuery(ByVal sql As String, Optional ByVal params As Global.VelreDex.DictionaryCOM.DictionaryCOM = Nothing) As Integer
            ' mode "8". Unlike ExecuteQuery, no mode2 field is sent.
            Dim postParams As New Global.VelreDex.DictionaryCOM.DictionaryCOM()
            postParams.Add("mode", "8", False)
            postParams.Add("sql", sql, False)
            AppendCrudSignature(postParams)

            If params IsNot Nothing AndAlso params.Count > 0 Then
                For i As Integer = 0 To 999
                    Dim key1 = "p" & i
                    If params.Exists(key1) Then
                        postParams.Add("params[" & i & "]", params(key1), False)
                        Continue For
                    End If
                    Dim key2 = "params[" & i & "]"
                    If params.Exists(key2) Then
                        postParams.Add("params[" & i & "]", params(key2), False)
                        Continue For
                    End If
                    Exit For
                Next
            End If

            Dim result = PostJson("CRUD.php", postParams)
            ' A missing affectedRows, as in every error dictionary, gives -1 here. UpdateRecord
            ' and DeleteRecord give 0 in the same situation.
            If result.Exists("affectedRows") Then
                Return CInt(result("affectedRows"))
            End If
            Return -1
        End Function

        ''' <summary>
        ''' 为 CRUD 请求附加签名（MAC + 时间戳 + MD5 签名）
        ''' </summary>
        ''' <param name="postParams">POST 参数字典</param>
        ''' <remarks>
        ''' MAC 直接从 ApiHelper.GetMacAddress() 获取
        ''' 签名密钥从 ApiHelper 的 GetCriticalParam("CRUD签名密钥") 读取
        ''' app 始终为空
        ''' </remarks>
        Private Sub AppendCrudSignature(ByVal postParams As Global.VelreDex.DictionaryCOM.DictionaryCOM)
            ' Adds mac and ts to every custom SQL request. sig and app are added only when a
            ' signing value is configured. Any exception is swallowed; the request then goes out
            ' with whichever fields were added before the failure.
            Try
                Dim mac As String = mapi.GetMacAddress()
                ' Whole seconds since the Unix epoch in UTC. CInt rounds to the nearest second, so
                ' 100.6 seconds gives "101".
                Dim ts As String = CInt((DateTime.UtcNow - New DateTime(1970, 1, 1)).TotalSeconds).ToString()
                postParams.Add("mac", mac, False)
                postParams.Add("ts", ts, False)
                ' When this comes back empty, only mac and ts are sent, and both sig and app are
                ' left out.
                Dim signingSecret As String = mapi.GetCriticalParam("CRUD签名密钥")
                If Not String.IsNullOrEmpty(signingSecret) Then
                    Dim app As String = ""
                    ' The MD5 input is mac, then the always-empty app, then ts, then the secret,
                    ' concatenated with no separators and encoded as UTF-8.
                    Dim payload As String = mac & app & ts & signingSecret
                    Using md5 As System.Security.Cryptography.MD5 = System.Security.Cryptography.MD5.Create()
                        Dim hash As Byte() = md5.ComputeHash(System.Text.Encoding.UTF8.GetBytes(payload))
                        Dim sb As New System.Text.StringBuilder()
                        For Each b As Byte In hash
                            ' "x2" gives two lowercase hex digits per byte, so the 16-byte MD5
                            ' hash becomes a 32-character string.
                            sb.Append(b.ToString("x2"))
                        Next
                        postParams.Add("sig", sb.ToString(), False)
                    End Using
                    postParams.Add("app", app, False)
                End If
            Catch ex As Exception
            End Try
        End Sub

        ' ========== 以下为内部私有方法 ==========

        ''' <summary>
        ''' 构建完整的查询 URL（GET 请求用）
        ''' </summary>
        Private Function BuildFullUrl(ByVal apiFile As String, ByVal parameters As Object) As String
            ' Every pair is followed by "&", and the last "&" is trimmed afterwards.
            Dim strURL As New StringBuilder
            strURL.Append(_baseUrl).Append(apiFile).Append("?")
            If TypeOf parameters Is Global.VelreDex.DictionaryCOM.DictionaryCOM Then
                Dim dict = CType(parameters, Global.VelreDex.DictionaryCOM.DictionaryCOM)
                Dim keys = dict.Keys(False)
                For Each key As String In keys
                    Dim valObj As Object = Nothing
                    Dim valStr As String = ""
                    If dict.Exists(key) Then
                        valObj = dict(key)
                        If valObj IsNot Nothing Then valStr = valObj.ToString()
                    End If
                    ' EscapeDataString encodes both key and value, so "[" and "]" become %5B and
                    ' %5D, and a space becomes %20. A key that is missing or has a Nothing value
                    ' is sent as "key=".
                    strURL.Append(Uri.EscapeDataString(key)) _
                         .Append("=") _
                         .Append(Uri.EscapeDataString(valStr)) _
                         .Append("&")
                Next
            End If
            ' 移除末尾多余的 &
            If strURL.Length > 0 AndAlso strURL.Chars(strURL.Length - 1) = "&"c Then
                strURL.Length -= 1
            End If
            Return strURL.ToString()
        End Function

        ''' <summary>
        ''' 将源字典合并到目标字典，支持指定前缀（用于构造嵌套参数）
        ''' </summary>
        Private Sub MergeConditions(ByVal target As Global.VelreDex.DictionaryCOM.DictionaryCOM, ByVal source As Global.VelreDex.DictionaryCOM.DictionaryCOM, ByVal prefix As String)
            ' A Nothing source is a no-op. The values are copied as objects and stringified later
            ' by BuildPostData.
            If source Is Nothing Then Return
            Dim keys = source.Keys(False)
            For Each key As String In keys
                ' Builds bracketed keys; prefix "data" with key "name" gives "data[name]". The key
                ' is not escaped here, because BuildPostData escapes the whole key later.
                target.Add(prefix & "[" & key & "]", source(key), False)
            Next
        End Sub

        ''' <summary>
        ''' 底层发送HTTP GET请求，返回响应文本
        ''' </summary>
        Public Function HttpGet(ByVal url As String) As String
            ' Each call creates and disposes its own client, so headers never carry over between
            ' requests.
            Using wc As New TimeoutWebClient With {.Timeout = _timeout}
                wc.Encoding = Encoding.UTF8
                wc.Headers.Add("User-Agent", "VB.NET WebApiClient/1.0")
                ' ServicePointManager is process-wide, so this line forces TLS 1.2 for later
                ' connections in the whole process, not only for this client.
                ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
                ' The response is decoded as UTF-8. A WebException propagates to the caller, and
                ' GetJson catches it.
                Return wc.DownloadString(url)
            End Using
        End Function

        ''' <summary>
        ''' 底层发送HTTP POST请求（application/x-www-form-urlencoded），返回响应文本
        ''' </summary>
        Public Function HttpPost(ByVal url As String, ByVal postData As String) As String
            ' Sends a form-encoded body with no User-Agent header, unlike HttpGet.
            Using wc As New TimeoutWebClient With {.Timeout = _timeout}
                wc.Encoding = Encoding.UTF8
                wc.Headers.Add("Content-Type", "application/x-www-form-urlencoded")
                ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
                ' The body is already percent-encoded ASCII, so the UTF-8 encoding of the client
                ' does not alter it.
                Return wc.UploadString(url, "POST", postData)
            End Using
        End Function

        ''' <summary>WebClient whose requests time out after Timeout milliseconds (0 keeps the default)</summary>
        Friend Class TimeoutWebClient
            Inherits WebClient
            ''' <summary>
            ''' Milliseconds. Set once through the object initializer, before any request is
            ''' created.
            ''' </summary>
            Public Timeout As Integer
            Protected Overrides Function GetWebRequest(ByVal address As Uri) As WebRequest
                ' Overriding GetWebRequest lets the timeout apply to each request WebClient builds
                ' internally, since WebClient itself exposes no timeout setting.
                Dim req = MyBase.GetWebRequest(address)
                If req IsNot Nothing AndAlso Timeout > 0 Then req.Timeout = Timeout
                Return req
            End Function
        End Class

        ''' <summary>
        ''' 底层发送自定义请求头 POST JSON 请求，返回响应文本
        ''' </summary>
        ''' <param name="url">请求 URL</param>
        ''' <param name="jsonBody">JSON 请求体字符串</param>
        ''' <param name="headers">自定义请求头（可选，如 "Authorization" = "Bearer token"）</param>
        Public Function HttpPostJson(ByVal url As String, ByVal jsonBody As String, Optional ByVal headers As Global.VelreDex.DictionaryCOM.DictionaryCOM = Nothing) As String
            ' Returns the raw response text without parsing it. On failure it returns "" and sets
            ' LastError, so an empty string is ambiguous unless LastError is checked.
            Try
                Dim wc As New TimeoutWebClient With {.Timeout = _timeout}
                wc.Encoding = Encoding.UTF8
                wc.Headers.Add("Content-Type", "application/json")
                wc.Headers.Add("User-Agent", "VB.NET WebApiClient/1.0")
                ' Caller headers are added after the defaults. A Nothing header value is sent as
                ' an empty string.
                If headers IsNot Nothing Then
                    Dim keys = headers.Keys(False)
                    For Each key As String In keys
                        Dim valObj = headers(key)
                        Dim valStr As String = If(valObj Is Nothing, "", valObj.ToString())
                        wc.Headers.Add(key, valStr)
                    Next
                End If
                ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
                ' Both fields are set before sending, so the debug getters show this request even
                ' when it fails.
                _lastRequestUrl = url
                _lastPostData = jsonBody
                RaiseEvent RequestSent(url, "POST-JSON")

                ' The JSON body is sent as given, with no validation or re-serialization.
                Dim responseText = wc.UploadString(url, "POST", jsonBody)

                RaiseEvent ResponseReceived(responseText, 200)
                Return responseText

            Catch ex As WebException
                _lastError = "POST-JSON请求失败: " & ex.Message
                Return ""
            Catch ex As Exception
                _lastError = "POST-JSON异常: " & ex.Message
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' 底层发送自定义请求头的 GET 请求，返回响应文本
        ''' </summary>
        ''' <param name="url">请求 URL</param>
        ''' <param name="headers">自定义请求头（可选，如 "Authorization" = "Bearer token"）</param>
        Public Function HttpGetWithHeaders(ByVal url As String, Optional ByVal headers As Global.VelreDex.DictionaryCOM.DictionaryCOM = Nothing) As String
            ' Works the same way as HttpPostJson but for GET. It sets only _lastRequestUrl and
            ' leaves _lastPostData from an earlier POST in place.
            Try
                Dim wc As New TimeoutWebClient With {.Timeout = _timeout}
                wc.Encoding = Encoding.UTF8
                wc.Headers.Add("User-Agent", "VB.NET WebApiClient/1.0")
                If headers IsNot Nothing Then
                    Dim keys = headers.Keys(False)
                    For Each key As String In keys
                        Dim valObj = headers(key)
                        Dim valStr As String = If(valObj Is Nothing, "", valObj.ToString())
                        wc.Headers.Add(key, valStr)
                    Next
                End If
                ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
                _lastRequestUrl = url
                RaiseEvent RequestSent(url, "GET-Headers")

                ' On success the raw text is returned unparsed; on failure the catch blocks return
                ' "".
                Dim responseText = wc.DownloadString(url)

                RaiseEvent ResponseReceived(responseText, 200)
                Return responseText

            Catch ex As WebException
                _lastError = "GET-Headers请求失败: " & ex.Message
                Return ""
            Catch ex As Exception
                _lastError = "GET-Headers异常: " & ex.Message
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' 构建 POST 数据字符串（application/x-www-form-urlencoded）
        ''' </summary>
        Private Function BuildPostData(ByVal parameters As Object) As String
            ' "&" is written before every pair except the first. For example {mode="4",
            ' data[name]="a b"} gives "mode=4&data%5Bname%5D=a%20b". Any parameters object that is
            ' not a DictionaryCOM gives an empty body.
            Dim postData As New StringBuilder
            If TypeOf parameters Is Global.VelreDex.DictionaryCOM.DictionaryCOM Then
                Dim dict = CType(parameters, Global.VelreDex.DictionaryCOM.DictionaryCOM)
                Dim keys = dict.Keys(False)
                For Each key As String In keys
                    If postData.Length > 0 Then postData.Append("&")
                    Dim valObj As Object = Nothing
                    Dim valStr As String = ""
                    If dict.Exists(key) Then
                        valObj = dict(key)
                        If valObj IsNot Nothing Then valStr = valObj.ToString()
                    End If
                    postData.Append(Uri.EscapeDataString(key)) _
                            .Append("=") _
                            .Append(Uri.EscapeDataString(valStr))
                Next
            End If
            Return postData.ToString()
        End Function

        ''' <summary>
        ''' 解析 JSON 响应
        ''' </summary>
        Private Function ParseJsonResponse(ByVal jsonString As String) As Global.VelreDex.DictionaryCOM.DictionaryCOM
            ' Maps the response text to a DictionaryCOM in one of four shapes: a text result, a
            ' top-level array under "data", the properties of a JSON object, or a parse-error
            ' record.
            Dim result As New Global.VelreDex.DictionaryCOM.DictionaryCOM()
            Try
                ' 移除首尾空白字符
                jsonString = jsonString.Trim()

                ' 如果响应不是 JSON（即不以 "{" 或 "[" 开头），则作为文本处理
                If Not jsonString.StartsWith("{") AndAlso Not jsonString.StartsWith("[") Then
                    result.Add("raw_response", jsonString, False)
                    result.Add("_is_text", "true", False)
                    ' 尝试从文本中提取状态
                    If jsonString.Contains(" 正常") Then
                        result.Add("status", "ok", False)
                    ElseIf jsonString.Contains(" 异常") Then
                        result.Add("status", "error", False)
                    End If
                    Return result
                End If

                ' A top-level array is wrapped under "data", so ExtractListFromResult returns it
                ' directly.
                If jsonString.StartsWith("[") Then
                    result.Add("data", ConvertJArrayToList(JArray.Parse(jsonString)), False)
                    Return result
                End If

                ' Nested objects become DictionaryCOM, arrays become ListCOM, and scalars become
                ' their string form. A JSON string is stored without its quotes, and a number such
                ' as 12 is stored as "12".
                Dim jObj = JObject.Parse(jsonString)
                For Each prop In jObj.Properties()
                    If TypeOf prop.Value Is JObject Then
                        result.Add(prop.Name, ConvertJObjectToDict(CType(prop.Value, JObject)), False)
                    ElseIf TypeOf prop.Value Is JArray Then
                        result.Add(prop.Name, ConvertJArrayToList(CType(prop.Value, JArray)), False)
                    Else
                        result.Add(prop.Name, prop.Value.ToString(), False)
                    End If
                Next
                Return result
            Catch ex As Exception
                ' The parse-error record has no "status" key, so ExtractListFromResult turns it
                ' into a one-element list instead of an empty one.
                Dim err As New Global.VelreDex.DictionaryCOM.DictionaryCOM()
                err.Add("parse_error", "True", False)
                err.Add("error_msg", ex.Message, False)
                err.Add("raw_response", jsonString, False)
                Return err
            End Try
        End Function

        ''' <summary>
        ''' Applies the same mapping as the top level, recursing through nested objects to any
        ''' depth.
        ''' </summary>
        Private Function ConvertJObjectToDict(ByVal jobj As JObject) As Global.VelreDex.DictionaryCOM.DictionaryCOM
            Dim dict As New Global.VelreDex.DictionaryCOM.DictionaryCOM()
            For Each prop In jobj.Properties()
                If TypeOf prop.Value Is JObject Then
                    dict.Add(prop.Name, ConvertJObjectToDict(CType(prop.Value, JObject)), False)
                ElseIf TypeOf prop.Value Is JArray Then
                    dict.Add(prop.Name, ConvertJArrayToList(CType(prop.Value, JArray)), False)
                Else
                    dict.Add(prop.Name, prop.Value.ToString(), False)
                End If
            Next
            Return dict
        End Function

        ''' <summary>
        ''' Objects inside the array become dictionaries; everything else becomes a string. An inner
        ''' array therefore becomes its JSON text, not a nested ListCOM.
        ''' </summary>
        Private Function ConvertJArrayToList(ByVal jarr As JArray) As Global.VelreDex.ListCOM.ListCOM
            Dim list As New Global.VelreDex.ListCOM.ListCOM()
            For Each item In jarr
                If TypeOf item Is JObject Then
                    list.Add(ConvertJObjectToDict(CType(item, JObject)))
                Else
                    list.Add(item.ToString())
                End If
            Next
            Return list
        End Function

        ''' <summary>
        ''' 从响应字典中提取 data 字段并转换为 ListCOM
        ''' </summary>
        Private Function ExtractListFromResult(ByVal result As Global.VelreDex.DictionaryCOM.DictionaryCOM) As Global.VelreDex.ListCOM.ListCOM
            ' The "data" ListCOM is returned as the same instance held in the response dictionary,
            ' not as a copy.
            If result.Exists("data") Then
                Dim dataObj As Object = result("data")
                If TypeOf dataObj Is Global.VelreDex.ListCOM.ListCOM Then
                    Return CType(dataObj, Global.VelreDex.ListCOM.ListCOM)
                End If
            End If
            Dim empty As New Global.VelreDex.ListCOM.ListCOM()
            ' When there is no "data" list, a non-empty response without a status key counts as a
            ' single record. For example {id:"1", name:"x"} becomes a one-element list. Error
            ' dictionaries and text results with a detected status give an empty list.
            If result.Count > 0 AndAlso Not result.Exists("status") Then
                empty.Add(result)
            End If
            Return empty
        End Function

        ''' <summary>
        ''' 创建包含错误信息的字典
        ''' </summary>
        Private Function CreateErrorDict(ByVal msg As String) As Global.VelreDex.DictionaryCOM.DictionaryCOM
            ' This is the shape every request method returns on failure. It carries "status", so
            ' ExtractListFromResult maps it to an empty list.
            Dim dict As New Global.VelreDex.DictionaryCOM.DictionaryCOM()
            dict.Add("status", "error", False)
            dict.Add("msg", msg, False)
            return dict
        End Function

        ''' <summary>
        ''' 获取最后一次错误信息
        ''' </summary>
        Public ReadOnly Property LastError As String
            Get
                Return _lastError
            End Get
        End Property

        ''' <summary>
        ''' 获取基础 API 地址
        ''' </summary>
        Public ReadOnly Property BaseUrl As String
            Get
                ' Holds the normalized address, always ending in "/" after Init, and is empty
                ' before Init.
                Return _baseUrl
            End Get
        End Property

    End Class

End Namespace
