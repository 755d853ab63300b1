Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Text.RegularExpressions

Namespace BgdDataCOM

''' <summary>
''' Entry points for Excel macros. Loaded data and indexes live in Shared fields because COM makes a
''' new instance per call. Instance fields only hold the state of the current call.
''' </summary>
<ComVisible(True)>
<Guid("DC0E23E8-E6CC-4248-83C9-57AAC7B99F7D")>
<ClassInterface(ClassInterfaceType.None)>
<ProgId("VelreDex.BgdDataCOM")>
Public Class BgdDataCOM
    Implements IBgdDataCOM

    ' =========================================================
    ' 静态缓存：跨实例共享，COM 每次调用创建新实例，实例级缓存无效
    ' =========================================================
    Private Shared _cachedData As Object(,)
    Private Shared _cachedHeader As String()
    Private Shared _cachedColDict As Dictionary(Of String, Integer)
    Private Shared _cachedIdIndex As Dictionary(Of String, List(Of Integer))
    Private Shared _cachedHgIndex As Dictionary(Of String, List(Of Integer))
    Private Shared _cacheKey As String = ""
    Private Shared _cacheSW As New Stopwatch
    Private Const CACHE_SECONDS As Integer = 180

    ' =========================================================
    ' 轻量级标题缓存：只缓存第1行（标题），不缓存数据本体
    ' 避免全量数组占用内存，同时消除重复读标题的开销
    ' =========================================================
    Private Shared _hdrFullHeader As String()
    Private Shared _hdrFullColDict As Dictionary(Of String, Integer)
    Private Shared _hdrLastRow As Integer
    Private Shared _hdrLastCol As Integer
    Private Shared _hdrCacheKey As String = ""
    Private Shared _hdrSW As New Stopwatch

    ' =========================================================
    ' GetBgdDataFast 专用静态缓存：缓存已筛选列的数据，避免重复从 Excel 读
    ' =========================================================
    Private Shared _fastCachedData As Object(,)
    Private Shared _fastCachedHeader As String()
    Private Shared _fastCachedColDict As Dictionary(Of String, Integer)
    Private Shared _fastCachedIdIndex As Dictionary(Of String, List(Of Integer))
    Private Shared _fastCachedHgIndex As Dictionary(Of String, List(Of Integer))
    Private Shared _fastCachedOrigToCompact As Dictionary(Of Integer, Integer)
    Private Shared _fastCachedCompactToOrig As List(Of Integer)
    Private Shared _fastCacheKey As String = ""
    Private Shared _fastCacheSW As New Stopwatch

    ' =========================================================
    ' 实例数据：当前调用使用的数据、标题和索引
    ' =========================================================
    Private _data As Object(,)
    Private _header As String()
    Private _colDict As Dictionary(Of String, Integer)
    Private _idIndex As Dictionary(Of String, List(Of Integer))
    Private _hgIndex As Dictionary(Of String, List(Of Integer))
    Private _fastMode As Boolean = False
    Private _fullHeader As String()
    Private _fullColDict As Dictionary(Of String, Integer)
    Private _origToCompact As Dictionary(Of Integer, Integer)
    Private _compactToOrig As List(Of Integer)
    Private _rowsFallback As Boolean

    Public Sub ClearCache() Implements IBgdDataCOM.ClearCache
        _cachedData = Nothing
        _cachedHeader = Nothing
        _cachedColDict = Nothing
        _cachedIdIndex = Nothing
        _cachedHgIndex = Nothing
        _cacheKey = ""
        ' A stopped and reset stopwatch makes IsRunning False, which every reuse check requires.
        _cacheSW.Stop() : _cacheSW.Reset()
        ' 同步清除轻量级标题缓存
        _hdrCacheKey = ""
        _hdrFullHeader = Nothing
        _hdrFullColDict = Nothing
        _hdrLastRow = 0
        _hdrLastCol = 0
        _hdrSW.Stop() : _hdrSW.Reset()
        ' 同步清除 Fast 模式缓存
        _fastCacheKey = ""
        _fastCachedData = Nothing
        _fastCachedHeader = Nothing
        _fastCachedColDict = Nothing
        _fastCachedIdIndex = Nothing
        _fastCachedHgIndex = Nothing
        _fastCachedOrigToCompact = Nothing
        _fastCachedCompactToOrig = Nothing
        _fastCacheSW.Stop() : _fastCacheSW.Reset()
        ' 同步清除 RangeCOM 的共享数据缓存
        RangeCOM.RangeCOM.ClearValueCacheShared()
    End Sub

    Private Function ResolveDataKey(dataS As Object) As String
        If dataS Is Nothing Then Return "_cached_"
        If TypeOf dataS Is String Then Return "sht:" & CStr(dataS)
        If TypeOf dataS Is Array Then
            Dim arr = DirectCast(dataS, Array)
            ' Arrays are keyed by their dimensions only, for example "arr:500x12".
            Return "arr:" & arr.GetLength(0).ToString() & "x" & arr.GetLength(1).ToString()
        End If
        Return "_other_"
    End Function

    Private Function LoadData(dataS As Object, cacheKey As String) As Boolean
        ' Arrays are rebuilt on every call and overwrite the shared cache. A later call with dataS
        ' = Nothing therefore reads the last array passed in.
        If TypeOf dataS Is Array Then
            Dim normalized = NormalizeToArray2D(dataS)
            If normalized Is Nothing Then Return False
            _data = normalized
            BuildHeaderAndIndex()
            _cachedData = _data
            _cachedHeader = _header
            _cachedColDict = _colDict
            _cachedIdIndex = _idIndex
            _cachedHgIndex = _hgIndex
            _cacheKey = cacheKey
            _cacheSW.Restart()
            Return True
        End If

        ' Reuse needs the cache to be younger than CACHE_SECONDS. Nothing is served the cached
        ' arrays, and a sheet name only when it is the source they were loaded from.
        Dim canUseCache As Boolean = _cachedData IsNot Nothing AndAlso _cacheSW.IsRunning AndAlso _
            _cacheSW.Elapsed.TotalSeconds < CACHE_SECONDS AndAlso (dataS Is Nothing OrElse _cacheKey = cacheKey)
        If canUseCache Then
            _data = _cachedData : _header = _cachedHeader : _colDict = _cachedColDict
            _idIndex = _cachedIdIndex : _hgIndex = _cachedHgIndex
            Return True
        End If

        ' 从工作表读取
        Dim wsData As Object(,) = Nothing
        If TypeOf dataS Is String Then
            wsData = LoadFromSheet(CStr(dataS))
            If wsData Is Nothing Then Return False
        ElseIf dataS Is Nothing Then
            ' Reached only after the cache has expired. Expired data is still used for a Nothing
            ' source, and the timer restarts below.
            If _cachedData IsNot Nothing Then wsData = _cachedData Else Return False
        Else
            Return False
        End If
        _data = wsData
        BuildHeaderAndIndex()
        _cachedData = _data
        _cachedHeader = _header
        _cachedColDict = _colDict
        _cachedIdIndex = _idIndex
        _cachedHgIndex = _hgIndex
        _cacheKey = cacheKey
        _cacheSW.Restart()
        Return True
    End Function

    ''' <summary>
    ''' Reads the whole data region starting at A1. Any error gives Nothing, which makes LoadData
    ''' fail.
    ''' </summary>
    Private Function LoadFromSheet(shtName As String) As Object(,)
        Try
            Dim rng As New RangeCOM.RangeCOM()
            Dim result As RangeCOM.RangeCOM
            If shtName.StartsWith("[") OrElse shtName.Contains("!") Then
                result = rng.FromDataRange(1, 1, shtName, "", "", 0, 0)
            Else
                result = rng.FromDataRange(1, 1, "excel", "", shtName, 0, 0)
            End If
            Dim rawArr = result.To2DArray(Nothing)
            Return NormalizeToArray2D(rawArr)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ' =========================================================
    ' LoadDataFast：只读标题+所需列，跳过全量加载，大幅提速
    ' 适用于筛选型"取数"操作
    ' =========================================================
    Private Function LoadDataFast(dataS As Object, cacheKey As String, extractCols As String, judgeCol As String) As Boolean
        ' Array input is normalized on every call and never written to the caches.
        If TypeOf dataS Is Array Then
            ' 数组模式：走全量路径（数组已在内存，无读取开销）
            Dim normalized = NormalizeToArray2D(dataS)
            If normalized Is Nothing Then Return False
            _data = normalized
            BuildHeaderAndIndex()
            _fullHeader = _header       ' 数组模式无紧凑/完整区分
            _fullColDict = _colDict
            _origToCompact = Nothing    ' 非 fast 模式
            _compactToOrig = Nothing
            Return True
        End If

        ' 工作表模式：先确保标题缓存可用
        If dataS Is Nothing AndAlso _hdrFullHeader Is Nothing Then Return False
        Dim shtName As String = ""
        If TypeOf dataS Is String Then
            shtName = CStr(dataS)
        ElseIf dataS Is Nothing AndAlso _hdrCacheKey.StartsWith("sht:") Then
            shtName = _hdrCacheKey.Substring(4)
        End If
        If Not EnsureHeaderCache(shtName) Then Return False

        ' 计算需要加载的列
        Dim neededCols As List(Of Integer) = DetermineNeededColumns(extractCols, judgeCol)
        If neededCols.Count = 0 Then Return False

        ' 检查 Fast 缓存（同一工作表 + 同一组列）
        Dim fastKey As String = "sht:" & shtName & "|cols:" & String.Join(",", neededCols.ToArray())
        ' The fast cache is reused only for the same sheet and the same sorted column list.
        ' Changing extractCols or judgeCol reloads from the sheet.
        Dim canUseCache As Boolean = _fastCachedData IsNot Nothing AndAlso _fastCacheSW.IsRunning AndAlso _
            _fastCacheSW.Elapsed.TotalSeconds < CACHE_SECONDS AndAlso _fastCacheKey = fastKey
        If canUseCache Then
            _data = _fastCachedData : _header = _fastCachedHeader : _colDict = _fastCachedColDict
            _idIndex = _fastCachedIdIndex : _hgIndex = _fastCachedHgIndex
            _origToCompact = _fastCachedOrigToCompact
            _compactToOrig = _fastCachedCompactToOrig
            _fullHeader = _hdrFullHeader
            _fullColDict = _hdrFullColDict
            Return True
        End If

        ' 从工作表按列加载数据
        Dim partialData = LoadColumnsFromSheet(shtName, neededCols)
        If partialData Is Nothing Then Return False

        ' 用紧凑数据构建 _data / _header / _colDict / _idIndex / _hgIndex
        _data = partialData
        BuildCompactHeaderAndIndex(neededCols)

        ' 写入 Fast 缓存
        _fastCachedData = _data
        _fastCachedHeader = _header
        _fastCachedColDict = _colDict
        _fastCachedIdIndex = _idIndex
        _fastCachedHgIndex = _hgIndex
        _fastCachedOrigToCompact = _origToCompact
        _fastCachedCompactToOrig = _compactToOrig
        _fastCacheKey = fastKey
        _fastCacheSW.Restart()

        ' _fullHeader / _fullColDict 保留完整标题用于列名解析
        _fullHeader = _hdrFullHeader
        _fullColDict = _hdrFullColDict

        Return True
    End Function

    ' =========================================================
    ' EnsureHeaderCache：确保轻量级标题缓存可用（只读第1行）
    ' =========================================================
    Private Function EnsureHeaderCache(shtName As String) As Boolean
        ' The header cache is keyed by sheet name and lives CACHE_SECONDS like the other caches.
        Dim canUseCache As Boolean = _hdrFullHeader IsNot Nothing AndAlso _hdrSW.IsRunning AndAlso _
            _hdrSW.Elapsed.TotalSeconds < CACHE_SECONDS AndAlso _hdrCacheKey = "sht:" & shtName
        If canUseCache Then Return True

        Try
            Dim rng As New RangeCOM.RangeCOM()
            Dim result As RangeCOM.RangeCOM
            If shtName.StartsWith("[") OrElse shtName.Contains("!") Then
                result = rng.FromDataRange(1, 1, shtName, "", "", 0, 0)
            Else
                result = rng.FromDataRange(1, 1, "excel", "", shtName, 0, 0)
            End If
            If result.IsEmptyRange() Then Return False

            Dim rowCount As Integer = result.GetRowCount()
            Dim colCount As Integer = result.GetColumnCount()
            If rowCount < 1 OrElse colCount < 1 Then Return False

            ' 只读第1行
            Dim firstRowRng As RangeCOM.RangeCOM = result.GetRows(1, "", "")
            Dim rawFirstRow = firstRowRng.To2DArray(Nothing)
            Dim firstRowData As Object(,) = NormalizeToArray2D(rawFirstRow)
            If firstRowData Is Nothing Then Return False

            ' 构建完整标题
            Dim fullColCount = firstRowData.GetLength(1)
            _hdrFullHeader = New String(fullColCount - 1) {}
            _hdrFullColDict = New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
            For c As Integer = 0 To fullColCount - 1
                Dim h As String = (firstRowData(0, c)?.ToString() & "").Trim()
                _hdrFullHeader(c) = h
                ' With duplicate headers the first occurrence wins. Blank headers get no entry and
                ' can only be reached by column number or letter.
                If Not String.IsNullOrEmpty(h) AndAlso Not _hdrFullColDict.ContainsKey(h) Then
                    _hdrFullColDict(h) = c + 1  ' 1-based
                End If
            Next

            ' _hdrLastRow and _hdrLastCol bound every later read: column blocks, single columns
            ' and row numbers. Rows added to the sheet are not seen until this cache expires or
            ' ClearCache runs.
            _hdrLastRow = rowCount
            _hdrLastCol = colCount
            _hdrCacheKey = "sht:" & shtName
            _hdrSW.Restart()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ' =========================================================
    ' DetermineNeededColumns：根据 extractCols + judgeCol + 必需列计算需要加载的完整列索引
    ' 返回 1-based 的列索引列表（已排序、去重）
    ' =========================================================
    Private Function DetermineNeededColumns(extractCols As String, judgeCol As String) As List(Of Integer)
        Dim neededSet As New HashSet(Of Integer)

        ' 1) 必需列：序号、统一编号、海关编号、项号（存在则加入）
        For Each reqCol In {"序号", "统一编号", "海关编号", "项号"}
            ' These columns are loaded even when extractCols omits them. 统一编号 and 海关编号 feed
            ' _idIndex and _hgIndex, and 项号 is what ExpandToTicket reads.
            If _hdrFullColDict.ContainsKey(reqCol) Then
                neededSet.Add(_hdrFullColDict(reqCol))
            End If
        Next

        ' 2) 判断列（可能是 & 分隔的组合列）
        If Not String.IsNullOrEmpty(judgeCol) Then
            Dim judgeParts = judgeCol.Split("&"c)
            For Each jc In judgeParts
                jc = jc.Trim()
                If String.IsNullOrEmpty(jc) Then Continue For
                Dim colIdx = ResolveColIndexFromFull(jc)
                If colIdx > 0 Then neededSet.Add(colIdx)
            Next
        End If

        ' 3) extractCols 解析
        If String.IsNullOrEmpty(extractCols) Then
            ' 空 extractCols = 所有列
            For c As Integer = 1 To _hdrFullHeader.Length
                neededSet.Add(c)
            Next
        Else
            Dim expr = extractCols.Replace("，", ",").Replace("：", ":").Replace("＆", "&")
            Dim parts = expr.Split(","c)
            For Each rawPart In parts
                rawPart = rawPart.Trim()
                If String.IsNullOrEmpty(rawPart) Then Continue For
                If rawPart.Contains("&") Then
                    ' 拼接：解析组内每个列名
                    Dim subParts = rawPart.Split("&"c)
                    For Each sp In subParts
                        Dim cols = ParseRangeOrNameFromFull(sp.Trim())
                        For Each colIdx In cols
                            neededSet.Add(colIdx)
                        Next
                    Next
                Else
                    Dim cols = ParseRangeOrNameFromFull(rawPart)
                    For Each colIdx In cols
                        neededSet.Add(colIdx)
                    Next
                End If
            Next
        End If

        ' The list is sorted ascending, which LoadColumnsFromSheet needs to merge adjacent columns
        ' into blocks.
        Dim result As New List(Of Integer)(neededSet)
        result.Sort()
        Return result
    End Function

    Private Function ResolveColIndexFromFull(colRef As String) As Integer
        If String.IsNullOrEmpty(colRef) Then Return -1
        ' Header names are checked before numbers and letters, so a header literally called "B" or
        ' "2" wins over column B or column 2.
        If _hdrFullColDict.ContainsKey(colRef) Then Return _hdrFullColDict(colRef)
        Dim idx As Integer
        If Integer.TryParse(colRef, idx) AndAlso idx >= 1 AndAlso idx <= _hdrFullHeader.Length Then Return idx
        Dim letterIdx = ColumnLetterToIndex(colRef)
        If letterIdx > 0 AndAlso letterIdx <= _hdrFullHeader.Length Then Return letterIdx
        Return -1
    End Function

    Private Function ParseRangeOrNameFromFull(expr As String) As List(Of Integer)
        Dim result As New List(Of Integer)
        If String.IsNullOrEmpty(expr) Then Return result
        If expr.Contains(":") Then
            Dim parts = expr.Split(":"c)
            If parts.Length = 2 Then
                Dim startIdx = ResolveColIndexFromFull(parts(0).Trim())
                Dim endIdx = ResolveColIndexFromFull(parts(1).Trim())
                If startIdx > 0 AndAlso endIdx > 0 Then
                    If startIdx > endIdx Then
                        Dim tmp = startIdx : startIdx = endIdx : endIdx = tmp
                    End If
                    For i As Integer = startIdx To endIdx
                        result.Add(i)
                    Next
                End If
            End If
        Else
            Dim colIdx = ResolveColIndexFromFull(expr)
            If colIdx > 0 Then result.Add(colIdx)
        End If
        Return result
    End Function

    ' =========================================================
    ' LoadColumnsFromSheet：按列范围块读取，返回紧凑的二维数组
    ' 列索引映射由 BuildCompactHeaderAndIndex 构建
    ' =========================================================
    Private Function LoadColumnsFromSheet(shtName As String, neededCols As List(Of Integer)) As Object(,)
        Try
            Dim lastRow = _hdrLastRow
            If lastRow < 1 Then Return Nothing

            ' 将相邻列合并为范围块，减少 COM 调用次数
            Dim blocks As New List(Of Integer())
            ' Adjacent columns merge into one block, so {1,2,3,7,8} gives the blocks A:C and G:H,
            ' two reads instead of five. The caller guarantees at least one column.
            Dim blockStart = neededCols(0)
            Dim blockEnd = blockStart
            For i As Integer = 1 To neededCols.Count - 1
                If neededCols(i) = blockEnd + 1 Then
                    blockEnd = neededCols(i)
                Else
                    blocks.Add({blockStart, blockEnd})
                    blockStart = neededCols(i)
                    blockEnd = blockStart
                End If
            Next
            blocks.Add({blockStart, blockEnd})

            ' 逐块读取
            Dim blockDatas As New List(Of Object(,))
            Dim blockColCounts As New List(Of Integer)
            Dim totalCompactCols As Integer = 0

            For Each blk In blocks
                Dim startLetter = ColumnIndexToLetterHelper(blk(0))
                Dim endLetter = ColumnIndexToLetterHelper(blk(1))
                ' Every block reads rows 1 to lastRow, header included, so compact row 0 is the
                ' header.
                Dim addr = startLetter & "1:" & endLetter & lastRow.ToString()

                Dim rng As New RangeCOM.RangeCOM()
                Dim result As RangeCOM.RangeCOM
                If shtName.StartsWith("[") OrElse shtName.Contains("!") Then
                    result = rng.FromAddress(addr, shtName, "", "")
                Else
                    result = rng.FromAddress(addr, "excel", "", shtName)
                End If

                Dim rawArr = result.To2DArray(Nothing)
                Dim blockNorm As Object(,) = NormalizeToArray2D(rawArr)
                If blockNorm Is Nothing Then Return Nothing

                blockDatas.Add(blockNorm)
                Dim colCount = blockNorm.GetLength(1)
                blockColCounts.Add(colCount)
                totalCompactCols += colCount
            Next

            ' 组装紧凑二维数组
            Dim compactData As Object(,) = New Object(lastRow - 1, totalCompactCols - 1) {}
            Dim destColOffset As Integer = 0

            For bi As Integer = 0 To blockDatas.Count - 1
                Dim srcData = blockDatas(bi)
                Dim srcCols = blockColCounts(bi)

                For r As Integer = 0 To lastRow - 1
                    ' Array.Copy treats both 2-D arrays as flat row-major buffers, so row r of a
                    ' block starts at r * srcCols and lands at r * totalCompactCols +
                    ' destColOffset. With blocks of 3 and 1 columns, row 2 of the second block
                    ' goes to flat index 2*4+3 = 11, which is cell (2, 3). Each block must hold
                    ' exactly lastRow rows for these offsets to line up.
                    Array.Copy(srcData, r * srcCols, compactData, r * totalCompactCols + destColOffset, srcCols)
                Next

                destColOffset += srcCols
            Next

            ' 返回（映射关系在 BuildCompactHeaderAndIndex 中构建）
            Return compactData

        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Private Function ColumnIndexToLetterHelper(idx As Integer) As String
        Dim r As String = ""
        While idx > 0
            idx -= 1
            ' This is base 26 with no zero digit. For 28, idx 27 gives "B", then 0 gives "A", so
            ' the result is "AB".
            r = ChrW(AscW("A"c) + (idx Mod 26)) & r
            idx \= 26
        End While
        Return r
    End Function

    ' =========================================================
    ' BuildCompactHeaderAndIndex：用紧凑数组构建 _header / _colDict / _idIndex / _hgIndex
    ' 同时构建 _origToCompact 和 _compactToOrig 映射
    ' =========================================================
    Private Sub BuildCompactHeaderAndIndex(neededCols As List(Of Integer))
        Dim rowCount = _data.GetLength(0)
        Dim colCount = _data.GetLength(1)

        _header = New String(colCount - 1) {}
        _colDict = New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        _origToCompact = New Dictionary(Of Integer, Integer)()
        _compactToOrig = New List(Of Integer)()

        ' 1) 按 neededCols 顺序构建紧凑标题和索引映射
        For c As Integer = 0 To colCount - 1
            ' Compact column c is taken to be sheet column neededCols(c). This holds because
            ' LoadColumnsFromSheet reads the sorted blocks left to right. Reordering or dropping a
            ' block there would mislabel every later column here.
            Dim origIdx = neededCols(c)               ' 1-based
            Dim h = _hdrFullHeader(origIdx - 1)       ' 完整标题
            _header(c) = h
            If Not String.IsNullOrEmpty(h) AndAlso Not _colDict.ContainsKey(h) Then
                _colDict(h) = c + 1                   ' 1-based compact
            End If
            _origToCompact(origIdx) = c + 1
            _compactToOrig.Add(origIdx)
        Next

        ' 2) 从紧凑数组直接构建 _idIndex / _hgIndex
        _idIndex = New Dictionary(Of String, List(Of Integer))(StringComparer.OrdinalIgnoreCase)
        _hgIndex = New Dictionary(Of String, List(Of Integer))(StringComparer.OrdinalIgnoreCase)

        Dim idColIdx As Integer = -1
        Dim hgColIdx As Integer = -1
        For c As Integer = 0 To colCount - 1
            If String.Equals(_header(c), "统一编号", StringComparison.OrdinalIgnoreCase) Then
                idColIdx = c
            ElseIf String.Equals(_header(c), "海关编号", StringComparison.OrdinalIgnoreCase) Then
                hgColIdx = c
            End If
        Next

        ' Same indexing rules as BuildHeaderAndIndex, so GetMatchRows can use either result.
        For r As Integer = 1 To rowCount - 1
            If idColIdx >= 0 Then
                Dim idVal = (_data(r, idColIdx)?.ToString() & "").Trim()
                If idVal <> "" Then
                    If Not _idIndex.ContainsKey(idVal) Then _idIndex(idVal) = New List(Of Integer)()
                    _idIndex(idVal).Add(r)
                End If
            End If
            If hgColIdx >= 0 Then
                Dim hgVal = (_data(r, hgColIdx)?.ToString() & "").Trim()
                If hgVal <> "" Then
                    If Not _hgIndex.ContainsKey(hgVal) Then _hgIndex(hgVal) = New List(Of Integer)()
                    _hgIndex(hgVal).Add(r)
                End If
            End If
        Next
    End Sub

    Private Function NormalizeToArray2D(arr As Object) As Object(,)
        If arr Is Nothing Then Return Nothing
        If Not TypeOf arr Is Array Then Return Nothing
        Dim rawArr As Array = DirectCast(arr, Array)
        ' The input must be two-dimensional, because GetLowerBound(1) throws on a 1-D array.
        Dim lb0 = rawArr.GetLowerBound(0), ub0 = rawArr.GetUpperBound(0)
        Dim lb1 = rawArr.GetLowerBound(1), ub1 = rawArr.GetUpperBound(1)
        Dim rows = ub0 - lb0 + 1, cols = ub1 - lb1 + 1
        ' Excel hands back 1-based arrays, which are copied to 0-based below. A 0-based Object(,)
        ' is returned as is, so it shares storage with the caller's array and with the cache.
        If lb0 = 0 AndAlso lb1 = 0 Then
            Try
                ' A 0-based array of a value type, such as Double(,), fails this cast and is
                ' copied below instead.
                Return DirectCast(arr, Object(,))
            Catch
            End Try
        End If
        Dim normalized As Object(,) = New Object(rows - 1, cols - 1) {}
        For r As Integer = 0 To rows - 1
            For c As Integer = 0 To cols - 1
                normalized(r, c) = rawArr.GetValue(r + lb0, c + lb1)
            Next
        Next
        Return normalized
    End Function

    ''' <summary>
    ''' Row 0 of _data is the header. The index lists hold _data row numbers in ascending order,
    ''' header excluded, with trimmed keys compared without case.
    ''' </summary>
    Private Sub BuildHeaderAndIndex()
        Dim rowCount = _data.GetLength(0), colCount = _data.GetLength(1)
        _header = New String(colCount - 1) {}
        _colDict = New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        For c As Integer = 0 To colCount - 1
            Dim h = (_data(0, c)?.ToString() & "").Trim()
            _header(c) = h
            If h <> "" AndAlso Not _colDict.ContainsKey(h) Then _colDict(h) = c + 1
        Next
        Dim idColIdx As Integer = -1, hgColIdx As Integer = -1
        If _colDict.ContainsKey("统一编号") Then idColIdx = _colDict("统一编号") - 1
        If _colDict.ContainsKey("海关编号") Then hgColIdx = _colDict("海关编号") - 1
        _idIndex = New Dictionary(Of String, List(Of Integer))(StringComparer.OrdinalIgnoreCase)
        _hgIndex = New Dictionary(Of String, List(Of Integer))(StringComparer.OrdinalIgnoreCase)
        If idColIdx >= 0 OrElse hgColIdx >= 0 Then
            For r As Integer = 1 To rowCount - 1
                If idColIdx >= 0 Then
                    Dim idVal = (_data(r, idColIdx)?.ToString() & "").Trim()
                    If idVal <> "" Then
                        If Not _idIndex.ContainsKey(idVal) Then _idIndex(idVal) = New List(Of Integer)()
                        _idIndex(idVal).Add(r)
                    End If
                End If
                If hgColIdx >= 0 Then
                    Dim hgVal = (_data(r, hgColIdx)?.ToString() & "").Trim()
                    If hgVal <> "" Then
                        If Not _hgIndex.ContainsKey(hgVal) Then _hgIndex(hgVal) = New List(Of Integer)()
                        _hgIndex(hgVal).Add(r)
                    End If
                End If
            Next
        End If
    End Sub

    ' =========================================================
    ' GetBgdData: 主方法 - 通用取数方法（匹配+拼接+分段返回）
    ' =========================================================
    Public Function GetBgdData(Optional dataS As Object = Nothing, _
                                Optional extractCols As String = "", _
                                Optional judgeCol As String = "海关编号", _
                                Optional judgeText As String = "", _
                                Optional matchMode As Integer = 1, _
                                Optional returnParts As String = "1", _
                                Optional takeNot As Boolean = False, _
                                Optional returnFirst As Integer = 2, _
                                Optional concatDelim As String = "tab", _
                                Optional indexOffset As Integer = 0, _
                                Optional autoExpand As Boolean = False, _
                                Optional includeHeader As Boolean = False, _
                                Optional presetCols As Integer = 0 _
                                 ) As ListCOM.ListCOM Implements IBgdDataCOM.GetBgdData

        ' 预设列快捷方式：如果指定了 presetCols，自动设置 extractCols
        If presetCols > 0 Then extractCols = ResolvePresetCols(presetCols)

        ' Must run before anything reads judgeCol or judgeText, because it may rename the column
        ' and rewrite the text.
        ResolveBianhaoJudgeCol(judgeCol, judgeText, autoExpand)
        _fastMode = False  ' 常规模式标志
        If String.IsNullOrEmpty(concatDelim) OrElse concatDelim = "tab" Then concatDelim = vbTab
        ' Must run before ParseColSpecs, which joins concatenated headers with the stored
        ' delimiter.
        SetConcatDelim(concatDelim)
        Dim returnPartList As List(Of Integer) = ParseReturnParts(returnParts)
        Dim dataKey As String = ResolveDataKey(dataS)

        ' 快速路径：matchMode=0 + 纯行号 text + 无特殊参数时，跳过整表加载
        If matchMode = 0 AndAlso Not takeNot AndAlso Not autoExpand AndAlso
           indexOffset = 0 AndAlso Not returnParts.Contains(":") AndAlso
           TypeOf dataS Is String AndAlso IsPureRowSpec(judgeText) AndAlso
           judgeText.Split(","c).Length <= 100 AndAlso Not _rowsFallback AndAlso
           Not returnPartList.Contains(2) AndAlso IsAscendingUnique(ParseNumberRange(judgeText, 1048576)) Then
            ' Rows are read straight from the sheet when the text is only numbers, commas and
            ' colons, has at most 100 items, and no option needs the full table. _rowsFallback is
            ' set while GetBgdDataByRowsFallback calls back in, which keeps ByRows and this method
            ' from routing to each other.
            Try
                Console.WriteLine($"[GetBgdData] matchMode=0 纯行号路由→ByRows: {judgeText}")
                Return GetBgdDataByRows(judgeText, extractCols,
                                       dataS:=CStr(dataS),
                                       includeHeader:=includeHeader,
                                       concatDelim:=concatDelim,
                                       returnParts:=returnParts)
            Catch ex As Exception
                ' 回退到常规路径
            End Try
        End If

        ' An unloadable source returns one empty placeholder per requested part.
        If Not LoadData(dataS, dataKey) Then Return CreateEmptyResult(returnPartList)
        Dim rowCount = _data.GetLength(0), colCount = _data.GetLength(1)
        Dim specs As List(Of ColSpec) = ParseColSpecs(extractCols, colCount)
        Dim judgeColIdx As Integer = -1
        ' A judge column that does not resolve gives -1 here, and then no matches.
        If Not String.IsNullOrEmpty(judgeCol) Then judgeColIdx = ResolveColIndex(judgeCol) - 1
        Dim matchRows As List(Of Integer) = GetMatchRows(matchMode, judgeColIdx, judgeText, rowCount, returnFirst, indexOffset)
        ' Inversion runs after the returnFirst expansion inside GetMatchRows, so it inverts the
        ' expanded rows.
        If takeNot Then matchRows = InvertRows(matchRows, rowCount)
        Dim result As New ListCOM.ListCOM()
        For Each part In returnPartList
            result.Add(BuildPart(part, specs, matchRows, rowCount, colCount, concatDelim, indexOffset, includeHeader))
        Next
        Return result
    End Function

    ' GetBgdDataFast：专用于筛选型"取数"的快速版本，只加载所需列，大幅提速
    Public Function GetBgdDataFast(Optional dataS As Object = Nothing,
                                   Optional extractCols As String = "",
                                   Optional judgeCol As String = "海关编号",
                                   Optional judgeText As String = "",
                                   Optional matchMode As Integer = 1,
                                   Optional returnParts As String = "1",
                                   Optional takeNot As Boolean = False,
                                   Optional returnFirst As Integer = 2,
                                   Optional concatDelim As String = "tab",
                                   Optional indexOffset As Integer = 0,
                                   Optional autoExpand As Boolean = False,
                                   Optional includeHeader As Boolean = False,
                                   Optional presetCols As Integer = 0 _
                                       ) As ListCOM.ListCOM Implements IBgdDataCOM.GetBgdDataFast

        If presetCols > 0 Then extractCols = ResolvePresetCols(presetCols)

        ResolveBianhaoJudgeCol(judgeCol, judgeText, autoExpand)
        _fastMode = True  ' Fast 模式标志
        If String.IsNullOrEmpty(concatDelim) OrElse concatDelim = "tab" Then concatDelim = vbTab
        SetConcatDelim(concatDelim)
        Dim returnPartList As List(Of Integer) = ParseReturnParts(returnParts)
        Dim dataKey As String = ResolveDataKey(dataS)

        ' 使用 Fast 加载路径：只加载所需列
        If Not LoadDataFast(dataS, dataKey, extractCols, judgeCol) Then Return CreateEmptyResult(returnPartList)

        Dim rowCount = _data.GetLength(0), colCount = _data.GetLength(1)
        Dim specs As List(Of ColSpec) = ParseColSpecs(extractCols, colCount)
        Dim judgeColIdx As Integer = -1
        ' judgeCol was passed to LoadDataFast so its column is loaded. The index resolved here is
        ' a compact position.
        If Not String.IsNullOrEmpty(judgeCol) Then judgeColIdx = ResolveColIndex(judgeCol) - 1
        Dim matchRows As List(Of Integer) = GetMatchRows(matchMode, judgeColIdx, judgeText, rowCount, returnFirst, indexOffset)
        If takeNot Then matchRows = InvertRows(matchRows, rowCount)
        Dim result As New ListCOM.ListCOM()
        For Each part In returnPartList
            result.Add(BuildPart(part, specs, matchRows, rowCount, colCount, concatDelim, indexOffset, includeHeader))
        Next
        Return result
    End Function


    ' =========================================================
    ' GetBgdDataMulti：多列同时匹配（匹配类别1-11、13-15，多列之间为AND/OR）
    ' 使用 & 分隔多个判断列，返回 ListCOM：
    '   结果 1 = 符合要求的记录（ValueArray）
    '   结果 2 = 符合要求的行号列表
    ' =========================================================
    Public Function GetBgdDataMulti(Optional dataS As Object = Nothing,
                                   Optional extractCols As String = "",
                                   Optional judgeCol As String = "",
                                   Optional judgeText As String = "",
                                   Optional matchMode As Object = 1,
                                   Optional takeNot As Boolean = False,
                                   Optional colLogic As String = "AND",
                                   Optional autoExpand As Boolean = False,
                                   Optional includeHeader As Boolean = False,
                                   Optional presetCols As Integer = 0) As ListCOM.ListCOM Implements IBgdDataCOM.GetBgdDataMulti
        ' 预设列快捷方式
        If presetCols > 0 Then extractCols = ResolvePresetCols(presetCols)

        ' 判断列处理（展开"编号"单列 + 解析单个判断列的编号规则）
        Dim bianhaoExpanded As Boolean = TryExpandBianhaoMulti(judgeCol, judgeText, matchMode, colLogic, autoExpand)
        ' When a split happened, ResolveBianhaoJudgeCol is skipped, so other 编号 columns that were
        ' not split keep the name 编号.
        If Not bianhaoExpanded Then
            ResolveBianhaoJudgeCol(judgeCol, judgeText, autoExpand)
        End If

        ' Fast 模式自动启用：extractCols 非空 且数据不是数组（即将走工作表加载）
        ' Fast 模式只加载所需列（extractCols + judgeCol），避免加载整表
        Dim useFast As Boolean = (Not String.IsNullOrEmpty(extractCols)) AndAlso (Not TypeOf dataS Is Array)
        ' _fastMode must match the loader used, since ResolveColIndex and BuildPart read the
        ' compact mappings only in fast mode.
        _fastMode = useFast
        Dim dataKey As String = ResolveDataKey(dataS)

        ' 加载数据（自动路由 Fast/全量）
        Dim loaded As Boolean
        If useFast Then
            loaded = LoadDataFast(dataS, dataKey, extractCols, judgeCol)
        Else
            loaded = LoadData(dataS, dataKey)
        End If

        If Not loaded Then
            Dim emptyResult As New ListCOM.ListCOM()
            ' Same two-part shape as a normal result: a 1x1 1-based array and an empty row list.
            emptyResult.Add(Array.CreateInstance(GetType(Object), New Integer() {1, 1}, New Integer() {1, 1}))
            emptyResult.Add(New ListCOM.ListCOM())  ' 空的行号列表
            Return emptyResult
        End If
        Dim rowCount = _data.GetLength(0), colCount = _data.GetLength(1)

        ' 解析提取列
        Dim specs As List(Of ColSpec) = ParseColSpecs(extractCols, colCount)

        ' 解析多列条件：条件列（&分隔的列名）和条件值（&分隔的值）
        Dim judgeParts As String() = If(String.IsNullOrEmpty(judgeCol), New String() {}, judgeCol.Split("&"c))
        Dim textParts As String() = If(String.IsNullOrEmpty(judgeText), New String() {}, judgeText.Split("&"c))

        ' 解析每列的 matchMode
        Dim colMatchModes As Integer() = ParseMatchModes(matchMode, judgeParts.Length)

        ' 搜索所有符合条件的行
        Dim matchRows As List(Of Integer)
        If judgeParts.Length = 0 OrElse String.IsNullOrEmpty(judgeCol) Then
            ' 无条件：输出全部行
            matchRows = New List(Of Integer)()
            For r As Integer = 1 To rowCount - 1
                matchRows.Add(r)
            Next
        Else
            matchRows = GetMatchRowsMulti(judgeParts, textParts, colMatchModes, rowCount, colLogic)
        End If

        ' 取反
        If takeNot Then matchRows = InvertRows(matchRows, rowCount)

        ' 构建返回结果
        ' 结果 1: 符合要求的记录（ValueArray）
        Dim result As New ListCOM.ListCOM()
        ' Part 1 always joins concatenated cells with a tab, since this method has no delimiter
        ' parameter.
        result.Add(BuildValueArray(specs, matchRows, vbTab, includeHeader))

        ' 结果 2: 符合要求的行号列表
        Dim rowMapArr As New ListCOM.ListCOM()
        ' Row numbers are _data rows, where 1 is the first data row. No offset is applied.
        For Each row In matchRows
            rowMapArr.Add(row)
        Next
        result.Add(rowMapArr)

        Return result
    End Function


    ' =========================================================
    ' GetMatchRowsMulti：多列匹配引擎
    ' judgeCols: 判断列名数组 (从 judgeCol.Split("&") 得到)
    ' judgeTexts: 每列的条件文本数组 (从 judgeText.Split("&") 得到)
    ' matchModes: 每列的匹配类别 (1-11, 13-15)
    ' colLogic: 多列间逻辑 "AND" 或 "OR"
    ' =========================================================
    Private Function GetMatchRowsMulti(judgeCols As String(), judgeTexts As String(), matchModes As Integer() _
                                    , rowCount As Integer, Optional colLogic As String = "AND") As List(Of Integer)
        Dim matchRows As New List(Of Integer)()
        ' Column and text lists may differ in length. A column without text gets "", which matches
        ' every row in the group-based modes. Text without a column is ignored.
        Dim colCount As Integer = Math.Max(judgeCols.Length, judgeTexts.Length)

        If colCount = 0 Then
            For r As Integer = 1 To rowCount - 1
                matchRows.Add(r)
            Next
            Return matchRows
        End If

        ' 为每个列解析匹配规则
        Dim specs As New List(Of MultiColSpec)()
        For c As Integer = 0 To colCount - 1
            Dim jc As String = If(c < judgeCols.Length, judgeCols(c).Trim(), "")
            Dim jt As String = If(c < judgeTexts.Length, judgeTexts(c), "")
            If String.IsNullOrEmpty(jc) Then Continue For

            Dim colIdx As Integer = ResolveColIndex(jc) - 1
            If colIdx < 0 Then Continue For

            ' 确定该列的匹配类别
            Dim mm As Integer = If(c < matchModes.Length, matchModes(c), matchModes(matchModes.Length - 1))

            ' 解析条件组
            Dim groups As List(Of String()) = ParseJudgeTextGroups(jt)

            Dim ms As New MultiColSpec()
            ms.ColIdx = colIdx
            ms.Mode = mm
            ms.Groups = groups

            ' 预计算正则和解析取反
            Select Case mm
                Case 1, 2, 3, 8, 9, 15
                    ms.Negations = New Boolean(groups.Count - 1)() {}
                    For g As Integer = 0 To groups.Count - 1
                        ms.Negations(g) = New Boolean(groups(g).Length - 1) {}
                        For t As Integer = 0 To groups(g).Length - 1
                            Dim neg As Boolean = False
                            ' Terms are replaced in place without their negation prefix. The
                            ' regexes (mode 3) and Like terms (mode 15) below are built from these
                            ' groups, so those steps must stay after this one.
                            groups(g)(t) = DataFrameCOM.DataFrameCOM.ParseNegationPrefix(groups(g)(t), neg)
                            ms.Negations(g)(t) = neg
                        Next
                    Next
            End Select
            If mm = 4 OrElse mm = 5 Then
                If groups.Count > 0 AndAlso groups(0).Length > 0 Then Integer.TryParse(groups(0)(0), ms.LenArg)
            ElseIf mm = 6 OrElse mm = 7 Then
                If groups.Count > 0 AndAlso groups(0).Length > 0 Then Double.TryParse(groups(0)(0), ms.NumArg)
            ElseIf mm = 10 OrElse mm = 11 Then
                If groups.Count > 0 AndAlso groups(0).Length > 0 Then Date.TryParse(groups(0)(0), ms.DateArg)
            End If

            If mm = 3 Then
                ms.CompiledRegs = New Regex(groups.Count - 1)() {}
                For g As Integer = 0 To groups.Count - 1
                    ms.CompiledRegs(g) = New Regex(groups(g).Length - 1) {}
                    For t As Integer = 0 To groups(g).Length - 1
                        Try
                            ms.CompiledRegs(g)(t) = New Regex(groups(g)(t), RegexOptions.Compiled)
                        Catch
                            ' A pattern that fails to compile stays Nothing and never matches, or
                            ' always matches when negated.
                            ms.CompiledRegs(g)(t) = Nothing
                        End Try
                    Next
                Next
            End If

            If mm = 15 Then
                ms.LikeTermsLC = New String(groups.Count - 1)() {}
                For g As Integer = 0 To groups.Count - 1
                    ms.LikeTermsLC(g) = New String(groups(g).Length - 1) {}
                    For t As Integer = 0 To groups(g).Length - 1
                        ' Both the cell and the term are lower-cased, so the Like comparison
                        ' ignores case.
                        ms.LikeTermsLC(g)(t) = groups(g)(t).ToLower()
                    Next
                Next
            End If

            If mm = 13 OrElse mm = 14 Then
                If groups.Count > 0 AndAlso groups(0).Length > 0 Then Integer.TryParse(groups(0)(0), ms.TopN)
            End If

            specs.Add(ms)
        Next

        ' 如果没有有效的条件，则取全部记录
        If specs.Count = 0 Then
            For r As Integer = 1 To rowCount - 1 : matchRows.Add(r) : Next
            Return matchRows
        End If

        ' Any colLogic other than "OR", in any case, means AND.
        Dim isOr As Boolean = String.Equals(colLogic, "OR", StringComparison.OrdinalIgnoreCase)
        Dim hasRowSpec As Boolean = specs.Exists(Function(s) s.Mode <> 13 AndAlso s.Mode <> 14)

        For r As Integer = 1 To rowCount - 1
            ' With AND, Top/Bottom columns leave allMatch True. The ranking is then applied
            ' afterwards to the rows that survived the other columns.
            Dim allMatch As Boolean = True   ' AND: 所有列都满足
            Dim anyMatch As Boolean = Not hasRowSpec   ' OR: 至少一列满足

            For Each spec In specs
                ' Top/Bottom 在逐行筛选中跳过，最后统一处理
                If spec.Mode = 13 OrElse spec.Mode = 14 Then Continue For

                Dim cellVal As String = CellToString(_data(r, spec.ColIdx)).Trim()
                Dim colMatch As Boolean = False

                Select Case spec.Mode
                    Case 1 ' 完全匹配 (&&=AND, ;;=OR)
                        For g As Integer = 0 To spec.Groups.Count - 1
                            Dim grpOk As Boolean = True
                            For t As Integer = 0 To spec.Groups(g).Length - 1
                                Dim tm As Boolean = String.Equals(cellVal, spec.Groups(g)(t), StringComparison.OrdinalIgnoreCase)
                                If spec.Negations(g)(t) Then tm = Not tm
                                If Not tm Then grpOk = False : Exit For
                            Next
                            If grpOk Then colMatch = True : Exit For
                        Next
                    Case 2 ' 包含匹配 (&&=AND, ;;=OR)
                        For g As Integer = 0 To spec.Groups.Count - 1
                            Dim grpOk As Boolean = True
                            For t As Integer = 0 To spec.Groups(g).Length - 1
                                Dim tm As Boolean = cellVal.IndexOf(spec.Groups(g)(t), StringComparison.OrdinalIgnoreCase) >= 0
                                If spec.Negations(g)(t) Then tm = Not tm
                                If Not tm Then grpOk = False : Exit For
                            Next
                            If grpOk Then colMatch = True : Exit For
                        Next
                    Case 3 ' 正则匹配 (&&=AND, ;;=OR)
                        For g As Integer = 0 To spec.Groups.Count - 1
                            Dim grpOk As Boolean = True
                            For t As Integer = 0 To spec.Groups(g).Length - 1
                                Dim reg As Regex = spec.CompiledRegs(g)(t)
                                Dim tm As Boolean = reg IsNot Nothing AndAlso reg.IsMatch(cellVal)
                                If spec.Negations(g)(t) Then tm = Not tm
                                If Not tm Then grpOk = False : Exit For
                            Next
                            If grpOk Then colMatch = True : Exit For
                        Next
                    Case 4 ' 字符长度大于
                        colMatch = (cellVal.Length > spec.LenArg)
                    Case 5 ' 字符长度小于
                        colMatch = (cellVal.Length < spec.LenArg)
                    Case 6 ' 数值大于
                        Dim nv As Double : If Double.TryParse(cellVal, nv) Then colMatch = (nv > spec.NumArg)
                    Case 7 ' 数值小于
                        Dim nv As Double : If Double.TryParse(cellVal, nv) Then colMatch = (nv < spec.NumArg)
                    Case 8 ' 开头匹配 (&&=AND, ;;=OR)
                        For g As Integer = 0 To spec.Groups.Count - 1
                            Dim grpOk As Boolean = True
                            For t As Integer = 0 To spec.Groups(g).Length - 1
                                Dim tm As Boolean = cellVal.StartsWith(spec.Groups(g)(t), StringComparison.OrdinalIgnoreCase)
                                If spec.Negations(g)(t) Then tm = Not tm
                                If Not tm Then grpOk = False : Exit For
                            Next
                            If grpOk Then colMatch = True : Exit For
                        Next
                    Case 9 ' 结尾匹配 (&&=AND, ;;=OR)
                        For g As Integer = 0 To spec.Groups.Count - 1
                            Dim grpOk As Boolean = True
                            For t As Integer = 0 To spec.Groups(g).Length - 1
                                Dim tm As Boolean = cellVal.EndsWith(spec.Groups(g)(t), StringComparison.OrdinalIgnoreCase)
                                If spec.Negations(g)(t) Then tm = Not tm
                                If Not tm Then grpOk = False : Exit For
                            Next
                            If grpOk Then colMatch = True : Exit For
                        Next
                    Case 10 ' 日期大于
                        Dim dt As Date : If Date.TryParse(cellVal, dt) Then colMatch = (dt > spec.DateArg)
                    Case 11 ' 日期小于
                        Dim dt As Date : If Date.TryParse(cellVal, dt) Then colMatch = (dt < spec.DateArg)
                    Case 15 ' Like 匹配 (&&=AND, ;;=OR, 大小写不敏感)
                        Dim cellLower As String = cellVal.ToLower()
                        For g As Integer = 0 To spec.Groups.Count - 1
                            Dim grpOk As Boolean = True
                            For t As Integer = 0 To spec.Groups(g).Length - 1
                                Dim tm As Boolean = cellLower Like spec.LikeTermsLC(g)(t)
                                If spec.Negations(g)(t) Then tm = Not tm
                                If Not tm Then grpOk = False : Exit For
                            Next
                            If grpOk Then colMatch = True : Exit For
                        Next
                End Select

                ' AND: 如果当前列不满足就跳过整行
                If Not isOr AndAlso Not colMatch Then allMatch = False : Exit For
                ' OR: 如果当前列满足就标记
                If isOr AndAlso colMatch Then anyMatch = True : Exit For
            Next

            If (Not isOr AndAlso allMatch) OrElse (isOr AndAlso anyMatch) Then
                matchRows.Add(r)
            End If
        Next

        ' Top N / Bottom N 后置筛选
        Dim topSpec As MultiColSpec = Nothing
        For Each spec In specs
            ' Only the first Top/Bottom column is used.
            If spec.Mode = 13 OrElse spec.Mode = 14 Then topSpec = spec : Exit For
        Next
        If topSpec IsNot Nothing AndAlso topSpec.TopN > 0 AndAlso matchRows.Count > 0 Then
            ' 收集 (数值, 行号) 并排序
            Dim pairs As New List(Of Tuple(Of Double, Integer))(matchRows.Count)
            For Each r As Integer In matchRows
                Dim cellVal As String = CellToString(_data(r, topSpec.ColIdx)).Trim()
                Dim nv As Double
                ' Rows whose ranking cell is not numeric drop out even though they matched the
                ' other columns.
                If Double.TryParse(cellVal, nv) Then
                    pairs.Add(Tuple.Create(nv, r))
                End If
            Next
            If topSpec.Mode = 13 Then
                pairs.Sort(Function(a, b) b.Item1.CompareTo(a.Item1))  ' Top N: 降序，取最大的 N 个
            Else
                pairs.Sort(Function(a, b) a.Item1.CompareTo(b.Item1))  ' Bottom N: 升序
            End If
            Dim topRows As New List(Of Integer)()
            For i As Integer = 0 To Math.Min(topSpec.TopN, pairs.Count) - 1
                topRows.Add(pairs(i).Item2)
            Next
            topRows.Sort()  ' 排序以保持输出顺序稳定
            matchRows = topRows
        End If

        Return matchRows
    End Function

    ''' <summary>
    ''' A plain number applies to every column. "2&amp;8" for three columns gives 2, 8, 8. Entries
    ''' that do not parse become 1, and other types such as Double are read from their text.
    ''' </summary>
    Private Function ParseMatchModes(matchMode As Object, colCount As Integer) As Integer()
        ' 解析matchMode参数
        ' - 数字：所有列用同一个matchMode
        ' - & 分隔的数字字符串：每列对应一个matchMode
        Dim modes As New List(Of Integer)()
        If matchMode Is Nothing Then
            modes.Add(1)
            Return modes.ToArray()
        End If

        ' 如果是数字类型
        If TypeOf matchMode Is Short OrElse TypeOf matchMode Is Integer OrElse TypeOf matchMode Is Long Then
            modes.Add(CInt(matchMode))
            Return modes.ToArray()
        End If

        ' 字符串转换
        Dim s As String = matchMode.ToString().Trim()

        If s.Contains("&") Then
            ' & 分隔的数字序列
            Dim parts As String() = s.Split("&"c)
            For Each part In parts
                Dim m As Integer
                If Integer.TryParse(part.Trim(), m) Then
                    modes.Add(m)
                Else
                    modes.Add(1)
                End If
            Next
        Else
            ' 单个数字
            Dim m As Integer
            If Integer.TryParse(s, m) Then
                modes.Add(m)
            Else
                modes.Add(1)
            End If
        End If

        If modes.Count = 0 Then modes.Add(1)
        ' Short lists are padded with their last mode. GetMatchRowsMulti falls back to the last
        ' mode the same way.
        While modes.Count < colCount
            modes.Add(modes(modes.Count - 1))
        End While

        Return modes.ToArray()
    End Function

    ' 预设列快捷方式，返回对应的 extractCols 字符串
    Private Function ResolvePresetCols(presetCols As Integer) As String
        ' 1 and 9 share a list, as do 2 and 3. Unknown numbers give "", which selects every
        ' column.
        Select Case presetCols
            Case 1, 9
                Return "商品编号,商品名称,规格型号"
            Case 2, 3
                Return "商品编号:优惠贸易协定享惠"
            Case 8
                Return "规格型号"
            Case 10
                Return "申报地海关:跨境电商海外仓"
            Case Else
                Return ""
        End Select
    End Function

    ' =========================================================
    ' 列引用解析
    ' =========================================================
    Private Function ParseColSpecs(expr As String, totalCols As Integer) As List(Of ColSpec)
        Dim specs As New List(Of ColSpec)()
        If String.IsNullOrEmpty(expr) Then
            Dim allCols As New ColSpec()
            For c As Integer = 1 To totalCols
                allCols.ColIndices.Add(c - 1)
            Next
            For c As Integer = 0 To totalCols - 1
                allCols.HeaderText = _header(c)
            Next
            specs.Add(allCols)
            Return specs
        End If

        expr = expr.Replace("，", ",").Replace("：", ":").Replace("＆", "&")
        Dim parts As String() = expr.Split(","c)
        For Each rawPart In parts
            If String.IsNullOrWhiteSpace(rawPart) Then Continue For
            rawPart = rawPart.Trim()
            Dim spec As New ColSpec()

            If rawPart.Contains("&") Then
                ' 横向拼接列：即便只有1个，也标记为拼接，避免被当作普通列
                spec.IsConcat = True
                Dim subParts As String() = rawPart.Split("&"c)
                Dim headerParts As New List(Of String)()
                For Each sp In subParts
                    If String.IsNullOrWhiteSpace(sp) Then Continue For
                    Dim colIdx As Integer = ResolveColIndex(sp.Trim())
                    If colIdx > 0 Then
                        spec.ColIndices.Add(colIdx - 1)
                        headerParts.Add(_header(colIdx - 1))
                    End If
                Next
                spec.HeaderText = String.Join(concatDelim_cache, headerParts.ToArray())
            Else
                ' A range such as "A:C" becomes one spec whose columns are still output as
                ' separate cells.
                Dim cols As List(Of Integer) = ParseRangeOrName(rawPart, totalCols)
                For Each colIdx In cols
                    spec.ColIndices.Add(colIdx - 1)
                Next
                If spec.ColIndices.Count = 1 Then
                    spec.HeaderText = _header(spec.ColIndices(0))
                ElseIf spec.ColIndices.Count > 1 Then
                    spec.HeaderText = _header(spec.ColIndices(0)) & ":" & _header(spec.ColIndices(spec.ColIndices.Count - 1))
                End If
            End If

            ' Parts that resolve to no column are dropped.
            If spec.ColIndices.Count > 0 Then specs.Add(spec)
        Next
        Return specs
    End Function

    Private Function ParseRangeOrName(expr As String, totalCols As Integer) As List(Of Integer)
        Dim result As New List(Of Integer)()
        If expr.Contains(":") Then
            Dim parts As String() = expr.Split(":"c)
            If parts.Length = 2 Then
                Dim startIdx As Integer = ResolveColIndex(parts(0).Trim())
                Dim endIdx As Integer = ResolveColIndex(parts(1).Trim())
                If startIdx > 0 AndAlso endIdx > 0 Then
                    If startIdx > endIdx Then
                        Dim t = startIdx : startIdx = endIdx : endIdx = t
                    End If
                    For c As Integer = startIdx To endIdx : result.Add(c) : Next
                End If
            End If
        Else
            Dim colIdx As Integer = ResolveColIndex(expr)
            If colIdx > 0 Then result.Add(colIdx)
        End If
        Return result
    End Function

    Private Function ResolveColIndex(colRef As String) As Integer
        If String.IsNullOrEmpty(colRef) Then Return -1
        colRef = colRef.Trim()
        ' Names are checked first here as well. In fast mode _colDict holds compact positions for
        ' the loaded columns.
        If _colDict.ContainsKey(colRef) Then Return _colDict(colRef)
        ' In fast mode, a name found only in the full header belongs to a column that was not
        ' loaded. It returns -1 without being tried as a number or a letter.
        Dim idx As Integer
        ' Fast 模式：用完整标题字典和索引映射做列解析
        If _fastMode AndAlso _fullColDict IsNot Nothing AndAlso _fullColDict.ContainsKey(colRef) Then
            Dim origIdx = _fullColDict(colRef)
            If _origToCompact.ContainsKey(origIdx) Then Return _origToCompact(origIdx)
            Return -1  ' 该列未加载
        End If
        If Integer.TryParse(colRef, idx) Then
            ' In fast mode, numbers and letters mean sheet columns and are mapped to compact
            ' positions. A column outside the loaded set gives -1.
            If _fastMode AndAlso _origToCompact IsNot Nothing Then
                ' Fast 模式：数字索引按原始列号映射到紧凑索引
                If _origToCompact.ContainsKey(idx) Then Return _origToCompact(idx)
                Return -1  ' 该列未加载
            ElseIf idx >= 1 AndAlso idx <= _data.GetLength(1) Then
                Return idx
            End If
        End If
        Dim letterIdx As Integer = ColumnLetterToIndex(colRef)
        If letterIdx > 0 Then
            If _fastMode AndAlso _origToCompact IsNot Nothing Then
                If _origToCompact.ContainsKey(letterIdx) Then Return _origToCompact(letterIdx)
                Return -1
            End If
            If letterIdx <= _data.GetLength(1) Then Return letterIdx
        End If
        Return -1
    End Function

    Private Function ColumnLetterToIndex(s As String) As Integer
        ' Lower-case letters count as column letters too.
        s = s.ToUpper()
        If String.IsNullOrEmpty(s) Then Return -1
        For Each ch As Char In s
            If ch < "A"c OrElse ch > "Z"c Then Return -1
        Next
        Dim result As Integer = 0
        For Each ch As Char In s
            ' "AB" is 1*26 + 2 = 28 and "ABC" is 731. Any name that is not a header but consists
            ' only of letters is read as a column this way.
            result = result * 26 + (AscW(ch) - AscW("A"c) + 1)
        Next
        Return result
    End Function

    ' =========================================================
    ' 行匹配引擎
    ' =========================================================
    Private Function GetMatchRows(matchMode As Integer, judgeColIdx As Integer, _
                                   judgeText As String, rowCount As Integer, _
                                   returnFirst As Integer, indexOffset As Integer) As List(Of Integer)
        Dim matchRows As New List(Of Integer)()
        ' matchMode=0: 按行数挑取（不依赖表格内容）
        ' judgeText 为行号索引字符串（从1起的索引），返回对应的行
        ' 支持："1:30,31,86" 区间用:，多个用,分隔
        If matchMode = 0 Then
            If String.IsNullOrEmpty(judgeText) Then
                ' 空行号：返回所有数据行
                For r As Integer = 1 To rowCount - 1
                    matchRows.Add(r)
                Next
            Else
                ' Numbers count data rows: 1 is the first row under the header, the same as the
                ' _data row index. Values outside 1..rowCount-1 are dropped, while order and
                ' repeats are kept, so "3,1,3" yields rows 3, 1, 3.
                Dim rowNumbers As List(Of Integer) = ParseNumberRange(judgeText, rowCount - 1)
                For Each rowNum In rowNumbers
                    If rowNum >= 1 AndAlso rowNum < rowCount Then
                        matchRows.Add(rowNum)
                    End If
                Next
            End If
            Return matchRows
        End If

        Dim groups As List(Of String()) = ParseJudgeTextGroups(judgeText)

        ' 统一编号/海关编号索引快速匹配
        If matchMode = 1 AndAlso judgeColIdx >= 0 AndAlso groups IsNot Nothing AndAlso groups.Count = 1 AndAlso groups(0).Length = 1 Then
            Dim judgeColName As String = _header(judgeColIdx)
            Dim idxDict As Dictionary(Of String, List(Of Integer)) = Nothing
            If String.Equals(judgeColName, "统一编号", StringComparison.OrdinalIgnoreCase) Then
                idxDict = _idIndex
            ElseIf String.Equals(judgeColName, "海关编号", StringComparison.OrdinalIgnoreCase) Then
                idxDict = _hgIndex
            End If
            Dim negKey As Boolean = False
            Dim key As String = DataFrameCOM.DataFrameCOM.ParseNegationPrefix(groups(0)(0), negKey)
            If idxDict IsNot Nothing AndAlso Not negKey Then
                If idxDict.ContainsKey(key) Then matchRows.AddRange(idxDict(key))
                ' Index lists are ascending, so returnFirst=1 takes the lowest matching row and
                ' widens it to its declaration.
                If returnFirst = 1 AndAlso matchRows.Count > 0 Then
                    Dim ticketRows = ExpandToTicket(matchRows(0), rowCount)
                    If ticketRows IsNot Nothing Then Return ticketRows
                End If
                Return matchRows
            End If
        End If

        ' An unresolved judge column gives no rows. With takeNot that then becomes every row.
        If judgeColIdx < 0 Then Return matchRows

        ' Top N / Bottom N (mode 13, 14): 按判断列数值排序取前 N 个
        If matchMode = 13 OrElse matchMode = 14 Then
            Dim topN As Integer = 0
            ' N comes from the first term only, and N <= 0 returns no rows.
            If groups IsNot Nothing AndAlso groups.Count > 0 AndAlso groups(0).Length > 0 Then
                Integer.TryParse(groups(0)(0), topN)
            End If
            If topN <= 0 Then Return matchRows
            ' Cells that do not parse as numbers are left out of the ranking. List.Sort is not
            ' stable, so equal values may come out in any order until the final sort restores
            ' sheet order.
            Dim pairs As New List(Of Tuple(Of Double, Integer))(rowCount - 1)
            For r As Integer = 1 To rowCount - 1
                Dim cellVal As String = (_data(r, judgeColIdx)?.ToString() & "").Trim()
                Dim nv As Double
                If Double.TryParse(cellVal, nv) Then
                    pairs.Add(Tuple.Create(nv, r))
                End If
            Next
            ' mode 13 Top N (降序), mode 14 Bottom N (升序)
            If matchMode = 13 Then
                pairs.Sort(Function(a, b) b.Item1.CompareTo(a.Item1))
            Else
                pairs.Sort(Function(a, b) a.Item1.CompareTo(b.Item1))
            End If
            Dim topRows As New List(Of Integer)()
            For i As Integer = 0 To Math.Min(topN, pairs.Count) - 1
                topRows.Add(pairs(i).Item2)
            Next
            topRows.Sort()
            matchRows.AddRange(topRows)
            Return matchRows
        End If

        ' Length, number and date modes read only the first term. An argument that does not parse
        ' stays 0, or the minimum date.
        Dim cmpLen As Integer = 0, cmpNum As Double = 0, cmpDate As Date = Nothing
        If matchMode = 4 OrElse matchMode = 5 Then
            If groups.Count > 0 AndAlso groups(0).Length > 0 Then Integer.TryParse(groups(0)(0), cmpLen)
        ElseIf matchMode = 6 OrElse matchMode = 7 Then
            If groups.Count > 0 AndAlso groups(0).Length > 0 Then Double.TryParse(groups(0)(0), cmpNum)
        ElseIf matchMode = 10 OrElse matchMode = 11 Then
            If groups.Count > 0 AndAlso groups(0).Length > 0 Then Date.TryParse(groups(0)(0), cmpDate)
        End If

        ' 预计算取反和正则（mode 1,2,3,8,9,15 使用 ParseNegationPrefix）
        Dim negFlags As Boolean()() = Nothing
        If matchMode = 1 OrElse matchMode = 2 OrElse matchMode = 3 OrElse matchMode = 8 OrElse _
           matchMode = 9 OrElse matchMode = 15 Then
            negFlags = New Boolean(groups.Count - 1)() {}
            For g As Integer = 0 To groups.Count - 1
                negFlags(g) = New Boolean(groups(g).Length - 1) {}
                For t As Integer = 0 To groups(g).Length - 1
                    Dim neg As Boolean = False
                    groups(g)(t) = DataFrameCOM.DataFrameCOM.ParseNegationPrefix(groups(g)(t), neg)
                    negFlags(g)(t) = neg
                Next
            Next
        End If

        Dim regexArr As Regex()() = Nothing
        If matchMode = 3 Then
            regexArr = New Regex(groups.Count - 1)() {}
            For g As Integer = 0 To groups.Count - 1
                regexArr(g) = New Regex(groups(g).Length - 1) {}
                For t As Integer = 0 To groups(g).Length - 1
                    Try
                        regexArr(g)(t) = New Regex(groups(g)(t), RegexOptions.Compiled)
                    Catch
                        regexArr(g)(t) = Nothing
                    End Try
                Next
            Next
        End If

        Dim likeTermsLC As String()() = Nothing
        If matchMode = 15 Then
            likeTermsLC = New String(groups.Count - 1)() {}
            For g As Integer = 0 To groups.Count - 1
                likeTermsLC(g) = New String(groups(g).Length - 1) {}
                For t As Integer = 0 To groups(g).Length - 1
                    likeTermsLC(g)(t) = groups(g)(t).ToLower()
                Next
            Next
        End If

        For r As Integer = 1 To rowCount - 1
            Dim cellVal As String = (_data(r, judgeColIdx)?.ToString() & "").Trim()
            Dim isMatch As Boolean = False
            Select Case matchMode
                Case 1 ' 完全匹配 (&&=AND, ;;=OR)
                    For g As Integer = 0 To groups.Count - 1
                        Dim groupMatch As Boolean = True
                        For t As Integer = 0 To groups(g).Length - 1
                            Dim tm As Boolean = String.Equals(cellVal, groups(g)(t), StringComparison.OrdinalIgnoreCase)
                            If negFlags(g)(t) Then tm = Not tm
                            If Not tm Then groupMatch = False : Exit For
                        Next
                        If groupMatch Then isMatch = True : Exit For
                    Next
                Case 2 ' 包含匹配 (&&=AND, ;;=OR)
                    For g As Integer = 0 To groups.Count - 1
                        Dim groupMatch As Boolean = True
                        For t As Integer = 0 To groups(g).Length - 1
                            Dim tm As Boolean = cellVal.IndexOf(groups(g)(t), StringComparison.OrdinalIgnoreCase) >= 0
                            If negFlags(g)(t) Then tm = Not tm
                            If Not tm Then groupMatch = False : Exit For
                        Next
                        If groupMatch Then isMatch = True : Exit For
                    Next
                Case 3 ' 正则匹配 (&&=AND, ;;=OR)
                    For g As Integer = 0 To groups.Count - 1
                        Dim groupMatch As Boolean = True
                        For t As Integer = 0 To groups(g).Length - 1
                            Dim re As Regex = regexArr(g)(t)
                            Dim tm As Boolean = re IsNot Nothing AndAlso re.IsMatch(cellVal)
                            If negFlags(g)(t) Then tm = Not tm
                            If Not tm Then groupMatch = False : Exit For
                        Next
                        If groupMatch Then isMatch = True : Exit For
                    Next
                Case 4 ' 字符长度大于
                    isMatch = (cellVal.Length > cmpLen)
                Case 5 ' 字符长度小于
                    isMatch = (cellVal.Length < cmpLen)
                Case 6 ' 数值大于
                    Dim cellNum As Double
                    If Double.TryParse(cellVal, cellNum) Then isMatch = (cellNum > cmpNum)
                Case 7 ' 数值小于
                    Dim cellNum As Double
                    If Double.TryParse(cellVal, cellNum) Then isMatch = (cellNum < cmpNum)
                Case 8 ' 开头匹配 (&&=AND, ;;=OR)
                    For g As Integer = 0 To groups.Count - 1
                        Dim groupMatch As Boolean = True
                        For t As Integer = 0 To groups(g).Length - 1
                            Dim tm As Boolean = cellVal.StartsWith(groups(g)(t), StringComparison.OrdinalIgnoreCase)
                            If negFlags(g)(t) Then tm = Not tm
                            If Not tm Then groupMatch = False : Exit For
                        Next
                        If groupMatch Then isMatch = True : Exit For
                    Next
                Case 9 ' 结尾匹配 (&&=AND, ;;=OR)
                    For g As Integer = 0 To groups.Count - 1
                        Dim groupMatch As Boolean = True
                        For t As Integer = 0 To groups(g).Length - 1
                            Dim tm As Boolean = cellVal.EndsWith(groups(g)(t), StringComparison.OrdinalIgnoreCase)
                            If negFlags(g)(t) Then tm = Not tm
                            If Not tm Then groupMatch = False : Exit For
                        Next
                        If groupMatch Then isMatch = True : Exit For
                    Next
                Case 10 ' 日期大于
                    Dim cellDate As Date
                    If Date.TryParse(cellVal, cellDate) Then isMatch = (cellDate > cmpDate)
                Case 11 ' 日期小于
                    Dim cellDate As Date
                    If Date.TryParse(cellVal, cellDate) Then isMatch = (cellDate < cmpDate)
                Case 15 ' Like 匹配 (&&=AND, ;;=OR, 大小写不敏感)
                    Dim cellLower As String = cellVal.ToLower()
                    For g As Integer = 0 To groups.Count - 1
                        Dim groupMatch As Boolean = True
                        For t As Integer = 0 To groups(g).Length - 1
                            Dim tm As Boolean = cellLower Like likeTermsLC(g)(t)
                            If negFlags(g)(t) Then tm = Not tm
                            If Not tm Then groupMatch = False : Exit For
                        Next
                        If groupMatch Then isMatch = True : Exit For
                    Next
            End Select
            If isMatch Then
                matchRows.Add(r)
                ' returnFirst=1 stops at the first hit. Any other value collects all hits.
                If returnFirst = 1 Then Exit For
            End If
        Next

        ' If there is no 项号 column or the hit's 项号 is blank, the single hit row is returned
        ' unexpanded.
        If returnFirst = 1 AndAlso matchRows.Count > 0 Then
            Dim ticketRows = ExpandToTicket(matchRows(0), rowCount)
            If ticketRows IsNot Nothing Then Return ticketRows
        End If

        Return matchRows
    End Function

    ' =========================================================
    ' 票头体展开：从匹配到的行向前扩展到项号为 1 的行，向后扩展到下一个项号为 1 或空白的行之前
    ' 命中行项号为空时不展开
    ' =========================================================
    Private Function ExpandToTicket(matchRow As Integer, rowCount As Integer) As List(Of Integer)
        ' 找到"项号"列索引
        Dim seqColIdx As Integer = -1
        For c As Integer = 0 To _header.Length - 1
            If String.Equals(_header(c), "项号", StringComparison.OrdinalIgnoreCase) Then
                seqColIdx = c : Exit For
            End If
        Next
        If seqColIdx < 0 Then Return Nothing

        ' 检查命中行的项号值，为空则不展开
        Dim matchVal As String = CellToString(_data(matchRow, seqColIdx)).Trim()
        If matchVal = "" Then Return Nothing

        ' 向前查找项号=1 的行
        Dim startRow As Integer = matchRow
        ' The scan starts at the hit itself, so a hit on 项号 1 starts there. With 项号 in rows 5 to 9
        ' being 1,2,3,1,2, a hit on row 6 gives rows 5 to 7. If no 1 is found above, the start
        ' stays at the hit.
        For r As Integer = matchRow To 1 Step -1
            Dim v As String = CellToString(_data(r, seqColIdx)).Trim()
            If v = "1" Then
                startRow = r
                Exit For
            End If
        Next

        ' 向后查找结束行
        Dim endRow As Integer = matchRow
        ' The block ends before the next 项号 1 or blank cell, or at the last row.
        For r As Integer = matchRow + 1 To rowCount - 1
            Dim v As String = CellToString(_data(r, seqColIdx)).Trim()
            If v = "1" OrElse v = "" Then
                ' 碰到下一个项号 1 或空行就停止
                endRow = r - 1
                Exit For
            Else
                endRow = r
            End If
        Next

        Dim result As New List(Of Integer)()
        For r As Integer = startRow To endRow
            result.Add(r)
        Next
        Return result
    End Function

    Private Function ParseJudgeTextGroups(judgeText As String) As List(Of String())
        Dim groups As New List(Of String())()
        ' Empty text yields one group with no terms. Such a group passes the term loops, so the
        ' condition matches every row.
        If String.IsNullOrEmpty(judgeText) Then
            groups.Add(New String() {})
            Return groups
        End If
        Dim clean As String = judgeText.Replace("，", ",").Replace("；", ";")
        ' Commas, ASCII or full-width, separate alternative groups, and a row matches if any group
        ' matches. Semicolons separate terms inside a group, and all of those terms must match.
        For Each rawGroup In clean.Split(","c)
            If String.IsNullOrWhiteSpace(rawGroup) Then Continue For

            ' 先按 ; 分组，逐项检测范围
            Dim subGroups As String() = rawGroup.Split(";"c)
            ' 分离：范围项和普通项
            Dim normalParts As New List(Of String)()
            Dim rangeLists As New List(Of List(Of String))()

            For Each rawTerm In subGroups
                If String.IsNullOrWhiteSpace(rawTerm) Then Continue For
                Dim trimmed As String = rawTerm.Trim()

                ' 检测范围：20240701:20240709 或 20009000:20009002
                ' 日期优先于数字：先尝试8位日期格式解析
                Dim rangeItems = TryExpandRange(trimmed)
                ' Ranges are expanded into separate alternative groups, not kept as one term.
                ' "A;1:3" gives the groups {A,1}, {A,2} and {A,3}, and any one of them can match.
                If rangeItems IsNot Nothing Then
                    rangeLists.Add(rangeItems)
                Else
                    normalParts.Add(trimmed)
                End If
            Next

            ' 如果没有范围项，整个 rawGroup 作为一个普通组
            If rangeLists.Count = 0 Then
                If normalParts.Count > 0 Then
                    groups.Add(normalParts.ToArray())
                End If
                Continue For
            End If

            ' 有范围项：将范围展开为多个组（笛卡尔积）
            Dim targetGroups As New List(Of List(Of String))
            ' 初始：第一个范围的每个值 × 所有普通项
            For Each rv In rangeLists(0)
                Dim combo As New List(Of String)
                combo.AddRange(normalParts)
                combo.Add(rv)
                targetGroups.Add(combo)
            Next

            ' 后续范围项：展开每个目标组的该范围
            For ri As Integer = 1 To rangeLists.Count - 1
                Dim newGroups As New List(Of List(Of String))
                For Each baseGroup In targetGroups
                    For Each rv In rangeLists(ri)
                        Dim combo As New List(Of String)(baseGroup)
                        combo.Add(rv)
                        newGroups.Add(combo)
                    Next
                Next
                targetGroups = newGroups
            Next

            For Each tg In targetGroups
                groups.Add(tg.ToArray())
            Next
        Next
        ' Blank-only text gets the same single empty group, so the per-mode arrays sized from
        ' groups are never empty.
        If groups.Count = 0 Then groups.Add(New String() {})
        Return groups
    End Function

    ' 尝试展开范围表达式（如 20240701:20240709），返回展开后的值列表，失败返回 Nothing
    ' 优先识别8位日期格式，超过 10000 项的范围不展开
    Private Function TryExpandRange(term As String) As List(Of String)
        If String.IsNullOrEmpty(term) Then Return Nothing
        Dim colonIdx As Integer = term.IndexOf(":"c)
        If colonIdx <= 0 OrElse colonIdx >= term.Length - 1 Then Return Nothing

        Dim startStr As String = term.Substring(0, colonIdx).Trim()
        Dim endStr As String = term.Substring(colonIdx + 1).Trim()
        If startStr.Length = 0 OrElse endStr.Length = 0 Then Return Nothing

        ' 优先尝试8位日期格式
        Dim startDate As Date = Nothing, endDate As Date = Nothing
        ' Eight-digit dates are tried before integers so that month ends roll over.
        ' 20240130:20240201 gives three dates, where an integer range would give 72 values.
        If TryParse8DigitDate(startStr, startDate) AndAlso TryParse8DigitDate(endStr, endDate) Then
            If startDate > endDate Then
                Dim t = startDate : startDate = endDate : endDate = t
            End If
            Dim totalDays As Integer = CInt((endDate - startDate).TotalDays)
            ' Spans of more than 10000 days or values are not expanded and stay a literal term.
            If totalDays > 10000 Then Return Nothing
            Dim result As New List(Of String)
            For i As Integer = 0 To totalDays
                result.Add(startDate.AddDays(i).ToString("yyyyMMdd"))
            Next
            Return result
        End If

        ' 尝试整数范围
        Dim startInt As Integer, endInt As Integer
        ' Any term made of two integers around a colon is expanded. A literal such as 12:30
        ' therefore becomes the 19 values 12 to 30.
        If Integer.TryParse(startStr, startInt) AndAlso Integer.TryParse(endStr, endInt) Then
            If startInt > endInt Then
                Dim t = startInt : startInt = endInt : endInt = t
            End If
            If endInt - startInt > 10000 Then Return Nothing
            Dim result As New List(Of String)
            For i As Integer = startInt To endInt
                result.Add(i.ToString())
            Next
            Return result
        End If

        Return Nothing
    End Function

    ' 尝试将8位数字字符串解析为日期
    Private Function TryParse8DigitDate(s As String, ByRef dt As Date) As Boolean
        If s Is Nothing OrElse s.Length <> 8 Then Return False
        For Each ch In s
            If Not Char.IsDigit(ch) Then Return False
        Next
        Return Date.TryParseExact(s, "yyyyMMdd", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, dt)
    End Function

    ' 解析数字范围字符串，支持 : 区间和 , 分隔
    ' 例如 "1:30,31,86" -> [1,2,...,30,31,86]
    Private Function ParseNumberRange(expr As String, maxVal As Integer) As List(Of Integer)
        Dim result As New List(Of Integer)()
        If String.IsNullOrEmpty(expr) Then Return result
        expr = expr.Replace("，", ",").Replace("：", ":")
        Dim parts As String() = expr.Split(","c)
        For Each rawPart In parts
            If String.IsNullOrWhiteSpace(rawPart) Then Continue For
            Dim part = rawPart.Trim()
            If part.Contains(":") Then
                ' 区间 "1:30" -> 1,2,3,...,30
                Dim rangeParts = part.Split(":"c)
                If rangeParts.Length = 2 Then
                    Dim startVal As Integer, endVal As Integer
                    If Integer.TryParse(rangeParts(0).Trim(), startVal) AndAlso Integer.TryParse(rangeParts(1).Trim(), endVal) Then
                        If startVal > endVal Then
                            Dim tmp = startVal : startVal = endVal : endVal = tmp
                        End If
                        For v As Integer = startVal To endVal
                            If v >= 1 AndAlso v <= maxVal Then result.Add(v)
                        Next
                    End If
                End If
            Else
                ' 单个数字
                Dim val As Integer
                If Integer.TryParse(part, val) AndAlso val >= 1 AndAlso val <= maxVal Then
                    result.Add(val)
                End If
            End If
        Next
        Return result
    End Function

    Private Function InvertRows(matchRows As List(Of Integer), rowCount As Integer) As List(Of Integer)
        ' Returns data rows in ascending order, with duplicates of the input gone.
        Dim matchSet As New HashSet(Of Integer)(matchRows)
        Dim result As New List(Of Integer)()
        For r As Integer = 1 To rowCount - 1
            If Not matchSet.Contains(r) Then result.Add(r)
        Next
        Return result
    End Function

    ' =========================================================
    ' "编号"判断列解析：按内容识别为海关编号（纯数字）或统一编号（I/E 前缀）
    ' =========================================================
    ' 多列模式：将"编号"列中同时含海关编号和统一编号的条件拆分为两列（OR）
    Private Shared Function TryExpandBianhaoMulti(ByRef judgeCol As String, ByRef judgeText As String, ByRef matchMode As Object,
                                                  ByRef colLogic As String, autoExpand As Boolean) As Boolean
        ' Splits a 编号 column only when its values hold both 海关编号 and 统一编号 forms. Returns True if
        ' at least one column was split.
        If String.IsNullOrEmpty(judgeCol) Then Return False

        Dim cols As New List(Of String)(judgeCol.Split("&"c))
        Dim texts As New List(Of String)(If(String.IsNullOrEmpty(judgeText), New String() {}, judgeText.Split("&"c)))
        While texts.Count < cols.Count
            texts.Add("")
        End While

        Dim expanded As Boolean = False
        Dim expandedIdx As New List(Of Integer)
        Dim i As Integer = 0
        While i < cols.Count
            If cols(i).Trim() = "编号" Then
                Dim subCol As String = cols(i)
                Dim subText As String = texts(i)
                Dim subLogic As String = colLogic
                If TrySplitSingleBianhao(subCol, subText, matchMode, subLogic, autoExpand) Then
                    Dim colParts As String() = subCol.Split("&"c)
                    Dim textParts As String() = subText.Split("&"c)
                    cols(i) = colParts(0)
                    texts(i) = textParts(0)
                    cols.Insert(i + 1, colParts(1))
                    texts.Insert(i + 1, textParts(1))
                    expandedIdx.Add(i)
                    expanded = True
                    ' A split switches the whole call to OR, other columns included.
                    colLogic = subLogic
                    ' Skips the inserted 统一编号 column so it is not examined again.
                    i += 1
                End If
            End If
            i += 1
        End While

        If Not expanded Then Return False

        judgeCol = String.Join("&", cols)
        judgeText = String.Join("&", texts)
        For Each idx In expandedIdx
            ' Each recorded index already counts earlier insertions, which matches the mode string
            ' as widened by the earlier passes.
            matchMode = ExpandMatchModeForBianhao(matchMode, cols.Count, idx)
        Next
        Return True
    End Function

    ' 单个"编号"列：若条件中既有海关编号又有统一编号，拆为 "海关编号&统一编号" 两列并改为 OR
    Private Shared Function TrySplitSingleBianhao(ByRef col As String, ByRef text As String, ByRef matchMode As Object,
                                                  ByRef colLogic As String, autoExpand As Boolean) As Boolean
        If col.Trim() <> "编号" Then Return False
        If String.IsNullOrEmpty(text) Then Return False

        Dim src As String = text
        If autoExpand Then src = ExpandShortBianhao(src)
        Dim items As String() = src.Replace("，", ",").Split(","c)

        Dim hgList As New List(Of String)
        Dim idList As New List(Of String)
        Dim otherList As New List(Of String)
        For Each item In items
            Dim trimmed As String = item.Trim()
            If String.IsNullOrEmpty(trimmed) Then Continue For
            Dim head As String = trimmed
            Dim semiIdx As Integer = trimmed.IndexOf(";"c)
            ' Only the text before the first semicolon decides an item's kind.
            If semiIdx >= 0 Then head = trimmed.Substring(0, semiIdx).Trim()
            If head.Length > 0 Then
                Dim c0 As Char = head(0)
                Dim isUnified As Boolean = (c0 = "I"c OrElse c0 = "i"c OrElse c0 = "E"c OrElse c0 = "e"c) AndAlso
                                           head.Length > 1 AndAlso IsAllDigits(head.Substring(1))
                If isUnified Then
                    idList.Add(trimmed)
                ElseIf IsAllDigits(head) Then
                    hgList.Add(trimmed)
                Else
                    otherList.Add(trimmed)
                End If
            Else
                otherList.Add(trimmed)
            End If
        Next

        ' Both kinds must be present. Otherwise the column is left for ResolveSingleBianhao.
        If hgList.Count = 0 OrElse idList.Count = 0 Then Return False

        Dim hgText As String = String.Join(",", hgList)
        Dim idText As String = String.Join(",", idList)
        ' Items of neither form go to the 海关编号 side.
        If otherList.Count > 0 Then hgText = hgText & "," & String.Join(",", otherList)
        ' The I/E letters are removed only when autoExpand is off. StripUnifiedPrefix touches only
        ' terms shorter than 18 characters.
        If Not autoExpand Then idText = StripUnifiedPrefix(idText)
        ' Example: "123456789012345678,I1234" becomes the columns 海关编号&统一编号 with the text
        ' "123456789012345678&1234", joined with OR.
        col = "海关编号&统一编号"
        text = hgText & "&" & idText
        colLogic = "OR"
        Return True
    End Function

    ' 拆分出新列后，把 & 分隔的 matchMode 在对应位置复制一份
    Private Shared Function ExpandMatchModeForBianhao(matchMode As Object, origColCount As Integer, bianhaoIdx As Integer) As Object
        ' A numeric mode already applies to every column, so there is nothing to widen.
        If TypeOf matchMode Is Integer OrElse TypeOf matchMode Is Short OrElse TypeOf matchMode Is Long Then Return matchMode
        Dim s As String = TryCast(matchMode, String)
        If s Is Nothing Then Return matchMode
        If Not s.Contains("&") Then Return matchMode

        ' For "1&2" with 编号 at index 0, the result is "1&1&2".
        Dim parts As String() = s.Split("&"c)
        Dim modes As New List(Of String)
        For i As Integer = 0 To parts.Length - 1
            If i = bianhaoIdx Then
                modes.Add(parts(i))
                modes.Add(parts(i))
            Else
                modes.Add(parts(i))
            End If
        Next
        Return String.Join("&", modes)
    End Function

    ' 解析判断列中的"编号"：单列或 & 分隔的多列
    Private Shared Sub ResolveBianhaoJudgeCol(ByRef judgeCol As String, ByRef judgeText As String, autoExpand As Boolean)
        If String.IsNullOrEmpty(judgeCol) Then Return
        If Not judgeCol.Contains("&") Then
            ' Short numbers are completed before the kind is decided, so the first item is checked
            ' as a full number.
            If judgeCol = "编号" AndAlso Not String.IsNullOrEmpty(judgeText) AndAlso autoExpand Then judgeText = ExpandShortBianhao(judgeText)
            ResolveSingleBianhao(judgeCol, judgeText, autoExpand)
        Else
            Dim cols As String() = judgeCol.Split("&"c)
            Dim texts As String() = If(String.IsNullOrEmpty(judgeText), New String() {}, judgeText.Split("&"c))
            For i As Integer = 0 To cols.Length - 1
                Dim t As String = If(i < texts.Length, texts(i), "")
                If cols(i) = "编号" AndAlso Not String.IsNullOrEmpty(t) AndAlso autoExpand Then t = ExpandShortBianhao(t)
                ResolveSingleBianhao(cols(i), t, autoExpand)
                ' Texts beyond the column count are left as they are, and columns without text
                ' stay "".
                If i < texts.Length Then texts(i) = t
            Next
            judgeCol = String.Join("&", cols)
            judgeText = String.Join("&", texts)
        End If
    End Sub

    ' 把简写编号按前一个完整的18位编号补全（如 "123456789012345678,79" -> 补全第二项）
    Private Shared Function ExpandShortBianhao(judgeText As String) As String
        If String.IsNullOrEmpty(judgeText) Then Return judgeText
        Dim parts As String() = judgeText.Replace("，", ",").Split(","c)
        If parts.Length <= 1 Then Return judgeText

        Dim lastFull As String = parts(0).Trim()
        ' Completion starts only when the first item is 18 characters long. Otherwise the text is
        ' returned unchanged.
        If lastFull.Length <> 18 Then Return judgeText

        Dim hasPrefix As Boolean = False
        Dim lastDigits As String = lastFull
        If IsAllDigits(lastFull) Then
            hasPrefix = False
            lastDigits = lastFull
        Else
            Dim p0 As Char = lastFull(0)
            If (p0 = "I"c OrElse p0 = "i"c OrElse p0 = "E"c OrElse p0 = "e"c) AndAlso IsAllDigits(lastFull.Substring(1)) Then
                hasPrefix = True
                lastDigits = lastFull.Substring(1)
            Else
                Return judgeText
            End If
        End If

        Dim changed As Boolean = False
        For i As Integer = 1 To parts.Length - 1
            Dim item As String = parts(i).Trim()
            If item.Length = 18 Then
                ' Any 18-character item becomes the base for the short items after it. lastDigits
                ' and hasPrefix change only when the item is all digits or I/E plus digits.
                lastFull = item
                If IsAllDigits(item) Then
                    hasPrefix = False
                    lastDigits = item
                Else
                    Dim c0 As Char = item(0)
                    If (c0 = "I"c OrElse c0 = "i"c OrElse c0 = "E"c OrElse c0 = "e"c) AndAlso IsAllDigits(item.Substring(1)) Then
                        hasPrefix = True
                        lastDigits = item.Substring(1)
                    End If
                End If
            ElseIf item.Length > 0 AndAlso item.Length < 18 Then
                If hasPrefix Then
                    Dim c0 As Char = item(0)
                    If (c0 = "I"c OrElse c0 = "i"c OrElse c0 = "E"c OrElse c0 = "e"c) AndAlso IsAllDigits(item.Substring(1)) Then
                        Dim digits As String = item.Substring(1)
                        ' With an I/E prefix the digit part is 17 long, so a short tail of n
                        ' digits keeps the first 17 - n digits of the previous number. After
                        ' "I12345678901234567", "I89" becomes "I" & "123456789012345" & "89" =
                        ' "I12345678901234589".
                        digits = lastDigits.Substring(0, 17 - digits.Length) & digits
                        item = CStr(c0) & digits
                        parts(i) = item
                        lastFull = item
                        lastDigits = digits
                        changed = True
                    ElseIf IsAllDigits(item) Then
                        ' A bare-digit tail after a prefixed number inherits that prefix letter.
                        ' After "I12345678901234567", "89" becomes "I12345678901234589".
                        Dim digits As String = lastDigits.Substring(0, 17 - item.Length) & item
                        item = CStr(lastFull(0)) & digits
                        parts(i) = item
                        lastFull = item
                        lastDigits = digits
                        changed = True
                    End If
                Else
                    If IsAllDigits(item) Then
                        ' Without a prefix the number is 18 digits, and the previous number
                        ' supplies the leading digits. In "123456789012345678,79" the first 16
                        ' digits are kept and "79" appended, giving 123456789012345679.
                        item = lastDigits.Substring(0, 18 - item.Length) & item
                        parts(i) = item
                        lastFull = item
                        lastDigits = item
                        changed = True
                    End If
                End If
            End If
        Next

        If Not changed Then Return judgeText
        Return String.Join(",", parts)
    End Function

    ' 单个"编号"列：按首个条件值确定为统一编号或海关编号
    Private Shared Sub ResolveSingleBianhao(ByRef col As String, ByRef text As String, autoExpand As Boolean)
        If col <> "编号" Then Return
        If String.IsNullOrEmpty(text) Then Return

        ' Only the first item decides for the whole text, so "I1234,5678" makes the column 统一编号.
        ' Text that fits neither form leaves the column named 编号.
        Dim first As String = text.Trim()
        Dim commaIdx As Integer = first.IndexOf(","c)
        If commaIdx >= 0 Then first = first.Substring(0, commaIdx).Trim()
        Dim semiIdx As Integer = first.IndexOf(";"c)
        If semiIdx >= 0 Then first = first.Substring(0, semiIdx).Trim()
        If first.Length = 0 Then Return

        Dim c0 As Char = first(0)
        Dim isUnified As Boolean = (c0 = "I"c OrElse c0 = "i"c OrElse c0 = "E"c OrElse c0 = "e"c) AndAlso
                                   first.Length > 1 AndAlso IsAllDigits(first.Substring(1))
        If isUnified Then
            col = "统一编号"
            If Not autoExpand Then text = StripUnifiedPrefix(text)
        ElseIf IsAllDigits(first) Then
            col = "海关编号"
        End If
    End Sub

    ' 去掉不足18位的统一编号前缀字母（I/E）
    Private Shared Function StripUnifiedPrefix(text As String) As String
        If String.IsNullOrEmpty(text) Then Return text
        Dim groups As String() = text.Replace("，", ",").Replace("；", ";").Split(","c)
        For gi As Integer = 0 To groups.Length - 1
            Dim terms As String() = groups(gi).Split(";"c)
            For ti As Integer = 0 To terms.Length - 1
                Dim term As String = terms(ti).Trim()
                ' Terms of 18 characters or more, and ranges, keep their letter. "I1234" becomes
                ' "1234", while "I12345678901234567" is unchanged. The result is rejoined with
                ' ASCII separators.
                If term.Length > 0 AndAlso term.Length < 18 AndAlso Not term.Contains(":") Then
                    Dim c0 As Char = term(0)
                    If (c0 = "I"c OrElse c0 = "i"c OrElse c0 = "E"c OrElse c0 = "e"c) AndAlso
                       term.Length > 1 AndAlso IsAllDigits(term.Substring(1)) Then
                        terms(ti) = term.Substring(1)
                    End If
                End If
            Next
            groups(gi) = String.Join(";", terms)
        Next
        Return String.Join(",", groups)
    End Function

    Private Shared Function IsAllDigits(s As String) As Boolean
        If String.IsNullOrEmpty(s) Then Return False
        For i As Integer = 0 To s.Length - 1
            If Not Char.IsDigit(s(i)) Then Return False
        Next
        Return True
    End Function

    ' =========================================================
    ' 返回部分解析：支持单个数字和 a:b 区间，取值 1-8
    ' =========================================================
    Private Function ParseReturnParts(returnParts As String) As List(Of Integer)
        Dim parts As New List(Of Integer)()
        If String.IsNullOrEmpty(returnParts) Then parts.Add(1) : Return parts

        returnParts = returnParts.Replace("，", ",").Replace("：", ":")

        Dim tokens As String() = returnParts.Split(","c)
        For Each rawToken In tokens
            If String.IsNullOrWhiteSpace(rawToken) Then Continue For
            Dim token As String = rawToken.Trim()
            If token.Contains(":") Then
                ' 处理区间
                Dim rangeParts As String() = token.Split(":"c)
                If rangeParts.Length = 2 Then
                    Dim startPart As Integer, endPart As Integer
                    If Integer.TryParse(rangeParts(0).Trim(), startPart) AndAlso Integer.TryParse(rangeParts(1).Trim(), endPart) Then
                        If startPart > endPart Then
                            Dim tmp = startPart : startPart = endPart : endPart = tmp
                        End If
                        ' "1:3,8" gives 1, 2, 3, 8. Repeats are kept, and no valid number at all
                        ' gives part 1.
                        For p As Integer = startPart To endPart
                            If p >= 1 AndAlso p <= 8 Then parts.Add(p)
                        Next
                    End If
                End If
            Else
                ' 处理单个数字
                Dim partNum As Integer
                If Integer.TryParse(token.Trim(), partNum) Then
                    If partNum >= 1 AndAlso partNum <= 8 Then parts.Add(partNum)
                End If
            End If
        Next
        If parts.Count = 0 Then parts.Add(1)
        Return parts
    End Function

    ' 分段返回部分构建
    ' 1 = 值的 2D 数组
    ' 2 = 行号列表
    ' 3 = 所选列序号列表
    ' 4 = 所选列标题列表
    ' 5 = 原始标题字典
    ' 6 = 第一行命中值列表
    ' 7 = 第一行命中值数组
    ' 8 = 原 data 整表
    Private Function BuildPart(part As Integer, specs As List(Of ColSpec), _
                                    matchRows As List(Of Integer), _
                                    rowCount As Integer, colCount As Integer, _
                                    concatDelim As String, indexOffset As Integer, _
                                    Optional includeHeader As Boolean = False) As Object
        Select Case part
            Case 1 ' 值的 2D 数组
                Return BuildValueArray(specs, matchRows, concatDelim, includeHeader)
            Case 2 ' 行号列表
                Dim rowNums As New ListCOM.ListCOM()
                ' indexOffset shifts only the returned numbers, not the rows that were read.
                For Each row In matchRows : rowNums.Add(row + indexOffset) : Next
                Return rowNums
            Case 3 ' 所选列序号列表
                Dim colNums As New ListCOM.ListCOM()
                For Each spec In specs
                    If spec.IsConcat Then
                        ' 拼接列：生成 & 分隔的列序号字符串
                        Dim colStrs As New List(Of String)()
                        For Each colIdx In spec.ColIndices
                            ' _compactToOrig exists only after the fast loader. In fast mode these
                            ' are sheet column numbers; otherwise they are 1-based positions in
                            ' _data.
                            Dim compactNum As Integer = If(_fastMode AndAlso _compactToOrig IsNot Nothing,
                                _compactToOrig(colIdx), colIdx + 1)
                            colStrs.Add(compactNum.ToString())
                        Next
                        colNums.Add(String.Join("&", colStrs.ToArray()))
                    Else
                        ' 普通列：逐列输出工作表中的原始列号
                        For Each colIdx In spec.ColIndices
                            Dim compactNum As Integer = If(_fastMode AndAlso _compactToOrig IsNot Nothing,
                                _compactToOrig(colIdx), colIdx + 1)
                            colNums.Add(compactNum)
                        Next
                    End If
                Next
                Return colNums
            Case 4 ' 所选列标题文字数组
                Dim colTitles As New ListCOM.ListCOM()
                For Each spec In specs
                    If spec.IsConcat Then
                        ' 拼接列：使用拼接后的标题文字
                        colTitles.Add(spec.HeaderText)
                    Else
                        ' 普通列：逐列输出各自的标题文字
                        For Each colIdx In spec.ColIndices
                            colTitles.Add(_header(colIdx))
                        Next
                    End If
                Next
                Return colTitles
            Case 5 ' 原始工作表列标题，以字典返回（标题→列号），无标题的列跳过
                Dim dict As New DictionaryCOM.DictionaryCOM()
                ' In fast mode the full header is used, so numbers are sheet columns and unloaded
                ' columns are listed too.
                Dim fullHdr() As String = If(_fastMode AndAlso _fullHeader IsNot Nothing, _fullHeader, _header)
                For c As Integer = 0 To fullHdr.Length - 1
                    If Not String.IsNullOrEmpty(fullHdr(c)) Then dict.Add(fullHdr(c), c + 1, False)
                Next
                Return dict
            Case 6 ' 第一行命中的所选列数据
                Dim oneRow As New ListCOM.ListCOM()
                If matchRows.Count > 0 Then
                    Dim r As Integer = matchRows(0)
                    For Each spec In specs
                        If spec.IsConcat Then
                            ' 拼接列：单格内连接（用指定连接符），输出为单个元素
                            Dim vals As New List(Of String)()
                            For Each colIdx In spec.ColIndices
                                vals.Add(_data(r, colIdx)?.ToString() & "")
                            Next
                            oneRow.Add(String.Join(concatDelim, vals.ToArray()))
                        Else
                            ' 普通列：逐列输出
                            For Each colIdx In spec.ColIndices
                                oneRow.Add(_data(r, colIdx)?.ToString() & "")
                            Next
                        End If
                    Next
                End If
                Return oneRow
            Case 7 ' 匹配的第一行数组（1 行，1-based）
                ' 计算总列数：拼接列算1个，非拼接列算ColIndices.Count个
                Dim totalCols As Integer = 0
                For Each spec In specs
                    If spec.IsConcat Then
                        totalCols += 1
                    Else
                        totalCols += spec.ColIndices.Count
                    End If
                Next
                If totalCols = 0 Then totalCols = 1
                ' A 1-based 1 x N array for VBA, with at least one column. It stays empty when
                ' nothing matched.
                Dim oneRow1D As Array = Array.CreateInstance(GetType(Object), New Integer() {1, totalCols}, New Integer() {1, 1})
                Dim firstRowIdx As Integer = -1
                If matchRows.Count > 0 Then
                    firstRowIdx = matchRows(0)
                    Dim destCol As Integer = 0
                    For Each spec In specs
                        If spec.IsConcat Then
                            Dim vals As New List(Of String)()
                            For Each colIdx In spec.ColIndices
                                vals.Add(_data(firstRowIdx, colIdx)?.ToString() & "")
                            Next
                            oneRow1D.SetValue(String.Join(concatDelim, vals.ToArray()), 1, destCol + 1)
                            destCol += 1
                        Else
                            For Each colIdx In spec.ColIndices
                                oneRow1D.SetValue(_data(firstRowIdx, colIdx)?.ToString() & "", 1, destCol + 1)
                                destCol += 1
                            Next
                        End If
                    Next
                End If
                Return oneRow1D
            Case 8
                ' In fast mode this is the compact array, not the whole sheet.
                Return _data ' 原 data
            Case Else
                Return Nothing
        End Select
    End Function

    ' 将值转为字符串，日期无时间部分时只取年月日
    Private Function CellToString(val As Object) As String
        If val Is Nothing Then Return ""
        If TypeOf val Is Date Then
            Dim d As Date = CDate(val)
            ' Midnight values print as the date alone: 2024-07-01 00:00 gives "2024/7/1", and
            ' 09:05 the same day gives "2024/7/1 9:05:00". The / and : follow the current
            ' culture's separators.
            Return If(d.TimeOfDay = TimeSpan.Zero, d.ToString("yyyy/M/d"), d.ToString("yyyy/M/d H:mm:ss"))
        End If
        Return val.ToString()
    End Function

    ' 根据指定的列列表构建 1-based 的2D值数组
    Private Function BuildValueArray(specs As List(Of ColSpec), matchRows As List(Of Integer), _
                                    concatDelim As String, Optional includeHeader As Boolean = False) As Object
        ' 计算总列数：拼接列算1个，非拼接列算ColIndices.Count个
        Dim totalCols As Integer = 0
        For Each spec In specs
            If spec.IsConcat Then
                totalCols += 1
            Else
                totalCols += spec.ColIndices.Count
            End If
        Next
        Dim rowCount As Integer = matchRows.Count
        ' No matches still give one empty row, so the caller always receives a 2-D array. With
        ' includeHeader that is the header plus a blank row.
        If rowCount = 0 Then rowCount = 1
        If totalCols = 0 Then totalCols = 1
        Dim totalRows As Integer = rowCount
        If includeHeader Then totalRows += 1
        ' 1-based bounds match VBA and worksheet arrays.
        Dim result2D As Array = Array.CreateInstance(GetType(Object), New Integer() {totalRows, totalCols}, New Integer() {1, 1})

        If includeHeader Then
            ' 首行写入标题
            Dim destCol As Integer = 0
            For Each spec In specs
                If spec.IsConcat Then
                    Dim vals As New List(Of String)()
                    For Each colIdx In spec.ColIndices
                        vals.Add((_data(0, colIdx)?.ToString() & "").Trim())
                    Next
                    ' Header cells of concatenated columns are joined with "&", not with
                    ' concatDelim.
                    result2D.SetValue(String.Join("&", vals.ToArray()), 1, destCol + 1)
                    destCol += 1
                Else
                    For Each colIdx In spec.ColIndices
                        result2D.SetValue((_data(0, colIdx)?.ToString() & "").Trim(), 1, destCol + 1)
                        destCol += 1
                    Next
                End If
            Next
        End If

        Dim startDataRow As Integer = If(includeHeader, 2, 1)

        For r As Integer = 0 To matchRows.Count - 1
            Dim srcRow As Integer = matchRows(r)
            Dim destCol As Integer = 0
            For Each spec In specs
                If spec.IsConcat Then
                    ' 拼接列：连接为一个字符串
                    Dim vals As New List(Of String)()
                    For Each colIdx In spec.ColIndices
                        vals.Add(CellToString(_data(srcRow, colIdx)))
                    Next
                    result2D.SetValue(String.Join(concatDelim, vals.ToArray()), startDataRow + r, destCol + 1)
                    destCol += 1
                Else
                    For Each colIdx In spec.ColIndices
                        result2D.SetValue(CellToString(_data(srcRow, colIdx)), startDataRow + r, destCol + 1)
                        destCol += 1
                    Next
                End If
            Next
        Next
        Return result2D
    End Function

    ' =========================================================
    ' 空结果
    ' =========================================================
    Private Function CreateEmptyResult(partList As List(Of Integer)) As ListCOM.ListCOM
        ' One placeholder per requested part, so positions match a normal result.
        Dim result As New ListCOM.ListCOM()
        For Each part In partList
            Select Case part
                Case 2, 3, 4, 6 : result.Add(New ListCOM.ListCOM())
                Case 5 : result.Add(New DictionaryCOM.DictionaryCOM())
                Case 7 : result.Add(Array.CreateInstance(GetType(Object), New Integer() {1, 1}, New Integer() {1, 1}))
                Case 8 : result.Add(Nothing) ' 原 data
                Case Else : result.Add(New Object(0, 0) {})
            End Select
        Next
        Return result
    End Function

    ' ================ concatDelim ================
    Private concatDelim_cache As String = vbTab

    Private Sub SetConcatDelim(d As String)
        concatDelim_cache = d
    End Sub

