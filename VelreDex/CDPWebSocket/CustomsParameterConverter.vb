' Converts customs parameter values such as numeric codes, English codes and names between columns
' of a table with two header rows, and exposes the conversions to COM clients. The table is a 2D
' array that is either passed in or loaded once through the cloud sync object and kept in
' _cachedDataArray. BuildColumnMapping reads the two header rows into _columnMapping and
' _paramTypeCache, so every lookup turns a type name plus a column kind into a column index.
' Convert is the core path: it rebuilds the header mappings when NeedsRebuild reports changed data
' or ten elapsed minutes, resolves type, target and source, then maps each input through cached
' lookup dictionaries. ConvertEx, ConvertMulti and ConvertBatch wrap Convert, and the derived
' caches depend on one header layout, so they must be cleared together, as Convert and ClearCache
' do.
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions

Namespace CDPWebSocket
    <ComVisible(True)>
    <Guid("D8241B02-F5D1-4785-81A1-02644B34143B")>
    <ClassInterface(ClassInterfaceType.None)>
    <ProgId("VelreDex.CustomsParameterConverter")>
    Public Class CustomsParameterConverter
        Implements ICustomsParameterConverter

        Private mfso As New FileSystemCOM.FileSystemCOM()
        Private mMd As New MethodCOM.MethodCOM()
        ''' <summary>
        ''' Used by GetDataFromExcel to fetch the data range that it turns into a 2D array.
        ''' </summary>
        Private mExcel As New ExcelHelper.ExcelHelper()

        ''' <summary>
        ''' Keys have the form "&lt;type name&gt;-&lt;column heading&gt;", for example "币制-英文代码",
        ''' compared case-insensitively; values are column indexes within the data array's own
        ''' bounds. Only BuildColumnMapping fills it, and an empty map is what forces a rebuild.
        ''' </summary>
        Private _columnMapping As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        ' 参数种类名称-列名 -> 列索引
        Private _paramTypeCache As New Dictionary(Of Integer, String)
        ' 种类编码 -> 参数种类名称（用于 GetTypeMappings）

        ' 常用地名缩写映射（可根据业务手动补充）
        Private _commonNames As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
            {"日元", "日本元"},
            {"韩元", "韩国元"},
            {"韩圆", "韩国元"},
            {"韩国圆", "韩国元"},
            {"美金", "美元"},
            {"加元", "加拿大元"},
            {"泰铢", "泰国铢"},
            {"台湾", "中国台湾"},
            {"香港", "中国香港"},
            {"澳门", "中国澳门"}
        }
        ''' <summary>
        ''' Alternate spellings tried in order after the primary value misses; lookup runs after the
        ''' _commonNames replacement, so "韩元" becomes "韩国元" and "韩国圆" is then tried as a fallback.
        ''' </summary>
        Private _nameCandidates As New Dictionary(Of String, String())(StringComparer.OrdinalIgnoreCase) From {
            {"韩国元", New String() {"韩国圆"}},
            {"韩国圆", New String() {"韩国元"}}
        }

        ' 同数据源身份标识
        Private _cachedDataIdentity As String = ""
        ' 缓存时间戳
        Private _cacheTimestamp As DateTime
        ' 缓存有效时长（分钟）
        Private Const CACHE_VALID_MINUTES As Integer = 10

        ''' <summary>
        ''' Holds the dictionaries built by BuildLookupTable, keyed by type name, source column,
        ''' target column, case flag and source type, so the auto-detect loop in Convert reuses them
        ''' across inputs and calls until a rebuild clears them.
        ''' </summary>
        Private _lookupCache As New Dictionary(Of String, Dictionary(Of String, String))
        ' 缓存的二维数据数组
        Private _cachedDataArray As Object(,)
        ' 数据源身份标识
        Private _dataSourceIdentity As String = ""
        ' 消息计数
        Private _countMsg As Integer = 0

        ''' <summary>
        ''' BuildValueToParamTypeDict fills this lazily from name-column values; Nothing means not
        ''' built yet, and both reset paths set it back to Nothing so it follows the current header
        ''' layout.
        ''' </summary>
        Private _valueToParamType As Dictionary(Of String, Integer)  ' 代码值 -> 参数种类编码

        ''' <summary>
        ''' Created in the constructor; it supplies the table on cold start, starts background sync
        ''' on cache hits and handles pushes.
        ''' </summary>
        Private _cloudSync As CloudTableSync

        ' 列数据是否存在缓存（列号 → 是否有数据）
        Private _colDataCache As New Dictionary(Of String, Boolean)()


        ''' <summary>
        ''' Delegates to the sync object created in the constructor, passing Nothing as its
        ''' argument.
        ''' </summary>
        Public Function PushCurrentDataToCloud() As String Implements ICustomsParameterConverter.PushCurrentDataToCloud
            Return _cloudSync.PushFromExcel(Nothing)
        End Function

        Public LastError As String = ""
        Private Shared _initialized As Boolean = False

        Public Sub New()
            ' The sync object stays bound to the "customs_params" table for the lifetime of this
            ' instance.
            _cloudSync = New CloudTableSync("customs_params")
        End Sub

        ''' <summary>
        ''' 参数转换核心接口
        ''' </summary>
        Public Function Convert(Optional args As Object = Nothing,
                                Optional paramType As Object = Nothing,
                                Optional targetType As Object = "名称",
                                Optional sourceType As Object = "自动",
                                Optional returnOriginalIfNotFound As Boolean = False,
                                Optional replaceCommonNames As Boolean = True,
                                Optional caseSensitive As Boolean = False,
                                Optional notFoundMode As Integer = 0,
                                Optional data As Object = Nothing,
                                Optional allowCodeFallback As Boolean = True) As Object Implements ICustomsParameterConverter.Convert
            ' Every exception in the steps below lands in the Catch at the end and yields the same
            ' fallback as missing data, so no exception escapes this method; error text is
            ' returned only for an unresolvable parameter type or target type.
            Try
                ' Passed data wins and is not cached; without it the cached array or the cloud
                ' source is used.
                Dim dataArray = GetCachedData(data)
                If dataArray Is Nothing Then
                    ' CType("", Object) gives both branches of If a common Object type; array
                    ' input gets an empty ListCOM and scalar input an empty string, unless the
                    ' caller asked for the original back.
                    Return If(returnOriginalIfNotFound, args, If(TypeOf args Is Array, New ListCOM.ListCOM(), CType("", Object)))
                End If
                ' Only the header-derived caches are dropped here and _cachedDataArray is kept, so
                ' a rebuild never reloads the table. Clearing all of them together keeps the
                ' lookup tables, column-data flags and value index consistent with the new column
                ' indexes.
                If NeedsRebuild(dataArray) Then
                    '  仅 ClearCache + 重建映射，不触发远程拉取或后台同步
                    _columnMapping.Clear()
                    _paramTypeCache.Clear()
                    _lookupCache.Clear()
                    _colDataCache.Clear()
                    _valueToParamType = Nothing
                    BuildColumnMapping(dataArray)
                    ' Identity and timestamp are set only after the mapping is built, so the next
                    ' NeedsRebuild check sees a complete state.
                    _cachedDataIdentity = GetDataIdentity(dataArray)
                    _cacheTimestamp = Now
                End If

                ' 2. 验证参数
                If _columnMapping.Count = 0 Then
                    ' A mapping that is still empty after a rebuild means the header rows held no
                    ' usable labels.
                    Return If(returnOriginalIfNotFound, args, If(TypeOf args Is Array, New ListCOM.ListCOM(), CType("", Object)))
                End If

                ' 3. 解析参数种类 -> 获取列类型
                Dim resolvedParamType = ResolveParamType(paramType)
                ' Used when paramType is missing or unknown: the first input value is matched
                ' against every name column, so "美元" yields the code of the type whose name column
                ' holds it.
                If resolvedParamType = 0 Then resolvedParamType = ResolveParamTypeByValue(args, dataArray)
                ' This error string comes back as a plain value, even for array input.
                If resolvedParamType = 0 Then Return "错误：未知参数种类"

                ' Gives "" for a code not assigned from the header; no mapping key can then match,
                ' and the call ends in the not-found result below.
                Dim typeName = GetParameterTypeName(dataArray, resolvedParamType)

                ' 4. 解析目标类型、来源类型列号
                Dim resolvedTargetType = ResolveTargetType(targetType)
                ' ResolveTargetType yields 0 only for a numeric zero; other unknown text has
                ' already fallen back to the name column (3).
                If resolvedTargetType = 0 Then Return "错误：未知目标类型"

                ' Unknown source text also becomes 0, so a misspelled source type silently
                ' switches to auto-detection.
                Dim resolvedSourceType = ResolveSourceType(sourceType)  ' 0=自动检测
                Dim effectiveMode = notFoundMode
                ' notFoundMode 0 defers to the boolean: returnOriginalIfNotFound True gives 2
                ' (keep original) and False gives 1 (blank). Modes 3 and 4 ignore the inputs and
                ' list a whole column.
                If effectiveMode = 0 Then effectiveMode = If(returnOriginalIfNotFound, 2, 1)
                Select Case effectiveMode
                    Case 3, 4
                        Dim sourceCodeCol As Integer
                        If effectiveMode = 3 Then
                            ' Mode 3 lists the source column, and with auto source it uses the
                            ' numeric code column (1).
                            Dim valSourceType = If(resolvedSourceType = 0, 1, resolvedSourceType)
                            sourceCodeCol = GetColumnIndex(typeName, valSourceType)
                        Else
                            ' Mode 4 lists the target column as requested, before any code
                            ' fallback is applied.
                            sourceCodeCol = GetColumnIndex(typeName, resolvedTargetType)
                        End If
                        ' A type without a column of that kind gives an empty list rather than an
                        ' error.
                        If sourceCodeCol < 0 Then Return New ListCOM.ListCOM()
                        ' Values are trimmed and blanks skipped, from the third row on, in table
                        ' order.
                        Return GetFullColumnAsListCOM(dataArray, sourceCodeCol)
                    Case Else
                        ' 原有转换逻辑继续
                End Select
                ' Any mode other than 2, including unlisted numbers such as 7, gives blanks for
                ' misses.
                Dim shouldReturnOriginal = (effectiveMode = 2)
                ' 5. 标准化输入
                Dim inputList = NormalizeInput(args)
                ' The list is empty for Nothing, empty arrays or lists, or comma lists holding
                ' only blanks such as ",,"; a plain "" still yields one entry and ends as a miss.
                If inputList.Count = 0 Then Return If(TypeOf args Is Array, New ListCOM.ListCOM(), CType("", Object))

                ' 6. 源类型 = 0：对每个输入值自动尝试多个列，直到命中
                '    源类型 > 0：固定列模式
                Dim sourceCol = GetColumnIndex(typeName, resolvedSourceType)
                ' In auto mode (0) the source index resolves to the name column because
                ' GetColumnNameByType maps 0 to "名称"; the per-value loop below picks its own
                ' columns.
                Dim targetCol = GetColumnIndex(typeName, resolvedTargetType)

                ' 数字/英文代码回退：若目标为代码列但请求当前行无数据，
                ' 自动回退到最近一行存在该 code 值的行所支持的数字/英文代码列
                If allowCodeFallback AndAlso (resolvedTargetType = 1 OrElse resolvedTargetType = 2) Then
                    ' Example: target 2 (English code) for a type whose 英文代码 column has no values
                    ' switches to the 代码 column when that one has data; if neither has data the
                    ' original target is kept.
                    If Not HasColumnData(dataArray, targetCol) Then
                        Dim fbTarget = If(resolvedTargetType = 2, 1, 2)
                        Dim fbCol = GetColumnIndex(typeName, fbTarget)
                        If fbCol >= 0 AndAlso HasColumnData(dataArray, fbCol) Then
                            targetCol = fbCol
                            resolvedTargetType = fbTarget  ' 同步更新，避免大小写判断受污染
                        End If
                    End If
                End If

                ' A missing source or target column for this type returns the not-found result for
                ' the whole call, not per item.
                If sourceCol < 0 Or targetCol < 0 Then
                    Return If(shouldReturnOriginal, args, If(TypeOf args Is Array, New ListCOM.ListCOM(), CType("", Object)))
                End If

                ' 7. 构建查找表 一次遍历扫描
                Dim lookup = BuildLookupTable(dataArray, typeName, sourceCol, targetCol, caseSensitive, resolvedSourceType)

                ' 8. 批量转换
                Dim results As New List(Of String)

                ' Results keep input order and length, with one entry per normalized input, blanks
                ' included.
                For i = 0 To inputList.Count - 1
                    Dim originalVal = inputList(i)
                    ' originalVal is what mode 2 echoes back; it is untouched by the common-name
                    ' replacement below.
                    Dim inputVal = inputList(i).Trim()
                    ' 8a. 常用地名替换
                    If replaceCommonNames AndAlso _commonNames.ContainsKey(inputVal) Then
                        ' Replacement happens before candidate expansion, so in mode 2 a miss
                        ' still returns the caller's text and not the replaced name.
                        inputVal = _commonNames(inputVal)
                    End If

                    ' 8b. 构建候选名称列表（原名 + 候选）
                    Dim candidates As New List(Of String) From {inputVal}
                    ' Example: "韩国元" expands to {"韩国元", "韩国圆"}, and the first candidate that hits
                    ' wins.
                    If _nameCandidates.ContainsKey(inputVal) Then candidates.AddRange(_nameCandidates(inputVal))

                    ' 8c. 查找（每个输入值独立尝试所有列）
                    Dim found As String = Nothing
                    ' found is filled by TryGetValue and is read only when matched is True.
                    Dim matched As Boolean = False

                    ' Auto mode builds or fetches one lookup per column inside the loop instead of
                    ' using lookup from above.
                    If resolvedSourceType = 0 Then
                        ' 自动检测来源列类型，逐列尝试（每个输入值独立）
                        Dim detectedType = DetectSourceType(inputVal)
                        ' The detected kind is tried first and then kinds 1 to 5 in order;
                        ' repeating the detected kind costs only a _lookupCache hit. Example:
                        ' "CNY" is detected as 2, so the English code column is tried before the
                        ' numeric code column.
                        Dim orderedTypes = New Integer() {detectedType, 1, 2, 3, 4, 5}
                        For Each col In orderedTypes
                            Dim srcCol = GetColumnIndex(typeName, col)
                            ' Kinds with no column for this type are skipped, so a type that has
                            ' only code and name columns tries just those.
                            If srcCol < 0 Then Continue For
                            ' Source and target may be the same column here, for example name to
                            ' name, which returns the stored value when the input is present.
                            Dim tLookup = BuildLookupTable(dataArray, typeName, srcCol, targetCol, caseSensitive, col)
                            For Each s In candidates
                                Dim key = s
                                ' Matches BuildLookupTable, which upper-cases English code keys
                                ' when matching is not case-sensitive.
                                If Not caseSensitive AndAlso col = 2 Then key = key.ToUpper()
                                ' On a miss TryGetValue writes Nothing into found, which is why
                                ' matched and not found decides the outcome.
                                If tLookup.TryGetValue(key, found) Then
                                    matched = True
                                    Exit For
                                End If
                            Next
                            ' Leaves the column loop after the first column that produced a hit.
                            If matched Then Exit For
                        Next
                    Else
                        ' 固定来源列，同样对每个候选逐一尝试
                        For Each s In candidates
                            Dim key = s
                            ' Only English code keys (kind 2) are upper-cased; in this mode the
                            ' dictionary itself compares case-insensitively as well.
                            If Not caseSensitive AndAlso resolvedSourceType = 2 Then key = key.ToUpper()

                            ' lookup was built once before the loop for the fixed source column
                            ' and is shared by every input.
                            If lookup.TryGetValue(key, found) Then
                                matched = True
                                Exit For
                            End If
                        Next
                    End If

                    ' 8d. 根据未找到处理模式处理结果
                    If matched Then
                        ' found is "" when the matching row's target cell is an empty string,
                        ' because BuildLookupTable keeps such rows.
                        results.Add(found)
                    Else
                        ' 模式: 1=返回空值, 2=返回原值
                        results.Add(If(shouldReturnOriginal, originalVal, ""))
                    End If
                Next

                ' 9. 单个非数组输入返回字符串，否则返回 ListCOM
                If results.Count = 1 AndAlso Not TypeOf args Is Array Then
                    ' 对于单个值的非数组输入，返回单个元素
                    Return results(0)
                End If
                ' Reached for array input of any length, and otherwise for two or more results; a
                ' one-item ListCOM input counts as non-array and gets a plain string above.
                Dim resultList As New ListCOM.ListCOM()
                For Each res In results
                    resultList.Add(res)
                Next
                Return resultList

            Catch ex As Exception
                ' The Catch path ignores notFoundMode, and only returnOriginalIfNotFound decides
                ' whether args come back, so ConvertEx, which passes False, always gets the empty
                ' result after an exception.
                Return If(returnOriginalIfNotFound, args, If(TypeOf args Is Array, New ListCOM.ListCOM(), CType("", Object)))
            End Try
        End Function

        ''' <summary>
        ''' 检查指定列是否有任何一行数据（用于数字/英文代码空列回退判断）
        ''' 结果缓存于 _colDataCache 中，避免重复扫描
        ''' </summary>
        Private Function HasColumnData(data As Object(,), colIndex As Integer) As Boolean
            ' A negative index is GetColumnIndex's "no column" value and counts as no data.
            If data Is Nothing OrElse colIndex < 0 Then Return False
            ' The cache key is the column index alone, which is unique within one table; the cache
            ' is cleared on every rebuild.
            Dim key = colIndex.ToString()
            If _colDataCache.ContainsKey(key) Then Return _colDataCache(key)
            Dim hasData = False
            ' Data rows start two rows below the lower bound, past the two header rows.
            Dim startRow = data.GetLowerBound(0) + 2
            For r = startRow To data.GetUpperBound(0)
                ' A failure on one cell, such as a value CStr cannot convert, skips that cell
                ' rather than ending the scan.
                Try
                    Dim val = data.GetValue(r, colIndex)
                    If val IsNot Nothing AndAlso
                       Not String.IsNullOrEmpty(CStr(val).Trim()) Then
                        hasData = True
                        Exit For
                    End If
                Catch
                End Try
            Next
            ' Both outcomes are cached, so a column found empty stays empty until ClearCache or a
            ' rebuild.
            _colDataCache(key) = hasData
            Return hasData
        End Function

        ''' <summary>
        ''' 将指定二维数组列的所有非空值（从第3行起）提取为 ListCOM（不依赖 ExcelHelper/Range）
        ''' </summary>
        Private Function GetFullColumnAsListCOM(data As Object(,), colIndex As Integer) As ListCOM.ListCOM
            ' Filled in row order and empty when the column has no non-blank cells.
            Dim result As New ListCOM.ListCOM()
            Dim startRow = data.GetLowerBound(0) + 2  ' 跳过标题行
            For r = startRow To data.GetUpperBound(0)
                Try
                    Dim val = data.GetValue(r, colIndex)
                    If val IsNot Nothing Then
                        Dim s = CStr(val).Trim()
                        If Not String.IsNullOrEmpty(s) Then result.Add(s)
                    End If
                Catch
                End Try
            Next
            Return result
        End Function
        ''' <summary>
        ''' 解析参数种类（英文代码/英文/中文名称/数字代码 → 数字编码）
        ''' </summary>
        Private Function ResolveParamType(paramType As Object) As Integer
            ' Nothing means "not given" and sends Convert on to value-based inference.
            If paramType Is Nothing Then Return 0
            ' Integral numbers are returned as they are, without checking that such a type exists;
            ' a Double goes through the string path, where CStr(2.0) gives "2" and
            ' Integer.TryParse returns 2.
            If TypeOf paramType Is Integer OrElse TypeOf paramType Is Short OrElse TypeOf paramType Is Long Then
                Return CInt(paramType)
            End If

            Dim pStr = CStr(paramType).Trim()
            If String.IsNullOrEmpty(pStr) Then Return 0

            ' 懒加载名称→编码映射
            If _paramNameToId Is Nothing Then
                ' Built once per instance on the first string lookup; aliases map to fixed numbers
                ' 1 to 42. These numbers select the intended table section only when the header
                ' lists the types in the same order, because BuildColumnMapping numbers types by
                ' appearance.
                _paramNameToId = New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
                _paramNameToId.Add("计量单位", 1) : _paramNameToId.Add("单位", 1)
                _paramNameToId.Add("币制", 2) : _paramNameToId.Add("币种", 2) : _paramNameToId.Add("货币", 2)
                _paramNameToId.Add("国别", 3) : _paramNameToId.Add("国别地区", 3) : _paramNameToId.Add("国家", 3)
                _paramNameToId.Add("国别（地区）", 3) : _paramNameToId.Add("最终目的国", 3) : _paramNameToId.Add("原产国", 3)
                _paramNameToId.Add("包装", 4) : _paramNameToId.Add("包装种类", 4)
                _paramNameToId.Add("关区", 5)
                _paramNameToId.Add("行政区划", 6) : _paramNameToId.Add("目的地代码", 6) : _paramNameToId.Add("行政区划（目的地代码）", 6)
                _paramNameToId.Add("国内地区（境内目的/货源地）", 7)
                _paramNameToId.Add("国内地区", 7) : _paramNameToId.Add("国内地区（境内目的货源地）", 7) : _paramNameToId.Add("境内目的地", 7) : _paramNameToId.Add("境内货源地", 7)
                _paramNameToId.Add("港口", 8) : _paramNameToId.Add("经停港", 8) : _paramNameToId.Add("指运港", 8) : _paramNameToId.Add("经停指运港", 8)
                _paramNameToId.Add("经停/指运港", 8)
                _paramNameToId.Add("CIQ口岸", 9) : _paramNameToId.Add("CIQ入离境口岸", 9) : _paramNameToId.Add("入离境口岸", 9)
                _paramNameToId.Add("CIQ地区", 10) : _paramNameToId.Add("CIQ原产地区", 10) : _paramNameToId.Add("原产地区", 10)
                _paramNameToId.Add("CIQ机关", 11) : _paramNameToId.Add("CIQ检验检疫机关", 11) : _paramNameToId.Add("检验检疫机关", 11)
                _paramNameToId.Add("CIQ用途", 12) : _paramNameToId.Add("用途", 12) : _paramNameToId.Add("检疫用途", 12)
                _paramNameToId.Add("贸易方式", 13)
                _paramNameToId.Add("征免性质", 14)
                _paramNameToId.Add("运输方式", 15)
                _paramNameToId.Add("监管证件", 16)
                _paramNameToId.Add("集装箱规格", 17) : _paramNameToId.Add("箱型", 17)
                _paramNameToId.Add("成交方式", 18)
                _paramNameToId.Add("报关单类型表头", 19) : _paramNameToId.Add("关单类型", 19) : _paramNameToId.Add("报关单类型（表头）", 19)
                _paramNameToId.Add("征免方式", 20)
                _paramNameToId.Add("转关单类型", 21) : _paramNameToId.Add("转关类型", 21)
                _paramNameToId.Add("品牌类型", 22)
                _paramNameToId.Add("出口享惠", 23) : _paramNameToId.Add("出口享惠情况", 23)
                _paramNameToId.Add("转关方式", 24)
                _paramNameToId.Add("货物属性", 25)
                _paramNameToId.Add("报关状态", 26)
                _paramNameToId.Add("减免税申请人市场主体类型", 27) : _paramNameToId.Add("申请人市场主体类型", 27)
                _paramNameToId.Add("减免税申请人种类", 28) : _paramNameToId.Add("申请人种类", 28)
                _paramNameToId.Add("减免税项目主管部门", 29) : _paramNameToId.Add("项目主管部门", 29)
                _paramNameToId.Add("减免税投资项目产业政策", 30) : _paramNameToId.Add("产业政策条目", 30) : _paramNameToId.Add("减免税投资项目自适用产业政策条目", 30)
                _paramNameToId.Add("减免税投资项目产业政策条目", 30)
                _paramNameToId.Add("报关随附单据", 31) : _paramNameToId.Add("随附单据文件类别", 31) : _paramNameToId.Add("报关随附单据文件类别", 31)
                _paramNameToId.Add("随附单据", 31)
                _paramNameToId.Add("机场名称代码", 32) : _paramNameToId.Add("机场", 32) : _paramNameToId.Add("机场名称", 32)
                _paramNameToId.Add("关联理由", 33)
                _paramNameToId.Add("报关单类型查询", 34) : _paramNameToId.Add("报关单类型（查询）", 34) : _paramNameToId.Add("报关单类型报关查询", 34)
                _paramNameToId.Add("核扣标志", 35) : _paramNameToId.Add("核扣标志核注清单", 35)
                _paramNameToId.Add("数据状态", 36) : _paramNameToId.Add("数据状态核注清单", 36)
                _paramNameToId.Add("申报类型", 37) : _paramNameToId.Add("申报类型核注清单", 37)
                _paramNameToId.Add("清单类型", 38)
                _paramNameToId.Add("进出口标志", 39)
                _paramNameToId.Add("数字是否参数", 40) : _paramNameToId.Add("数字是否", 40)
                _paramNameToId.Add("英文是否参数", 41) : _paramNameToId.Add("英文是否", 41)
                _paramNameToId.Add("原包装种类", 42)
            End If

            Dim mappedId As Integer = 0
            ' Alias lookup is case-insensitive, so "ciq口岸" gives 9; any other text that parses as
            ' an integer is taken as the number itself.
            If _paramNameToId.TryGetValue(pStr, mappedId) Then Return mappedId
            Dim numVal As Integer
            If Integer.TryParse(pStr, numVal) Then Return numVal
            ' 0 tells Convert the type is unknown, and Convert then tries ResolveParamTypeByValue.
            Return 0
        End Function

        ''' <summary>
        ''' Lazily filled alias table; unlike the data-derived caches, nothing in this class clears
        ''' it.
        ''' </summary>
        Private _paramNameToId As Dictionary(Of String, Integer)

        ''' <summary>
        ''' 通过值的代码值概括参数种类（用于 paramType 为 0）
        ''' </summary>
        Private Function ResolveParamTypeByValue(args As Object, data As Object(,)) As Integer
            ' 0 means no type could be inferred, and Convert then returns its unknown-type error.
            If data Is Nothing Then Return 0

            ' 首次调用时构建反向索引：代码值 -> paramType
            If _valueToParamType Is Nothing Then
                ' Built against whatever data arrives first after a reset; Convert's rebuild and
                ' ClearCache set it back to Nothing.
                BuildValueToParamTypeDict(data)
            End If
            If _valueToParamType Is Nothing OrElse _valueToParamType.Count = 0 Then Return 0

            Dim inputList = NormalizeInput(args)
            If inputList.Count = 0 Then Return 0

            ' Only the first input value decides the type for the whole batch, so {"美元", "日元"}
            ' uses the type found for "美元".
            Dim firstVal = inputList(0).Trim()
            If String.IsNullOrEmpty(firstVal) Then Return 0

            ' 常用地名替换
            If _commonNames IsNot Nothing AndAlso _commonNames.ContainsKey(firstVal) Then
                ' This replacement runs regardless of the caller's replaceCommonNames flag.
                firstVal = _commonNames(firstVal)
            End If

            Dim paramType As Integer = 0
            ' Exact case-insensitive match against name-column values only, so a code such as
            ' "USD" finds nothing unless it also appears in some name column.
            If _valueToParamType.TryGetValue(firstVal, paramType) Then
                Return paramType
            End If
            Return 0
        End Function

        ''' <summary>
        ''' 构建代码值→参数种类编码的反向索引
        ''' 通过名称列（第3列）的值反查参数种类编码
        ''' </summary>
        Private Sub BuildValueToParamTypeDict(data As Object(,))
            ' Prevents a second build; the dictionary is assigned before the checks below, so a
            ' build that stops early leaves an empty index that is not retried until a reset.
            If _valueToParamType IsNot Nothing Then Return
            _valueToParamType = New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
            ' Needs BuildColumnMapping to have run first, because without type names there are no
            ' name columns to scan.
            If _paramTypeCache Is Nothing OrElse _paramTypeCache.Count = 0 Then Return

            ' 必须有数据数组
            If data Is Nothing Then
                Return
            End If

            Dim rowLow = data.GetLowerBound(0)
            ' The row scan skips the two header rows, like every other row scan in this class.
            Dim startR = rowLow + 2
            Dim endR = data.GetUpperBound(0)

            ' 对每个参数种类，收集该类型所有代码值（名称列）
            For Each kvp In _paramTypeCache.OrderBy(Function(x) x.Key)
                Dim pCode = kvp.Key
                Dim pName = kvp.Value

                ' 名称列 = 类型3
                Dim colIdxName = GetColumnIndex(pName, 3)
                ' Types without a 名称 column contribute nothing.
                If colIdxName < 0 Then Continue For

                For r = startR To endR
                    Try
                        Dim val = data.GetValue(r, colIdxName)
                        If val IsNot Nothing Then
                            Dim cv = CStr(val).Trim()
                            If Not String.IsNullOrEmpty(cv) Then
                                If Not _valueToParamType.ContainsKey(cv) Then
                                    _valueToParamType.Add(cv, pCode)
                                End If
                            End If
                        End If
                    Catch
                    End Try
                Next
            Next
        End Sub

        ''' <summary>
        ''' 解析目标类型（数字代码/1数字 → 1，英文代码/2英文 → 2，名称/3中文 → 3，其他a/4 → 4，其他b/5 → 5）
        ''' </summary>
        Private Function ResolveTargetType(targetType As Object) As Integer
            ' Nothing defaults to the name column; integers pass through unchecked, and
            ' GetColumnNameByType later treats any number outside 1 to 5 as the name column.
            If targetType Is Nothing Then Return 3   ' 默认名称
            If TypeOf targetType Is Integer OrElse TypeOf targetType Is Short OrElse TypeOf targetType Is Long Then
                Return CInt(targetType)
            End If

            Dim tStr = CStr(targetType).Trim()
            ' Matching uses the lower-cased text, so "Code" and "EN" also match; case does not
            ' affect the Chinese aliases.
            Select Case tStr.ToLower()
                Case "1", "代码", "数字代码", "数字", "code" : Return 1
                Case "2", "英文代码", "英文", "english", "en" : Return 2
                Case "3", "名称", "中文名称", "中文", "name" : Return 3
                Case "4", "其他a", "a", "othera" : Return 4
                Case "5", "其他b", "b", "otherb" : Return 5
                Case Else
                    Dim num As Integer
                    ' Other numeric strings, such as "7", come back as numbers; "0" gives 0, which
                    ' Convert reports as an unknown target.
                    If Integer.TryParse(tStr, num) Then Return num
                    ' Any other text falls back to the name column.
                    Return 3
            End Select
        End Function

        ''' <summary>
        ''' 解析来源类型（自动判断/数字代码/英文代码/名称/其他a/其他b → 0-5）
        ''' </summary>
        Private Function ResolveSourceType(sourceType As Object) As Integer
            ' Nothing and unrecognised text both mean auto-detect (0), unlike ResolveTargetType,
            ' which defaults to 3.
            If sourceType Is Nothing Then Return 0
            If TypeOf sourceType Is Integer OrElse TypeOf sourceType Is Short OrElse TypeOf sourceType Is Long Then
                Return CInt(sourceType)
            End If

            Dim sStr = CStr(sourceType).Trim()
            Select Case sStr.ToLower()
                Case "0", "自动判断", "自动", "auto" : Return 0
                Case "1", "代码", "数字代码", "数字", "code" : Return 1
                Case "2", "英文代码", "英文", "english", "en" : Return 2
                Case "3", "名称", "中文名称", "中文", "name" : Return 3
                Case "4", "其他a", "a", "othera" : Return 4
                Case "5", "其他b", "b", "otherb" : Return 5
                Case Else
                    Dim num As Integer
                    If Integer.TryParse(sStr, num) Then Return num
                    Return 0  ' 默认自动检测
            End Select
        End Function

        ''' <summary>
        ''' 参数种类、目标类型、来源类型的可用取值列表
        ''' </summary>
        Public Function ParamTypesList() As DictionaryCOM.DictionaryCOM Implements ICustomsParameterConverter.ParamTypesList
            ' Fixed help text, not read from the data: keys "一", "二" and "三" open the sections for
            ' paramType, targetType and sourceType, and keys such as "二 2" carry the aliases
            ' accepted for that value.
            Dim result As New DictionaryCOM.DictionaryCOM()
            result.Add("一", "paramType", False)
            result.Add("1", "单位,计量单位", False)
            result.Add("2", "币制,币种,货币", False)
            result.Add("3", "国别,国别（地区）,国别地区,国家,最终目的国,原产国", False)
            result.Add("4", "包装,包装种类", False)
            result.Add("5", "关区", False)
            result.Add("6", "行政区划,行政区划（目的地代码）,目的地代码", False)
            result.Add("7", "国内地区,国内地区（境内目的/货源地）,境内目的地,境内货源地", False)
            result.Add("8", "港口,经停/指运港,经停港,指运港", False)
            result.Add("9", "CIQ口岸,CIQ入离境口岸,入离境口岸", False)
            result.Add("10", "CIQ地区,CIQ原产地区,原产地区", False)
            result.Add("11", "CIQ机关,CIQ检验检疫机关,检验检疫机关", False)
            result.Add("12", "用途,CIQ用途,检疫用途", False)
            result.Add("13", "贸易方式", False)
            result.Add("14", "征免性质", False)
            result.Add("15", "运输方式", False)
            result.Add("16", "监管证件", False)
            result.Add("17", "箱型,集装箱规格", False)
            result.Add("18", "成交方式", False)
            result.Add("19", "关单类型,报关单类型（表头）,报关单类型表头", False)
            result.Add("20", "征免方式", False)
            result.Add("21", "转关类型,转关单类型", False)
            result.Add("22", "品牌类型", False)
            result.Add("23", "出口享惠,出口享惠情况", False)
            result.Add("24", "转关方式", False)
            result.Add("25", "货物属性", False)
            result.Add("26", "报关状态", False)
            result.Add("27", "申请人市场主体类型,减免税申请人市场主体类型", False)
            result.Add("28", "申请人种类,减免税申请人种类", False)
            result.Add("29", "项目主管部门,减免税项目主管部门", False)
            result.Add("30", "产业政策条目,减免税投资项目产业政策条目,减免税投资项目产业政策", False)
            result.Add("31", "报关随附单据,随附单据,报关随附单据文件类别,随附单据文件类别", False)
            result.Add("32", "机场,机场名称,机场名称代码", False)
            result.Add("33", "关联理由", False)
            result.Add("34", "报关单类型查询,报关单类型（查询）,报关单类型报关查询", False)
            result.Add("35", "核扣标志,核扣标志核注清单", False)
            result.Add("36", "数据状态,数据状态核注清单", False)
            result.Add("37", "申报类型,申报类型核注清单", False)
            result.Add("38", "清单类型", False)
            result.Add("39", "进出口标志", False)
            result.Add("40", "数字是否参数", False)
            result.Add("41", "英文是否参数", False)
            result.Add("二", "targetType", False)
            result.Add("二 1", "代码,数字代码,数字,code", False)
            result.Add("二 2", "英文代码, 英文, english, en", False)
            result.Add("二 3", "名称, 中文名称, 中文, name", False)
            result.Add("二 4", "其他a, a, othera", False)
            result.Add("二 5", "其他b, b, otherb", False)
            result.Add("三", "sourceType", False)
            result.Add("三 0", "自动判断, 自动, auto", False)
            result.Add("三 1", "代码, 数字代码, 数字, code", False)
            result.Add("三 2", "英文代码, 英文, english, en", False)
            result.Add("三 3", "名称, 中文名称, 中文, name", False)
            result.Add("三 4", "其他a, a, othera", False)
            result.Add("三 5", "其他b, b, otherb", False)
            Return result
        End Function

        ''' <summary>
        ''' 获取数据数组：优先使用传入的 data，否则使用缓存或从数据源读取
        ''' </summary>
        Private Function GetCachedData(data As Object) As Object(,)
            ' A passed array bypasses _cachedDataArray entirely; a value that is not a
            ' two-dimensional Object array makes the cast fail, and the method returns Nothing.
            If data IsNot Nothing Then
                Try
                    Return CType(data, Object(,))
                Catch
                    Return Nothing
                End Try
            Else
                ' Without a data argument, the first load is cached and reused by every later call
                ' until ClearCache.
                If _cachedDataArray IsNot Nothing Then Return _cachedDataArray
                ' GetDataFromSource receives Nothing here, so its passed-data branch is not taken
                ' from this call.
                Dim sourceData = GetDataFromSource(Nothing)
                _cachedDataArray = sourceData
                Return sourceData
            End If
        End Function

        ''' <summary>
        ''' 根据数据的角落值和尺寸生成身份标识
        ''' </summary>
        Private Function GetDataIdentity(data As Object(,)) As String
            ' NeedsRebuild treats an empty identity as "must rebuild".
            If data Is Nothing Then Return ""
            Try
                ' The fingerprint samples the first and last cells of the top-left block of up to
                ' three rows and columns, plus the dimensions. Example: a 200 x 12 array with
                ' lower bounds 1 samples (1,1), (1,3), (3,1) and (3,3), then appends "200" and
                ' "12", all joined with '|'.
                Dim rowCount = data.GetLength(0)
                Dim colCount = data.GetLength(1)
                Dim rowLow = data.GetLowerBound(0)
                Dim colLow = data.GetLowerBound(1)
                Dim parts = New String() {
                    CStr(data.GetValue(rowLow, colLow)),
                    CStr(data.GetValue(rowLow, colLow + Math.Min(colCount - 1, 2))),
                    CStr(data.GetValue(rowLow + Math.Min(rowCount - 1, 2), colLow)),
                    CStr(data.GetValue(rowLow + Math.Min(rowCount - 1, 2), colLow + Math.Min(colCount - 1, 2))),
                    CStr(rowCount),
                    CStr(colCount)}
                ' Empty cells become empty parts, so the identity always has six fields.
                Return String.Join("|", parts)
            Catch
                ' A fresh GUID never equals the stored identity, so a failure here forces a
                ' rebuild on every call.
                Return Guid.NewGuid().ToString()
            End Try
        End Function

        ''' <summary>
        ''' 判断是否需要重建映射（无映射、数据变化或缓存过期）
        ''' </summary>
        Private Function NeedsRebuild(data As Object(,)) As Boolean
            ' The checks run cheapest first; the identity is recomputed on each call, which reads
            ' four cells and the dimensions.
            If _columnMapping.Count = 0 Then Return True
            If String.IsNullOrEmpty(_cachedDataIdentity) Then Return True
            Dim currentIdentity = GetDataIdentity(data)
            If _cachedDataIdentity <> currentIdentity Then Return True
            ' Expiry counts from the last rebuild in Convert and not from the last use, so an
            ' instance in constant use still re-reads its headers every ten minutes.
            If (Now - _cacheTimestamp).TotalMinutes > CACHE_VALID_MINUTES Then
                _cachedDataIdentity = ""
                Return True
            End If
            Return False
        End Function

        ''' <summary>
        ''' 从 Excel 读取数据
        ''' </summary>
        Private Function GetDataFromExcel(Optional data As Object = Nothing) As Object(,)
            ' A passed array is returned directly; if the cast fails, the method goes on to read
            ' from Excel.
            If data IsNot Nothing Then
                Try
                    If TypeOf data Is Array Then Return CType(data, Object(,))
                Catch
                End Try
            End If

            Try
                ' Reads through the Excel helper and converts the range to a 2D array; Nothing
                ' comes back when no range is available or after any error, which is written to
                ' the console.
                Dim dataRange As RangeCOM.RangeCOM = mExcel.GetDataRange("excel", 1, 1, "", "", "")
                If dataRange Is Nothing Then Return Nothing
                Dim values = dataRange.To2DArray(Nothing)
                If values IsNot Nothing AndAlso TypeOf values Is Array Then Return CType(values, Object(,))
            Catch ex As Exception
                Console.WriteLine($"GetData读取数据失败:  {ex.Message}")
            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' Defaults differ from Convert: type 1, auto source, numeric code target, blank on a miss
        ''' and no common-name replacement.
        ''' </summary>
        Public Function ConvertEx(Optional args As Object = Nothing,
                                  Optional paramType As Object = 1,
                                  Optional targetMode As Object = 1,
                                  Optional sourceMode As Object = 0,
                                  Optional notFoundMode As Integer = 1,
                                  Optional replaceCommon As Boolean = False,
                                  Optional caseSense As Integer = 2,
                                  Optional data As Object = Nothing) As Object Implements ICustomsParameterConverter.ConvertEx
            ' returnOriginalIfNotFound is False, so notFoundMode alone decides misses; caseSense =
            ' 1 is the only value that turns on case-sensitive matching.
            Return Convert(args, paramType, targetMode, sourceMode, False, replaceCommon, caseSense = 1, notFoundMode, data, True)
        End Function

        Public Function ConvertMulti(Optional args As Object = Nothing,
                                     Optional targetType As Object = "名称",
                                     Optional sourceType As Object = "自动",
                                     Optional returnOriginalIfNotFound As Boolean = False,
                                     Optional replaceCommonNames As Boolean = True,
                                     Optional caseSensitive As Boolean = False,
                                     Optional data As Object = Nothing) As Object Implements ICustomsParameterConverter.ConvertMulti
            ' One output per normalized input, in order; each value is converted on its own, so
            ' its parameter type is inferred from that value alone.
            Dim resultList As New ListCOM.ListCOM()
            Dim inputList = NormalizeInput(args)
            If inputList.Count = 0 Then Return resultList

            For i = 0 To inputList.Count - 1
                Dim inputVal = inputList(i)
                ' paramType is Nothing, so each call relies on ResolveParamTypeByValue; a value
                ' found in no name column yields Convert's unknown-type error text, which is added
                ' as it is.
                Dim converted = Convert(inputVal, Nothing, targetType, sourceType, returnOriginalIfNotFound, replaceCommonNames, caseSensitive, 0, data, True)
                If TypeOf converted Is String Then
                    resultList.Add(CStr(converted))
                ElseIf TypeOf converted Is ListCOM.ListCOM Then
                    Dim convertedList = CType(converted, ListCOM.ListCOM)
                    If convertedList.Count > 0 Then
                        ' ListCOM is indexed from 1, so this keeps the first converted item.
                        resultList.Add(CStr(convertedList(1)))
                    Else
                        resultList.Add(If(returnOriginalIfNotFound, inputVal, ""))
                    End If
                Else
                    resultList.Add(If(converted IsNot Nothing, CStr(converted), ""))
                End If
            Next
            Return resultList
        End Function

        ''' <summary>
        ''' 获取参数种类编码与名称映射（优先使用传入的 data，否则自动从数据源读取）
        ''' </summary>
        Public Function GetTypeMappings(Optional data As Object = Nothing) As DictionaryCOM.DictionaryCOM Implements ICustomsParameterConverter.GetTypeMappings
            ' Builds the header map only when it is empty and does not set the data identity, so
            ' the next Convert still rebuilds; when a stale map exists, its types are returned
            ' without consulting NeedsRebuild.
            Try
                Dim dataArray = GetCachedData(data)
                If _columnMapping.Count = 0 Then
                    BuildColumnMapping(dataArray)
                End If
                Dim result As New DictionaryCOM.DictionaryCOM()
                ' Keys are the sequential codes assigned in header order, and values are the type
                ' names as written after the leading number.
                For Each kvp In _paramTypeCache.OrderBy(Function(x) x.Key)
                    result.Add(CStr(kvp.Key), kvp.Value, False)
                Next
                Return result
            Catch ex As Exception
                Console.WriteLine($"获取种类映射失败: {ex.Message}")
                Return New DictionaryCOM.DictionaryCOM()
            End Try
        End Function

        Public Function GetColumnMappings(Optional data As Object = Nothing) As DictionaryCOM.DictionaryCOM Implements ICustomsParameterConverter.GetColumnMappings
            Try
                Dim dataArray = GetCachedData(data)
                If _columnMapping.Count = 0 Then
                    BuildColumnMapping(dataArray)
                End If
                Dim result As New DictionaryCOM.DictionaryCOM()
                ' Ordered by column index; each entry maps "type-heading" to that index as text.
                For Each kvp In _columnMapping.OrderBy(Function(x) x.Value)
                    result.Add(kvp.Key, CStr(kvp.Value), False)
                Next
                Return result
            Catch ex As Exception
                Console.WriteLine($"获取列映射失败: {ex.Message}")
                Return New DictionaryCOM.DictionaryCOM()
            End Try
        End Function

        ''' <summary>
        ''' 解析表头并构建列映射（参数种类名称 + 列类型 → 列索引）
        ''' </summary>
        Private Sub BuildColumnMapping(data As Object(,))
            ' Keeps the first mapping it finds: a non-empty map makes it return at once, so
            ' callers wanting a fresh map must clear it first, as Convert and ClearCache do. A
            ' Nothing data argument throws at the bound reads, and each public caller catches
            ' that.
            If _columnMapping Is Nothing Then _columnMapping = New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
            If _paramTypeCache Is Nothing Then _paramTypeCache = New Dictionary(Of Integer, String)
            If _columnMapping.Count > 0 Then Return

            Dim rowLow = data.GetLowerBound(0)
            Dim colLow = data.GetLowerBound(1)
            Dim colHigh = data.GetUpperBound(1)

            ' 代码来源：从表的第3列开始扫描（下界 + 2，Excel 区域与云端表相同）
            Dim scanStart = colLow + 2

            ' lastParamName carries the current type across blank header cells, so one header cell
            ' followed by blanks labels every column up to the next header.
            Dim lastParamCode = ""
            Dim lastParamName = ""
            ' typeCode counts distinct consecutive headers from 1; the number written in the
            ' header text is discarded.
            Dim typeCode = 0

            ' Scanning starts at the third column, so the first two columns never become mapping
            ' entries.
            For c = scanStart To colHigh
                Try
                    ' 代码行：第1行，匹配参数编码+名称
                    Dim codeVal = data.GetValue(rowLow, c)
                    Dim codeStr = If(codeVal IsNot Nothing, CStr(codeVal), "")
                    Dim codeCode = ""
                    Dim codeName = ""

                    ' Header cells that are blank or hold only digits continue the previous type.
                    If Not String.IsNullOrWhiteSpace(codeStr) AndAlso Not Regex.IsMatch(codeStr.Trim(), "^\d+$") Then
                        ' 提取参数编号之后的所有非数字文字（含括号内容，如"加拿大元(CAD)"中的CAD）
                        ' 去掉开头编号
                        Dim afterNumDelim = Regex.Replace(codeStr.Trim(), "^\d+\s*", "")
                        ' Example: "2币制" gives "币制" and "14 征免性质" gives "征免性质"; bracketed text
                        ' stays, so "3国别（地区）" keeps "国别（地区）".
                        codeName = afterNumDelim.Trim()
                        ' 提取所有中文字符作为参数编码（不含括号及括号内内容）
                        Dim noBrackets = Regex.Replace(codeStr.Trim(), "\（[^）]*\）|\([^)]*\)", "")
                        Dim chineseMatches = Regex.Matches(noBrackets, "[\u4e00-\u9fa5]+")
                        If chineseMatches.Count > 0 Then
                            ' 多个中文字符串时拼接（如"跨境电商11"中已有分隔数字）
                            codeCode = String.Join("", chineseMatches.Cast(Of System.Text.RegularExpressions.Match).Select(Function(m) m.Value))
                        End If
                    End If

                    ' A new type starts only when the name differs from the one just seen, so a
                    ' name repeated in adjacent header cells stays one type.
                    If Not String.IsNullOrEmpty(codeName) AndAlso codeName <> lastParamName Then
                        lastParamName = codeName
                        lastParamCode = codeCode
                        typeCode += 1
                        ' Example: "1计量单位" spanning two columns followed by "2币制" yields 1 → 计量单位
                        ' and 2 → 币制.
                        If Not _paramTypeCache.ContainsKey(typeCode) Then _paramTypeCache.Add(typeCode, lastParamName)
                    End If

                    ' 列说明行：第2行，列名
                    Dim colDesc = data.GetValue(rowLow + 1, c)
                    ' The second header row holds the column kind; every heading is stored, but
                    ' only the five texts from GetColumnNameByType, such as 代码 or 英文代码, are ever
                    ' looked up.
                    Dim colDescStr = If(colDesc IsNot Nothing, CStr(colDesc).Trim(), "")
                    If Not String.IsNullOrWhiteSpace(colDescStr) AndAlso Not Regex.IsMatch(colDescStr, "^\d+$") Then
                        If Not String.IsNullOrEmpty(lastParamName) Then
                            Dim mapKey = $"{lastParamName}-{colDescStr}"
                            ' Duplicate keys keep the leftmost column, and columns before the
                            ' first type header are ignored because lastParamName is still empty.
                            If Not _columnMapping.ContainsKey(mapKey) Then _columnMapping.Add(mapKey, c)
                        End If
                    End If
                Catch
                    ' 跳过无法处理的列
                End Try
            Next
        End Sub

        ''' <summary>
        ''' data is not read; the name comes only from _paramTypeCache, so BuildColumnMapping must
        ''' have run first.
        ''' </summary>
        Private Function GetParameterTypeName(data As Object(,), paramType As Integer) As String
            If _paramTypeCache.ContainsKey(paramType) Then Return _paramTypeCache(paramType)
            Return ""
        End Function

        Private Function GetColumnIndex(typeName As String, colType As Integer) As Integer
            ' Kinds outside 1 to 5 resolve to the name column.
            Dim searchName = GetColumnNameByType(colType)
            ' 先尝试原始键
            Dim key = $"{typeName}-{searchName}"
            If _columnMapping.ContainsKey(key) Then Return _columnMapping(key)
            ' 再尝试去除括号部分的键（参数种类名称含括号如"参数种类(详细信息)"时的匹配）
            Dim normalizedName = System.Text.RegularExpressions.Regex.Replace(typeName, "\（[^）]*\）|\([^)]*\)", "")
            key = $"{normalizedName}-{searchName}"
            If _columnMapping.ContainsKey(key) Then Return _columnMapping(key)
            ' -1 is the "no column" value that callers check.
            Return -1
        End Function

        Private Function GetColumnNameByType(type As Integer) As String
            Select Case type
                Case 1 : Return "代码"
                Case 2 : Return "英文代码"
                Case 3 : Return "名称"
                Case 4 : Return "其他a"
                Case 5 : Return "其他b"
                Case Else : Return "名称"
            End Select
        End Function

        ''' <summary>
        ''' 自动检测输入值应该属于哪种来源类型
        ''' - 纯数字 → 数字代码列(1)
        ''' - 纯字母 → 英文代码列(2)
        ''' - 其他 → 名称列(3)
        ''' </summary>
        Private Function DetectSourceType(sample As String) As Integer
            ' Chinese text always means the name column, letters only mean English code and digits
            ' only mean numeric code; mixed text such as "A1" or "20GP" falls back to the name
            ' column. Example: "usd" gives 2 and "142" gives 1.
            If String.IsNullOrEmpty(sample) Then Return 3
            ' 含中文 → 名称列
            If Regex.IsMatch(sample, "[\u4e00-\u9fa5]") Then Return 3
            ' 纯英文字母 → 英文代码列
            If Regex.IsMatch(sample, "^[a-zA-Z]+$") Then Return 2
            ' 纯数字 → 数字代码列
            If Regex.IsMatch(sample, "^\d+$") Then Return 1
            ' 其他不确定 → 默认名称列
            Return 3
        End Function

        ''' <summary>
        ''' 构建源码下标为索引，key为源码对应码
        ''' </summary>
        Private Function BuildLookupTable(data As Object(,), typeName As String, sourceCol As Integer, targetCol As Integer,
                                        caseSensitive As Boolean, sourceType As Integer) As Dictionary(Of String, String)
            ' The cache key includes every argument that changes the table's contents, but not the
            ' data array itself, which is why rebuilds clear _lookupCache.
            Dim key = $"{typeName}_{sourceCol}_{targetCol}_{caseSensitive}_{sourceType}"
            If _lookupCache.ContainsKey(key) Then Return _lookupCache(key)

            ' Case-insensitive tables use OrdinalIgnoreCase, so upper-casing English code keys on
            ' both sides only keeps the keys consistent.
            Dim table As New Dictionary(Of String, String)(If(caseSensitive, StringComparer.Ordinal, StringComparer.OrdinalIgnoreCase))
            ' colLow holds the row lower bound; data rows start two rows below it.
            Dim colLow = data.GetLowerBound(0)
            Dim startRow = colLow + 2
            Dim endRow = data.GetUpperBound(0)
            Dim matchCount As Integer = 0

            For r = startRow To endRow
                Try
                    Dim sourceVal = data.GetValue(r, sourceCol)
                    Dim targetVal = data.GetValue(r, targetCol)

                    ' A row needs both cells non-Nothing; a blank source is skipped, but a blank
                    ' target string is kept and maps to "".
                    If sourceVal IsNot Nothing AndAlso targetVal IsNot Nothing Then
                        Dim sv = CStr(sourceVal).Trim()
                        Dim tv = CStr(targetVal).Trim()
                        If Not String.IsNullOrEmpty(sv) Then
                            If Not caseSensitive AndAlso sourceType = 2 Then sv = sv.ToUpper()
                            ' Indexer assignment lets later rows overwrite earlier ones, so for
                            ' duplicate source values the last row wins.
                            table(sv) = tv
                            matchCount += 1
                        End If
                    End If
                Catch ex As Exception
                    ' 跳过问题行
                End Try
            Next

            ' Stored even when empty, so a column pair with no rows is not scanned again until the
            ' cache is cleared.
            _lookupCache(key) = table
            Return table
        End Function

        ''' <summary>
        ''' Flattens the supported input shapes into trimmed strings and keeps blanks so positions
        ''' match the caller's input, except in comma-split strings, where blanks are dropped.
        ''' </summary>
        Private Function NormalizeInput(args As Object) As List(Of String)
            Dim result As New List(Of String)
            If args Is Nothing Then Return result

            If TypeOf args Is String Then
                ' Full-width commas also act as separators, so "USD，CNY, " becomes {"USD", "CNY"}.
                Dim s = CStr(args).Replace("，", ",")
                If s.Contains(",") Then
                    result.AddRange(s.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(p) p.Trim()).Where(Function(p) Not String.IsNullOrEmpty(p)))
                Else
                    ' A string without commas becomes a single entry, even when it is empty.
                    result.Add(s.Trim())
                End If
                Return result
            End If

            If TypeOf args Is Array Then
                Try
                    Dim arr = CType(args, Array)
                    ' Arrays of rank above 2 produce an empty list.
                    If arr.Rank = 1 Then
                        ' 一维数组：直接取元素
                        For i = arr.GetLowerBound(0) To arr.GetUpperBound(0)
                            ' Nothing elements become "" so the output keeps the array's length.
                            Dim val = If(arr.GetValue(i) IsNot Nothing, CStr(arr.GetValue(i)).Trim(), "")
                            result.Add(val)
                        Next
                    ElseIf arr.Rank = 2 Then
                        ' 二维数组：取每行第一列
                        For i = arr.GetLowerBound(0) To arr.GetUpperBound(0)
                            ' For 2D arrays, only the first column of each row is read.
                            Dim val = If(arr.GetValue(i, arr.GetLowerBound(1)) IsNot Nothing, CStr(arr.GetValue(i, arr.GetLowerBound(1))).Trim(), "")
                            result.Add(val)
                        Next
                    End If
                    Return result
                Catch ex As Exception
                    Console.WriteLine($"[Debug] 数组解析异常: {ex.Message}")
                End Try
            End If

            If TypeOf args Is ListCOM.ListCOM Then
                Try
                    Dim list = CType(args, ListCOM.ListCOM)
                    ' ListCOM is read with one-based indexes from 1 to Count.
                    For i = 1 To list.Count
                        Dim val = If(list(i) IsNot Nothing, CStr(list(i)).Trim(), "")
                        result.Add(val)
                    Next
                    Return result
                Catch ex As Exception
                    Console.WriteLine($"[Debug] ListCOM解析异常: {ex.Message}")
                End Try
            End If

            ' 兜底：转为字符串单资讯
            result.Add(CStr(args))
            Return result
        End Function

        ''' <summary>
        ''' Always returns a ListCOM: list results pass through, a string result (Convert's error
        ''' texts included) becomes a one-item list, an array echoed back in return-original mode is
        ''' normalized, and any other result gives an empty list.
        ''' </summary>
        Public Function ConvertBatch(
    Optional args As Object = Nothing,           ' 输入值
    Optional paramType As Object = Nothing,      ' 参数种类
    Optional targetType As Object = "名称",      ' 目标类型
    Optional sourceType As Object = "自动",      ' 来源类型
    Optional returnOriginalIfNotFound As Boolean = False,
    Optional replaceCommonNames As Boolean = True,
    Optional caseSensitive As Boolean = False,   ' 默认为不区分大小写
    Optional notFoundMode As Integer = 0,
    Optional data As Object = Nothing) As Object Implements ICustomsParameterConverter.ConvertBatch

            ' allowCodeFallback keeps its default of True.
            Dim result = Convert(args, paramType, targetType, sourceType, returnOriginalIfNotFound, replaceCommonNames, caseSensitive, notFoundMode, data)

            ' 确保返回集合对象
            If TypeOf result Is ListCOM.ListCOM Then
                Return result
            Else
                Dim singleResult = New ListCOM.ListCOM()
                If TypeOf result Is String Then singleResult.Add(CStr(result))
                If TypeOf result Is Array Then
                    ' An echoed 2D array contributes only its first column here, through
                    ' NormalizeInput.
                    For Each v In NormalizeInput(result)
                        singleResult.Add(v)
                    Next
                End If
                Return singleResult
            End If
        End Function

        ' 获取整列完整数据（从第3行起，跳过标题行1-2行）
        ' paramType: 参数种类名称/编码
        ' columnType: 目标列类型（字符串/编码），默认为代码列(1)
        Public Function GetFullList(Optional paramType As Object = "单位", Optional columnType As Object = "代码", Optional data As Object = Nothing) As Object Implements ICustomsParameterConverter.GetFullList
            ' Returns a plain .NET String array, unlike modes 3 and 4 of Convert, which return a
            ' ListCOM; any failure, including missing data, gives an empty array.
            Try
                Dim dataArray = GetCachedData(data)
                ' Does nothing when a mapping already exists, and NeedsRebuild is not consulted,
                ' so this reads whatever layout the last build captured.
                BuildColumnMapping(dataArray)
                Dim pt = ResolveParamType(paramType)
                If pt = 0 Then Return Array.Empty(Of String)()
                Dim typeName = GetParameterTypeName(dataArray, pt)
                Dim ct = ResolveSourceType(columnType)
                ' Column kind uses the source-type aliases: auto or unknown text gives 0, which
                ' then selects the numeric code column.
                If ct = 0 Then ct = 1
                Dim colIdx = GetColumnIndex(typeName, ct)
                If colIdx < 0 Then Return Array.Empty(Of String)()

                Dim colLow = dataArray.GetLowerBound(0)
                Dim startRow = colLow + 2
                Dim endR = dataArray.GetUpperBound(0)
                Dim result As New List(Of String)()
                For r = startRow To endR
                    Try
                        Dim val = dataArray.GetValue(r, colIdx)
                        If val IsNot Nothing Then
                            Dim s = CStr(val).Trim()
                            If Not String.IsNullOrEmpty(s) Then
                                result.Add(s)
                            End If
                        End If
                    Catch
                    End Try
                Next
                ' Values are trimmed and blanks skipped, so the array can be shorter than the data
                ' range.
                Return result.ToArray()
            Catch
                Return Array.Empty(Of String)()
            End Try
        End Function

        ' 清除所有缓存
        Public Sub ClearCache() Implements ICustomsParameterConverter.ClearCache
            ' Drops the loaded table as well as every derived cache, so the next call reloads
            ' through GetDataFromSource; the alias table and the sync object are kept.
            _columnMapping.Clear()
            _paramTypeCache.Clear()
            _lookupCache.Clear()
            _cachedDataIdentity = ""
            _cachedDataArray = Nothing
            _valueToParamType = Nothing
            _colDataCache.Clear()
        End Sub

        ''' <summary>
        ''' 检查输入值是否为单个值
        ''' </summary>
        ''' <param name="args">输入值</param>
        ''' <param name="treatDelimitedAsMulti">是否将含逗号/分隔符的字符串视为多值（默认False，即"A,B"视为单值）</param>
        ''' <returns>如果是单个值返回True，否则返回False</returns>
        Public Function IsSingleValue(args As Object, Optional treatDelimitedAsMulti As Boolean = False) As Boolean Implements ICustomsParameterConverter.IsSingleValue
            ' Nothing is not single; strings are single unless treatDelimitedAsMulti is set and
            ' they contain an ASCII or full-width comma or pipe; other value types are single,
            ' while arrays, ListCOM and other reference types are not.
            If args Is Nothing Then Return False
            If TypeOf args Is String Then
                If treatDelimitedAsMulti Then
                    Dim s = CStr(args)
                    If s.Contains(",") OrElse s.Contains("，") OrElse s.Contains("|") OrElse s.Contains("｜") Then Return False
                End If
                Return True
            End If
            If TypeOf args Is ValueType Then Return True
            Return False
        End Function

        ''' <summary>
        ''' 从数据源获取数据
        ''' </summary>
        ''' <param name="data">外部传入的数据源（可选）。如果不传则从预设数据源读取。</param>
        Private Function GetDataFromSource(Optional data As Object = Nothing) As Object(,)
            ' 0. 如果传入了有效数据，优先使用
            If data IsNot Nothing Then
                ' A passed array is returned as it is after starting a background sync; this
                ' branch is not taken when GetCachedData calls, since it passes Nothing.
                Try
                    If TypeOf data Is Array Then
                        Dim passedArray = CType(data, Object(,))
                        _cloudSync.StartBackgroundSync()
                        Return passedArray
                    End If
                Catch
                    ' 转换失败时忽略并继续
                End Try
            End If

            ' 1. 本地缓存命中，直接返回
            If _cachedDataArray IsNot Nothing Then
                ' A cache hit starts a background sync and returns the current array at once.
                _cloudSync.StartBackgroundSync()
                Return _cachedDataArray
            End If

            ' 2. 冷启动：通过云同步获取数据（含兜底）
            Dim result = _cloudSync.GetDataWithFallback(Nothing)
            ' Cold start: the table from GetDataWithFallback is cached; Nothing leaves the cache
            ' empty, so the next call tries again.
            If result IsNot Nothing Then
                ' A result that is not a two-dimensional Object array throws here, and when
                ' reached from Convert it lands in Convert's Catch.
                Dim dataArray = CType(result, Object(,))
                _cachedDataArray = dataArray
                Return dataArray
            End If

            Return Nothing
        End Function

    End Class
End Namespace
