' Posts JSON documents for COM clients to HTTP endpoints stored as named profiles, keeping all
' state as files under the user's application-data folder. Each push derives a document key from
' entryId, from cusCiqNo, or from a hash prefix. It checks sent_log.json for that key to skip
' duplicates, then sends through SendHttp. A successful send records the key in the sent log and
' deletes any queue entry; a failed send writes a payload .json plus a .meta file into the queue
' directory, named by push id. Queue entries are retried on request, or automatically at
' construction once their nextRetryTime has passed, until ten failed retries mark them exhausted.
' Most public methods report failures through returned JSON text, lists, booleans or counts
' instead of exceptions.
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Runtime.InteropServices
Imports VelreDex.ListCOM
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Namespace PushCOM
''' <summary>
''' ClassInterfaceType.None exposes no generated class interface, so COM clients reach members only
''' through IPushCOM. The ProgId allows late-bound creation by that name.
''' </summary>
<ComVisible(True)>
<Guid("F8ED1F31-B2DC-4467-A36C-CF8A1B55C96F")>
<ProgId("VelreDex.PushCOM")>
<ClassInterface(ClassInterfaceType.None)>
Public Class PushCOM
    Implements IPushCOM

    ' --- 常量 ---
    Private Const MAX_RETRIES As Integer = 10
    ''' <summary>
    ''' Minutes added to the current time to compute nextRetryTime, both when an entry is first
    ''' queued and after each failed retry.
    ''' </summary>
    Private Const RETRY_INTERVAL_MINUTES As Integer = 30
    ''' <summary>
    ''' Written only into the settings block of a freshly built default config object.
    ''' </summary>
    Private Const QUEUE_RETENTION_DAYS As Integer = 7
    ''' <summary>
    ''' Default age limit for CleanupSentLog: sent records whose sentTime is older than this many
    ''' days are dropped.
    ''' </summary>
    Private Const SENT_LOG_RETENTION_DAYS As Integer = 30
    ''' <summary>
    ''' Applied in milliseconds (30 * 1000 = 30000) to both the request timeout and the stream
    ''' read/write timeout.
    ''' </summary>
    Private Const HTTP_TIMEOUT_SECONDS As Integer = 30

    ' --- 配置存储 ---
    ' %APPDATA%\VelreDex\push\config.json
    ' %APPDATA%\VelreDex\push\queue\
    ' %APPDATA%\VelreDex\push\sent_log.json
    Private ReadOnly _baseDir As String
    ''' <summary>
    ''' Path fields fixed in the constructor. Every load and save rereads or rewrites these files,
    ''' so no profile, queue or log state is cached in memory between calls.
    ''' </summary>
    Private ReadOnly _configPath As String
    Private ReadOnly _queueDir As String
    Private ReadOnly _sentLogPath As String

    ' --- 构造 ---
    Public Sub New()
        ' Per-user location, so each Windows account has its own profiles, queue and sent log.
        _baseDir = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "VelreDex", "push")
        _configPath = Path.Combine(_baseDir, "config.json")
        _queueDir = Path.Combine(_baseDir, "queue")
        _sentLogPath = Path.Combine(_baseDir, "sent_log.json")

        ' 确保目录存在
        Directory.CreateDirectory(_baseDir)
        ' The queue directory must exist before AutoRetryQueue and later GetFiles calls enumerate
        ' it. CreateDirectory does nothing when the directory is already there.
        Directory.CreateDirectory(_queueDir)

        ' 自动重试离线队列中到期的条目
        Try
            ' Every new instance sends any due queue entries, so construction can block on network
            ' calls for up to the HTTP timeout per due entry. Any error here is swallowed.
            AutoRetryQueue()
        Catch ex As Exception
            ' 不影响构造
        End Try
    End Sub

    ' --- 版本 ---
    Public Function Version() As String Implements IPushCOM.Version
        Return "1.0.0"
    End Function

    ' =========================================================
    '   Profile 管理
    ' =========================================================

    Public Function SavePushConfig(profileName As String, url As String, authJson As String, Optional remark As String = "") As Boolean Implements IPushCOM.SavePushConfig
        ' Blank names or URLs return False before the config file is touched.
        If String.IsNullOrWhiteSpace(profileName) Then Return False
        If String.IsNullOrWhiteSpace(url) Then Return False

        Try
            Dim config = LoadConfigFile()
            ' TryCast covers a config whose "profiles" key is missing or not an object; in both
            ' cases a fresh object is attached and saved.
            Dim profiles = TryCast(config("profiles"), JObject)
            If profiles Is Nothing Then
                profiles = New JObject()
                config("profiles") = profiles
            End If

            Dim authObj As JObject
            ' Blank auth is stored as {"type":"none"}, which SendHttp treats as no authentication.
            If String.IsNullOrWhiteSpace(authJson) Then
                authObj = New JObject(New JProperty("type", "none"))
            Else
                ' Invalid auth JSON throws here and falls to the Catch, so nothing is written and
                ' the method returns False.
                authObj = JObject.Parse(authJson)
            End If

            Dim profileObj As New JObject(
                New JProperty("url", url),
                New JProperty("auth", authObj),
                New JProperty("remark", remark)
            )

            ' Assigning by name replaces any existing profile of the same name, so saving is also
            ' how a profile is updated.
            profiles(profileName) = profileObj
            SaveConfigFile(config)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the stored profile as compact JSON, auth block and any credentials included. Returns
    ''' an empty string when the config, the profiles object or the named profile is absent or
    ''' unreadable.
    ''' </summary>
    Public Function LoadPushConfig(profileName As String) As String Implements IPushCOM.LoadPushConfig
        Try
            Dim config = LoadConfigFile()
            Dim profiles = TryCast(config("profiles"), JObject)
            If profiles Is Nothing Then Return ""

            Dim profie = TryCast(profiles(profileName), JObject)
            If profie Is Nothing Then Return ""

            Return profie.ToString(Formatting.None)
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Public Function ListPushProfiles() As ListCOM.ListCOM Implements IPushCOM.ListPushProfiles
        Dim result As New ListCOM.ListCOM()
        Try
            Dim config = LoadConfigFile()
            Dim profiles = TryCast(config("profiles"), JObject)
            If profiles Is Nothing Then Return result

            ' One compact JSON object per profile, holding name, url and remark only; auth is left
            ' out of each summary.
            For Each prop As JProperty In profiles.Properties
                Dim url = SafeStr(prop.Value("url"))
                Dim remark = SafeStr(prop.Value("remark"))
                Dim summaryObj As New JObject(
                    New JProperty("name", prop.Name),
                    New JProperty("url", url),
                    New JProperty("remark", remark)
                )
                result.Add(summaryObj.ToString(Formatting.None))
            Next
        Catch ex As Exception
        End Try
        Return result
    End Function

    Public Function GetProfileSummary() As ListCOM.ListCOM Implements IPushCOM.GetProfileSummary
        ' 每行 "名称 | 备注 | URL(截断)"
        Dim result As New ListCOM.ListCOM()
        Try
            Dim config = LoadConfigFile()
            Dim profiles = TryCast(config("profiles"), JObject)
            If profiles Is Nothing Then Return result

            For Each prop As JProperty In profiles.Properties
                Dim url = SafeStr(prop.Value("url"))
                Dim remark = SafeStr(prop.Value("remark"))
                ' URLs over 40 characters keep their first 40 plus "...". A 55-character URL
                ' becomes 43 characters, while one of exactly 40 is kept whole.
                Dim shortUrl = If(url.Length > 40, url.Substring(0, 40) & "...", url)
                result.Add(prop.Name & " | " & remark & " | " & shortUrl)
            Next
        Catch ex As Exception
        End Try
        Return result
    End Function

    Public Function DeletePushConfig(profileName As String) As Boolean Implements IPushCOM.DeletePushConfig
        Try
            Dim config = LoadConfigFile()
            Dim profiles = TryCast(config("profiles"), JObject)
            If profiles Is Nothing Then Return False
            ' An unknown name returns False and leaves the file untouched, so callers can tell
            ' "nothing deleted" from a removal.
            If Not profiles.ContainsKey(profileName) Then Return False

            profiles.Remove(profileName)
            SaveConfigFile(config)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ' =========================================================
    '   推送核心
    ' =========================================================

    Public Function PushJson(json As String, Optional profileName As String = "default") As String Implements IPushCOM.PushJson
        ' Flow: validate the input and profile, derive the document key, skip if the key is
        ' already logged, reuse any queued push id for the same key, send, then record success or
        ' (re)queue. Early validation failures return queued=false with an empty pushId.
        If String.IsNullOrWhiteSpace(json) Then
            Return MakeResult(False, "json is empty", False, "")
        End If

        ' 加载配置
        Dim profile = GetProfile(profileName)
        If profile Is Nothing Then
            Return MakeResult(False, "profile '" & profileName & "' not found", False, "")
        End If

        Dim url As String = SafeStr(profile("url"))
        If String.IsNullOrWhiteSpace(url) Then
            Return MakeResult(False, "url is empty", False, "")
        End If

        ' 提取文档号
        Dim declId As String = ExtractDeclarationId(json)
        ' Fallback key: a payload with neither entryId nor cusCiqNo is keyed by the first 16 of
        ' its 64 hex SHA-256 digits. Byte-identical payloads then dedupe, but any whitespace
        ' change gives a new key.
        If String.IsNullOrWhiteSpace(declId) Then
            ' 如果无法提取文档号，使用 JSON 的 SHA256 前 16 位作为 key
            declId = ComputeSha256(json).Substring(0, 16)
        End If

        ' 生成推送标识
        Dim pushId As String = declId

        ' 查重
        If IsDeclarationSent(declId) Then
            ' 查找已记录的推送标识
            Dim sentInfo = GetSentInfo(declId)
            ' The sent log is keyed by document id alone, so a document already sent through any
            ' profile is reported as a successful skip and nothing is posted.
            Return MakeSkippedResult(pushId, "duplicate", sentInfo)
        End If

        ' 查找是否已有同文档号的排队记录（保持同一推送标识）
        Dim queuedPushId As String = FindQueuedByDeclId(declId)
        ' Reusing the queued push id makes a fresh push overwrite the existing queue files instead
        ' of adding a second entry for the same document.
        If queuedPushId <> "" Then
            pushId = queuedPushId
        End If

        ' 获取 auth 配置
        Dim authObj = TryCast(profile("auth"), JObject)

        ' 发送
        Dim sendResult = SendHttp(url, json, authObj)

        ' Only a 2xx response reaches this branch; every other outcome goes to the queue.
        If sendResult.Success Then
            ' 成功：记录 + 移出队列
            RecordSent(declId, pushId, profileName, json.Length)
            ' Recording before removal means a document that succeeds is both in the sent log and
            ' gone from the queue.
            RemoveFromQueue(pushId)
            Return MakeResult(True, "", False, pushId, sendResult.StatusCode, sendResult.ResponseBody)
        Else
            ' 失败：入队
            Dim currentRetryCount = 0
            ' Only the stored retryCount carries over, and Enqueue writes it unchanged. A failed
            ' direct push therefore does not add a retry; only RetryPending increments the count.
            Dim meta = LoadQueueMeta(pushId)
            If meta IsNot Nothing Then
                currentRetryCount = SafeInt(meta("retryCount"))
            End If
            Try
                ' If storing the queue entry throws, the result reports queued=false and appends
                ' the storage error to the send error.
                Enqueue(pushId, declId, profileName, url, authObj, json, sendResult.ErrorMessage, currentRetryCount)
            Catch ex As Exception
                Return MakeResult(False, sendResult.ErrorMessage & "; queue: " & ex.Message, False, pushId)
            End Try
            ' queued=true means the payload is on disk for RetryPending, RetryAllPending or the
            ' automatic retry at construction.
            Return MakeResult(False, sendResult.ErrorMessage, True, pushId)
        End If
    End Function

    ''' <summary>
    ''' Accepts a ListCOM, a string array, any other Array, or a single string. Any other type, or
    ''' Nothing, leaves the list empty, so the result has total 0.
    ''' </summary>
    Public Function PushJsonBatch(jsonItems As Object, Optional profileName As String = "default") As String Implements IPushCOM.PushJsonBatch
        Dim items As New List(Of String)

        ' 支持多种输入类型
        If jsonItems IsNot Nothing Then
            If TypeOf jsonItems Is ListCOM.ListCOM Then
                Dim list = CType(jsonItems, ListCOM.ListCOM)
                ' ListCOM indexes from 0.
                For idx = 0 To list.Count - 1
                    items.Add(CType(list.Item(idx), String))
                Next
            ElseIf TypeOf jsonItems Is String() Then
                items.AddRange(CType(jsonItems, String()))
            ElseIf TypeOf jsonItems Is Array Then
                ' Elements of a non-string array, such as a COM variant array, are converted one
                ' at a time with CType.
                For Each item In CType(jsonItems, Array)
                    items.Add(CType(item, String))
                Next
            ElseIf TypeOf jsonItems Is String Then
                items.Add(CType(jsonItems, String))
            End If
        End If

        Dim total = items.Count
        Dim successCount = 0
        Dim skippedCount = 0
        Dim failedCount = 0
        Dim details As New JArray()

        ' Items go through PushJson one after another, so dedup, queueing and logging apply per
        ' item. An earlier item in the same batch can turn a later duplicate into a skip.
        For Each item In items
            Dim resultStr = PushJson(item, profileName)
            Dim resultObj = JObject.Parse(resultStr)
            details.Add(resultObj)

            ' Classification: success and skipped both true counts as skipped; success true with
            ' skipped false counts as success; success false, queued or not, counts as failed. So
            ' total = success + skipped + failed.
            If SafeBool(resultObj("success")) Then
                If SafeBool(resultObj("skipped")) Then
                    skippedCount += 1
                Else
                    successCount += 1
                End If
            Else
                failedCount += 1
            End If
        Next

        Dim batchResult As New JObject(
            New JProperty("total", total),
            New JProperty("success", successCount),
            New JProperty("skipped", skippedCount),
            New JProperty("failed", failedCount),
            New JProperty("details", details)
        )

        Return batchResult.ToString(Formatting.None)
    End Function

    ''' <summary>
    ''' Posts a fixed {"test":true} body to the profile's real endpoint with its auth, bypassing the
    ''' sent log and the queue entirely.
    ''' </summary>
    Public Function TestConnection(profileName As String) As String Implements IPushCOM.TestConnection
        Dim profile = GetProfile(profileName)
        If profile Is Nothing Then
            Return MakeResult(False, "profile '" & profileName & "' not found", False, "")
        End If

        ' An empty URL is not checked here. WebRequest.Create then throws inside SendHttp, and the
        ' failure comes back as an error result.
        Dim url As String = SafeStr(profile("url"))
        Dim authObj = TryCast(profile("auth"), JObject)

        ' 发送一个简单的测试 JSON
        Dim testJson As String = "{""test"":true}"

        ' Elapsed time covers connecting, writing the body and reading the whole response.
        Dim sw As New System.Diagnostics.Stopwatch()
        sw.Start()
        Dim sendResult = SendHttp(url, testJson, authObj)
        sw.Stop()

        Dim resObj As New JObject(
            New JProperty("success", sendResult.Success)
        )
        ' A success reports status, latency in milliseconds and the response body; a failure
        ' reports only the error text.
        If sendResult.Success Then
            resObj("status") = sendResult.StatusCode
            resObj("latencyMs") = sw.ElapsedMilliseconds
            resObj("response") = sendResult.ResponseBody
        Else
            resObj("error") = sendResult.ErrorMessage
        End If

        Return resObj.ToString(Formatting.None)
    End Function

    ' =========================================================
    '   离线队列管理
    ' =========================================================

    Public Function GetPendingQueue(Optional profileName As String = "") As ListCOM.ListCOM Implements IPushCOM.GetPendingQueue
        ' Returns each entry's raw .meta text, exhausted entries included. An empty profileName
        ' means no filter.
        Dim result As New ListCOM.ListCOM()
        Try
            Dim metaFiles = Directory.GetFiles(_queueDir, "*.meta")
            For Each metaFile In metaFiles
                Try
                    Dim metaJson As String = File.ReadAllText(metaFile, Encoding.UTF8)
                    Dim meta = JObject.Parse(metaJson)

                    ' 按 profileName 过滤
                    If profileName <> "" Then
                        Dim metaProfile = SafeStr(meta("profileName"))
                        ' The filter is an exact, case-sensitive match on the profile name stored
                        ' when the entry was queued.
                        If metaProfile <> profileName Then Continue For
                    End If

                    result.Add(metaJson)
                Catch ex As Exception
                    ' 损坏的队列条目，跳过
                End Try
            Next
        Catch ex As Exception
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Sends with the url and auth saved in the entry's meta file, not the current profile, so
    ''' later profile edits do not affect entries already queued.
    ''' </summary>
    Public Function RetryPending(pushId As String) As String Implements IPushCOM.RetryPending
        Dim metaPath As String = ""
        Dim jsonPath As String = ""
        Try
            ' QueueFilePath throws for an id that resolves outside the queue directory; that case
            ' is reported the same as a missing item.
            metaPath = QueueFilePath(pushId, ".meta")
            jsonPath = QueueFilePath(pushId, ".json")
        Catch ex As Exception
            Return MakeResult(False, "queue item not found", False, pushId)
        End Try

        ' Both files are required: the payload lives in .json, and the endpoint and retry state
        ' live in .meta.
        If Not File.Exists(metaPath) OrElse Not File.Exists(jsonPath) Then
            Return MakeResult(False, "queue item not found", False, pushId)
        End If

        Try
            Dim metaJson As String = File.ReadAllText(metaPath, Encoding.UTF8)
            Dim meta = JObject.Parse(metaJson)

            Dim json As String = File.ReadAllText(jsonPath, Encoding.UTF8)
            Dim url As String = SafeStr(meta("url"))
            Dim authObj = TryCast(meta("auth"), JObject)
            Dim retryCount As Integer = SafeInt(meta("retryCount"))

            ' 发送
            Dim sendResult = SendHttp(url, json, authObj)

            If sendResult.Success Then
                ' 成功：记录 + 移出队列
                Dim declId = SafeStr(meta("declId"))
                Dim profileName = SafeStr(meta("profileName"))
                ' An entry without a declId is removed from the queue but not logged, so later
                ' pushes of it are not deduplicated.
                If declId <> "" Then
                    RecordSent(declId, pushId, profileName, json.Length)
                End If
                RemoveFromQueue(pushId)
                Return MakeResult(True, "", False, pushId, sendResult.StatusCode, sendResult.ResponseBody)
            Else
                ' 失败：更新重试计数
                retryCount += 1
                meta("retryCount") = retryCount
                meta("lastError") = sendResult.ErrorMessage
                meta("lastRetryTime") = DateTime.Now.ToString("yyyy-MM-ddTHH:mm:ss")
                ' Example: a failure at retryCount 9 gives 10, which reaches MAX_RETRIES, so
                ' status becomes "exhausted" and nextRetryTime keeps its old value. A failure at 3
                ' gives 4, and nextRetryTime moves 30 minutes ahead.
                If retryCount >= MAX_RETRIES Then
                    meta("status") = "exhausted"
                Else
                    meta("nextRetryTime") = DateTime.Now.AddMinutes(RETRY_INTERVAL_MINUTES).ToString("yyyy-MM-ddTHH:mm:ss")
                End If
                ' Only the meta file is rewritten; the payload file stays as it was queued.
                File.WriteAllText(metaPath, meta.ToString(Formatting.None), Encoding.UTF8)
                Return MakeResult(False, sendResult.ErrorMessage, True, pushId)
            End If
        Catch ex As Exception
            ' Read or parse failures report queued=true because the entry's files are still on
            ' disk.
            Return MakeResult(False, ex.Message, True, pushId)
        End Try
    End Function

    ''' <summary>
    ''' Retries each non-exhausted queue entry in GetFiles order and collects every RetryPending
    ''' result.
    ''' </summary>
    Public Function RetryAllPending() As String Implements IPushCOM.RetryAllPending
        Dim queue = GetPendingQueue()
        Dim total = queue.Count
        Dim successCount = 0
        Dim failedCount = 0
        Dim details As New JArray()

        For i = 0 To total - 1
            Dim metaJson As String = CType(queue.Item(i), String)
            Dim meta = JObject.Parse(metaJson)
            Dim pushId = SafeStr(meta("pushId"))
            ' Entries without a pushId are counted in neither success nor failed, so total can
            ' exceed success + failed.
            If pushId = "" Then Continue For

            ' 只处理 status 不为 exhausted 的条目
            If SafeStr(meta("status")) = "exhausted" Then
                ' Exhausted entries are not sent; each is counted as failed with a
                ' "skipped":"exhausted" detail.
                failedCount += 1
                details.Add(New JObject(
                    New JProperty("pushId", pushId),
                    New JProperty("skipped", "exhausted")
                ))
                Continue For
            End If

            Dim result = RetryPending(pushId)
            Dim resObj = JObject.Parse(result)
            details.Add(resObj)
            If SafeBool(resObj("success")) Then
                successCount += 1
            Else
                failedCount += 1
            End If
        Next

        Dim retryResult As New JObject(
            New JProperty("total", total),
            New JProperty("success", successCount),
            New JProperty("failed", failedCount),
            New JProperty("details", details)
        )
        Return retryResult.ToString(Formatting.None)
    End Function

    ''' <summary>
    ''' Returns True even when neither file existed. Returns False only when the path check or a
    ''' delete throws.
    ''' </summary>
    Public Function DeleteFromQueue(pushId As String) As Boolean Implements IPushCOM.DeleteFromQueue
        Try
            Dim metaPath As String = QueueFilePath(pushId, ".meta")
            Dim jsonPath As String = QueueFilePath(pushId, ".json")
            If File.Exists(metaPath) Then File.Delete(metaPath)
            If File.Exists(jsonPath) Then File.Delete(jsonPath)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function ClearQueue() As Boolean Implements IPushCOM.ClearQueue
        Try
            ' Deletes every file in the queue directory, not just .json/.meta pairs. A failure
            ' partway leaves the remaining files and returns False.
            Dim files = Directory.GetFiles(_queueDir)
            For Each f In files
                File.Delete(f)
            Next
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Counts meta files that parse, exhausted ones included.
    ''' </summary>
    Public Function PendingCount(Optional profileName As String = "") As Integer Implements IPushCOM.PendingCount
        Dim q = GetPendingQueue(profileName)
        Return q.Count
    End Function

    ' =========================================================
    '   已推查重
    ' =========================================================

    Public Function IsAlreadySent(json As String, Optional profileName As String = "default") As String Implements IPushCOM.IsAlreadySent
        ' Uses the same key derivation as PushJson, so the answer matches whether PushJson would
        ' skip this payload.
        Dim declId As String = ExtractDeclarationId(json)
        If String.IsNullOrWhiteSpace(declId) Then
            declId = ComputeSha256(json).Substring(0, 16)
        End If

        If IsDeclarationSent(declId) Then
            Dim info = GetSentInfo(declId)
            Dim resObj As New JObject(New JProperty("sent", True))
            If info IsNot Nothing Then
                resObj("pushId") = SafeStr(info("pushId"))
                resObj("sentTime") = SafeStr(info("sentTime"))
            End If
            Return resObj.ToString(Formatting.None)
        Else
            Return "{""sent"":false}"
        End If
    End Function

    ''' <summary>
    ''' Dropping old records lets those documents be pushed again, because dedup only consults this
    ''' log.
    ''' </summary>
    Public Function CleanupSentLog(Optional retentionDays As Integer = SENT_LOG_RETENTION_DAYS) As Integer Implements IPushCOM.CleanupSentLog
        Try
            Dim log = LoadSentLog()
            Dim records = TryCast(log("records"), JObject)
            If records Is Nothing Then Return 0

            ' Example: with the default 30 and the clock at noon, any record stamped before noon
            ' thirty days earlier is removed.
            Dim cutoff = DateTime.Now.AddDays(-retentionDays)
            Dim removeCount = 0
            Dim keysToRemove As New List(Of String)

            For Each prop As JProperty In records.Properties
                Dim sentTimeStr = SafeStr(prop.Value("sentTime"))
                Dim sentTime As DateTime
                ' Records whose sentTime is missing or does not parse are kept.
                If DateTime.TryParse(sentTimeStr, sentTime) Then
                    If sentTime < cutoff Then
                        keysToRemove.Add(prop.Name)
                    End If
                End If
            Next

            ' Keys are collected first because removing properties while enumerating
            ' records.Properties would change the collection during the loop.
            For Each key In keysToRemove
                records.Remove(key)
                removeCount += 1
            Next

            ' The log is rewritten even when nothing was removed.
            SaveSentLog(log)
            Return removeCount
        Catch ex As Exception
            Return 0
        End Try
    End Function

    ' =========================================================
    '   内部方法
    ' =========================================================

    ' --- 加载配置文件 ---
    Private Function LoadConfigFile() As JObject
        ' A missing file yields an in-memory default that is not written; it reaches disk only
        ' when a caller saves.
        If Not File.Exists(_configPath) Then
            Dim defaultConfig As New JObject(
                New JProperty("profiles", New JObject()),
                New JProperty("settings", New JObject(
                    New JProperty("maxRetries", MAX_RETRIES),
                    New JProperty("retryIntervalMinutes", RETRY_INTERVAL_MINUTES),
                    New JProperty("queueRetentionDays", QUEUE_RETENTION_DAYS)
                ))
            )
            Return defaultConfig
        End If

        ' A corrupt file is treated as an empty config, so the next SaveConfigFile overwrites it
        ' and the unreadable profiles are gone.
        Try
            Dim json As String = File.ReadAllText(_configPath, Encoding.UTF8)
            Return JObject.Parse(json)
        Catch ex As Exception
            ' 配置文件损坏，返回默认空配置
            Return New JObject(
                New JProperty("profiles", New JObject()),
                New JProperty("settings", New JObject())
            )
        End Try
    End Function

    ' --- 保存配置文件 ---
    Private Sub SaveConfigFile(config As JObject)
        ' Replaces the whole file in one call with indented JSON.
        File.WriteAllText(_configPath, config.ToString(Formatting.Indented), Encoding.UTF8)
    End Sub

    ' --- 获取指定 profile 的配置对象 ---
    Private Function GetProfile(profileName As String) As JObject
        ' Reads the config fresh on each call. Returns Nothing when the name is absent or its
        ' value is not an object.
        Dim config = LoadConfigFile()
        Dim profiles = TryCast(config("profiles"), JObject)
        If profiles Is Nothing Then Return Nothing
        Return TryCast(profiles(profileName), JObject)
    End Function

    ' --- HTTP 发送（核心方法） ---
    Private Function SendHttp(url As String, body As String, auth As JObject) As SendResult
        ' SendResult starts as a failure with status 0, so any path that throws before a response
        ' leaves status 0.
        Dim sr As New SendResult()

        Try
            Dim request As HttpWebRequest = CType(WebRequest.Create(url), HttpWebRequest)
            request.Method = "POST"
            request.ContentType = "application/json"
            request.Timeout = HTTP_TIMEOUT_SECONDS * 1000
            request.ReadWriteTimeout = HTTP_TIMEOUT_SECONDS * 1000

            ' --- 解析 Authorization ---
            If auth IsNot Nothing Then
                ' Type matching ignores case: "ApiKey", "APIKEY" and "apikey" all select the
                ' header branch.
                Dim authType As String = SafeStr(auth("type")).ToLower()

                If authType = "apikey" Then
                    Dim headerName As String = SafeStr(auth("header"))
                    ' The apikey header name defaults to X-API-Key. An empty value sends no header
                    ' at all.
                    If String.IsNullOrWhiteSpace(headerName) Then headerName = "X-API-Key"
                    Dim headerValue As String = SafeStr(auth("value"))
                    If headerValue <> "" Then
                        request.Headers(headerName) = headerValue
                    End If

                ElseIf authType = "basic" Then
                    Dim user As String = SafeStr(auth("user"))
                    Dim pass As String = SafeStr(auth("pass"))
                    ' For basic auth, user and pass are joined by a colon, UTF-8 encoded, and
                    ' base64-encoded into the standard Basic scheme.
                    Dim credBytes As Byte() = Encoding.UTF8.GetBytes(user & ":" & pass)
                    Dim credB64 As String = Convert.ToBase64String(credBytes)
                    request.Headers("Authorization") = "Basic " & credB64

                ElseIf authType = "bearer" Then
                    Dim token As String = SafeStr(auth("token"))
                    ' The bearer header is sent even when the token is empty, giving just "Bearer
                    ' ".
                    request.Headers("Authorization") = "Bearer " & token

                ElseIf authType = "none" OrElse authType = "" Then
                    ' 无认证
                Else
                    ' 未知认证类型，静默忽略
                End If
            End If

            ' --- 写入 body ---
            Dim bodyBytes As Byte() = Encoding.UTF8.GetBytes(body)
            ' ContentLength is the UTF-8 byte count, not the character count, so a CJK character
            ' counts as three bytes.
            request.ContentLength = bodyBytes.Length

            ' The body must be written and its stream closed before GetResponse is called.
            Using reqStream As Stream = request.GetRequestStream()
                reqStream.Write(bodyBytes, 0, bodyBytes.Length)
            End Using

            ' --- 读取响应 ---
            Using response As HttpWebResponse = CType(request.GetResponse(), HttpWebResponse)
                sr.StatusCode = CInt(response.StatusCode)

                Using respStream As New StreamReader(response.GetResponseStream(), Encoding.UTF8)
                    sr.ResponseBody = respStream.ReadToEnd()
                End Using

                ' Only 2xx counts as success. GetResponse raises WebException for 4xx and 5xx,
                ' which is handled below, so this check mostly sees other non-2xx codes.
                sr.Success = (CInt(response.StatusCode) >= 200 AndAlso CInt(response.StatusCode) < 300)
                If Not sr.Success Then
                    sr.ErrorMessage = "HTTP " & sr.StatusCode & ": " & sr.ResponseBody
                End If
            End Using

        Catch webEx As WebException
            sr.Success = False
            ' When the server answered, ExtractWebError fills in the status code and body.
            ' Timeouts and connection failures leave status 0 with the exception message.
            sr.ErrorMessage = ExtractWebError(webEx, sr)
        Catch ex As Exception
            sr.Success = False
            sr.ErrorMessage = ex.Message
        End Try

        Return sr
    End Function

    ' --- 提取 WebException 详情 ---
    Private Function ExtractWebError(wex As WebException, ByRef sr As SendResult) As String
        ' Example: a 500 reply with body "oops" sets sr.StatusCode to 500 and returns "HTTP 500:
        ' oops". A failure while reading the error body falls back to the exception message.
        Try
            If wex.Response IsNot Nothing Then
                ' Disposing the error response releases its connection.
                Using errResp As HttpWebResponse = CType(wex.Response, HttpWebResponse)
                    sr.StatusCode = CInt(errResp.StatusCode)
                    Using reader As New StreamReader(errResp.GetResponseStream(), Encoding.UTF8)
                        Dim body As String = reader.ReadToEnd()
                        Return "HTTP " & CInt(errResp.StatusCode) & ": " & body
                    End Using
                End Using
            End If
            Return wex.Message
        Catch
            Return wex.Message
        End Try
    End Function

    ' --- 已推记录管理 ---
    Private Function LoadSentLog() As JObject
        ' A missing or corrupt log acts as empty, so every document then counts as unsent.
        If Not File.Exists(_sentLogPath) Then
            Return New JObject(New JProperty("records", New JObject()))
        End If
        Try
            Dim json As String = File.ReadAllText(_sentLogPath, Encoding.UTF8)
            Return JObject.Parse(json)
        Catch ex As Exception
            Return New JObject(New JProperty("records", New JObject()))
        End Try
    End Function

    Private Sub SaveSentLog(log As JObject)
        File.WriteAllText(_sentLogPath, log.ToString(Formatting.Indented), Encoding.UTF8)
    End Sub

    ''' <summary>
    ''' Rereads the whole log on each check; lookup is by exact, case-sensitive key.
    ''' </summary>
    Private Function IsDeclarationSent(declId As String) As Boolean
        Dim log = LoadSentLog()
        Dim records = TryCast(log("records"), JObject)
        If records Is Nothing Then Return False
        Return records.ContainsKey(declId)
    End Function

    Private Function GetSentInfo(declId As String) As JObject
        Dim log = LoadSentLog()
        Dim records = TryCast(log("records"), JObject)
        If records Is Nothing Then Return Nothing
        Return TryCast(records(declId), JObject)
    End Function

    ''' <summary>
    ''' Loads, modifies and saves the whole log. An existing record for the same declId is replaced,
    ''' which refreshes its sentTime.
    ''' </summary>
    Private Sub RecordSent(declId As String, pushId As String, profileName As String, jsonLength As Integer)
        Dim log = LoadSentLog()
        Dim records = TryCast(log("records"), JObject)
        If records Is Nothing Then
            records = New JObject()
            log("records") = records
        End If

        ' sentTime is local time without an offset, in a form CleanupSentLog parses back with
        ' DateTime.TryParse.
        records(declId) = New JObject(
            New JProperty("pushId", pushId),
            New JProperty("profileName", profileName),
            New JProperty("jsonLength", jsonLength),
            New JProperty("sentTime", DateTime.Now.ToString("yyyy-MM-ddTHH:mm:ss"))
        )

        SaveSentLog(log)
    End Sub

    ' --- 队列操作 ---
    Private Function QueueFilePath(pushId As String, extension As String) As String
        ' The root is normalized to exactly one trailing separator, so a sibling folder such as
        ' "queue2" cannot pass the prefix check.
        Dim root As String = Path.GetFullPath(_queueDir).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar
        Dim full As String = Path.GetFullPath(Path.Combine(_queueDir, pushId & extension))
        ' Example: pushId "..\config" resolves to the push folder itself, fails this test and
        ' throws ArgumentException. Callers turn that into "not found", Nothing or False.
        If Not full.StartsWith(root, StringComparison.OrdinalIgnoreCase) Then
            Throw New ArgumentException("invalid pushId", "pushId")
        End If
        Return full
    End Function

    ''' <summary>
    ''' Writes, or overwrites, the file pair for pushId. The payload is written first and the meta
    ''' last, and other methods find entries only through .meta files.
    ''' </summary>
    Private Sub Enqueue(pushId As String, declId As String, profileName As String, url As String, auth As JObject, json As String, lastError As String, existingRetryCount As Integer)
        Try
            Dim jsonPath As String = QueueFilePath(pushId, ".json")
            Dim metaPath As String = QueueFilePath(pushId, ".meta")

            ' 写入 JSON 文件
            File.WriteAllText(jsonPath, json, Encoding.UTF8)

            ' A null auth is stored as type none, so queued meta always holds an auth object.
            Dim authObj As JObject = If(auth, New JObject(New JProperty("type", "none")))

            Dim meta As New JObject(
                New JProperty("pushId", pushId),
                New JProperty("declId", declId),
                New JProperty("profileName", profileName),
                New JProperty("url", url),
                New JProperty("auth", authObj),
                New JProperty("jsonLength", json.Length),
                New JProperty("retryCount", existingRetryCount),
                New JProperty("lastError", lastError),
                New JProperty("createdTime", DateTime.Now.ToString("yyyy-MM-ddTHH:mm:ss")),
                New JProperty("nextRetryTime", DateTime.Now.AddMinutes(RETRY_INTERVAL_MINUTES).ToString("yyyy-MM-ddTHH:mm:ss")),
                New JProperty("status", "pending")
            )
            ' Each call resets status to "pending" and sets createdTime to now and nextRetryTime
            ' 30 minutes later, even when replacing an existing entry.
            File.WriteAllText(metaPath, meta.ToString(Formatting.Indented), Encoding.UTF8)
        Catch ex As Exception
            ' 队列存储失败交由调用方处理
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Called after successful sends; delete errors are swallowed so the success result still
    ''' stands.
    ''' </summary>
    Private Sub RemoveFromQueue(pushId As String)
        Try
            Dim metaPath As String = QueueFilePath(pushId, ".meta")
            Dim jsonPath As String = QueueFilePath(pushId, ".json")
            If File.Exists(metaPath) Then File.Delete(metaPath)
            If File.Exists(jsonPath) Then File.Delete(jsonPath)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Returns Nothing for an invalid id, a missing file or unreadable JSON, and PushJson then
    ''' starts retryCount at 0.
    ''' </summary>
    Private Function LoadQueueMeta(pushId As String) As JObject
        Dim metaPath As String
        Try
            metaPath = QueueFilePath(pushId, ".meta")
        Catch ex As Exception
            Return Nothing
        End Try
        If Not File.Exists(metaPath) Then Return Nothing
        Try
            Dim json As String = File.ReadAllText(metaPath, Encoding.UTF8)
            Return JObject.Parse(json)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ' --- 查找队列中已有同一文档号的推送标识 ---
    Private Function FindQueuedByDeclId(declId As String) As String
        ' Scans every meta file and returns the first matching pushId in GetFiles order. Returns
        ' "" when nothing matches or the directory cannot be read.
        Try
            Dim metaFiles = Directory.GetFiles(_queueDir, "*.meta")
            For Each metaFile In metaFiles
                Try
                    Dim metaJson As String = File.ReadAllText(metaFile, Encoding.UTF8)
                    Dim meta = JObject.Parse(metaJson)
                    Dim metaDeclId = SafeStr(meta("declId"))
                    If metaDeclId = declId Then
                        Return SafeStr(meta("pushId"))
                    End If
                Catch ex2 As Exception
                    ' 损坏的队列条目，跳过
                End Try
            Next
        Catch ex As Exception
        End Try
        Return ""
    End Function

    ' --- 自动重试队列 ---
    Private Sub AutoRetryQueue()
        ' Runs only from the constructor and skips exhausted entries and those with an unparsable
        ' or future nextRetryTime. Example: an entry queued at 10:00 is due at 10:30, so an
        ' instance created at 10:29 leaves it and one created at 10:31 retries it.
        Try
            Dim metaFiles = Directory.GetFiles(_queueDir, "*.meta")
            For Each metaFile In metaFiles
                Try
                    Dim metaJson As String = File.ReadAllText(metaFile, Encoding.UTF8)
                    Dim meta = JObject.Parse(metaJson)
                    Dim status = SafeStr(meta("status"))
                    If status = "exhausted" Then Continue For

                    Dim nextRetry = SafeStr(meta("nextRetryTime"))
                    Dim nextRetryDt As DateTime
                    If DateTime.TryParse(nextRetry, nextRetryDt) Then
                        If nextRetryDt <= DateTime.Now Then
                            ' 到期，自动重试
                            Dim pushId = SafeStr(meta("pushId"))
                            If pushId <> "" Then
                                ' RetryPending may rewrite or delete the file just read. GetFiles
                                ' already returned an array, so the loop carries on over the
                                ' remaining names.
                                RetryPending(pushId)
                            End If
                        End If
                    End If
                Catch ex2 As Exception
                End Try
            Next
        Catch ex As Exception
        End Try
    End Sub

    ' --- 从 JSON 提取文档号 ---
    Private Function ExtractDeclarationId(json As String) As String
        If String.IsNullOrWhiteSpace(json) Then Return ""

        Try
            ' Input that is not JSON throws and falls through to the empty result, so PushJson
            ' falls back to the hash key.
            Dim jtok = JToken.Parse(json)

            ' 尝试直接从 entryId 取值
            Dim val As JToken = Nothing
            ' Lookup order: top-level entryId, then top-level cusCiqNo, then for an array the
            ' first element's entryId and then cusCiqNo. Example: {"entryId":" ","cusCiqNo":"X1"}
            ' has a blank entryId, so the result is "X1".
            If TypeOf jtok Is JObject Then val = jtok.SelectToken("entryId")
            If val IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(val.ToString()) Then
                Return val.ToString().Trim()
            End If

            ' 尝试 cusCiqNo
            val = Nothing
            If TypeOf jtok Is JObject Then val = jtok.SelectToken("cusCiqNo")
            If val IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(val.ToString()) Then
                Return val.ToString().Trim()
            End If

            ' 尝试从数组中取第一条
            If TypeOf jtok Is JArray AndAlso CType(jtok, JArray).Count > 0 Then
                ' Only the first array element is examined; later elements never affect the key.
                Dim first = TryCast(CType(jtok, JArray)(0), JObject)
                If first IsNot Nothing Then
                    val = first.SelectToken("entryId")
                    If val IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(val.ToString()) Then
                        Return val.ToString().Trim()
                    End If
                    val = first.SelectToken("cusCiqNo")
                    If val IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(val.ToString()) Then
                        Return val.ToString().Trim()
                    End If
                End If
            End If
        Catch ex As Exception
        End Try

        Return ""
    End Function

    ' --- SHA256 ---
    Private Function ComputeSha256(input As String) As String
        ' Builds the lowercase hex digest, two characters per byte, so SHA-256's 32 bytes give 64
        ' characters.
        Using sha As System.Security.Cryptography.SHA256 = System.Security.Cryptography.SHA256.Create()
            Dim bytes As Byte() = Encoding.UTF8.GetBytes(input)
            Dim hash As Byte() = sha.ComputeHash(bytes)
            Dim sb As New StringBuilder()
            For Each b In hash
                sb.Append(b.ToString("x2"))
            Next
            Return sb.ToString()
        End Using
    End Function

    ' --- 辅助方法 ---
    Private Function MakeResult(success As Boolean, errorMsg As String, queued As Boolean, pushId As String, Optional status As Integer = 0, Optional response As String = "") As String
        ' Success gives {success, pushId, skipped:false, status, response}; failure gives
        ' {success, pushId, error, queued}. status defaults to 0.
        Dim obj As New JObject(
            New JProperty("success", success),
            New JProperty("pushId", pushId)
        )
        If success Then
            obj("skipped") = False
            obj("status") = status
            obj("response") = response
        Else
            obj("error") = errorMsg
            obj("queued") = queued
        End If
        Return obj.ToString(Formatting.None)
    End Function

    ''' <summary>
    ''' A skip counts as a success with skipped true. sentTime is copied from the earlier log record
    ''' when one exists.
    ''' </summary>
    Private Function MakeSkippedResult(pushId As String, reason As String, sentInfo As JObject) As String
        Dim obj As New JObject(
            New JProperty("success", True),
            New JProperty("skipped", True),
            New JProperty("reason", reason),
            New JProperty("pushId", pushId)
        )
        If sentInfo IsNot Nothing Then
            obj("sentTime") = SafeStr(sentInfo("sentTime"))
        End If
        Return obj.ToString(Formatting.None)
    End Function

    Private Function SafeStr(token As JToken) As String
        If token Is Nothing Then Return ""
        ' ToString on a string JValue yields the raw text without quotes; on an object or array it
        ' yields indented JSON.
        Return token.ToString()
    End Function

    Private Function SafeInt(token As JToken) As Integer
        If token Is Nothing Then Return 0
        Dim val As Integer
        ' Examples: 3 or "3" gives 3; a missing token, "abc" or 3.5 gives 0.
        If Integer.TryParse(token.ToString(), val) Then Return val
        Return 0
    End Function

    Private Function SafeBool(token As JToken) As Boolean
        If token Is Nothing Then Return False
        Dim s As String = token.ToString().ToLower()
        ' JSON true prints as "True", which lowercases to "true". 1 and "1" also count; anything
        ' else is False.
        Return s = "true" OrElse s = "1"
    End Function

    ' --- 内部 SendResult 类 ---
    Private Class SendResult
        ''' <summary>
        ''' These defaults describe a failed send with no status, which SendHttp overwrites as the
        ''' request progresses.
        ''' </summary>
        Public Property Success As Boolean = False
        Public Property StatusCode As Integer = 0
        Public Property ResponseBody As String = ""
        Public Property ErrorMessage As String = ""
    End Class
End Class
End Namespace