#Region "GetBgdDataByRows：按行号列表高效取数"

    ' 按行号列表高效获取数据，替代逐行调用 GetItem 的慢路径
    ' rowSpec: 行号来源，可以是数字字符串("5,10,15" 或 "1:30")、一维数组、ListCOM 或单个整数
    ' extractCols: 提取列规则（与 GetBgdData 一致）
    ' dataS: 工作表名
    ' includeHeader: 是否包含标题行
    ' concatDelim: 拼接单元格分隔符
    ' returnParts: 返回部分（与 GetBgdData 一致）
    ' expandJudge: 展开判断列（整数列号、字符串列名，Nothing=不展开）
    ' expandMode: 票头体展开模式
    ' rowOffset: 行号整体偏移
    Public Function GetBgdDataByRows(rowSpec As Object,
                                      Optional extractCols As String = "",
                                      Optional dataS As Object = "[报关自动化助手]合并导出数据",
                                      Optional includeHeader As Boolean = False,
                                      Optional concatDelim As String = "tab",
                                      Optional returnParts As String = "1",
                                      Optional expandJudge As Object = Nothing,
                                      Optional expandMode As String = "same",
                                      Optional rowOffset As Integer = 0) As ListCOM.ListCOM _
        Implements IBgdDataCOM.GetBgdDataByRows
        Try
            ' ===== 步骤1: 解析数据来源 =====
            Dim shtName As String = ""
            ' Only a sheet name or Nothing is accepted. Nothing reuses the sheet of the last
            ' cached header.
            If TypeOf dataS Is String Then
                shtName = CStr(dataS)
            ElseIf dataS Is Nothing Then
                If _hdrCacheKey.StartsWith("sht:") Then
                    shtName = _hdrCacheKey.Substring(4)
                Else
                    Throw New ArgumentException("dataS 为 Nothing 且无缓存，请指定工作表名")
                End If
            Else
                Throw New ArgumentException("GetBgdDataByRows 不支持数组传入，请用 GetBgdData(matchMode=0)")
            End If

            ' ===== 步骤2: 确保标题缓存 =====
            If Not EnsureHeaderCache(shtName) Then
                Dim emptyR As New ListCOM.ListCOM()
                emptyR.Add(Array.CreateInstance(GetType(Object), New Integer() {1, 1}, New Integer() {1, 1}))
                emptyR.Add(New ListCOM.ListCOM())
                Return emptyR
            End If
            Dim totalRows As Integer = _hdrLastRow
            Dim totalCols As Integer = _hdrLastCol
            ' A sheet holding only the header returns an empty result.
            If totalRows < 2 Then
                Dim emptyR As New ListCOM.ListCOM()
                emptyR.Add(Array.CreateInstance(GetType(Object), New Integer() {1, 1}, New Integer() {1, 1}))
                emptyR.Add(New ListCOM.ListCOM())
                Return emptyR
            End If

            ' ===== 步骤3: 解析 rowSpec 为行号列表（支持范围语法） =====
            Dim rowList As List(Of Integer) = ParseRowSpec(rowSpec, totalRows - 1)

            ' ===== 步骤3b: rowOffset 偏移 =====
            If rowOffset <> 0 AndAlso rowList.Count > 0 Then
                ' The offset is applied after parsing, and shifted rows outside 1..totalRows - 1 are
                ' dropped. Rows 1:3 with offset 5 become 6, 7, 8.
                Dim shiftedRows As New List(Of Integer)(rowList.Count)
                For Each r In rowList
                    Dim nr As Integer = r + rowOffset
                    If nr >= 1 AndAlso nr < totalRows Then shiftedRows.Add(nr)
                Next
                rowList = shiftedRows
            End If

            ' ===== 步骤4: 如果提供 expandJudge，在 rowList 基础上票头体展开 =====
            If rowList.Count = 0 Then
                Dim emptyR As New ListCOM.ListCOM()
                emptyR.Add(Array.CreateInstance(GetType(Object), New Integer() {1, 1}, New Integer() {1, 1}))
                emptyR.Add(New ListCOM.ListCOM())
                Return emptyR
            End If

            If expandJudge IsNot Nothing Then
                rowList = ExpandRowsToTicket(shtName, rowList, expandJudge, expandMode, totalRows)
                If rowList.Count = 0 Then
                    Dim expR As New ListCOM.ListCOM()
                    expR.Add(Array.CreateInstance(GetType(Object), New Integer() {1, 1}, New Integer() {1, 1}))
                    expR.Add(New ListCOM.ListCOM())
                    Return expR
                End If
            End If

            ' ===== 步骤4.5: 限流阈值 - 行数过多时改走全量路径 =====
            If rowList.Count > 10000 OrElse rowList.Count > totalRows * 0.5 Then
                ' The full load is used for more than 10000 rows or more than half the sheet. On a
                ' 1000-row sheet, 501 rows already take this path.
                Console.WriteLine($"[GetBgdDataByRows] 行数 {rowList.Count} 超过阈值，退回全量路径")
                Return GetBgdDataByRowsFallback(rowList, extractCols, shtName, includeHeader, concatDelim, returnParts)
            End If

            ' ===== 步骤5: 解析 extractCols 为 ColSpec（用完整标题映射） =====
            If String.IsNullOrEmpty(concatDelim) OrElse concatDelim = "tab" Then concatDelim = vbTab
            SetConcatDelim(concatDelim)

            ' These specs hold full-sheet column indices. LoadRowsFromSheet converts them to
            ' compact ones.
            Dim specs As List(Of ColSpec) = ParseColSpecsUsingFullHeader(extractCols, totalCols)

            ' ===== 步骤6: 按行区段分块加载行数据 =====
            Dim shtData As Object(,) = LoadRowsFromSheet(shtName, rowList, specs, totalCols)
            If shtData Is Nothing Then
                Dim errR As New ListCOM.ListCOM()
                errR.Add(Array.CreateInstance(GetType(Object), New Integer() {1, 1}, New Integer() {1, 1}))
                errR.Add(New ListCOM.ListCOM())
                Return errR
            End If

            ' ===== 步骤7: 用紧凑数据重建标题与索引 =====
            _data = shtData
            ' These rows came straight from the sheet, so no fast-mode mapping left over from an
            ' earlier call may apply.
            _fastMode = False
            BuildHeaderAndIndex()

            ' matchRows = 数据在 _data 中的相对行号（标题行=0）
            Dim matchRows As New List(Of Integer)
            Dim dataRowCount As Integer = shtData.GetLength(0)
            For i As Integer = 1 To dataRowCount - 1
                matchRows.Add(i)
            Next

            Dim rowCount As Integer = shtData.GetLength(0)
            Dim colCount As Integer = shtData.GetLength(1)

            ' ===== 步骤8: 通过 BuildPart 构建返回结果 =====
            ' 解析 returnParts
            Dim partList As New List(Of Integer)
            ' Only single numbers are read here, not ranges. Numbers outside 1 to 8 give Nothing
            ' from BuildPart.
            Dim tokens As String() = returnParts.Split(","c)
            For Each t In tokens
                Dim p As Integer
                If Integer.TryParse(t.Trim(), p) Then partList.Add(p)
            Next
            If partList.Count = 0 Then partList.Add(1)

            Dim result As New ListCOM.ListCOM()
            For Each part In partList
                ' indexOffset is 0 and matchRows are 1..n, so part 2 returns positions within the
                ' loaded rows, not sheet row numbers.
                result.Add(BuildPart(part, specs, matchRows, rowCount, colCount, concatDelim, 0, includeHeader))
            Next
            Return result

        Catch ex As Exception
            Dim errR As New ListCOM.ListCOM()
            errR.Add(Array.CreateInstance(GetType(Object), New Integer() {1, 1}, New Integer() {1, 1}))
            errR.Add(New ListCOM.ListCOM())
            Return errR
        End Try
    End Function

    ' 解析 rowSpec 为行号列表（只保留 1..totalRows 范围内的行号）
    Private Function ParseRowSpec(rowSpec As Object, totalRows As Integer) As List(Of Integer)
        Dim result As New List(Of Integer)
        ' Strings use the same syntax as matchMode 0. Every form drops numbers outside
        ' 1..totalRows.
        If TypeOf rowSpec Is String Then
            Dim s As String = CStr(rowSpec).Trim()
            If String.IsNullOrEmpty(s) Then Return result
            ' 使用 ParseNumberRange 解析，支持 : 区间和 , 分隔
            Return ParseNumberRange(s, totalRows)
        ElseIf TypeOf rowSpec Is Array Then
            Dim arr As Array = DirectCast(rowSpec, Array)
            For Each v As Object In arr
                If v IsNot Nothing Then
                    Dim rn As Integer
                    If Integer.TryParse(v.ToString(), rn) Then
                        If rn >= 1 AndAlso rn <= totalRows Then result.Add(rn)
                    End If
                End If
            Next
            Return result
        ElseIf TypeOf rowSpec Is ListCOM.ListCOM Then
            Dim lst As ListCOM.ListCOM = DirectCast(rowSpec, ListCOM.ListCOM)
            For i As Integer = 0 To lst.Count - 1
                Dim v As Object = lst(i)
                If v IsNot Nothing Then
                    Dim rn As Integer
                    If Integer.TryParse(v.ToString(), rn) Then
                        If rn >= 1 AndAlso rn <= totalRows Then result.Add(rn)
                    End If
                End If
            Next
            Return result
        ElseIf TypeOf rowSpec Is Integer OrElse TypeOf rowSpec Is Long OrElse TypeOf rowSpec Is Short Then
            Dim singleRow As Integer = CInt(rowSpec)
            If singleRow >= 1 AndAlso singleRow <= totalRows Then result.Add(singleRow)
            Return result
        End If
        Return result
    End Function

    ' 纯行号判断：检查 text 是否只由数字、逗号和冒号区间组成
    ' 含列名或其他字符时不是纯行号，应走完整匹配路径
    Private Shared Function IsPureRowSpec(text As String) As Boolean
        ' "1:30,31" passes. "1:", ",,", "A1" and text with full-width commas fail and take the
        ' full path.
        If String.IsNullOrWhiteSpace(text) Then Return False
        Dim parts As String() = text.Split(","c)
        For Each p In parts
            If p.Trim() = "" Then Return False
            Dim subs = p.Split(":"c)
            For Each s In subs
                If s.Trim() = "" Then Return False
                For Each ch As Char In s.Trim()
                    If Not Char.IsDigit(ch) Then Return False
                Next
            Next
        Next
        Return True
    End Function

    Private Shared Function IsAscendingUnique(rows As List(Of Integer)) As Boolean
        For i As Integer = 1 To rows.Count - 1
            If rows(i) <= rows(i - 1) Then Return False
        Next
        Return True
    End Function

    ' 使用完整标题字典解析 extractCols（与 ResolveColIndex 分离，避免影响 _colDict）
    Private Function ParseColSpecsUsingFullHeader(expr As String, totalCols As Integer) As List(Of ColSpec)
        Dim specs As New List(Of ColSpec)()
        If String.IsNullOrEmpty(expr) Then
            Dim allSpec As New ColSpec()
            For c As Integer = 1 To totalCols
                allSpec.ColIndices.Add(c - 1)
            Next
            specs.Add(allSpec)
            Return specs
        End If

        expr = expr.Replace("，", ",").Replace("：", ":").Replace("＆", "&")
        Dim parts As String() = expr.Split(","c)
        For Each rawPart In parts
            If String.IsNullOrWhiteSpace(rawPart) Then Continue For
            rawPart = rawPart.Trim()
            If rawPart.Contains("&") Then
                ' 拼接列
                Dim spec As New ColSpec()
                spec.IsConcat = True
                Dim subParts As String() = rawPart.Split("&"c)
                Dim headerParts As New List(Of String)()
                For Each sp In subParts
                    Dim colIdx As Integer = ResolveColIndexFromFull(sp.Trim())
                    If colIdx > 0 Then
                        spec.ColIndices.Add(colIdx - 1)
                        headerParts.Add(_hdrFullHeader(colIdx - 1))
                    End If
                Next
                spec.HeaderText = String.Join(concatDelim_cache, headerParts.ToArray())
                specs.Add(spec)
            ElseIf rawPart.Contains(":") Then
                Dim parts2 As String() = rawPart.Split(":"c)
                If parts2.Length = 2 Then
                    Dim startIdx As Integer = ResolveColIndexFromFull(parts2(0).Trim())
                    Dim endIdx As Integer = ResolveColIndexFromFull(parts2(1).Trim())
                    If startIdx > 0 AndAlso endIdx > 0 Then
                        If startIdx > endIdx Then
                            Dim tmp = startIdx : startIdx = endIdx : endIdx = tmp
                        End If
                        Dim rangeCols As New ColSpec()
                        For c As Integer = startIdx To endIdx
                            rangeCols.ColIndices.Add(c - 1)
                        Next
                        rangeCols.HeaderText = _hdrFullHeader(startIdx - 1) & ":" & _hdrFullHeader(endIdx - 1)
                        specs.Add(rangeCols)
                    End If
                End If
            Else
                Dim colIdx As Integer = ResolveColIndexFromFull(rawPart)
                If colIdx > 0 Then
                    Dim spec As New ColSpec()
                    spec.ColIndices.Add(colIdx - 1)
                    spec.HeaderText = _hdrFullHeader(colIdx - 1)
                    specs.Add(spec)
                End If
            End If
        Next
        ' If nothing resolves, every column is returned. ParseColSpecs would return an empty list
        ' in that case.
        If specs.Count = 0 Then
            Dim allSpec As New ColSpec()
            For c As Integer = 1 To totalCols
                allSpec.ColIndices.Add(c - 1)
            Next
            specs.Add(allSpec)
        End If
        Return specs
    End Function

    ' 仅读取指定行号的所需列（按连续行区段分块读取），失败时返回 Nothing，不回退全量加载
    Private Function LoadRowsFromSheet(shtName As String, rowList As List(Of Integer), specs As List(Of ColSpec), totalCols As Integer) As Object(,)
        Dim wb As Object = Nothing
        Try
            ' 去重排序
            Dim rowSet As New HashSet(Of Integer)(rowList)
            ' The caller's rowList is deduplicated and sorted in place, so output rows follow
            ' sheet order, not request order. A request of {5,3,3} comes back as two rows: data
            ' rows 3 and 5.
            rowList.Clear()
            rowList.AddRange(rowSet)
            rowList.Sort()

            ' 收集所需列（1-based 完整列索引）
            Dim colSet As New HashSet(Of Integer)
            For Each spec In specs
                For Each colIdx In spec.ColIndices
                    colSet.Add(colIdx + 1)  ' 0-based -> 1-based
                Next
            Next
            Dim neededCols As New List(Of Integer)(colSet)
            neededCols.Sort()
            If neededCols.Count = 0 Then Return Nothing

            ' 构建 完整列1based -> 紧凑索引0based 映射
            Dim origToCompact As New Dictionary(Of Integer, Integer)
            For i As Integer = 0 To neededCols.Count - 1
                origToCompact(neededCols(i)) = i
            Next

            ' 将 specs 中的列索引从完整0based 转为紧凑0based
            For Each spec In specs
                Dim newIndices As List(Of Integer) = New List(Of Integer)()
                For Each colIdx In spec.ColIndices
                    ' This rewrites the caller's specs in place, from full sheet indices to
                    ' compact ones. After this call the specs only fit the array returned here.
                    newIndices.Add(origToCompact(colIdx + 1))
                Next
                spec.ColIndices.Clear()
                spec.ColIndices.AddRange(newIndices)
            Next

            ' 数据行号转为工作表行号（标题占第1行）
            Dim sortedRows As New List(Of Integer)
            For Each r In rowList
                ' Data row n sits on sheet row n + 1 because the header takes row 1. Data row 3 is
                ' read from sheet row 4.
                sortedRows.Add(r + 1)
            Next
            sortedRows.Sort()

            ' 将行列表压缩为连续区段，减少 COM 调用次数
            Dim rowRanges As New List(Of Tuple(Of Integer, Integer))
            Dim rStart As Integer = sortedRows(0)
            Dim rEnd As Integer = rStart
            For i As Integer = 1 To sortedRows.Count - 1
                If sortedRows(i) = rEnd + 1 Then
                    rEnd = sortedRows(i)
                Else
                    rowRanges.Add(Tuple.Create(rStart, rEnd))
                    rStart = sortedRows(i)
                    rEnd = rStart
                End If
            Next
            rowRanges.Add(Tuple.Create(rStart, rEnd))

            ' 列范围
            Dim firstCol As Integer = neededCols(0)
            Dim lastCol As Integer = neededCols(neededCols.Count - 1)
            Dim startLetter As String = ColumnIndexToLetterHelper(firstCol)
            Dim endLetter As String = ColumnIndexToLetterHelper(lastCol)

            ' 获取工作表 COM 对象，之后按区段直接读取
            Dim rngCom As New RangeCOM.RangeCOM()
            Dim firstRng As RangeCOM.RangeCOM = Nothing
            Try
                If shtName.StartsWith("[") OrElse shtName.Contains("!") Then
                    firstRng = rngCom.FromAddress("A1", shtName, "", "")
                Else
                    firstRng = rngCom.FromAddress("A1", "excel", "", shtName)
                End If
                If firstRng Is Nothing OrElse firstRng.IsEmptyRange() Then Return Nothing
                wb = firstRng.GetWorksheet()
            Catch
                wb = Nothing
            End Try
            If wb Is Nothing Then Return Nothing

            ' 逐区段读取
            Dim cellData As New Dictionary(Of Tuple(Of Integer, Integer), Object)
            Dim tRng As Object = Nothing
            For Each rr In rowRanges
                ' One rectangle per row run spans firstCol to lastCol, so unneeded columns lying
                ' between needed ones are read and then ignored. Sheet rows 4,5,6,9 make two
                ' reads: 4:6 and 9:9.
                Dim addr As String = startLetter & rr.Item1.ToString() & ":" & endLetter & rr.Item2.ToString()
                Dim blockArr As Object(,) = Nothing
                ' A failed read is tried once more. If both attempts fail, the rows of that run
                ' stay Nothing in the output instead of failing the whole call.
                For attempt As Integer = 1 To 2
                    Try
                        tRng = wb.Range(addr)
                        Dim raw As Object = tRng.Value2
                        ReleaseComObj(tRng)
                        tRng = Nothing
                        If raw Is Nothing Then Exit For
                        ' A one-cell range yields a single value rather than an array. That
                        ' happens only when the run is one row and just one column is needed.
                        If Not TypeOf raw Is Array Then
                            cellData(Tuple.Create(rr.Item1, firstCol)) = If(raw Is DBNull.Value, Nothing, raw)
                            Exit For
                        End If
                        blockArr = NormalizeToArray2D(raw)
                        Exit For
                    Catch
                        ' 瞬态 COM 故障，重试一次
                        ReleaseComObj(tRng)
                        tRng = Nothing
                    End Try
                Next
                If blockArr Is Nothing Then Continue For
                ' blockArr 是 (区段行, 区段列) 的二维数组
                Dim blockRowCount = blockArr.GetLength(0)
                For br As Integer = 0 To blockRowCount - 1
                    Dim actualRow = rr.Item1 + br
                    For Each colRef In neededCols
                        cellData(Tuple.Create(actualRow, colRef)) = blockArr(br, colRef - firstCol)
                    Next
                Next
            Next

            ' 组装紧凑输出数组：第0行放标题，后续行放数据
            Dim outRows As Integer = sortedRows.Count + 1
            Dim outCols As Integer = neededCols.Count
            Dim outputData As Object(,) = New Object(outRows - 1, outCols - 1) {}

            ' 标题行
            For c As Integer = 0 To outCols - 1
                ' Row 0 carries the full-sheet header names so that BuildHeaderAndIndex can
                ' resolve columns by name against this compact array.
                outputData(0, c) = _hdrFullHeader(neededCols(c) - 1)
            Next

            ' 数据行（sortedRows(i) 是工作表行号）
            For i As Integer = 0 To sortedRows.Count - 1
                Dim sheetRow As Integer = sortedRows(i)
                For c As Integer = 0 To outCols - 1
                    Dim ct = Tuple.Create(sheetRow, neededCols(c))
                    Dim val As Object = Nothing
                    ' Cells of runs that were never read leave val as Nothing, because TryGetValue
                    ' finds no entry for them.
                    cellData.TryGetValue(ct, val)
                    outputData(i + 1, c) = val
                Next
            Next

            Return outputData

        Catch ex As Exception
            Return Nothing
        Finally
            ' The object from GetWorksheet is released on every path, including the early returns
            ' inside the Try.
            ReleaseComObj(wb)
        End Try
    End Function

    ' 安全释放 COM 对象
    Private Sub ReleaseComObj(obj As Object)
        If obj IsNot Nothing Then
            Try
                Marshal.ReleaseComObject(obj)
            Catch
            End Try
        End If
    End Sub

