' Keeps a two-dimensional table of cells in sync between an Excel sheet, a gzip-compressed JSON
' file per table under the user's application data folder, and a remote HTTP endpoint. Reads go
' through three tiers in turn: the in-memory array, then the disk file, then a cloud download. A
' hit in memory or on disk also starts a background version check that may replace both copies.
' Pushes serialize the cells column by column, gzip and Base64 them, attach a SHA-256 of the JSON
' text, and post them; the local file is rewritten as well. All state (current table, file path,
' version, cached array) belongs to one instance, and switching tables through any method's
' tableName argument clears the cached array and the version.
Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Text
Imports System.Runtime.InteropServices
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Security.Cryptography
Imports VelreDex.VelreDex

Namespace CDPWebSocket
''' <summary>
''' Exposed to COM under a fixed GUID and ProgId, so callers use it through ICloudTableSync. An
''' instance tracks one table at a time, and most public methods take an optional table name that
''' retargets the instance before they run.
''' </summary>
<ComVisible(True)>
<Guid("5639CA48-B5C8-469E-8E2C-1FA63892E97A")>
<ClassInterface(ClassInterfaceType.None)>
<ProgId("VelreDex.CloudTableSync")>
Public Class CloudTableSync
    Implements ICloudTableSync

    Private _tableName As String
    Private _localJsonPath As String
    Private ReadOnly _phpFile As String = "table_sync.php"
    Private ReadOnly _baseUrl As String = "https://table-sync.example/lw/"
    ''' <summary>
    ''' True while a background check runs. StartBackgroundSync uses it to refuse to start a second
    ''' one.
    ''' </summary>
    Private _syncing As Boolean = False
    ''' <summary>
    ''' Only LoadFromCloud sets this, and ClearCache resets it to empty. Data loaded from the disk
    ''' file leaves it empty, so a later update check sends an empty version.
    ''' </summary>
    Private _localVersion As String = ""
    ''' <summary>
    ''' In-memory copy returned by GetData. PushFromExcel and PushData write disk and cloud but
    ''' leave this field as it was.
    ''' </summary>
    Private _cachedDataArray As Object(,)
    Private _mExcel As New Global.VelreDex.ExcelHelper.ExcelHelper

    ''' <summary>
    ''' Parameterless constructor for COM activation. The table stays unset until Create is called
    ''' or a method receives a non-blank tableName.
    ''' </summary>
    Public Sub New()
    End Sub

    Public Sub New(tableName As String)
        InitInternal(ResolveTableName(tableName))
    End Sub

    Public Sub Create(tableName As String) Implements ICloudTableSync.Create
        InitInternal(ResolveTableName(tableName))
    End Sub

    ''' <summary>
    ''' Only sets the name and the derived cache path. Callers that switch tables call ClearCache
    ''' first, so the previous table's array and version are not kept.
    ''' </summary>
    Private Sub InitInternal(tableName As String)
        _tableName = tableName
        ' The cache lives at ApplicationData\VelreDex\<table>.json.gz, one file per table name.
        _localJsonPath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "VelreDex", tableName & ".json.gz")
    End Sub

    ''' <summary>
    ''' Maps user input to a canonical table key: trimmed, lowercased, then matched against aliases.
    ''' For example " Params " becomes "params" and then "customs_params", and "5" becomes
    ''' "ie_tariff". Blank or Nothing gives "". Unknown names pass through lowercased, so any table
    ''' key the server accepts still works.
    ''' </summary>
    Private Function ResolveTableName(tableName As Object) As String
        If tableName Is Nothing Then Return ""
        Dim name As String = CStr(tableName).Trim()
        If name = "" Then Return ""

        ' Canonical keys return unchanged, apart from lowercasing, before the alias table is
        ' consulted.
        Select Case name.ToLower()
            Case "customs_params"
                Return name.ToLower()
            Case "hs_code_unit"
                Return name.ToLower()
            Case "custom_logic"
                Return name.ToLower()
            Case "trn_json"
                Return name.ToLower()
            Case "ie_tariff"
                Return name.ToLower()
            Case "tariff_notes"
                Return name.ToLower()
            Case "chemicals_hs"
                Return name.ToLower()
        End Select

        Select Case name.ToLower()
            Case "1", "常用通关参数查询转换", "通关", "通关参数", "参数", "params"
                Return "customs_params"
            Case "2", "税号对应单位", "税号", "单位", "hscode"
                Return "hs_code_unit"
            Case "3", "自定义逻辑", "逻辑", "logic"
                Return "custom_logic"
            Case "4", "转关单json", "转关", "转关单", "trn"
                Return "trn_json"
            Case "5", "2026税则", "2027税则", "2028税则", "2029税则", "税则", "进出口税则"
                Return "ie_tariff"
            Case "6", "税则注释", "注释", "notes"
                Return "tariff_notes"
            Case "7", "化学品hs", "化学品", "hs"
                Return "chemicals_hs"
            Case Else
                Return name.ToLower()
        End Select
    End Function

    ''' <summary>
    ''' With no tableName, the active worksheet's name is used as an alias, so a sheet named "税号"
    ''' targets hs_code_unit. Any exception, including a non-array range result, becomes a "推送失败"
    ''' message instead of reaching the COM caller.
    ''' </summary>
    Public Function PushFromExcel(Optional tableName As Object = Nothing) As String Implements ICloudTableSync.PushFromExcel
        Try
            If tableName Is Nothing OrElse CStr(tableName).Trim() = "" Then
                Dim sheetName As String = ""
                Try
                    ' A failing sheet-name lookup is swallowed here. The blank check below then
                    ' turns it into an error message.
                    sheetName = _mExcel.GetWorkSheetName("excel", "", "", "")
                Catch
                End Try
                If String.IsNullOrWhiteSpace(sheetName) Then
                    Return "错误：未传入 tableName 且无法读取当前工作表名"
                Else
                    Dim resolved = ResolveTableName(sheetName)
                    ' Resolving to the table already in use keeps the cached array and version. A
                    ' blank resolution leaves the current table in place.
                    If resolved <> "" AndAlso resolved <> _tableName Then
                        ClearCache()
                        InitInternal(resolved)
                    End If
                End If
            Else
                EnsureTableName(tableName)
            End If
            Dim dataRange As Global.VelreDex.RangeCOM.RangeCOM = _mExcel.GetDataRange("excel", 1, 1, "", "", "")
            If dataRange Is Nothing OrElse dataRange.GetInternalRange() Is Nothing Then
                Return "错误：未找到当前工作表数据区域，请先打开目标工作表！"
            End If
            Dim dataArray = dataRange.To2DArray(Nothing)
            If dataArray Is Nothing Then Return "错误：读取区域数据为空"
            Dim data As Object(,) = DirectCast(dataArray, Object(,))
            Dim rowCount = data.GetLength(0)
            Dim colCount = data.GetLength(1)
            ' PushToCloud reports failure as text rather than throwing, so the local save below
            ' runs whatever the server answered.
            Dim result = PushToCloud(data)
            SaveToLocal(data)
            Return $"推送完成！{rowCount}×{colCount}" & vbCrLf & $"云端响应: {result}"
        Catch ex As Exception
            Return $"推送失败: {ex.Message}"
        End Try

    End Function

    ''' <summary>
    ''' Retargets the table before validating data, so a call with Nothing data still switches
    ''' tables. The DirectCast requires a true 2-D Object array; anything else lands in the Catch.
    ''' </summary>
    Public Function PushData(data As Object, Optional tableName As Object = Nothing) As String Implements ICloudTableSync.PushData
        Try
            EnsureTableName(tableName)
            If data Is Nothing Then Return "错误：数据为空"
            Dim typed As Object(,) = DirectCast(data, Object(,))
            Dim result = PushToCloud(typed)
            SaveToLocal(typed)
            Dim rowCount = typed.GetLength(0)
            Dim colCount = typed.GetLength(1)
            Return $"推送完成！{rowCount}×{colCount}" & vbCrLf & $"云端响应: {result}"
        Catch ex As Exception
            Return $"推送失败: {ex.Message}"
        End Try
    End Function

    ''' <summary>
    ''' Memory first, then disk, then cloud. Memory and disk hits return at once and start a
    ''' background update check. A cloud hit is also written to disk. Returns Nothing only when all
    ''' three fail. The check's result reaches callers on a later call, not this one.
    ''' </summary>
    Public Function GetData(Optional tableName As Object = Nothing) As Object Implements ICloudTableSync.GetData
        EnsureTableName(tableName)
        If _cachedDataArray IsNot Nothing Then
            StartBackgroundSync()
            Return _cachedDataArray
        End If
        Dim loaded = LoadFromLocal()
        If loaded IsNot Nothing Then
            _cachedDataArray = loaded
            StartBackgroundSync()
            Return loaded
        End If
        Dim loadedFromCloud = LoadFromCloud()
        If loadedFromCloud IsNot Nothing Then
            _cachedDataArray = loadedFromCloud
            SaveToLocal(loadedFromCloud)
            Return loadedFromCloud
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' GetData is called without an argument, because the table has already been set here. When
    ''' every tier is empty, the current sheet's data region becomes the table: it is cached, pushed
    ''' and saved. Any failure in that fallback returns Nothing.
    ''' </summary>
    Public Function GetDataWithFallback(Optional tableName As Object = Nothing) As Object Implements ICloudTableSync.GetDataWithFallback
        EnsureTableName(tableName)
        Dim fromSync = GetData()
        If fromSync IsNot Nothing Then Return fromSync
        Try
            Dim dataRange As Global.VelreDex.RangeCOM.RangeCOM = _mExcel.GetDataRange("excel", 1, 1, "", "", "")
            If dataRange Is Nothing OrElse dataRange.GetInternalRange() Is Nothing Then Return Nothing
            Dim dataArray = dataRange.To2DArray(Nothing)
            If dataArray Is Nothing Then Return Nothing
            Dim data As Object(,) = DirectCast(dataArray, Object(,))
            _cachedDataArray = data
            PushToCloud(data)
            SaveToLocal(data)
            Return data
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Mode 3 asks the server whether a newer version than _localVersion exists. It only reports;
    ''' nothing is downloaded.
    ''' </summary>
    Public Function CheckUpdate(Optional tableName As Object = Nothing) As String Implements ICloudTableSync.CheckUpdate
        Try
            EnsureTableName(tableName)
            Dim client = New WebApiClient(_baseUrl, 30000)
            Dim parameters = New Global.VelreDex.DictionaryCOM.DictionaryCOM()
            parameters.Add("mode", "3", False)
            parameters.Add("table", _tableName, False)
            parameters.Add("version", _localVersion, False)
            Dim result = client.GetJson(_phpFile, parameters)
            If result IsNot Nothing Then
                Dim ok = result("ok")
                Dim isOk As Boolean = False
                ' TryParse on the string form accepts "True" or "true". A value such as "1" leaves
                ' isOk False, and the method then reports "检查失败".
                If ok IsNot Nothing Then Boolean.TryParse(CStr(ok), isOk)
                If isOk Then
                    Dim hasUpdate = result("has_update")
                    Dim updateAvailable As Boolean = False
                    If hasUpdate IsNot Nothing Then Boolean.TryParse(CStr(hasUpdate), updateAvailable)
                    Dim latestVersion = CStr(result("latest_version"))
                    Return $"当前版本={_localVersion}, 最新版本={latestVersion}, 有更新={updateAvailable}"
                End If
            End If
            Return "检查失败"
        Catch ex As Exception
            Return $"检查异常: {ex.Message}"
        End Try

    End Function

    ''' <summary>
    ''' Returns "" right after a table switch, or when the data came from memory or disk only. A
    ''' value appears only after a successful cloud load.
    ''' </summary>
    Public Function GetLocalVersion(Optional tableName As Object = Nothing) As String Implements ICloudTableSync.GetLocalVersion
        EnsureTableName(tableName)
        Return _localVersion
    End Function

    ''' <summary>
    ''' A blank or missing argument keeps the current table. A different resolved name clears the
    ''' memory cache and version. Each table's disk file stays where it is, keyed by its own name.
    ''' </summary>
    Private Sub EnsureTableName(Optional tableName As Object = Nothing)
        If tableName Is Nothing OrElse CStr(tableName).Trim() = "" Then Return
        Dim resolved = ResolveTableName(CStr(tableName))
        If resolved <> _tableName Then
            ClearCache()
            InitInternal(resolved)
        End If
    End Sub

    Public Function GetTableName() As String Implements ICloudTableSync.GetTableName
        Return _tableName
    End Function

    ''' <summary>
    ''' Mode 4 lists tables on the server. Every failure, including the server reporting not ok or
    ''' an exception in CBool on a non-boolean value, yields an empty list rather than an error.
    ''' </summary>
    Public Function GetTableNames() As Global.VelreDex.ListCOM.ListCOM Implements ICloudTableSync.GetTableNames
        Dim list = New Global.VelreDex.ListCOM.ListCOM()
        Try
            Dim client = New WebApiClient(_baseUrl, 30000)
            Dim parameters = New Global.VelreDex.DictionaryCOM.DictionaryCOM()
            parameters.Add("mode", "4", False)
            parameters.Add("table", "", False)
            Dim result = client.GetJson(_phpFile, parameters)
            If result Is Nothing Then Return list
            Dim ok = result("ok")
            If ok Is Nothing OrElse Not CBool(ok) Then Return list
            Dim names = result("names")
            If names Is Nothing Then Return list
            ' When the response already holds a ListCOM, that object is returned as is, not the
            ' list built above.
            If TypeOf names Is Global.VelreDex.ListCOM.ListCOM Then
                Return DirectCast(names, Global.VelreDex.ListCOM.ListCOM)
            ElseIf TypeOf names Is String Then
                ' A comma-separated string is split and trimmed, so "a, b,,c" gives a, b and c.
                Dim nameArr = CStr(names).Split(","c)
                For Each n In nameArr
                    If n.Trim() <> "" Then list.Add(n.Trim())
                Next
            ElseIf TypeOf names Is String() Then
                For Each n In DirectCast(names, String())
                    If n <> "" Then list.Add(n)
                Next
            ElseIf TypeOf names Is Object() Then
                For Each n In DirectCast(names, Object())
                    If n IsNot Nothing AndAlso CStr(n) <> "" Then list.Add(CStr(n))
                Next
            End If
        Catch ex As Exception
        End Try
        Return list
    End Function

    ''' <summary>
    ''' Affects memory only. The disk file remains, so the next GetData reloads from disk and then
    ''' checks for updates with an empty version.
    ''' </summary>
    Public Sub ClearCache() Implements ICloudTableSync.ClearCache
        _cachedDataArray = Nothing
        _localVersion = ""
    End Sub

    ''' <summary>
    ''' A missing, corrupt or unparsable file all return Nothing, which makes GetData fall through
    ''' to the cloud.
    ''' </summary>
    Private Function LoadFromLocal() As Object(,)
        Try
            If Not File.Exists(_localJsonPath) Then Return Nothing
            Dim gzipBytes = File.ReadAllBytes(_localJsonPath)
            Dim json As String = DecompressGZip(gzipBytes)
            Dim data = DeserializeDataCompact(json)
            If data Is Nothing Then Return Nothing
            Return data
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Rewrites the whole file each time. Directory creation and I/O errors are swallowed, so a
    ''' failed save is silent and only shows as a later disk miss.
    ''' </summary>
    Private Sub SaveToLocal(data As Object(,))
        Try
            Dim dir = Path.GetDirectoryName(_localJsonPath)
            If Not Directory.Exists(dir) Then Directory.CreateDirectory(dir)
            Dim json = SerializeDataCompact(data)
            Dim gzip = CompressGZip(Encoding.UTF8.GetBytes(json))
            File.WriteAllBytes(_localJsonPath, gzip)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Mode 1 downloads the table. The response's data object carries Base64 gzip JSON, a version
    ''' and a file_hash. Any missing key, bad Base64, bad gzip or cast failure returns Nothing.
    ''' </summary>
    Private Function LoadFromCloud() As Object(,)
        Try
            Dim client = New WebApiClient(_baseUrl, 30000)
            Dim parameters = New Global.VelreDex.DictionaryCOM.DictionaryCOM()
            parameters.Add("mode", "1", False)
            parameters.Add("table", _tableName, False)
            Dim result = client.GetJson(_phpFile, parameters)
            If result Is Nothing Then Return Nothing
            Dim ok = result("ok")
            If ok Is Nothing OrElse Not CBool(ok) Then Return Nothing
            Dim dataObj As Global.VelreDex.DictionaryCOM.DictionaryCOM = DirectCast(result("data"), Global.VelreDex.DictionaryCOM.DictionaryCOM)
            Dim gzipBase64 = CStr(dataObj("data_gzip"))
            ' The version is stored before the hash is checked, so a rejected download still
            ' updates _localVersion.
            _localVersion = CStr(dataObj("version"))
            Dim gzipData = Convert.FromBase64String(gzipBase64)
            Dim json = DecompressGZip(gzipData)
            Dim actualHash = ComputeSHA256(json)
            Dim expectedHash = CStr(dataObj("file_hash"))
            ' The hash covers the decompressed JSON text and is compared ordinally against
            ' ComputeSHA256's lowercase hex. An empty expected hash skips the check.
            If expectedHash <> "" AndAlso actualHash <> expectedHash Then Return Nothing
            Return DeserializeDataCompact(json)
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds the same compact JSON that the disk cache uses, then sends it gzipped, Base64-encoded
    ''' and hashed, together with the row and column counts. The return value is the server's raw
    ''' reply or an error text; this method does not throw.
    ''' </summary>
    Private Function PushToCloud(data As Object(,)) As String
        Try
            Dim json = SerializeDataCompact(data)
            Dim gzipData = CompressGZip(Encoding.UTF8.GetBytes(json))
            Dim gzipBase64 = Convert.ToBase64String(gzipData)
            Dim hash = ComputeSHA256(json)
            ' The version is the local clock in yyyyMMdd_HHmmss form. It is not copied into
            ' _localVersion, so a push does not change what CheckUpdate sends.
            Dim payload = New Dictionary(Of String, Object) From {{"version", DateTime.Now.ToString("yyyyMMdd_HHmmss")}, {"data_gzip", gzipBase64}, {"row_count", data.GetLength(0)}, {"col_count", data.GetLength(1)}, {"file_hash", hash}}
            Dim fullJson = JsonConvert.SerializeObject(payload)
            Using wc = New WebClient()
            wc.Encoding = Encoding.UTF8
            wc.Headers.Add("Content-Type", "application/json")
            ' This sets the protocol for the whole process, not just this WebClient, and must run
            ' before the request is opened.
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
            ' The table name travels in the query string, escaped, while the payload is the POST
            ' body.
            Dim url = $"{_baseUrl}{_phpFile}?mode=2&table={Uri.EscapeDataString(_tableName)}"
            Dim response As String = wc.UploadString(url, "POST", fullJson)
            Return response
            End Using
        Catch ex As Exception
            Dim errMsg As String = "推送失败: " & ex.Message
            ' Appends the inner exception's message, where the underlying network cause is usually
            ' reported.
            If ex.InnerException IsNot Nothing Then errMsg &= " | " & ex.InnerException.Message
            Return errMsg
        End Try

    End Function

    ''' <summary>
    ''' Runs one version check on a thread-pool task. A call made while a check is still running
    ''' returns at once. The table name is captured up front so that a result for a table the caller
    ''' has since left is discarded.
    ''' </summary>
    Friend Sub StartBackgroundSync()
        If _syncing Then Return
        _syncing = True
        Dim syncTable = _tableName
        Task.Run(Sub()
                     Try
                         Dim client = New WebApiClient(_baseUrl, 30000)
                         Dim parameters = New Global.VelreDex.DictionaryCOM.DictionaryCOM()
                         parameters.Add("mode", "3", False)
                         parameters.Add("table", syncTable, False)
                         parameters.Add("version", _localVersion, False)
                         Dim result = client.GetJson(_phpFile, parameters)
                         If result IsNot Nothing Then
                             Dim ok = result("ok")
                             Dim isOk As Boolean = False
                             If ok IsNot Nothing Then Boolean.TryParse(CStr(ok), isOk)
                             If isOk Then
                                 Dim hasUpdate = result("has_update")
                                 Dim updateAvailable As Boolean = False
                                 If hasUpdate IsNot Nothing Then Boolean.TryParse(CStr(hasUpdate), updateAvailable)
                                 If updateAvailable Then
                                     Dim data = LoadFromCloud()
                                     ' Storing the download only when the table is unchanged keeps
                                     ' one table's data out of another table's cache and file.
                                     If data IsNot Nothing AndAlso syncTable = _tableName Then
                                         SaveToLocal(data)
                                         _cachedDataArray = data
                                     End If
                                 End If
                             End If
                         End If
                     Catch
                     Finally
                         ' Cleared in Finally, so a failed check never blocks later ones.
                         _syncing = False
                     End Try
                 End Sub)
    End Sub

    ''' <summary>
    ''' Writes the table column by column in zero-based form, whatever the array's lower bounds.
    ''' Each column drops its trailing empty cells. A 3×2 array with columns {"a",Nothing,"b"} and
    ''' {"x","",Nothing} becomes
    ''' {"rows":3,"cols":2,"columns":[{"c":0,"n":3,"v":["a",null,"b"]},{"c":1,"n":1,"v":["x"]}]}.
    ''' </summary>
    Private Function SerializeDataCompact(data As Object(,)) As String
        If data Is Nothing Then Return ""
        Dim rowStart = data.GetLowerBound(0)
        Dim rowEnd = data.GetUpperBound(0)
        Dim colStart = data.GetLowerBound(1)
        Dim colEnd = data.GetUpperBound(1)
        Dim sb = New StringBuilder()
        sb.Append("{""rows"":")
        sb.Append(rowEnd - rowStart + 1)
        sb.Append(",""cols"":")
        sb.Append(colEnd - colStart + 1)
        sb.Append(",""columns"":[")
        Dim firstCol As Boolean = True
        For c = colStart To colEnd
            Dim maxRow As Integer = rowStart - 1
            ' The scan starts at the bottom and stops at the first non-empty cell. A wholly empty
            ' column keeps maxRow at rowStart-1, which gives n=0 and an empty v.
            For r = rowEnd To rowStart Step -1
                Dim v = data(r, c)
                If v IsNot Nothing AndAlso v IsNot DBNull.Value AndAlso CStr(v) <> "" Then
                    maxRow = r
                    Exit For
                End If
            Next
            If Not firstCol Then sb.Append(",")
            firstCol = False
            sb.Append("{""c"":")
            sb.Append(c - colStart)
            sb.Append(",""n"":")
            sb.Append(maxRow - rowStart + 1)
            sb.Append(",""v"":[")
            If maxRow >= rowStart Then
                Dim firstVal As Boolean = True
                For r = rowStart To maxRow
                    If Not firstVal Then sb.Append(",")
                    firstVal = False
                    Dim val = data(r, c)
                    If val Is Nothing OrElse val Is DBNull.Value Then
                        sb.Append("null")
                    Else
                        ' Every non-null value is written as a string through CStr, so numbers,
                        ' dates and booleans come back as text after a round trip.
                        sb.Append(JsonConvert.ToString(CStr(val)))
                    End If
                Next
            End If
            sb.Append("]}")
        Next
        sb.Append("]}")
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Rebuilds a zero-based rows×cols array from the compact JSON. "n" is ignored, and cells
    ''' beyond a column's v list or marked null stay Nothing. Malformed JSON throws, and callers
    ''' catch it.
    ''' </summary>
    Private Function DeserializeDataCompact(json As String) As Object(,)
        If String.IsNullOrEmpty(json) Then Return Nothing
        Dim root = JObject.Parse(json)
        Dim rows = CInt(root("rows"))
        Dim cols = CInt(root("cols"))
        Dim data = New Object(rows - 1, cols - 1) {}
        Dim columnsArray = CType(root("columns"), JArray)
        For Each colObj In columnsArray
            Dim colDict = CType(colObj, JObject)
            Dim colIdx = CInt(colDict("c"))
            Dim values = CType(colDict("v"), JArray)
            For r = 0 To values.Count - 1
                Dim token = values(r)
                If token.Type <> JTokenType.Null Then data(r, colIdx) = CStr(token)
            Next
        Next
        Return data
    End Function

    ''' <summary>
    ''' The GZipStream is opened with leaveOpen True and disposed before ToArray, so the gzip footer
    ''' is flushed while the MemoryStream can still be read.
    ''' </summary>
    Private Function CompressGZip(bytes As Byte()) As Byte()
        Using ms = New MemoryStream()
            Using gz = New GZipStream(ms, CompressionLevel.Optimal, True)
                gz.Write(bytes, 0, bytes.Length)
            End Using
            Return ms.ToArray()
        End Using
    End Function

    Private Function DecompressGZip(compressed As Byte()) As String
        Using ms = New MemoryStream(compressed)
            Using gz = New GZipStream(ms, CompressionMode.Decompress)
                Using sr As StreamReader = New StreamReader(gz, Encoding.UTF8)
                    Return sr.ReadToEnd()
                End Using
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Produces 64 lowercase hex characters, which is the format LoadFromCloud compares against.
    ''' </summary>
    Private Function ComputeSHA256(text As String) As String
        Using sha = SHA256.Create()
            Dim hash = sha.ComputeHash(Encoding.UTF8.GetBytes(text))
            Dim sb = New StringBuilder()
            For Each b In hash
                sb.Append(b.ToString("x2"))
            Next
            Return sb.ToString()
        End Using
    End Function

    ''' <summary>
    ''' Builds a fixed table of 123 units, each with a name, a category and a three-digit string
    ''' code. The category is "数量", "重量" or the unit's own name.
    ''' </summary>
    Public Function GetUnitMeasureMap() As Object Implements ICloudTableSync.GetUnitMeasureMap
        Dim arr(122, 2) As String
        arr(0, 0) = "台" : arr(0, 1) = "数量" : arr(0, 2) = "001"
        arr(1, 0) = "座" : arr(1, 1) = "数量" : arr(1, 2) = "002"
        arr(2, 0) = "辆" : arr(2, 1) = "数量" : arr(2, 2) = "003"
        arr(3, 0) = "艘" : arr(3, 1) = "数量" : arr(3, 2) = "004"
        arr(4, 0) = "架" : arr(4, 1) = "数量" : arr(4, 2) = "005"
        arr(5, 0) = "套" : arr(5, 1) = "数量" : arr(5, 2) = "006"
        arr(6, 0) = "个" : arr(6, 1) = "数量" : arr(6, 2) = "007"
        arr(7, 0) = "只" : arr(7, 1) = "数量" : arr(7, 2) = "008"
        arr(8, 0) = "头" : arr(8, 1) = "数量" : arr(8, 2) = "009"
        arr(9, 0) = "张" : arr(9, 1) = "数量" : arr(9, 2) = "010"
        arr(10, 0) = "件" : arr(10, 1) = "数量" : arr(10, 2) = "011"
        arr(11, 0) = "支" : arr(11, 1) = "数量" : arr(11, 2) = "012"
        arr(12, 0) = "枝" : arr(12, 1) = "数量" : arr(12, 2) = "013"
        arr(13, 0) = "根" : arr(13, 1) = "数量" : arr(13, 2) = "014"
        arr(14, 0) = "条" : arr(14, 1) = "数量" : arr(14, 2) = "015"
        arr(15, 0) = "把" : arr(15, 1) = "数量" : arr(15, 2) = "016"
        arr(16, 0) = "块" : arr(16, 1) = "数量" : arr(16, 2) = "017"
        arr(17, 0) = "卷" : arr(17, 1) = "数量" : arr(17, 2) = "018"
        arr(18, 0) = "副" : arr(18, 1) = "数量" : arr(18, 2) = "019"
        arr(19, 0) = "片" : arr(19, 1) = "数量" : arr(19, 2) = "020"
        arr(20, 0) = "组" : arr(20, 1) = "数量" : arr(20, 2) = "021"
        arr(21, 0) = "份" : arr(21, 1) = "数量" : arr(21, 2) = "022"
        arr(22, 0) = "幅" : arr(22, 1) = "数量" : arr(22, 2) = "023"
        arr(23, 0) = "双" : arr(23, 1) = "数量" : arr(23, 2) = "025"
        arr(24, 0) = "对" : arr(24, 1) = "数量" : arr(24, 2) = "026"
        arr(25, 0) = "棵" : arr(25, 1) = "数量" : arr(25, 2) = "027"
        arr(26, 0) = "株" : arr(26, 1) = "数量" : arr(26, 2) = "028"
        arr(27, 0) = "井" : arr(27, 1) = "井" : arr(27, 2) = "029"
        arr(28, 0) = "米" : arr(28, 1) = "米" : arr(28, 2) = "030"
        arr(29, 0) = "盘" : arr(29, 1) = "数量" : arr(29, 2) = "031"
        arr(30, 0) = "平方米" : arr(30, 1) = "平方米" : arr(30, 2) = "032"
        arr(31, 0) = "立方米" : arr(31, 1) = "立方米" : arr(31, 2) = "033"
        arr(32, 0) = "筒" : arr(32, 1) = "数量" : arr(32, 2) = "034"
        arr(33, 0) = "千克" : arr(33, 1) = "重量" : arr(33, 2) = "035"
        arr(34, 0) = "克" : arr(34, 1) = "重量" : arr(34, 2) = "036"
        arr(35, 0) = "盆" : arr(35, 1) = "数量" : arr(35, 2) = "037"
        arr(36, 0) = "万个" : arr(36, 1) = "万个" : arr(36, 2) = "038"
        arr(37, 0) = "具" : arr(37, 1) = "数量" : arr(37, 2) = "039"
        arr(38, 0) = "百副" : arr(38, 1) = "百副" : arr(38, 2) = "040"
        arr(39, 0) = "百支" : arr(39, 1) = "百支" : arr(39, 2) = "041"
        arr(40, 0) = "百把" : arr(40, 1) = "百把" : arr(40, 2) = "042"
        arr(41, 0) = "百个" : arr(41, 1) = "百个" : arr(41, 2) = "043"
        arr(42, 0) = "百片" : arr(42, 1) = "百片" : arr(42, 2) = "044"
        arr(43, 0) = "刀" : arr(43, 1) = "刀" : arr(43, 2) = "045"
        arr(44, 0) = "疋" : arr(44, 1) = "数量" : arr(44, 2) = "046"
        arr(45, 0) = "公担" : arr(45, 1) = "公担" : arr(45, 2) = "047"
        arr(46, 0) = "扇" : arr(46, 1) = "数量" : arr(46, 2) = "048"
        arr(47, 0) = "百枝" : arr(47, 1) = "百枝" : arr(47, 2) = "049"
        arr(48, 0) = "千只" : arr(48, 1) = "千只" : arr(48, 2) = "050"
        arr(49, 0) = "千块" : arr(49, 1) = "千块" : arr(49, 2) = "051"
        arr(50, 0) = "千盒" : arr(50, 1) = "千盒" : arr(50, 2) = "052"
        arr(51, 0) = "千枝" : arr(51, 1) = "千枝" : arr(51, 2) = "053"
        arr(52, 0) = "千个" : arr(52, 1) = "千个" : arr(52, 2) = "054"
        arr(53, 0) = "亿支" : arr(53, 1) = "亿支" : arr(53, 2) = "055"
        arr(54, 0) = "亿个" : arr(54, 1) = "亿个" : arr(54, 2) = "056"
        arr(55, 0) = "万套" : arr(55, 1) = "万套" : arr(55, 2) = "057"
        arr(56, 0) = "千张" : arr(56, 1) = "千张" : arr(56, 2) = "058"
        arr(57, 0) = "万张" : arr(57, 1) = "万张" : arr(57, 2) = "059"
        arr(58, 0) = "千伏安" : arr(58, 1) = "千伏安" : arr(58, 2) = "060"
        arr(59, 0) = "千瓦" : arr(59, 1) = "千瓦" : arr(59, 2) = "061"
        arr(60, 0) = "千瓦时" : arr(60, 1) = "千瓦时" : arr(60, 2) = "062"
        arr(61, 0) = "千升" : arr(61, 1) = "千升" : arr(61, 2) = "063"
        arr(62, 0) = "英尺" : arr(62, 1) = "英尺" : arr(62, 2) = "067"
        arr(63, 0) = "吨" : arr(63, 1) = "重量" : arr(63, 2) = "070"
        arr(64, 0) = "长吨" : arr(64, 1) = "长吨" : arr(64, 2) = "071"
        arr(65, 0) = "短吨" : arr(65, 1) = "短吨" : arr(65, 2) = "072"
        arr(66, 0) = "司马担" : arr(66, 1) = "司马担" : arr(66, 2) = "073"
        arr(67, 0) = "司马斤" : arr(67, 1) = "司马斤" : arr(67, 2) = "074"
        arr(68, 0) = "斤" : arr(68, 1) = "重量" : arr(68, 2) = "075"
        arr(69, 0) = "磅" : arr(69, 1) = "磅" : arr(69, 2) = "076"
        arr(70, 0) = "担" : arr(70, 1) = "担" : arr(70, 2) = "077"
        arr(71, 0) = "英担" : arr(71, 1) = "英担" : arr(71, 2) = "078"
        arr(72, 0) = "短担" : arr(72, 1) = "短担" : arr(72, 2) = "079"
        arr(73, 0) = "两" : arr(73, 1) = "重量" : arr(73, 2) = "080"
        arr(74, 0) = "市担" : arr(74, 1) = "市担" : arr(74, 2) = "081"
        arr(75, 0) = "盎司" : arr(75, 1) = "盎司" : arr(75, 2) = "083"
        arr(76, 0) = "克拉" : arr(76, 1) = "克拉" : arr(76, 2) = "084"
        arr(77, 0) = "市尺" : arr(77, 1) = "市尺" : arr(77, 2) = "085"
        arr(78, 0) = "码" : arr(78, 1) = "码" : arr(78, 2) = "086"
        arr(79, 0) = "英寸" : arr(79, 1) = "英寸" : arr(79, 2) = "088"
        arr(80, 0) = "寸" : arr(80, 1) = "寸" : arr(80, 2) = "089"
        arr(81, 0) = "升" : arr(81, 1) = "升" : arr(81, 2) = "095"
        arr(82, 0) = "毫升" : arr(82, 1) = "毫升" : arr(82, 2) = "096"
        arr(83, 0) = "英加仑" : arr(83, 1) = "英加仑" : arr(83, 2) = "097"
        arr(84, 0) = "美加仑" : arr(84, 1) = "美加仑" : arr(84, 2) = "098"
        arr(85, 0) = "立方英尺" : arr(85, 1) = "立方英尺" : arr(85, 2) = "099"
        arr(86, 0) = "立方尺" : arr(86, 1) = "立方尺" : arr(86, 2) = "101"
        arr(87, 0) = "平方码" : arr(87, 1) = "平方码" : arr(87, 2) = "110"
        arr(88, 0) = "平方英尺" : arr(88, 1) = "平方英尺" : arr(88, 2) = "111"
        arr(89, 0) = "平方尺" : arr(89, 1) = "平方尺" : arr(89, 2) = "112"
        arr(90, 0) = "英制马力" : arr(90, 1) = "英制马力" : arr(90, 2) = "115"
        arr(91, 0) = "公制马力" : arr(91, 1) = "公制马力" : arr(91, 2) = "116"
        arr(92, 0) = "令" : arr(92, 1) = "令" : arr(92, 2) = "118"
        arr(93, 0) = "箱" : arr(93, 1) = "数量" : arr(93, 2) = "120"
        arr(94, 0) = "批" : arr(94, 1) = "数量" : arr(94, 2) = "121"
        arr(95, 0) = "罐" : arr(95, 1) = "数量" : arr(95, 2) = "122"
        arr(96, 0) = "桶" : arr(96, 1) = "数量" : arr(96, 2) = "123"
        arr(97, 0) = "扎" : arr(97, 1) = "数量" : arr(97, 2) = "124"
        arr(98, 0) = "包" : arr(98, 1) = "数量" : arr(98, 2) = "125"
        arr(99, 0) = "箩" : arr(99, 1) = "数量" : arr(99, 2) = "126"
        arr(100, 0) = "打" : arr(100, 1) = "数量" : arr(100, 2) = "127"
        arr(101, 0) = "筐" : arr(101, 1) = "数量" : arr(101, 2) = "128"
        arr(102, 0) = "罗" : arr(102, 1) = "罗" : arr(102, 2) = "129"
        arr(103, 0) = "匹" : arr(103, 1) = "数量" : arr(103, 2) = "130"
        arr(104, 0) = "册" : arr(104, 1) = "数量" : arr(104, 2) = "131"
        arr(105, 0) = "本" : arr(105, 1) = "数量" : arr(105, 2) = "132"
        arr(106, 0) = "发" : arr(106, 1) = "发" : arr(106, 2) = "133"
        arr(107, 0) = "枚" : arr(107, 1) = "数量" : arr(107, 2) = "134"
        arr(108, 0) = "捆" : arr(108, 1) = "数量" : arr(108, 2) = "135"
        arr(109, 0) = "袋" : arr(109, 1) = "数量" : arr(109, 2) = "136"
        arr(110, 0) = "粒" : arr(110, 1) = "粒" : arr(110, 2) = "139"
        arr(111, 0) = "盒" : arr(111, 1) = "数量" : arr(111, 2) = "140"
        arr(112, 0) = "合" : arr(112, 1) = "合" : arr(112, 2) = "141"
        arr(113, 0) = "瓶" : arr(113, 1) = "数量" : arr(113, 2) = "142"
        arr(114, 0) = "千支" : arr(114, 1) = "千支" : arr(114, 2) = "143"
        arr(115, 0) = "万双" : arr(115, 1) = "万双" : arr(115, 2) = "144"
        arr(116, 0) = "万粒" : arr(116, 1) = "万粒" : arr(116, 2) = "145"
        arr(117, 0) = "千粒" : arr(117, 1) = "千粒" : arr(117, 2) = "146"
        arr(118, 0) = "千米" : arr(118, 1) = "千米" : arr(118, 2) = "147"
        arr(119, 0) = "千英尺" : arr(119, 1) = "千英尺" : arr(119, 2) = "148"
        arr(120, 0) = "百万贝可" : arr(120, 1) = "百万贝可" : arr(120, 2) = "149"
        arr(121, 0) = "部" : arr(121, 1) = "数量" : arr(121, 2) = "163"
        arr(122, 0) = "亿株" : arr(122, 1) = "亿株" : arr(122, 2) = "164"

        ' For a duplicate key the first row wins. Codes are strings with leading zeros, so lookups
        ' must use "001", not 1.
        Dim hashByName As New Global.VelreDex.DictionaryCOM.DictionaryCOM()
        Dim hashByCode As New Global.VelreDex.DictionaryCOM.DictionaryCOM()
        For i = 0 To arr.GetUpperBound(0)
            Dim name = arr(i, 0)
            Dim category = arr(i, 1)
            Dim code = arr(i, 2)
            If Not hashByName.ContainsKey(name) Then hashByName.Add(name, category, False)
            If Not hashByCode.ContainsKey(code) Then hashByCode.Add(code, category, False)
        Next
        ' Returns three parts: the name-to-category map, the code-to-category map, and the raw
        ' 123×3 array.
        Return New Object() {hashByName, hashByCode, arr}
    End Function

End Class
End Namespace
