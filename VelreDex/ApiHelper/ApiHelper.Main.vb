Imports System.Text
Imports System.Security.Cryptography
Imports System.IO

Namespace ApiHelper

    ''' <summary>
    ''' 一个授权 key（网卡地址+程序）的校验上下文：校验结果、时间与授权后缓存的参数
    ''' </summary>
    Public Class ValidationContext
        ''' <summary>授权后缓存的参数（SwFields、baowei 敏感参数等）</summary>
        Public Params As New DictionaryCOM.DictionaryCOM()
        ''' <summary>
        ''' Set by StoreValidation from the is_valid entry of a result. Together with ValidatedAt it
        ''' decides how long CachedStatus may reuse Status: 3000 seconds when true, 30 seconds when
        ''' false.
        ''' </summary>
        Public IsValid As Boolean
        ''' <summary>
        ''' Code and Message copy the code and msg entries of the last stored result. They are empty
        ''' strings when that result lacked those keys.
        ''' </summary>
        Public Code As String = ""
        Public Message As String = ""
        ''' <summary>
        ''' Date.MinValue means the context has never been validated. Any age computed from it is
        ''' far beyond both cache windows, so it counts as expired.
        ''' </summary>
        Public ValidatedAt As Date = Date.MinValue
        ''' <summary>最近一次 CheckLicenseStatus 的结果（未强制刷新时复用）</summary>
        Public Status As DictionaryCOM.DictionaryCOM
    End Class

    ''' <summary>
    ''' VelreDex.xml 中一个方法/属性的注释
    ''' </summary>
    Friend Class XmlMemberInfo
        ''' <summary>
        ''' MemberName, Summary, Returns, Remarks and Example start as empty strings rather than
        ''' Nothing, so they can be concatenated before anything is filled in.
        ''' </summary>
        Public MemberName As String = ""
        Public Summary As String = ""
        ''' <summary>
        ''' Holds one pair of strings per parameter, kept in the order they are added.
        ''' </summary>
        Public Params As New List(Of Tuple(Of String, String))
        Public Returns As String = ""
        Public Remarks As String = ""
        Public Example As String = ""
    End Class

    ''' <summary>
    ''' ApiHelper 主体：构造、Init、授权校验（logic.php）、SwFields、敏感参数、校验缓存
    ''' </summary>
    Partial Public Class ApiHelper
        Implements IApiHelper

        ''' <summary>最近一次授权校验是否通过（DictionaryCOM.AddCX / ListCOM.AddRangeCX 读取）</summary>
        Friend Shared _isValid As Boolean = False

        ''' <summary>内嵌浏览器提取的单一窗口登录帐号（注入授权链）</summary>
        Private Shared _embedSwUser As String = ""

        ''' <summary>浏览器控制状态缓存（EnvCheck 用）</summary>
        Private Shared _browserAvailable As Boolean
        ''' <summary>
        ''' Because this starts at Date.MinValue, the first IsBrowserAvailableCached call always
        ''' probes, since its age is far above 10 seconds.
        ''' </summary>
        Private Shared _browserCheckTime As Date = Date.MinValue

        ''' <summary>授权通过时缓存有效秒数；未通过时缓存秒数（避免服务器不可达时每次调用都等待）</summary>
        Private Const LICENSE_OK_SECONDS As Integer = 3000
        ''' <summary>
        ''' Example: a passing result cached at 10:00:00 is reused until 10:50:00 (3000 s). A
        ''' failing one is reused only until 10:00:30, so a server that comes back is asked again
        ''' soon.
        ''' </summary>
        Private Const LICENSE_FAIL_SECONDS As Integer = 30

        ''' <summary>表别名（中文/别名 → 表名）</summary>
        Private _tableAlias As Dictionary(Of String, String)

        ''' <summary>
        ''' The shared caches and lock objects are created once per process. Every ApiHelper
        ''' instance therefore reads and writes the same validation and license dictionaries under
        ''' the same _cacheLock.
        ''' </summary>
        Shared Sub New()
            _validationCache = New Dictionary(Of String, ValidationContext)
            _cacheLock = New Object()
            _licenseCache = New Dictionary(Of String, Tuple(Of Boolean, String, Date))
            _xmlCacheLock = New Object()
        End Sub

        ''' <summary>
        ''' Each instance starts with blank app, user, error, SQL and cache-key state. It reads the
        ''' adapter address once, and that address becomes the first part of every validation cache
        ''' key built by this instance.
        ''' </summary>
        Public Sub New()
            _app = ""
            _user = ""
            _lastErrorMsg = ""
            _lastSql = ""
            _currentCacheKey = ""
            _mac = GetMacAddress()
        End Sub

        ''' <summary>
        ''' CDPWebSocket.AutoSyncTo 注册后由浏览器实例回填，用于判断浏览器控制状态
        ''' </summary>
        Public Property SharedCDPClient As CDPWebSocket.CDPWebSocket

        ''' <summary>内嵌浏览器注入单一窗口登录帐号，之后的授权校验以此为使用帐户</summary>
        Public Shared Sub SetEmbedSwUser(user As String)
            ' Nothing becomes an empty string and surrounding spaces are removed. An empty or
            ' blank value therefore makes ResolveUser fall through to _user.
            _embedSwUser = If(user, "").Trim()
        End Sub

        Public Shared Function GetEmbedSwUser() As String
            Return _embedSwUser
        End Function

        Friend Sub DebugLog(msg As String)
            Debug.WriteLine("[ApiHelper] " & msg)
        End Sub

        ' ========== 初始化 ==========

        Public Function Init(Optional apiBaseUrl As String = "https://api.example/lw/", Optional appName As String = "", Optional 初始化API客户端连接参数 As String = "") As IApiHelper Implements IApiHelper.Init
            ' Every call replaces the client with a fresh one. The license and preview methods in
            ' this class call Init only while _client is still Nothing, so an explicit Init
            ' decides which base URL later calls use.
            _client = New Global.VelreDex.WebApiClient(apiBaseUrl, 30000)
            If Not String.IsNullOrEmpty(appName) Then _app = appName
            ' The key is recomputed so that later lookups through _currentCacheKey use the new app
            ' name, or the old one when appName is empty.
            _currentCacheKey = BuildValidationKey(_app)
            Return Me
        End Function

        Public Function PreviewValidateUrl() As String Implements IApiHelper.PreviewValidateUrl
            ' Builds the same logic.php parameter set a real check would send, with the user
            ' resolved as if sw were on and today's date as yyyyMMdd. It returns the URL instead
            ' of sending the request.
            If _client Is Nothing Then Init("https://service.example/lw/", _app, "")
            Return _client.BuildDebugUrl("logic.php", _client.ValidateLicenseParams(_mac, _app, ResolveUser(True), Environment.MachineName, Environment.UserName, 0, Date.Now.ToString("yyyyMMdd"), 1, True))
        End Function

        Public Function PreviewQueryUrl(table As String, conditions As DictionaryCOM.DictionaryCOM, Optional fields As String = "*", Optional mode2 As Integer = 1) As String Implements IApiHelper.PreviewQueryUrl
            If _client Is Nothing Then Init("https://service.example/lw/", _app, "")
            Dim params As New DictionaryCOM.DictionaryCOM()
            ' The fixed fields go first. Then each condition is added as conditions[key]; for
            ' example, a condition id=5 becomes the field conditions[id] with value 5. A Nothing
            ' conditions object simply adds no condition fields.
            params.Add("mode", "2", False)
            params.Add("table", table, False)
            params.Add("fields", fields, False)
            params.Add("mode2", mode2.ToString(), False)
            If conditions IsNot Nothing Then
                For Each key As String In conditions.Keys(False)
                    params.Add("conditions[" & key & "]", conditions(key), False)
                Next
            End If
            Return _client.BuildDebugUrl("CRUD.php", params)
        End Function

        ' ========== 授权校验 ==========

        Private Function BuildValidationKey(appName As String) As String
            ' Example: adapter address M and app X give "M|X", and a Nothing app gives "M|". This
            ' string indexes _validationCache and is stored in _currentCacheKey.
            Return _mac & "|" & If(appName, "")
        End Function

        Private Function BuildFastCacheKey(appName As String, wbType As String, Optional listMode As Integer = 0, Optional ieFlag As Integer = 0) As String
            ' Extends the validation key with the sw mode, list mode and flag, so "M|X|SW|0|0" and
            ' "M|X|NonSW|0|0" are cached separately in _licenseCache.
            Return BuildValidationKey(appName) & "|" & wbType & "|" & listMode & "|" & ieFlag
        End Function

        ''' <summary>使用帐户：sw 开启时取内嵌注入的登录帐号，取不到按忽略使用帐户处理</summary>
        Private Function ResolveUser(sw As Boolean) As String
            ' Order matters: an injected embedded-browser account overrides the instance _user.
            ' When neither exists, the fixed placeholder text is sent, and RecordAccessCore later
            ' treats that placeholder as no account.
            If Not sw Then Return ""
            If Not String.IsNullOrEmpty(_embedSwUser) Then Return _embedSwUser
            If Not String.IsNullOrEmpty(_user) Then Return _user
            Return "忽略使用帐户提取"
        End Function

        ''' <summary>
        ''' 向 logic.php 请求一次校验，返回 code/status/msg/is_valid/raw_response(/detail)。
        ''' 网络失败或返回无法识别时 is_valid=False（授权验证未通过）。
        ''' </summary>
        Private Function RequestValidation(appName As String, sw As Boolean, includeDetail As Boolean, listMode As Integer, ieFlag As Integer) As DictionaryCOM.DictionaryCOM
            ' With sw off the request carries an empty user and _user is cleared. With sw on,
            ' _user takes the resolved value, which may be the placeholder.
            Dim user As String = ResolveUser(sw)
            _user = If(sw, user, "")
            Dim resp As DictionaryCOM.DictionaryCOM = _client.ValidateLicense(_mac, appName, user, Environment.MachineName, Environment.UserName,
                                                                             0, Date.Now.ToString("yyyyMMdd"), 1, sw, listMode, ieFlag)
            Dim raw As String = ""
            ' Only a text reply, flagged by _is_text and carrying raw_response, is parsed. A
            ' structured or missing reply falls through to the refusal below.
            If resp IsNot Nothing AndAlso resp.Exists("raw_response") AndAlso resp.Exists("_is_text") Then raw = CStr(resp("raw_response"))
            ' ParseLogicResponse splits the reply into code and message and decides is_valid. The
            ' fast path passes includeDetail False, so no detail lookups are made for it.
            If raw <> "" Then Return ParseLogicResponse(raw, includeDetail)

            Dim why As String = ""
            If resp IsNot Nothing AndAlso resp.Exists("msg") Then why = CStr(resp("msg"))
            ' The server's msg is preferred, then the client's last error. The refusal text
            ' becomes the fixed prefix plus "：" plus that reason, or just the prefix when there is
            ' no reason at all.
            If why = "" Then why = _client.LastError
            Dim result = RefusedStatus("授权验证未通过" & If(why <> "", "：" & why, ""))
            ' raw_response is always present in the returned dictionary. It is empty when the
            ' reply had none.
            result.Add("raw_response", If(resp IsNot Nothing AndAlso resp.Exists("raw_response"), CStr(resp("raw_response")), ""), False)
            Return result
        End Function

        ''' <summary>未通过的校验结果：code 0、status error、is_valid False</summary>
        Private Shared Function RefusedStatus(msg As String) As DictionaryCOM.DictionaryCOM
            Dim result As New DictionaryCOM.DictionaryCOM()
            result.Add("code", "0", False)
            result.Add("status", "error", False)
            result.Add("msg", msg, False)
            result.Add("is_valid", False, False)
            Return result
        End Function

        Private Sub StoreValidation(appName As String, status As DictionaryCOM.DictionaryCOM)
            ' A missing status or a missing is_valid entry counts as failure.
            Dim ok As Boolean = status IsNot Nothing AndAlso status.Exists("is_valid") AndAlso CBool(status("is_valid"))
            ' Updating _currentCacheKey here ties later GetCriticalParam and DecryptAndCache
            ' lookups to the app that was just validated.
            _currentCacheKey = BuildValidationKey(appName)
            SyncLock _cacheLock
                ' The context is created on first use and then changed in place, so its Params
                ' survive a revalidation. Status is not touched here; CheckLicenseStatus sets it
                ' afterwards.
                If Not _validationCache.ContainsKey(_currentCacheKey) Then _validationCache(_currentCacheKey) = New ValidationContext()
                Dim ctx = _validationCache(_currentCacheKey)
                ctx.IsValid = ok
                ctx.Code = If(status IsNot Nothing AndAlso status.Exists("code"), CStr(status("code")), "")
                ctx.Message = If(status IsNot Nothing AndAlso status.Exists("msg"), CStr(status("msg")), "")
                ctx.ValidatedAt = Date.Now
            End SyncLock
            ' The instance-level license flag and time are set alongside the shared context, so
            ' both views agree after every stored check.
            _licenseValidated = ok
            _licenseCacheTime = Date.Now
            _isValid = ok
            ' Only a failure overwrites _lastErrorMsg. A success leaves whatever message was there
            ' before.
            If Not ok Then _lastErrorMsg = RefusalText(If(status IsNot Nothing AndAlso status.Exists("msg"), CStr(status("msg")), ""))
        End Sub

        Private Shared Function RefusalText(msg As String) As String
            ' Avoids a doubled prefix. A msg that already starts with the prefix is kept as it is,
            ' an empty msg becomes the bare prefix, and anything else gets the prefix plus "：".
            If msg.StartsWith("授权验证未通过") Then Return msg
            Return "授权验证未通过" & If(msg <> "", "：" & msg, "")
        End Function

        Public Function CheckLicenseFast(Optional appName As String = "", Optional listMode As Integer = 0, Optional ieFlag As Integer = 0, Optional forceRefresh As Boolean = False, Optional sw As Boolean = True) As Boolean Implements IApiHelper.CheckLicenseFast
            Try
                ' A non-empty appName replaces _app for this call and for all later calls on the
                ' instance.
                If Not String.IsNullOrEmpty(appName) Then _app = appName
                Dim appClean As String = If(String.IsNullOrEmpty(_app), "", _app)
                If _client Is Nothing Then Init("https://service.example/lw/", appClean, "")
                Dim cacheKey As String = BuildFastCacheKey(appClean, If(sw, "SW", "NonSW"), listMode, ieFlag)
                If Not forceRefresh Then
                    SyncLock _cacheLock
                        If _licenseCache.ContainsKey(cacheKey) Then
                            Dim cached = _licenseCache(cacheKey)
                            Dim age = (DateTime.Now - cached.Item3).TotalSeconds
                            ' On a cache hit the tuple holds (result, message, time). Example: a
                            ' failure cached 20 s ago is returned; once 30 s have passed it
                            ' expires and the server is asked again.
                            If age < If(cached.Item1, LICENSE_OK_SECONDS, LICENSE_FAIL_SECONDS) Then
                                ' A hit still restores the shared _isValid and, on failure, the
                                ' error text, so callers see the same state they would after a
                                ' live check.
                                _isValid = cached.Item1
                                If Not cached.Item1 Then _lastErrorMsg = RefusalText(cached.Item2)
                                Return cached.Item1
                            End If
                        End If
                    End SyncLock
                End If

                ' The lock is released before the network call, so other threads are not held up
                ' while this one waits on the server.
                Dim status = RequestValidation(appClean, sw, False, listMode, ieFlag)
                StoreValidation(appClean, status)
                ' Both RequestValidation paths, ParseLogicResponse and RefusedStatus, add is_valid
                ' and msg, so these reads find their keys.
                Dim ok As Boolean = CBool(status("is_valid"))
                SyncLock _cacheLock
                    _licenseCache(cacheKey) = Tuple.Create(ok, CStr(status("msg")), Date.Now)
                End SyncLock
                Return ok
            Catch ex As Exception
                _isValid = False
                _lastErrorMsg = "授权验证未通过：" & ex.Message
                DebugLog("[CheckLicenseFast] " & ex.Message)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' The last parameter works as a flag by presence. When it is empty, a detail dictionary is
        ''' returned as JSON text; any value keeps it as a dictionary.
        ''' </summary>
        Public Function CheckLicenseStatus(Optional appName As String = "", Optional sw As Boolean = True, Optional includeDetail As Boolean = True, Optional forceRefresh As Boolean = False, Optional Detail键的值是字典对象 As String = "") As DictionaryCOM.DictionaryCOM Implements IApiHelper.CheckLicenseStatus
            Dim status As DictionaryCOM.DictionaryCOM
            Try
                If Not String.IsNullOrEmpty(appName) Then _app = appName
                Dim appClean As String = If(String.IsNullOrEmpty(_app), "", _app)
                If _client Is Nothing Then Init("https://service.example/lw/", appClean, "")
                status = Nothing
                ' Reuses a dictionary stored by an earlier call within its window. Results from
                ' CheckLicenseFast set no Status, so they are never reused here.
                If Not forceRefresh Then status = CachedStatus(appClean)
                If status Is Nothing Then
                    ' List mode and flag are fixed at 0. The result is therefore also written to
                    ' the fast cache under the key CheckLicenseFast builds for listMode 0 and
                    ' ieFlag 0.
                    status = RequestValidation(appClean, sw, includeDetail, 0, 0)
                    StoreValidation(appClean, status)
                    SyncLock _cacheLock
                        ' StoreValidation has just set _currentCacheKey and created its context,
                        ' so this entry exists.
                        _validationCache(_currentCacheKey).Status = status
                        _licenseCache(BuildFastCacheKey(appClean, If(sw, "SW", "NonSW"))) = Tuple.Create(CBool(status("is_valid")), CStr(status("msg")), Date.Now)
                    End SyncLock
                End If
            Catch ex As Exception
                _isValid = False
                _lastErrorMsg = "授权验证未通过：" & ex.Message
                ' On an exception status becomes a refusal, so the detail step below never sees
                ' Nothing.
                status = RefusedStatus(_lastErrorMsg)
            End Try
            ' detail 默认以 JSON 文本返回；传入 Detail键的值是字典对象 时保留字典对象
            If String.IsNullOrEmpty(Detail键的值是字典对象) AndAlso status.Exists("detail") AndAlso TypeOf status("detail") Is DictionaryCOM.DictionaryCOM Then
                ' A copy is built instead of changing status, because status may be the very
                ' object held in the validation cache. Converting it in place would change what
                ' later cache hits return.
                Dim copy As New DictionaryCOM.DictionaryCOM()
                For Each k As String In status.Keys(False)
                    copy.Add(k, If(k = "detail", DirectCast(status(k), DictionaryCOM.DictionaryCOM).ToJson(), status(k)), False)
                Next
                Return copy
            End If
            Return status
        End Function

        ''' <summary>未过期的上次校验结果（通过 3000 秒内，未通过 30 秒内），否则 Nothing</summary>
        Private Function CachedStatus(appName As String) As DictionaryCOM.DictionaryCOM
            SyncLock _cacheLock
                Dim key As String = BuildValidationKey(appName)
                If Not _validationCache.ContainsKey(key) Then Return Nothing
                Dim ctx = _validationCache(key)
                If ctx.Status Is Nothing Then Return Nothing
                ' Uses the same two windows as CheckLicenseFast, measured from ValidatedAt.
                ' Example: a failing check stored 31 s ago returns Nothing, which forces a new
                ' request.
                If (Date.Now - ctx.ValidatedAt).TotalSeconds >= If(ctx.IsValid, LICENSE_OK_SECONDS, LICENSE_FAIL_SECONDS) Then Return Nothing
                ' A hit restores the shared _isValid from the stored context.
                _isValid = ctx.IsValid
                Return ctx.Status
            End SyncLock
        End Function

        Public Function CheckLicenseStatusJson(Optional appName As String = "", Optional sw As Boolean = True, Optional includeDetail As Boolean = True, Optional forceRefresh As Boolean = False, Optional Detail键的值是字典对象 As String = "") As String Implements IApiHelper.CheckLicenseStatusJson
            ' Passes "1" when the caller gave nothing, so detail stays a dictionary and goes
            ' through the outer ToJson with the rest, instead of arriving as an already-serialised
            ' string.
            Return CheckLicenseStatus(appName, sw, includeDetail, forceRefresh, If(String.IsNullOrEmpty(Detail键的值是字典对象), "1", Detail键的值是字典对象)).ToJson()
        End Function

        Public Function EnsureValidated(Optional appName As String = "") As Boolean Implements IApiHelper.EnsureValidated
            ' An empty appName falls back to the current _app.
            Return EnsureLicenseValid(True, If(String.IsNullOrEmpty(appName), _app, appName))
        End Function

        Public Sub ClearValidationCache() Implements IApiHelper.ClearValidationCache
            SyncLock _cacheLock
                ' Both caches are shared, so clearing them drops every key for every instance.
                _validationCache.Clear()
                _licenseCache.Clear()
            End SyncLock
            _isValid = False
            InvalidateLicenseCache()
        End Sub

        Public Function GetValidationStatus(Optional appName As String = "") As DictionaryCOM.DictionaryCOM Implements IApiHelper.GetValidationStatus
            Dim result As New DictionaryCOM.DictionaryCOM()
            ' Reads only the stored context and never contacts the server. With no entry, the
            ' result has is_valid False and no code or msg.
            Dim key As String = BuildValidationKey(If(String.IsNullOrEmpty(appName), _app, appName))
            result.Add("cache_key", key, False)
            result.Add("is_valid", False, False)
            SyncLock _cacheLock
                If _validationCache.ContainsKey(key) Then
                    Dim ctx = _validationCache(key)
                    result("is_valid") = ctx.IsValid
                    result.Add("code", ctx.Code, False)
                    result.Add("msg", ctx.Message, False)
                    result.Add("validated_at", ctx.ValidatedAt.ToString("yyyy-MM-dd HH:mm:ss"), False)
                    result.Add("params_count", ctx.Params.Count, False)
                End If
            End SyncLock
            result.Add("mac", _mac, False)
            result.Add("app", If(String.IsNullOrEmpty(appName), _app, appName), False)
            Return result
        End Function

        ' ========== 授权后的字段与敏感参数 ==========

        Public Function GetSwFields(listMode As Integer, Optional importExport As Integer = 1, Optional forceRefresh As Boolean = False, Optional appName As String = "") As DictionaryCOM.DictionaryCOM Implements IApiHelper.GetSwFields
            Dim result As New DictionaryCOM.DictionaryCOM()
            Try
                ' A refused license yields code "-1", which keeps it apart from the "0" used below
                ' for other failures.
                If Not EnsureValidated(appName) Then
                    result.Add("code", "-1", False)
                    result.Add("message", "授权验证未通过", False)
                    Return result
                End If
                If Not forceRefresh Then
                    ' Fields are cached per pair of listMode and importExport.
                    Dim cached = GetCachedFields(listMode, importExport)
                    If cached IsNot Nothing Then Return cached
                End If
                ' importExport travels in the position RequestValidation uses for ieFlag. The full
                ' reply is cached and returned as it is only when it contains a fields entry.
                Dim resp = _client.ValidateLicense(_mac, _app, ResolveUser(True), Environment.MachineName, Environment.UserName,
                                                   0, Date.Now.ToString("yyyyMMdd"), 1, True, listMode, importExport)
                If resp IsNot Nothing AndAlso resp.Exists("fields") Then
                    CacheFields(listMode, importExport, resp)
                    Return resp
                End If
                result.Add("code", If(resp IsNot Nothing AndAlso resp.Exists("code"), CStr(resp("code")), "0"), False)
                result.Add("message", If(resp IsNot Nothing AndAlso resp.Exists("msg"), CStr(resp("msg")), _client.LastError), False)
            Catch ex As Exception
                ' Assignment by key is used because result may already hold code and message when
                ' the exception occurs.
                result("code") = "0"
                result("message") = ex.Message
            End Try
            Return result
        End Function

        Public Function GetCriticalParam(paramName As String) As String Implements IApiHelper.GetCriticalParam
            Try
                If String.IsNullOrEmpty(paramName) Then Return ""
                ' The license must pass before either the cache or the server is consulted.
                If Not EnsureValidated(_app) Then Return ""
                SyncLock _cacheLock
                    ' Decrypted values are read from the context of the key last validated, so
                    ' repeated requests for the same name avoid the server.
                    If _validationCache.ContainsKey(_currentCacheKey) AndAlso _validationCache(_currentCacheKey).Params.Exists(paramName) Then
                        Return CStr(_validationCache(_currentCacheKey).Params(paramName))
                    End If
                End SyncLock
                Dim cond As New DictionaryCOM.DictionaryCOM()
                ' Asks the baowei table for one row whose name column equals the trimmed name,
                ' requesting only the value column.
                cond.Add("参数名称", paramName.Trim(), False)
                Dim resp = _client.GetRecord("baowei", cond, "参数值", 1)
                If resp IsNot Nothing AndAlso resp.Exists("参数值") Then
                    Return DecryptAndCache(CStr(resp("参数值")), paramName)
                End If
                ' Reached when the row or its value column is missing; the method then falls
                ' through and returns "".
                _lastErrorMsg = $"未找到参数 '{paramName}'"
            Catch ex As Exception
                _lastErrorMsg = "读取敏感参数失败: " & ex.Message
            End Try
            Return ""
        End Function

        Public Function GetAllCriticalParams() As DictionaryCOM.DictionaryCOM Implements IApiHelper.GetAllCriticalParams
            Dim result As New DictionaryCOM.DictionaryCOM()
            Try
                If Not EnsureValidated(_app) Then Return result
                ' An empty condition fetches every row of baowei, selecting only the name and
                ' value columns.
                Dim rows = _client.GetRecords("baowei", New DictionaryCOM.DictionaryCOM(), "参数名称,参数值", "", 0, 0, 1)
                For i As Integer = 0 To rows.Count - 1
                    Dim row = TryCast(rows(i), DictionaryCOM.DictionaryCOM)
                    ' Rows that are not dictionaries or have no name are skipped. A missing value
                    ' is decrypted from "".
                    If row Is Nothing OrElse Not row.Exists("参数名称") Then Continue For
                    Dim name As String = CStr(row("参数名称"))
                    ' Each value is decrypted, stored in the current context's Params and also
                    ' returned in the result under its name.
                    result.Add(name, DecryptAndCache(If(row.Exists("参数值"), CStr(row("参数值")), ""), name), False)
                Next
            Catch ex As Exception
                _lastErrorMsg = "读取敏感参数失败: " & ex.Message
            End Try
            Return result
        End Function

        ' ========== 解密（PHP 端 openssl AES-256-CBC：IV(16字节)+密文，Base64；旧版为按字节 XOR） ==========

        Private Function TryDecryptAes(encryptedBase64 As String, key As String) As String
            Try
                ' The layout is a 16-byte IV followed by ciphertext. Example: 48 bytes give a
                ' 16-byte IV and two 16-byte blocks; 40 bytes fail the multiple-of-16 test and 16
                ' bytes or fewer fail the length test, and both return "".
                Dim data As Byte() = Convert.FromBase64String(encryptedBase64)
                If data.Length <= 16 OrElse (data.Length - 16) Mod 16 <> 0 Then Return ""
                Using sha As SHA256 = SHA256.Create(), aes As Aes = Aes.Create()
                    ' The 256-bit key is the SHA-256 hash of the UTF-8 key text, so it is always
                    ' 32 bytes whatever the text's length.
                    aes.Key = sha.ComputeHash(Encoding.UTF8.GetBytes(If(key, "")))
                    aes.IV = data.Take(16).ToArray()
                    aes.Mode = CipherMode.CBC
                    aes.Padding = PaddingMode.PKCS7
                    Using dec = aes.CreateDecryptor()
                        ' Decryption starts at offset 16. A wrong key or bad padding throws, and
                        ' the throw becomes "", which lets DecryptFromPhp try the XOR scheme.
                        Dim plain As Byte() = dec.TransformFinalBlock(data, 16, data.Length - 16)
                        Return Encoding.UTF8.GetString(plain)
                    End Using
                End Using
            Catch
                Return ""
            End Try
        End Function

        Private Function DecryptLegacyXor(encryptedBase64 As String, key As String) As String
            Try
                Dim data As Byte() = Convert.FromBase64String(encryptedBase64)
                Dim k As Byte() = Encoding.UTF8.GetBytes(If(key, ""))
                ' An empty key returns "" rather than dividing by a zero length below.
                If k.Length = 0 Then Return ""
                For i As Integer = 0 To data.Length - 1
                    ' Each byte is XORed with the key byte at i Mod key length. Example: a 3-byte
                    ' key is applied as key bytes 0,1,2,0,1,2 and so on across the data.
                    data(i) = data(i) Xor k(i Mod k.Length)
                Next
                Return Encoding.UTF8.GetString(data)
            Catch
                Return ""
            End Try
        End Function

        ' ========== 表名/字段别名（tableAliasInfo） ==========

        ''' <summary>
        ''' 建立别名缓存；授权通过后从服务器 tableAliasInfo 表（表名、别名、字段名）读取一次：
        ''' 字段名为空的行是表别名，否则是该表字段的中文别名
        ''' </summary>
        Private Sub EnsureAliasTables()
            ' Runs once per instance. After the first call the dictionaries exist even if loading
            ' failed, so the server is not asked again on this instance.
            If _fieldAlias IsNot Nothing Then Return
            ' All three lookups ignore case, using ordinal comparison.
            _fieldAlias = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            _tableAlias = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            _schemaCache = New Dictionary(Of String, ListCOM.ListCOM)(StringComparer.OrdinalIgnoreCase)
            Try
                ' Without a client or a passing license the tables stay empty, and every name
                ' resolves to itself.
                If _client Is Nothing OrElse Not _isValid Then Return
                Dim rows = _client.GetRecords("tableAliasInfo", New DictionaryCOM.DictionaryCOM(), "表名,别名,字段名", "", 0, 0, 1)
                For i As Integer = 0 To rows.Count - 1
                    Dim row = TryCast(rows(i), DictionaryCOM.DictionaryCOM)
                    If row Is Nothing OrElse Not row.Exists("表名") OrElse Not row.Exists("别名") Then Continue For
                    Dim t As String = CStr(row("表名")), a As String = CStr(row("别名"))
                    Dim f As String = If(row.Exists("字段名"), CStr(row("字段名")), "")
                    ' An empty field name means the row maps a table alias to a table. Otherwise
                    ' two entries point to the field: table T, alias A and field F give T.A → F
                    ' and T.F → F.
                    If f = "" Then
                        _tableAlias(a) = t
                    Else
                        _fieldAlias(t & "." & a) = f
                        _fieldAlias(t & "." & f) = f
                    End If
                Next
            Catch ex As Exception
                DebugLog("[EnsureAliasTables] " & ex.Message)
            End Try
        End Sub

        Private Function ResolveTableName(table As String) As String
            Dim t As String = If(table, "").Trim()
            EnsureAliasTables()
            ' Unknown names pass through, trimmed.
            If _tableAlias.ContainsKey(t) Then Return _tableAlias(t)
            Return t
        End Function

        Private Function ResolveFieldName(table As String, field As String) As String
            Dim f As String = If(field, "").Trim()
            EnsureAliasTables()
            ' The table part of the key is used exactly as passed, not trimmed or resolved, so it
            ' must match the table name stored in tableAliasInfo.
            Dim key As String = table & "." & f
            If _fieldAlias.ContainsKey(key) Then Return _fieldAlias(key)
            Return f
        End Function

        ' ========== EnvCheck 辅助 ==========

        ''' <summary>浏览器控制状态：共享 CDP 实例已连接，或本机 9222 调试端口可连（结果缓存 10 秒）</summary>
        Private Function IsBrowserAvailableCached(Optional forceRefresh As Boolean = False) As Boolean
            ' Returns the stored answer if the last probe was under 10 seconds ago, unless
            ' forceRefresh is set.
            If Not forceRefresh AndAlso (Date.Now - _browserCheckTime).TotalSeconds < 10 Then Return _browserAvailable
            Dim ok As Boolean = False
            Try
                ' Any exception from the shared client is treated as not connected.
                If SharedCDPClient IsNot Nothing Then ok = SharedCDPClient.IsConnected("")
            Catch
            End Try
            If Not ok Then
                Try
                    Using tcp As New System.Net.Sockets.TcpClient()
                        ' Falls back to a TCP connection attempt on local port 9222, waiting at
                        ' most 1000 ms. It succeeds only if the wait finishes and the socket
                        ' reports itself connected.
                        Dim ar = tcp.BeginConnect("127.0.0.1", 9222, Nothing, Nothing)
                        ok = ar.AsyncWaitHandle.WaitOne(1000) AndAlso tcp.Connected
                    End Using
                Catch
                    ok = False
                End Try
            End If
            _browserAvailable = ok
            _browserCheckTime = Date.Now
            Return ok
        End Function

        Private Sub EnvOfficeInfo(app As Object, ByRef hostAppName As String, ByRef hostAppVersion As String)
            hostAppName = ""
            hostAppVersion = ""
            Try
                ' The host name is one of two values, chosen from EnvIsWpsHost's check of the
                ' install path.
                hostAppName = If(EnvIsWpsHost(app), "WPS", "Excel")
                Dim ver As String = CStr(app.Version)
                Dim build As String = ""
                Try
                    ' Build is read separately and ignored on failure, so a host without that
                    ' member still reports its version.
                    build = CStr(app.Build)
                Catch
                End Try
                ' The build is appended only if the version text does not already contain it.
                ' Example: version "11.1" with build "123" gives "11.1.123", while version
                ' "11.1.123" stays as it is.
                hostAppVersion = If(build <> "" AndAlso Not ver.Contains(build), ver & "." & build, ver)
            Catch ex As Exception
                DebugLog("[EnvOfficeInfo] " & ex.Message)
            End Try
        End Sub

        Private Function EnvIsWpsHost(app As Object) As Boolean
            Try
                ' Late-bound access means a Nothing app or a missing Path member lands in the
                ' catch and returns False.
                Dim p As String = CStr(app.Path).ToLowerInvariant()
                Return p.Contains("kingsoft") OrElse p.Contains("wps")
            Catch
                Return False
            End Try
        End Function

        ''' <summary>WPS 宏插件状态：1 已安装（VBA 运行库存在），2 未安装</summary>
        Private Function EnvDetectWpsVbaState() As Integer
            Dim roots As New List(Of String)
            ' Both common program-file folders and the 64-bit one are checked; unset variables are
            ' skipped.
            For Each v In {"CommonProgramFiles", "CommonProgramFiles(x86)", "CommonProgramW6432"}
                Dim r As String = Environment.GetEnvironmentVariable(v)
                If Not String.IsNullOrEmpty(r) Then roots.Add(r)
            Next
            For Each r In roots
                ' Any of the three VBA runtime DLL paths under any root counts as installed, and
                ' the first hit returns at once.
                If File.Exists(Path.Combine(r, "Microsoft Shared\VBA\VBA6\VBE6.DLL")) OrElse File.Exists(Path.Combine(r, "Microsoft Shared\VBA\VBA7\VBE7.DLL")) OrElse File.Exists(Path.Combine(r, "Microsoft Shared\VBA\VBA7.1\VBE7.DLL")) Then Return 1
            Next
            Return 2
        End Function

        ''' <summary>关闭由模板新建、尚未保存的工作簿副本（名称含"模板"且无路径），不保存</summary>
        Private Sub EnvCloseTemplateWorkbooks(app As Object)
            Try
                Dim n As Integer = CInt(app.Workbooks.Count)
                ' Walks backwards so that closing a workbook does not shift the indexes still to
                ' be visited.
                For i As Integer = n To 1 Step -1
                    Try
                        Dim wb As Object = app.Workbooks(i)
                        ' Only unsaved copies, with an empty path, whose names contain the marker
                        ' are closed, with False so nothing is saved. A workbook that throws is
                        ' skipped and the loop goes on.
                        If CStr(wb.Name).Contains("模板") AndAlso CStr(wb.Path) = "" Then wb.Close(False)
                    Catch
                    End Try
                Next
            Catch ex As Exception
                DebugLog("[EnvCloseTemplateWorkbooks] " & ex.Message)
            End Try
        End Sub

        ''' <summary>C:\.torvevel\ 下文件名含"基础数据表"的最新工作簿名称</summary>
        Private Function EnvLatestBaseDataSheet() As String
            Try
                Dim dir As String = "C:\.torvevel\"
                If Not Directory.Exists(dir) Then Return ""
                ' The "*.xls*" pattern covers every xls-prefixed extension. Names must contain the
                ' marker, and the file with the latest write time is returned by name only.
                Dim latest = New DirectoryInfo(dir).GetFiles("*.xls*").Where(Function(f) f.Name.Contains("基础数据表")).OrderByDescending(Function(f) f.LastWriteTime).FirstOrDefault()
                Return If(latest Is Nothing, "", latest.Name)
            Catch
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' 找昕熙软件主目录（各固定盘根下"昕熙软件\program"），补建 program\workbooks、program\.torvevel；
        ''' 失败时 mainDirPath 为给用户看的提示
        ''' </summary>
        Private Function EnvEnsureMainDirs(ByRef mainDirPath As String) As Boolean
            Try
                For Each drive In DriveInfo.GetDrives()
                    ' Only fixed, ready drives are checked, in the order GetDrives returns them;
                    ' the first drive with the program folder wins.
                    If drive.DriveType <> DriveType.Fixed OrElse Not drive.IsReady Then Continue For
                    Dim candidate = Path.Combine(drive.RootDirectory.FullName, "昕熙软件")
                    If Directory.Exists(Path.Combine(candidate, "program")) Then
                        For Each sub1 In {"program\workbooks", "program\.torvevel"}
                            ' CreateDirectory leaves existing folders as they are, so repeated
                            ' calls only add what is missing.
                            Directory.CreateDirectory(Path.Combine(candidate, sub1))
                        Next
                        mainDirPath = candidate
                        Return True
                    End If
                Next
            Catch ex As Exception
                DebugLog("[EnvEnsureMainDirs] " & ex.Message)
            End Try
            ' On no match or on an exception, the ByRef value becomes a user-facing message
            ' instead of a path.
            mainDirPath = "未找到昕熙软件主目录！请在昕熙小助理执行【完整安装运行环境】建立主目录"
            Return False
        End Function

        ''' <summary>剪贴板写入（在 STA 线程中进行）</summary>
        Private Function EnvSetClipboardText(text As String, ByRef err As String) As Boolean
            Dim ok As Boolean = False
            Dim e As String = ""
            ' Clipboard calls need an STA thread, so the write runs on a new thread whose
            ' apartment state is set before Start.
            Dim t As New System.Threading.Thread(Sub()
                                                     Try
                                                         System.Windows.Forms.Clipboard.SetText(text)
                                                         ok = True
                                                     Catch ex As Exception
                                                         e = ex.Message
                                                     End Try
                                                 End Sub)
            t.SetApartmentState(System.Threading.ApartmentState.STA)
            t.Start()
            ' Waits at most 5000 ms. On timeout the error becomes the timeout text, and the method
            ' returns whatever ok holds at that moment.
            If Not t.Join(5000) Then e = "剪贴板写入超时"
            err = e
            Return ok
        End Function

    End Class
End Namespace