#End Region

#Region "GetBgdDataByKey"

    Public Function GetBgdDataByKey(judgeText As String, Optional judgeCol As String = "海关编号",
                                    Optional matchMode As Integer = 1, Optional extractCols As String = "",
                                    Optional dataS As Object = Nothing,
                                    Optional autoExpand As Boolean = False,
                                    Optional includeHeader As Boolean = False, Optional concatDelim As String = "tab",
                                    Optional returnParts As String = "1",
                                    Optional takeNot As Boolean = False, Optional expandTicket As Boolean = False,
                                    Optional returnFirst As Integer = 2) As ListCOM.ListCOM _
        Implements IBgdDataCOM.GetBgdDataByKey

        Try
            ' ===== 步骤1: 解析数据来源 =====
            Dim shtName As String = ""
            If TypeOf dataS Is String Then
                shtName = CStr(dataS)
            ElseIf dataS Is Nothing Then
                If _hdrCacheKey.StartsWith("sht:") Then
                    shtName = _hdrCacheKey.Substring(4)
                Else
                    Throw New ArgumentException("dataS 为 Nothing 且无缓存，请指定工作表名")
                End If
            Else
                Throw New ArgumentException("GetBgdDataByKey 不支持数组传入，请用 GetBgdData")
            End If

            ' ===== 步骤2: 确保标题缓存 =====
            If Not EnsureHeaderCache(shtName) Then
                Dim emptyR As New ListCOM.ListCOM()
                emptyR.Add(Array.CreateInstance(GetType(Object), New Integer() {1, 1}, New Integer() {1, 1}))
                emptyR.Add(New ListCOM.ListCOM())
                Return emptyR
            End If
            Dim totalRows As Integer = _hdrLastRow
            Dim totalCols As Integer = _hdrLastCol
            If totalRows < 2 Then
                Dim emptyR As New ListCOM.ListCOM()
                emptyR.Add(Array.CreateInstance(GetType(Object), New Integer() {1, 1}, New Integer() {1, 1}))
                emptyR.Add(New ListCOM.ListCOM())
                Return emptyR
            End If

            ' ===== 步骤3: 解析判断列和判断文本（"编号"识别） =====
            Dim resJudgeCol As String = judgeCol
            Dim resJudgeText As String = judgeText
            ' Works on copies so the caller's values stay as given. The resolved values are what
            ' the fallback below passes on.
            ResolveBianhaoJudgeCol(resJudgeCol, resJudgeText, autoExpand)

            ' ===== 步骤4: 确定判断列在完整工作表中的索引 =====
            Dim judgeColIdxFull As Integer = ResolveColIndexFromFull(resJudgeCol)
            If judgeColIdxFull < 1 Then Throw New ArgumentException($"无法解析判断列: {resJudgeCol}")

            ' ===== 步骤5: 只读判断列并匹配 =====
            Dim judgeColData As Object(,) = LoadSingleColumnFromSheet(shtName, judgeColIdxFull, totalRows)
            If judgeColData Is Nothing Then
                Dim errR As New ListCOM.ListCOM()
                errR.Add(Array.CreateInstance(GetType(Object), New Integer() {1, 1}, New Integer() {1, 1}))
                errR.Add(New ListCOM.ListCOM())
                Return errR
            End If

            ' 检查 matchMode 是否支持
            Dim supportedModes() As Integer = {1, 2, 3, 8, 9, 15}
            Dim modeSupported As Boolean = False
            For Each sm In supportedModes
                If sm = matchMode Then modeSupported = True : Exit For
            Next
            If Not modeSupported Then
                Throw New ArgumentException($"GetBgdDataByKey 仅支持 matchMode=1/2/3/8/9/15，传入={matchMode}")
            End If

            Dim rowList As List(Of Integer) = MatchRowsOnSingleColumn(judgeColData, resJudgeText,
                                                                       matchMode, totalRows)

            ' ===== returnFirst 提前应用 =====
            ' 只保留第一个匹配行，并自动展开票头体
            If returnFirst = 1 AndAlso rowList.Count > 0 AndAlso Not takeNot Then
                ' returnFirst=1 keeps the earliest hit and forces expansion. With takeNot this
                ' step is skipped.
                Dim firstRow As Integer = rowList(0)
                rowList.Clear()
                rowList.Add(firstRow)
                expandTicket = True  ' 自动扩展票头体
            End If

            ' ===== 步骤6: 票头体展开 =====
            If expandTicket Then
                ' Expansion here widens a hit to the run of equal judge-column values, not to 项号
                ' blocks as ExpandToTicket does.
                rowList = ExpandRowsUsingCachedColumn(rowList, judgeColData, totalRows)
            End If

            ' ===== 步骤6b: 限流阈值 =====
            If rowList.Count > 10000 OrElse rowList.Count > totalRows * 0.5 Then
                Console.WriteLine($"[GetBgdDataByKey] 匹配 {rowList.Count} 行超过阈值，退回全量路径")
                ' The fallback reruns the whole query in GetBgdData with the resolved column and
                ' text.
                Return GetBgdData(shtName, extractCols, resJudgeCol, resJudgeText, matchMode,
                                  returnParts, takeNot, returnFirst, concatDelim, 0, autoExpand, includeHeader, 0)
            End If

            ' ===== 步骤7: 取反 =====
            If takeNot Then
                Dim matchSet As New HashSet(Of Integer)(rowList)
                rowList.Clear()
                ' Inversion covers data rows 1 to totalRows - 1.
                For r As Integer = 1 To totalRows - 1
                    If Not matchSet.Contains(r) Then rowList.Add(r)
                Next
            End If

            ' ===== 步骤8: 匹配行为空时的快速返回 =====
            If rowList.Count = 0 Then
                Dim emptyR As New ListCOM.ListCOM()
                emptyR.Add(Array.CreateInstance(GetType(Object), New Integer() {1, 1}, New Integer() {1, 1}))
                emptyR.Add(New ListCOM.ListCOM())
                Return emptyR
            End If

            ' ===== 步骤9: 解析 extractCols 为 ColSpec（用完整标题映射） =====
            If String.IsNullOrEmpty(concatDelim) OrElse concatDelim = "tab" Then concatDelim = vbTab
            SetConcatDelim(concatDelim)

            Dim specs As List(Of ColSpec) = ParseColSpecsUsingFullHeader(extractCols, totalCols)

            ' ===== 步骤10: 按行区段分块提取匹配行 =====
            Dim shtData As Object(,) = LoadRowsFromSheet(shtName, rowList, specs, totalCols)
            If shtData Is Nothing Then
                Dim errR As New ListCOM.ListCOM()
                errR.Add(Array.CreateInstance(GetType(Object), New Integer() {1, 1}, New Integer() {1, 1}))
                errR.Add(New ListCOM.ListCOM())
                Return errR
            End If

            ' ===== 步骤11: 用紧凑数据重建标题与索引 =====
            _data = shtData
            _fastMode = False
            BuildHeaderAndIndex()

            Dim matchRows As New List(Of Integer)
            Dim dataRowCount2 As Integer = shtData.GetLength(0)
            For i As Integer = 1 To dataRowCount2 - 1
                matchRows.Add(i)
            Next

            Dim rowCount As Integer = shtData.GetLength(0)
            Dim colCount As Integer = shtData.GetLength(1)

            ' ===== 步骤12: 通过 BuildPart 构建返回结果 =====
            Dim partList As New List(Of Integer)
            For Each t In returnParts.Split(","c)
                Dim p As Integer
                If Integer.TryParse(t.Trim(), p) Then partList.Add(p)
            Next
            If partList.Count = 0 Then partList.Add(1)

            Dim result As New ListCOM.ListCOM()
            For Each part In partList
                result.Add(BuildPart(part, specs, matchRows, rowCount, colCount, concatDelim, 0, includeHeader))
            Next
            Return result

        Catch ex As Exception
            Dim errR As New ListCOM.ListCOM()
            errR.Add(Array.CreateInstance(GetType(Object), New Integer() {1, 1}, New Integer() {1, 1}))
            errR.Add(New ListCOM.ListCOM())
            Return errR
        End Try
    End Function

    ' 只读单个判断列（返回 0-based 二维数组，含标题行）
    Private Function LoadSingleColumnFromSheet(shtName As String, colIdx As Integer, totalRows As Integer) As Object(,)
        Try
            Dim colLetter As String = ColumnIndexToLetterHelper(colIdx)
            Dim addr As String = colLetter & "1:" & colLetter & totalRows.ToString()
            Dim rng As New RangeCOM.RangeCOM()
            Dim result As RangeCOM.RangeCOM
            If shtName.StartsWith("[") OrElse shtName.Contains("!") Then
                result = rng.FromAddress(addr, shtName, "", "")
            Else
                result = rng.FromAddress(addr, "excel", "", shtName)
            End If
            If result.IsEmptyRange() Then Return Nothing
            Dim arr = result.To2DArray(Nothing)
            If arr Is Nothing Then Return Nothing
            ' A one-cell range (totalRows = 1) can come back as a single value, so it is wrapped
            ' into a 1x1 array.
            If Not TypeOf arr Is Array Then
                ' 单格值
                Dim singleVal(0, 0) As Object
                singleVal(0, 0) = If(arr Is DBNull.Value, Nothing, arr)
                Return singleVal
            End If
            Return NormalizeToArray2D(arr)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ' 在单列数据上执行匹配（matchMode 1/2/3/8/9/15），返回匹配的数据行号（标题行为0）
    Private Function MatchRowsOnSingleColumn(colData As Object(,), judgeText As String, _
                                              matchMode As Integer, totalRows As Integer) As List(Of Integer)
        Dim result As New List(Of Integer)
        If colData Is Nothing Then Return result

        Dim rowCount = colData.GetLength(0)
        If String.IsNullOrEmpty(judgeText) Then
            ' 空文本返回所有行（除标题行）
            For r As Integer = 1 To rowCount - 1
                result.Add(r)
            Next
            Return result
        End If

        ' 解析 judgeText 为组（逗号分隔组，组内按分号分隔条件）
        Dim groups As New List(Of String())
        ' Only ASCII commas and semicolons split the text here, and ranges are not expanded as in
        ' ParseJudgeTextGroups.
        For Each part In judgeText.Split(","c)
            Dim subParts As String() = part.Split(";"c)
            For i As Integer = 0 To subParts.Length - 1
                subParts(i) = subParts(i).Trim()
            Next
            groups.Add(subParts)
        Next

        ' 解析取反前缀
        Dim negFlags As New List(Of Boolean())(groups.Count)
        For g As Integer = 0 To groups.Count - 1
            Dim terms As String() = groups(g)
            Dim flags(terms.Length - 1) As Boolean
            For t As Integer = 0 To terms.Length - 1
                Dim neg As Boolean = False
                terms(t) = DataFrameCOM.DataFrameCOM.ParseNegationPrefix(terms(t), neg)
                flags(t) = neg
            Next
            negFlags.Add(flags)
        Next

        ' 预编译正则（只有 mode 3 使用）：每个表达式各自编译
        Dim regexArr As New List(Of Regex())(groups.Count)
        ' Each regex term is tested with its own pattern. One that fails to compile stays Nothing.
        If matchMode = 3 Then
            For Each grp In groups
                Dim regs(grp.Length - 1) As Regex
                For t As Integer = 0 To grp.Length - 1
                    Try
                        regs(t) = New Regex(grp(t), RegexOptions.Compiled)
                    Catch
                        ' 正则编译失败跳过
                    End Try
                Next
                regexArr.Add(regs)
            Next
        End If

        ' 遍历数据行（从第1行开始，0是标题行）
        For r As Integer = 1 To rowCount - 1
            Dim cellVal As String = (colData(r, 0)?.ToString() & "").Trim()
            Dim matched As Boolean = False

            For g As Integer = 0 To groups.Count - 1
                Dim allConditionsMet As Boolean = True
                For t As Integer = 0 To groups(g).Length - 1
                    Dim term As String = groups(g)(t)
                    ' Blank terms are skipped, so a blank group, such as the middle of "a,,b",
                    ' matches every row.
                    If String.IsNullOrEmpty(term) Then Continue For

                    ' Mode 15 here applies Like to the cell and term as they are, without the
                    ' lower-casing used in the other paths.
                    Dim termMatch As Boolean = SingleMatch(cellVal, term, matchMode, If(matchMode = 3, regexArr(g)(t), Nothing))
                    If negFlags(g)(t) Then termMatch = Not termMatch
                    If Not termMatch Then
                        allConditionsMet = False
                        Exit For
                    End If
                Next

                If allConditionsMet Then
                    matched = True
                    Exit For
                End If
            Next

            If matched Then result.Add(r)
        Next

        Return result
    End Function

    ' 单个条件匹配（支持 mode 1/2/3/8/9/15）
    Private Function SingleMatch(cellVal As String, term As String, matchMode As Integer, regexObj As Regex) As Boolean
        Select Case matchMode
            Case 1  ' 完全匹配
                Return String.Equals(cellVal, term, StringComparison.OrdinalIgnoreCase)
            Case 2  ' 包含匹配
                Return cellVal.IndexOf(term, StringComparison.OrdinalIgnoreCase) >= 0
            Case 3  ' 正则匹配
                If regexObj Is Nothing Then Return False
                Return regexObj.IsMatch(cellVal)
            Case 8  ' 开头匹配
                Return cellVal.StartsWith(term, StringComparison.OrdinalIgnoreCase)
            Case 9  ' 结尾匹配
                Return cellVal.EndsWith(term, StringComparison.OrdinalIgnoreCase)
            Case 15 ' Like 匹配（支持通配符）
                Return cellVal Like term
            Case 4, 5, 6, 7
                ' 数值/长度比较不支持单列匹配，返回 false
                Return False
            Case Else
                Return False
        End Select
    End Function

    ' 用已读取的判断列数据展开票头体：向前、向后扩展到判断列值相同的连续行
    Private Function ExpandRowsUsingCachedColumn(rowIndexList As List(Of Integer), colData As Object(,), totalRows As Integer) As List(Of Integer)
        Try
            If colData Is Nothing Then Return rowIndexList

            Dim cdRowCount = colData.GetLength(0)
            Dim result As New HashSet(Of Integer)

            ' A hit widens to the run of equal values around it. With "X" in rows 4 to 6, a hit on
            ' row 5 gives rows 4 to 6. A hit with a blank value stays alone, and the result is
            ' sorted without duplicates.
            For Each matchRow In rowIndexList
                If matchRow < 1 OrElse matchRow >= cdRowCount Then Continue For

                ' 获取命中行的判断列值
                Dim matchKey As String = (colData(matchRow, 0)?.ToString() & "").Trim()
                If String.IsNullOrEmpty(matchKey) Then
                    result.Add(matchRow)
                    Continue For
                End If

                ' 向前查找判断列值与命中行相同的最高行
                Dim startRow As Integer = matchRow
                For r As Integer = matchRow - 1 To 1 Step -1
                    Dim v As String = (colData(r, 0)?.ToString() & "").Trim()
                    If v = matchKey Then
                        startRow = r
                    Else
                        Exit For
                    End If
                Next

                ' 向后查找判断列值与命中行相同的最后一行
                Dim endRow As Integer = matchRow
                For r As Integer = matchRow + 1 To cdRowCount - 1
                    Dim v As String = (colData(r, 0)?.ToString() & "").Trim()
                    If v = matchKey Then
                        endRow = r
                    Else
                        Exit For
                    End If
                Next

                For r As Integer = startRow To endRow
                    result.Add(r)
                Next
            Next

            Dim sortedList As New List(Of Integer)(result)
            sortedList.Sort()
            Return sortedList
        Catch ex As Exception
            Return rowIndexList
        End Try
    End Function

    ' 按判断列把行号展开到票头体完整范围
    ' expandMode: same=相同值连续块, blank=非空行及其下方空白行, nonempty=非空连续块, sequence=序号连续
    Private Function ExpandRowsToTicket(shtName As String, rowIndexList As List(Of Integer), expandJudge As Object,
                                        expandMode As String, totalRows As Integer) As List(Of Integer)
        Try
            Dim judgeColIdx As Integer = -1
            ' Integers are sheet column numbers, where 1 is column A. Strings resolve as a header
            ' name, a number or a letter.
            If TypeOf expandJudge Is Integer OrElse TypeOf expandJudge Is Long Then
                judgeColIdx = CInt(expandJudge)
            ElseIf TypeOf expandJudge Is String Then
                judgeColIdx = ResolveColIndexFromFull(CStr(expandJudge))
            End If
            If judgeColIdx < 1 Then Return rowIndexList

            ' Chinese and alternate names map to the four modes. Any other mode returns the rows
            ' unchanged.
            Dim mode As String = If(expandMode?.Trim().ToLower(), "same")
            If mode = "相同" OrElse mode = "相同值" OrElse mode = "samevalue" Then mode = "same"
            If mode = "空" OrElse mode = "空值" OrElse mode = "票头空体" OrElse mode = "向下空" Then mode = "blank"
            If mode = "非空" OrElse mode = "非空块" OrElse mode = "空行分隔" OrElse mode = "nonblank" OrElse mode = "blankborder" Then mode = "nonempty"
            If mode = "序号" OrElse mode = "seq" Then mode = "sequence"
            If mode <> "same" AndAlso mode <> "blank" AndAlso mode <> "nonempty" AndAlso mode <> "sequence" Then Return rowIndexList

            Dim colData As Object(,) = LoadSingleColumnFromSheet(shtName, judgeColIdx, totalRows)
            If colData Is Nothing Then Return rowIndexList

            Dim cdRowCount = colData.GetLength(0)
            Dim result As New HashSet(Of Integer)

            For Each matchRow In rowIndexList
                If matchRow < 1 OrElse matchRow >= cdRowCount Then Continue For

                Dim matchKey As String = (colData(matchRow, 0)?.ToString() & "").Trim()
                Dim startRow As Integer = matchRow
                Dim endRow As Integer = matchRow

                If mode = "same" Then
                    If String.IsNullOrEmpty(matchKey) Then
                        result.Add(matchRow)
                        Continue For
                    End If
                    startRow = matchRow
                    For r As Integer = matchRow - 1 To 1 Step -1
                        If (colData(r, 0)?.ToString() & "").Trim() = matchKey Then
                            startRow = r
                        Else
                            Exit For
                        End If
                    Next
                    endRow = matchRow
                    For r As Integer = matchRow + 1 To cdRowCount - 1
                        If (colData(r, 0)?.ToString() & "").Trim() = matchKey Then
                            endRow = r
                        Else
                            Exit For
                        End If
                    Next
                ElseIf mode = "blank" Then
                    ' With "A", "", "", "B" in rows 5 to 8, a hit on row 5 or row 6 gives rows 5
                    ' to 7. A blank hit with no value above it stays alone.
                    startRow = matchRow
                    If String.IsNullOrEmpty(matchKey) Then
                        ' 命中空白行：向上找所属的非空行
                        Dim foundHead As Boolean = False
                        For r As Integer = matchRow - 1 To 1 Step -1
                            If Not String.IsNullOrEmpty((colData(r, 0)?.ToString() & "").Trim()) Then
                                startRow = r
                                foundHead = True
                                Exit For
                            End If
                        Next
                        If Not foundHead Then
                            result.Add(matchRow)
                            Continue For
                        End If
                    End If
                    endRow = cdRowCount - 1
                    For r As Integer = startRow + 1 To cdRowCount - 1
                        If Not String.IsNullOrEmpty((colData(r, 0)?.ToString() & "").Trim()) Then
                            endRow = r - 1
                            Exit For
                        End If
                        endRow = r
                    Next
                ElseIf mode = "nonempty" Then
                    ' The block is bounded only by blank cells. The values inside it may differ.
                    startRow = matchRow
                    For r As Integer = matchRow - 1 To 1 Step -1
                        If String.IsNullOrEmpty((colData(r, 0)?.ToString() & "").Trim()) Then Exit For
                        startRow = r
                    Next
                    endRow = matchRow
                    For r As Integer = matchRow + 1 To cdRowCount - 1
                        If String.IsNullOrEmpty((colData(r, 0)?.ToString() & "").Trim()) Then Exit For
                        endRow = r
                    Next
                ElseIf mode = "sequence" Then
                    ' With 1, 2, 3, 1 in rows 10 to 13, a hit on row 11 gives rows 10 to 12. A hit
                    ' whose value is not numeric stays alone.
                    Dim seqVal As Double
                    If Not Double.TryParse(matchKey, seqVal) Then
                        result.Add(matchRow)
                        Continue For
                    End If
                    startRow = matchRow
                    Dim expectPrev As Double = seqVal - 1
                    For r As Integer = matchRow - 1 To 1 Step -1
                        Dim prevVal As Double
                        If Double.TryParse((colData(r, 0)?.ToString() & "").Trim(), prevVal) AndAlso prevVal = expectPrev Then
                            startRow = r
                            expectPrev -= 1
                        Else
                            Exit For
                        End If
                    Next
                    endRow = matchRow
                    Dim expectNext As Double = seqVal + 1
                    For r As Integer = matchRow + 1 To cdRowCount - 1
                        Dim nextVal As Double
                        If Double.TryParse((colData(r, 0)?.ToString() & "").Trim(), nextVal) AndAlso nextVal = expectNext Then
                            endRow = r
                            expectNext += 1
                        Else
                            Exit For
                        End If
                    Next
                End If

                For r As Integer = startRow To endRow
                    result.Add(r)
                Next
            Next

            Dim sortedList As New List(Of Integer)(result)
            sortedList.Sort()
            Return sortedList
        Catch ex As Exception
            Return rowIndexList
        End Try
    End Function

    ' 行数过多时：把行号拼成字符串，改走 GetBgdData(matchMode=0) 全量路径
    Private Function GetBgdDataByRowsFallback(rowList As List(Of Integer), extractCols As String, shtName As String,
                                              includeHeader As Boolean, concatDelim As String, returnParts As String) As ListCOM.ListCOM
        Dim sb As New StringBuilder()
        For i As Integer = 0 To rowList.Count - 1
            If i > 0 Then sb.Append(","c)
            sb.Append(rowList(i).ToString())
        Next
        ' The flag keeps GetBgdData from routing back to ByRows, and Finally clears it even on
        ' error.
        _rowsFallback = True
        Try
            ' The row numbers are data rows, as matchMode 0 expects. The judge column argument is
            ' not used in that mode.
            Return GetBgdData(shtName, extractCols, "海关编号", sb.ToString(), 0, returnParts, False, 2, concatDelim, 0, False, includeHeader, 0)
        Finally
            _rowsFallback = False
        End Try
    End Function

#End Region

    ' 多列匹配的单列规则
    Private Class MultiColSpec
        ''' <summary>
        ''' One instance per judge column. The Regex, Like and negation arrays are indexed
        ''' [group][term] like Groups.
        ''' </summary>
        Public ColIdx As Integer
        Public Mode As Integer
        Public Groups As List(Of String())
        Public CompiledRegs As Regex()()
        Public LikeTermsLC As String()()
        Public Negations As Boolean()()
        Public LenArg As Integer
        Public NumArg As Double
        Public DateArg As Date
        Public TopN As Integer
    End Class

    ' 提取列规则
    Private Class ColSpec
        ''' <summary>
        ''' 0-based columns of _data, or of the full sheet until LoadRowsFromSheet converts them. A
        ''' concatenated spec outputs one joined cell.
        ''' </summary>
        Public ColIndices As New List(Of Integer)
        Public IsConcat As Boolean = False
        Public HeaderText As String = ""
    End Class

End Class
End Namespace
