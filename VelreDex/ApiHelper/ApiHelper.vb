Imports System.Security.Cryptography
Imports Newtonsoft.Json
Imports System.Windows.Forms
Imports System.Management
Imports System.Net.NetworkInformation
Imports System.Text
Imports System.Runtime.InteropServices


Namespace ApiHelper
Partial Public Class ApiHelper
    Implements IApiHelper

    ' ========== 私有变量 ==========
    Private _client As Global.VelreDex.WebApiClient
    ''' <summary>
    ''' MAC address used as the key for this machine's rows in the write_checking table, both when
    ''' writing trial records and when summing and updating votes.
    ''' </summary>
    Private _mac As String
    Private _app As String
    Private _user As String
    Private _lastErrorMsg As String
    Private _lastSql As String
    ''' <summary>
    ''' Authorization key that scopes the SwFields cache inside the shared _validationCache; while
    ''' it is empty, the cache helpers read nothing and store nothing.
    ''' </summary>
    Private _currentCacheKey As String
    Private _licenseValidated As Boolean
    Private _licenseCacheTime As Date
    ''' <summary>
    ''' Shared by every instance and guarded by _cacheLock, so two ApiHelper objects holding the
    ''' same _currentCacheKey see each other's cached field dictionaries.
    ''' </summary>
    Private Shared _validationCache As Dictionary(Of String, ValidationContext)
    Private Shared _cacheLock As Object
    ''' <summary>
    ''' Per-cache-key license result: Item1 is read as the validated flag and Item3 as the time it
    ''' was stored; IsLicenseValidated ignores Item2.
    ''' </summary>
    Private Shared _licenseCache As Dictionary(Of String, Tuple(Of Boolean, String, Date))

    ' ========== SwFields 缓存（按授权 key 绑定） ==========
    Private Function GetCachedFields(listMode As Integer, importExport As Integer) As DictionaryCOM.DictionaryCOM
        ' The entry is stored under a name built from both arguments, e.g. listMode 1 and
        ' importExport 0 give "swfields_1_0". Nothing is returned when there is no key, no context
        ' for the key, no entry, or the stored value is not a DictionaryCOM.
        If String.IsNullOrEmpty(_currentCacheKey) Then Return Nothing
        Dim cacheName As String = $"swfields_{listMode}_{importExport}"
        SyncLock _cacheLock
            If _validationCache.ContainsKey(_currentCacheKey) Then
                Dim ctx = _validationCache(_currentCacheKey)
                If ctx.Params.Exists(cacheName) Then
                    Dim val = ctx.Params(cacheName)
                    If TypeOf val Is DictionaryCOM.DictionaryCOM Then
                        Return DirectCast(val, DictionaryCOM.DictionaryCOM)
                    End If
                End If
            End If
        End SyncLock
        Return Nothing
    End Function

    ''' <summary>
    ''' Stores field data for the current authorization key, creating the ValidationContext on first
    ''' use. Reads through GetCachedFields must use the same listMode/importExport pair to find it
    ''' again.
    ''' </summary>
    Private Sub CacheFields(listMode As Integer, importExport As Integer, data As DictionaryCOM.DictionaryCOM)
        If String.IsNullOrEmpty(_currentCacheKey) Then Return
        Dim cacheName As String = $"swfields_{listMode}_{importExport}"
        SyncLock _cacheLock
            If Not _validationCache.ContainsKey(_currentCacheKey) Then
                _validationCache(_currentCacheKey) = New ValidationContext()
            End If
            Dim ctx = _validationCache(_currentCacheKey)
            ' Any existing entry is removed before Add, so repeated caching replaces the stored
            ' value instead of adding a second one.
            If ctx.Params.Exists(cacheName) Then ctx.Params.Remove(cacheName)
            ctx.Params.Add(cacheName, data, False)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Drops only the one listMode/importExport entry. It never creates a context, and it does
    ''' nothing when no authorization key is set.
    ''' </summary>
    Public Sub ClearSwFieldsCache(listMode As Integer, importExport As Integer) Implements IApiHelper.ClearSwFieldsCache
        If String.IsNullOrEmpty(_currentCacheKey) Then Return
        Dim cacheName As String = $"swfields_{listMode}_{importExport}"
        SyncLock _cacheLock
            If _validationCache.ContainsKey(_currentCacheKey) Then
                Dim ctx = _validationCache(_currentCacheKey)
                If ctx.Params.Exists(cacheName) Then ctx.Params.Remove(cacheName)
            End If
        End SyncLock
    End Sub

    ' ========== 参数与状态查询 ==========

    Public Function GetParam(paramName As String) As String Implements IApiHelper.GetParam
        ' An empty string can mean a failed license check, a missing parameter or an exception.
        ' Callers tell these apart with GetLastError, because only the last two set _lastErrorMsg
        ' here.
        Try
            If Not EnsureLicenseValid(True, _app) Then Return ""
            Dim cond As New DictionaryCOM.DictionaryCOM()
            ' The name is trimmed before the lookup, so " Foo " and "Foo" find the same row in the
            ' param table. A Nothing name throws on Trim and ends up in the catch.
            cond.Add("参数名称", paramName.Trim(), False)
            Dim result = _client.GetRecord("param", cond, "参数值", 1)
            If result.Exists("参数值") Then
                Return result("参数值").ToString()
            End If
            _lastErrorMsg = $"未找到参数 '{paramName}'"
        Catch ex As Exception
            _lastErrorMsg = "查询参数失败: " & ex.Message
        End Try
        Return ""
    End Function

    ' ========== 授权验证 ==========

    '''<summary>
    ''' 纯内存读缓存（不验证、不请求 API、不出弹窗），仅返回当前授权状态
    '''</summary>
    Public ReadOnly Property IsLicenseValidated As Boolean
        Get
            ' Reads only in-memory state. The SW key is checked before the NonSW key, and the
            ' first key found in _licenseCache decides the result, even when that entry is stale.
            Dim appClean As String = If(String.IsNullOrEmpty(_app), "", _app)
            For Each wbType In New String() {"SW", "NonSW"}
                Dim cacheKey As String = BuildFastCacheKey(appClean, wbType)
                SyncLock _cacheLock
                    If _licenseCache.ContainsKey(cacheKey) Then
                        Dim cached = _licenseCache(cacheKey)
                        Dim age = (DateTime.Now - cached.Item3).TotalSeconds
                        ' An entry counts only if it is younger than 3000 seconds and its flag is
                        ' true. For example, a true entry stored 2000 s ago gives True, while one
                        ' stored 3100 s ago gives False, and the NonSW key is then never
                        ' consulted.
                        Return (age < 3000 AndAlso cached.Item1)
                    End If
                End SyncLock
            Next
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Resets only this instance's flag and timestamp; the shared _licenseCache and
    ''' _validationCache are left as they are.
    ''' </summary>
    Public Sub InvalidateLicenseCache()
        ' 清除进程内时间戳缓存
        _licenseValidated = False
        _licenseCacheTime = DateTime.MinValue
    End Sub

    ' ========== 内部授权检查 ==========

    ''' <summary>
    ''' 确保当前实例已授权，供公开API自动调用。
    ''' 未授权或验证失败返回 False。
    ''' </summary>
    Private Function EnsureLicenseValid(Optional autoCheck As Boolean = True, Optional appName As String = "") As Boolean
        ' 0. 自动初始化：如果 _client 尚未创建（未调用 Init），自动用默认服务器初始化
        If _client Is Nothing Then
            ' 优先用传入的 appName，否则用 _app 字段
            Dim initApp As String = If(String.IsNullOrEmpty(appName), _app, appName)
            ' Lazily creates the client the first time any guarded API is used. The explicit
            ' appName is preferred over _app, and the third Init argument is passed empty.
            Init("https://service.example/lw/", initApp, "")
        End If

        ' With autoCheck False the method may still initialize the client, but it always reports
        ' "not licensed".
        If Not autoCheck Then Return False

        ' The real check goes to CheckLicenseFast. Any exception it raises is turned into False
        ' with a message, so callers of this guard never see it throw.
        Try
            ' 验证授权
            Return CheckLicenseFast(appName, 0, 0, False, True)
        Catch ex As Exception
            _lastErrorMsg = "验证异常: " & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' A locally recorded message takes priority. The client's LastError is shown only when this
    ''' class has recorded nothing and a client exists.
    ''' </summary>
    Public Function GetLastError() As String Implements IApiHelper.GetLastError
        If String.IsNullOrEmpty(_lastErrorMsg) AndAlso _client IsNot Nothing Then
            Return _client.LastError
        End If
        Return _lastErrorMsg
    End Function

    Public Function GetLastSql() As String Implements IApiHelper.GetLastSql
        Return _lastSql
    End Function

    ' ========== Debug/调试接口 ==========

    Public Function GetLastRequestUrl() As String Implements IApiHelper.GetLastRequestUrl
        ' Each of these debug accessors returns an empty string until the client has been created
        ' by Init or by the first guarded call.
        If _client Is Nothing Then Return ""
        Return UrlDecode(_client.GetLastRequestUrl())
    End Function

    Public Function GetLastRequestUrlFormatted() As String Implements IApiHelper.GetLastRequestUrlFormatted
        If _client Is Nothing Then Return ""
        Return UrlDecodeForDebug(_client.GetLastRequestUrl())
    End Function

    Public Function GetLastPostData(Optional Encoding As Boolean = False) As String Implements IApiHelper.GetLastPostData
        If _client Is Nothing Then Return ""
        Return _client.GetLastPostData(Encoding)
    End Function

    Public Function GetLastRequestDebugInfo() As String Implements IApiHelper.GetLastRequestDebugInfo
        If _client Is Nothing Then Return ""
        Return _client.GetLastRequestDebugInfo()
    End Function

    Public Function UrlDecode(encodedUrl As String) As String Implements IApiHelper.UrlDecode
        Try
            If String.IsNullOrEmpty(encodedUrl) Then Return ""
            ' Plus signs become spaces before percent-unescaping, so form-encoded values like
            ' "a+b%21" decode to "a b!". If unescaping throws, the input comes back unchanged.
            Dim url As String = encodedUrl.Replace("+", " ")
            url = Uri.UnescapeDataString(url)
            Return url
        Catch ex As Exception
            Return encodedUrl
        End Try
    End Function

    Public Function UrlDecodeForDebug(fullUrl As String) As String Implements IApiHelper.UrlDecodeForDebug
        Try
            If String.IsNullOrEmpty(fullUrl) Then Return "空URL"
            ' Without a query string the whole URL is just decoded. Otherwise the base and each
            ' parameter are printed on separate lines.
            Dim questionMarkIndex = fullUrl.IndexOf("?")
            If questionMarkIndex = -1 Then Return UrlDecode(fullUrl)
            Dim baseUrl As String = fullUrl.Substring(0, questionMarkIndex)
            Dim paramsStr As String = fullUrl.Substring(questionMarkIndex + 1)
            Dim sb As New StringBuilder()
            sb.AppendLine("【基础网址】" & UrlDecode(baseUrl))
            sb.AppendLine("【参数列表】")
            Dim paramArr = paramsStr.Split("&"c)
            For Each param In paramArr
                ' Empty segments, such as those produced by "&&" or a trailing "&", are skipped.
                If String.IsNullOrEmpty(param) Then Continue For
                Dim eqIndex = param.IndexOf("="c)
                ' A key needs at least one character before "=". For "a=1&b=&=x" the output is "a
                ' = 1", "b = " (empty value) and "=x", which falls to the else branch and prints
                ' decoded as a whole.
                If eqIndex > 0 Then
                    Dim key = UrlDecode(param.Substring(0, eqIndex))
                    Dim value = ""
                    If eqIndex < param.Length - 1 Then value = UrlDecode(param.Substring(eqIndex + 1))
                    sb.AppendLine("  " & key & " = " & value)
                Else
                    sb.AppendLine("  " & UrlDecode(param))
                End If
            Next
            Return sb.ToString()
        Catch ex As Exception
            ' Formatting never throws; on failure the message and the raw URL are returned so the
            ' debug output is still usable.
            Return "格式化失败: " & ex.Message & vbCrLf & "原始URL: " & fullUrl
        End Try
    End Function

    ''' <summary>
    ''' Mode 2 encodes; any other mode decodes. Replacements run in table order with case-sensitive
    ''' matching, so a lowercase "%3a" is not decoded.
    ''' </summary>
    Public Function SingleWindowUrlCodec(url As String, Optional mode As Integer = 2) As String Implements IApiHelper.SingleWindowUrlCodec
        If String.IsNullOrEmpty(url) Then Return url

        Dim decodeSymbols() As String = {"{", "}", """", ":", ","}
        Dim encodeSymbols() As String = {"%25257B", "%25257D", "%252522", "%3A", "%2C"}

        Dim result As String = url
        Try
            If mode = 2 Then
                result = result.Replace("https://", "~!@HTTPS@!~")
                result = result.Replace("http://", "~!@HTTP@!~")
                For i As Integer = 0 To decodeSymbols.Length - 1
                    result = result.Replace(decodeSymbols(i), encodeSymbols(i))
                Next
                result = result.Replace("~!@HTTPS@!~", "https://")
                result = result.Replace("~!@HTTP@!~", "http://")
            Else
                result = result.Replace("https://", "~!@HTTPS@!~")
                result = result.Replace("http://", "~!@HTTP@!~")
                For i As Integer = 0 To encodeSymbols.Length - 1
                    result = result.Replace(encodeSymbols(i), decodeSymbols(i))
                Next
                result = result.Replace("~!@HTTPS@!~", "https://")
                result = result.Replace("~!@HTTP@!~", "http://")
            End If
        Catch ex As Exception
            ' On any exception the untouched input is returned, never a half-replaced string.
            Return url
        End Try

        Return result
    End Function

    ' ========== 查询操作 ==========

    Public Function GetRecord(table As String, conditions As DictionaryCOM.DictionaryCOM, Optional fields As String = "*", Optional mode2 As Integer = 1) As DictionaryCOM.DictionaryCOM Implements IApiHelper.GetRecord
        Try
            ' A failed license check and an exception both return an empty dictionary; only the
            ' exception path records a message.
            If Not EnsureLicenseValid(True, _app) Then Return New DictionaryCOM.DictionaryCOM()
            Return _client.GetRecord(table, conditions, fields, mode2)
        Catch ex As Exception
            _lastErrorMsg = "查询失败: " & ex.Message
            Return New DictionaryCOM.DictionaryCOM()
        End Try
    End Function

    Public Function GetRecordIn(table As String, field As String, values As ListCOM.ListCOM, Optional fields As String = "*") As DictionaryCOM.DictionaryCOM Implements IApiHelper.GetRecordIn
        Try
            ' No license check runs here, so _client must already exist. A missing client or any
            ' other exception yields an empty dictionary without setting _lastErrorMsg.
            Return _client.GetRecordIn(table, field, values, fields)
        Catch ex As Exception
            Return New DictionaryCOM.DictionaryCOM()
        End Try
    End Function

    Public Function GetRecordStrKeyValue(table As String, Optional strKeys As String = "", Optional strValues As String = "", Optional fields As String = "*", Optional mode2 As Integer = 1) As DictionaryCOM.DictionaryCOM Implements IApiHelper.GetRecordStrKeyValue
        Try
            If Not EnsureLicenseValid(True, _app) Then Return New DictionaryCOM.DictionaryCOM()

            Dim keyDict As New DictionaryCOM.DictionaryCOM()
            ' The key and value strings are turned into condition pairs by AddString; the query is
            ' then the same as GetRecord.
            keyDict.AddString(strKeys, strValues, "", False)
            Return _client.GetRecord(table, keyDict, fields, mode2)
        Catch ex As Exception
            _lastErrorMsg = "查询失败: " & ex.Message
            Return New DictionaryCOM.DictionaryCOM()
        End Try
    End Function

    Public Function GetRecords(table As String, conditions As DictionaryCOM.DictionaryCOM, Optional fields As String = "*", Optional orderBy As String = "", Optional limit As Integer = 0, Optional mode2 As Integer = 1) As ListCOM.ListCOM Implements IApiHelper.GetRecords
        Try
            If Not EnsureLicenseValid(True, _app) Then Return New ListCOM.ListCOM()
            ' The offset is always 0 here; paging with an offset goes through GetPagedRecords.
            Return _client.GetRecords(table, conditions, fields, orderBy, limit, 0, mode2)
        Catch ex As Exception
            _lastErrorMsg = "查询失败: " & ex.Message
            Return New ListCOM.ListCOM()
        End Try
    End Function

    Public Function GetRecordsIn(table As String, field As String, values As ListCOM.ListCOM, Optional fields As String = "*", Optional orderBy As String = "", Optional limit As Integer = 0, Optional offset As Integer = 0) As ListCOM.ListCOM Implements IApiHelper.GetRecordsIn
        Try
            ' Like GetRecordIn, this skips the license guard and swallows errors silently into an
            ' empty list.
            Return _client.GetRecordsIn(table, field, values, fields, orderBy, limit, offset)
        Catch ex As Exception
            Return New ListCOM.ListCOM()
        End Try
    End Function

    Public Function GetRecordsStrKeyValue(table As String, Optional strKeys As String = "", Optional strValues As String = "", Optional fields As String = "*", Optional orderBy As String = "", Optional limit As Integer = 0, Optional mode2 As Integer = 1) As ListCOM.ListCOM Implements IApiHelper.GetRecordsStrKeyValue
        Try
            If Not EnsureLicenseValid(True, _app) Then Return New ListCOM.ListCOM()

            Dim keyDict As New DictionaryCOM.DictionaryCOM()
            keyDict.AddString(strKeys, strValues, "", False)
            Return _client.GetRecords(table, keyDict, fields, orderBy, limit, 0, mode2)
        Catch ex As Exception
            _lastErrorMsg = "查询失败: " & ex.Message
            Return New ListCOM.ListCOM()
        End Try
    End Function

    Public Function GetPagedRecords(table As String, conditions As DictionaryCOM.DictionaryCOM, pageSize As Integer, pageIndex As Integer, ByRef totalRows As Integer, Optional fields As String = "*", Optional orderBy As String = "") As ListCOM.ListCOM Implements IApiHelper.GetPagedRecords
        ' The total is counted before the license check, with mode 1, and is -1 if counting
        ' throws.
        totalRows = GetRecordCount(table, conditions, 1)
        ' Pages are 1-based: pageIndex 3 with pageSize 20 gives offset 40, and pageIndex 1 gives
        ' 0.
        Dim offset As Integer = (pageIndex - 1) * pageSize
        Try
            If Not EnsureLicenseValid(True, _app) Then Return New ListCOM.ListCOM()
            Return _client.GetRecords(table, conditions, fields, orderBy, pageSize, offset, 1)
        Catch ex As Exception
            _lastErrorMsg = "查询失败: " & ex.Message
            Return New ListCOM.ListCOM()
        End Try
    End Function

    Public Function GetRecordCount(table As String, conditions As DictionaryCOM.DictionaryCOM, Optional mode2 As Integer = 1) As Integer Implements IApiHelper.GetRecordCount
        Try
            Dim whereClause As String = ""
            Dim countParams As New DictionaryCOM.DictionaryCOM()

            ' Each condition becomes a positional placeholder with a parameter named p0, p1, …, in
            ' key order. For {A:1, B:2} the SQL is "SELECT COUNT(*) AS cnt FROM t WHERE A = ? AND
            ' B = ?" with p0=1 and p1=2.
            If conditions IsNot Nothing AndAlso conditions.Count > 0 Then
                Dim keys = DirectCast(conditions.Keys(False), ICollection)
                Dim i As Integer = 0
                For Each key As String In keys
                    If i > 0 Then whereClause &= " AND "
                    whereClause &= key & " = ?"
                    countParams.Add("p" & i, conditions(key), False)
                    i += 1
                Next
                whereClause = "WHERE " & whereClause
            End If

            Dim sql = "SELECT COUNT(*) AS cnt FROM " & table & " " & whereClause
            Dim result = _client.ExecuteQuery(sql, countParams, mode2)
            ' 0 means the query ran but returned no row or no cnt column, while -1 marks an
            ' exception, including a client that was never created.
            If result.Count > 0 Then
                Dim row = DirectCast(result(0), DictionaryCOM.DictionaryCOM)
                If row.Exists("cnt") Then
                    Return CInt(row("cnt"))
                End If
            End If
            Return 0
        Catch ex As Exception
            _lastErrorMsg = "查询记录数失败: " & ex.Message
            Return -1
        End Try
    End Function

    ' ========== 写入操作 ==========

    Public Function InsertRecord(table As String, data As DictionaryCOM.DictionaryCOM) As Integer Implements IApiHelper.InsertRecord
        Try
            ' Returns 0 when the license check fails and -1 when an exception occurs; otherwise it
            ' returns whatever the client reports.
            If Not EnsureLicenseValid(True, _app) Then Return 0
            Return _client.InsertRecord(table, data)
        Catch ex As Exception
            _lastErrorMsg = "插入失败: " & ex.Message
            Return -1
        End Try
    End Function

    Public Function InsertRecords(table As String, dataList As ListCOM.ListCOM) As Integer Implements IApiHelper.InsertRecords
        ' Each item still goes through InsertRecord, so the license check and error recording
        ' repeat per row.
        If Not EnsureLicenseValid(True, _app) Then Return 0
        If dataList Is Nothing OrElse dataList.Count = 0 Then Return 0

        Dim successCount As Integer = 0
        ' Only items that are DictionaryCOM are inserted. Other items are skipped silently, and
        ' the return value counts only inserts that reported a result above 0.
        For i As Integer = 0 To dataList.Count - 1
            Try
                Dim item = dataList(i)
                If TypeOf item Is DictionaryCOM.DictionaryCOM Then
                    Dim result = InsertRecord(table, DirectCast(item, DictionaryCOM.DictionaryCOM))
                    If result > 0 Then successCount += 1
                End If
            Catch ex As Exception
                DebugLog($"[Phase2a-Catch] {ex.GetType().Name}: {ex.Message}")
            End Try
        Next
        Return successCount
    End Function

    Public Function WriteTrialRecord() As Integer Implements IApiHelper.WriteTrialRecord
        Try
            If Not EnsureLicenseValid(True, _app) Then Return 0
            Dim recordData As New DictionaryCOM.DictionaryCOM()
            ' One row records this machine's MAC, the OS user and machine names, the account and
            ' the program. It is the same table that RecordVotesCore sums and updates.
            recordData.Add("网卡地址", _mac, False)
            recordData.Add("电脑用户名", Environment.UserName, False)
            recordData.Add("计算机名", Environment.MachineName, False)
            recordData.Add("使用帐户", _user, False)
            recordData.Add("可用程序", _app, False)
            Return _client.InsertRecord("write_checking", recordData)
        Catch ex As Exception
            _lastErrorMsg = "写入试用记录失败: " & ex.Message
            Return -1
        End Try
    End Function

    ' ========== 票数统计 ==========
    Public Function RecordVotes(Optional num As Integer = 0, Optional queryOnly As Boolean = False) As Integer Implements IApiHelper.RecordVotes
        ' Returns -1 on a failed license check, matching RecordVotesCore's error value, so callers
        ' can treat any negative result as failure.
        If Not EnsureLicenseValid(True, _app) Then
            _lastErrorMsg = "授权验证未通过"
            Return -1
        End If
        ' queryOnly forces num to 0, which only reads the total. No shared status or app is
        ' passed, so an overflow check falls back to _app.
        Return RecordVotesCore(If(queryOnly, 0, num), Nothing, "")
    End Function

    Public Function RecordAccess(Optional nums As Integer = 0, Optional num As Integer = 0, Optional requireCompany As Boolean = True, Optional verWorkbook As String = "", Optional workbookName As String = "", Optional displayApp As String = "", Optional votesTag As String = "", Optional authApp As String = "") As String Implements IApiHelper.RecordAccess
        ' A non-empty authApp replaces _app for the license check and is also forwarded to the
        ' core routine.
        Dim validateApp As String = If(Not String.IsNullOrEmpty(authApp), authApp, _app)
        If Not EnsureLicenseValid(True, validateApp) Then
            _lastErrorMsg = "授权验证未通过"
            Return ""
        End If
        Return RecordAccessCore(nums, num, requireCompany, verWorkbook, workbookName, Nothing, displayApp, votesTag, authApp)
    End Function

    Public Function RecordBoth(Optional num As Integer = 0, Optional requireCompany As Boolean = True, Optional verWorkbook As String = "", Optional workbookName As String = "", Optional displayApp As String = "", Optional votesTag As String = "", Optional authApp As String = "") As ListCOM.ListCOM Implements IApiHelper.RecordBoth
        ' The result list is pre-filled with the failure markers -1 and "", so every early or
        ' exceptional return still has two slots in the fixed order of votes first, access second.
        Dim result As New ListCOM.ListCOM()
        result.Add(-1)  ' votes（失败标记）
        result.Add("")  ' access json
        Try
            Dim validateApp As String = If(Not String.IsNullOrEmpty(authApp), authApp, _app)
            If Not EnsureLicenseValid(True, validateApp) Then
                _lastErrorMsg = "授权验证未通过"
                Return result
            End If

            ' 单次 CheckLicenseStatus 调用，供 votes 和 access 共享
            Dim sharedStatus As DictionaryCOM.DictionaryCOM = Nothing
            Try
                ' The status is fetched once and shared by both steps. If fetching fails it
                ' becomes Nothing, and RecordVotesCore then fetches it again by itself.
                sharedStatus = CheckLicenseStatus(validateApp, True, True, False, "")
            Catch
                sharedStatus = Nothing
            End Try

            ' ① 先 votes，num 默认 0 时只查询
            Dim votes As Integer = RecordVotesCore(num, sharedStatus, validateApp)
            result(0) = votes

            ' ② 再 access（votes 成功时用返回值判断条件，失败时回退到 0）
            Dim accessNums As Integer = If(votes >= 0, votes, 0)
            result(1) = RecordAccessCore(accessNums, num, requireCompany, verWorkbook, workbookName, sharedStatus, displayApp, votesTag, authApp)

            Return result
        Catch ex As Exception
            _lastErrorMsg = "RecordBoth 失败: " & ex.Message
            Return result
        End Try
    End Function

    Private Function RecordVotesCore(num As Integer, sharedStatus As DictionaryCOM.DictionaryCOM, Optional validateApp As String = "") As Integer
        Try
            Dim conditions As New DictionaryCOM.DictionaryCOM()
            conditions.Add("网卡地址", _mac, False)
            ' The current total is the SUM of the 电脑用户名 column over the rows for this MAC, read
            ' through the votes alias.
            Dim result = _client.GetRecord("write_checking", conditions, "SUM(电脑用户名) as votes", 1)

            Dim lastTotal As Integer = 0
            If result IsNot Nothing AndAlso result.Exists("votes") Then
                Dim votesStr = result("votes").ToString()
                ' An empty or unparsable sum leaves lastTotal at 0, because TryParse sets its
                ' output to 0 when it fails.
                If String.IsNullOrEmpty(votesStr) Then votesStr = "0"
                Integer.TryParse(votesStr, lastTotal)
            End If

            ' num = 0：只返回当前票总数，不写数据库
            If num = 0 Then Return lastTotal

            ' For example, lastTotal 140 and num 15 give newTotal 155. That value is written as a
            ' string to every row matching this MAC.
            Dim newTotal As Integer = lastTotal + num
            Dim updateData As New DictionaryCOM.DictionaryCOM()
            updateData.Add("电脑用户名", newTotal.ToString(), False)

            Dim affected = _client.UpdateRecord("write_checking", updateData, conditions)
            ' If no row was updated, a new row is inserted with the total and the date formatted
            ' as yyyy-MM-dd.
            If affected <= 0 Then
                Dim insertData As New DictionaryCOM.DictionaryCOM()
                insertData.Add("可用程序", "", False)
                insertData.Add("网卡地址", _mac, False)
                insertData.Add("电脑用户名", newTotal.ToString(), False)
                insertData.Add("计算机名", Environment.MachineName, False)
                insertData.Add("使用帐户", _user, False)
                insertData.Add("提交日期", DateTime.Now.ToString("yyyy-MM-dd"), False)
                _client.InsertRecord("write_checking", insertData)
            End If

            ' 试用票数超限检测
            Try
                ' The shared status is reused when available. Otherwise it is fetched for
                ' validateApp, or for _app when that is empty.
                Dim status As DictionaryCOM.DictionaryCOM = sharedStatus
                If status Is Nothing Then status = CheckLicenseStatus(If(Not String.IsNullOrEmpty(validateApp), validateApp, _app), True, True, False, "")
                If status IsNot Nothing AndAlso status.Exists("msg") Then
                    Dim msg As String = status("msg").ToString()
                    ' Only a status message containing "试用" combined with a total above 150
                    ' triggers this. With newTotal 155 the validation cache is cleared so the next
                    ' check has to validate again.
                    If msg.Contains("试用") AndAlso newTotal > 150 Then
                        ClearValidationCache()
                        DebugLog($"[RecordVotesCore] 票数超限({newTotal}>150)，已清缓存触发重新验证")
                    End If
                End If
            Catch ex As Exception
                ' Errors in the overflow check are only logged; the new total is still returned.
                DebugLog($"[RecordVotesCore] 超限检查异常: {ex.Message}")
            End Try

            Return newTotal
        Catch ex As Exception
            ' Any failure in reading, updating or inserting returns -1 and records the message for
            ' GetLastError.
            _lastErrorMsg = "票数累加失败: " & ex.Message
            Return -1
        End Try
    End Function

End Class
End Namespace
