' Builds list content from external data and reshapes nested lists. A 2D array becomes one
' DictionaryCOM per row or per column. A JSON array or a delimited string becomes one element per
' entry. Other methods flatten, slice, extract columns from, or edit columns of nested lists. The
' Add methods take _sync only while they change _list, then raise ItemAdded after the lock is
' released. ItemAdded indices are counted from the Count read before the additions. Distinct
' filtering only looks at the current call: AddRange2DAsDicts compares whole-record fingerprint
' strings, while AddJSON and AddString use ContainsInList.
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq


Namespace ListCOM
Partial Public Class ListCOM
#Region "数组/容器"

#End Region

#Region "数组/容器/创建/添加数组"

    ''' <summary>
    ''' Keys come from ExtractKeys (header row) or ExtractKeysVertical (header column), and each
    ''' remaining row or column becomes one DictionaryCOM using those keys. Nothing is a no-op,
    ''' while a non-array or an array that is not 2D throws. Example: a 3x2 array whose first row is
    ''' {Name, Age} yields two dicts, both keyed Name and Age.
    ''' </summary>
    Public Function AddRange2DAsDicts(array2D As Object,
                                  Optional hasHeader As Boolean = True,
                                  Optional byRow As Boolean = True,
                                  Optional trimItems As Boolean = False,
                                  Optional removeEmpty As Boolean = False,
                                  Optional Distinct As Boolean = False) As ListCOM Implements IListCOM.AddRange2DAsDicts
        If array2D Is Nothing Then Return Me

        ' 验证二维数组
        If Not TypeOf array2D Is Array Then
            Throw New ArgumentException("array2D 必须是数组")
        End If

        Dim arr As Array = CType(array2D, Array)
        If arr.Rank <> 2 Then
            Throw New ArgumentException("array2D 必须是二维数组")
        End If

        Dim rowCount As Integer = arr.GetLength(0)
        Dim colCount As Integer = arr.GetLength(1)
        ' Lower bounds are kept so arrays that do not start at 0 work: every loop below counts
        ' 0-based offsets and adds these bases before GetValue. Example: for an array dimensioned
        ' (1 To 3, 1 To 2), lb1 is 1, so rowIdx 0 reads row 1.
        Dim lb1 As Integer = arr.GetLowerBound(0)
        Dim lb2 As Integer = arr.GetLowerBound(1)

        If rowCount = 0 OrElse colCount = 0 Then Return Me

        ' startIdx is read before any additions, and addedCount grows only for records actually
        ' appended. Skipped rows therefore leave no gaps in the indices reported by ItemAdded.
        Dim startIdx As Integer = Me.Count
        Dim addedCount As Integer = 0

        ' 🔴 桶：用于 Distinct 时快速检测重复记录（基于整条记录指纹）
        Dim recordFingerprints As New List(Of String)()

        If byRow Then
            ' 🟢 横向：每行转为 DictionaryCOM
            Dim colsLen As Integer = colCount
            ' With hasHeader False, the first row is data as well, and keys fall back to Col1,
            ' Col2, ...
            Dim rowStart As Integer = If(hasHeader, 1, 0)
            ' autoRename is passed as True, so blank or repeated headers still give distinct keys.
            ' Example: headers {A, A, ""} become A, A_1, Col3.
            Dim keys() As String = ExtractKeys(arr, lb1, lb2, colsLen, hasHeader, trimItems, True)

            For rowIdx As Integer = rowStart To rowCount - 1
                Dim actualRowIdx As Integer = lb1 + rowIdx
                Dim dict As New DictionaryCOM.DictionaryCOM()
                Dim allEmpty As Boolean = True

                ' 填充 DictionaryCOM 列对
                For colIdx As Integer = 0 To colsLen - 1
                    Dim actualColIdx As Integer = lb2 + colIdx
                    Dim item As Object = arr.GetValue(actualRowIdx, actualColIdx)

                    ' 处理 item
                    item = ProcessArrayItem(item, trimItems, False)

                    ' allEmpty is set before the removeEmpty skip, so cells that get dropped still
                    ' count. A record counts as empty only when every processed cell is Nothing or
                    ' an empty string.
                    If item IsNot Nothing AndAlso Not (TypeOf item Is String AndAlso String.IsNullOrEmpty(CStr(item))) Then
                        allEmpty = False
                    End If

                    ' With removeEmpty the key is left out rather than stored with an empty value,
                    ' so records from one call can have different key sets.
                    If removeEmpty AndAlso IsEmptyValue(item) Then
                        Continue For
                    End If

                    dict.SetValue(keys(colIdx), item)
                Next

                ' 跳过空行
                If removeEmpty AndAlso allEmpty Then
                    Continue For
                End If

                ' 避免添加空字典
                If dict.Count = 0 AndAlso removeEmpty Then
                    ' This catches records that allEmpty let through but that lost every cell to
                    ' IsEmptyValue.
                    Continue For
                End If

                ' 🔴 整条记录去重检测
                If Distinct AndAlso IsDuplicateRecord(dict, recordFingerprints) Then
                    Continue For
                End If

                ' A fingerprint is stored only once its record is accepted, so the first
                ' occurrence is kept and later identical records are dropped. Items already in
                ' _list before this call are never compared.
                SyncLock _sync
                    _list.Add(dict)
                    If Distinct Then
                        recordFingerprints.Add(GetDictFingerprint(dict))
                    End If
                End SyncLock

                RaiseEvent ItemAdded(startIdx + addedCount, dict)
                addedCount += 1
            Next

        Else
            ' 🟢 纵向：每列转为 DictionaryCOM
            Dim rowsLen As Integer = rowCount
            ' Mirrors the row branch with roles swapped: the first column holds the keys (Row1,
            ' Row2, ... without a header), and each later column becomes one dict.
            Dim colStart As Integer = If(hasHeader, 1, 0)
            Dim keys() As String = ExtractKeysVertical(arr, lb1, lb2, rowsLen, hasHeader, trimItems, True)

            For colIdx As Integer = colStart To colCount - 1
                Dim actualColIdx As Integer = lb2 + colIdx
                Dim dict As New DictionaryCOM.DictionaryCOM()
                Dim allEmpty As Boolean = True

                ' 填充 DictionaryCOM 列对
                For rowIdx As Integer = 0 To rowsLen - 1
                    Dim actualRowIdx As Integer = lb1 + rowIdx
                    Dim item As Object = arr.GetValue(actualRowIdx, actualColIdx)

                    ' 处理 item
                    item = ProcessArrayItem(item, trimItems, False)

                    If item IsNot Nothing AndAlso Not (TypeOf item Is String AndAlso String.IsNullOrEmpty(CStr(item))) Then
                        allEmpty = False
                    End If

                    If removeEmpty AndAlso IsEmptyValue(item) Then
                        Continue For
                    End If

                    ' keys is indexed by the 0-based row offset, matching how ExtractKeysVertical
                    ' filled it.
                    dict.SetValue(keys(rowIdx), item)
                Next

                ' 跳过空列
                If removeEmpty AndAlso allEmpty Then
                    Continue For
                End If

                ' 避免添加空字典
                If dict.Count = 0 AndAlso removeEmpty Then
                    Continue For
                End If

                ' 🔴 整条记录去重检测
                If Distinct AndAlso IsDuplicateRecord(dict, recordFingerprints) Then
                    Continue For
                End If

                SyncLock _sync
                    _list.Add(dict)
                    If Distinct Then
                        recordFingerprints.Add(GetDictFingerprint(dict))
                    End If
                End SyncLock

                RaiseEvent ItemAdded(startIdx + addedCount, dict)
                addedCount += 1
            Next
        End If

        Return Me
    End Function

    ''' <summary>
    ''' 横向提取列标题（首行）
    ''' 🔴 固定 LBound，使用相对索引 + 实际偏移量
    ''' </summary>
    ''' <param name="arr">二维数组</param>
    ''' <param name="lb1">第一维下界（行基址）</param>
    ''' <param name="lb2">第二维下界（列基址）</param>
    ''' <param name="count">列数</param>
    ''' <param name="hasHeader">是否有表头</param>
    ''' <param name="trim">是否去空格</param>
    ''' <param name="autoRename">是否自动处理重名</param>
    Private Function ExtractKeys(arr As Array, lb1 As Integer, lb2 As Integer,
                              count As Integer, hasHeader As Boolean,
                              trim As Boolean, autoRename As Boolean) As String()

        ' count is the number of columns. Each key comes from the first row at lb1, and keys(i)
        ' lines up with offset i, not with the array's own column index.
        Dim keys(count - 1) As String
        Dim usedKeys As New List(Of String)()

        For i As Integer = 0 To count - 1
            ' 🟢 访问列时加上列基址
            Dim actualColIdx As Integer = lb2 + i
            Dim key As String

            If hasHeader Then
                Dim item = arr.GetValue(lb1, actualColIdx)  ' 🟢 相对基址 + 偏移
                ' Non-string header cells go through ToString, so a numeric header 5 becomes the
                ' key "5".
                key = If(item Is Nothing, "", item.ToString())
                If trim Then key = key.Trim()
            Else
                key = ""
            End If

            ' 无标题时生成默认名
            If String.IsNullOrEmpty(key) Then
                ' The fallback name uses the 1-based offset, not lb2, so the third column is Col3
                ' whatever the array's bounds.
                key = "Col" & (i + 1)
            End If

            ' 自动处理重名
            If autoRename Then
                Dim baseKey As String = key
                Dim suffix As Integer = 1
                ' Suffixes start at 1 for each base and grow until a free name is found. Example:
                ' {A, A_1, A} gives A, A_1, A_2. List.Contains is case-sensitive, so Name and name
                ' are both kept unchanged.
                While usedKeys.Contains(key)
                    key = baseKey & "_" & suffix
                    suffix += 1
                End While
            End If

            usedKeys.Add(key)
            keys(i) = key
        Next

        Return keys
    End Function

    ''' <summary>
    ''' 纵向提取行标题（首列）
    ''' 🔴 固定 LBound，使用相对索引 + 实际偏移量
    ''' </summary>
    ''' <param name="arr">二维数组</param>
    ''' <param name="lb1">第一维下界（行基址）</param>
    ''' <param name="lb2">第二维下界（列基址）</param>
    ''' <param name="count">行数</param>
    ''' <param name="hasHeader">是否有表头</param>
    ''' <param name="trim">是否去空格</param>
    ''' <param name="autoRename">是否自动处理重名</param>
    Private Function ExtractKeysVertical(arr As Array, lb1 As Integer, lb2 As Integer,
                                      count As Integer, hasHeader As Boolean,
                                      trim As Boolean, autoRename As Boolean) As String()

        Dim keys(count - 1) As String
        Dim usedKeys As New List(Of String)()

        For i As Integer = 0 To count - 1
            ' 🟢 访问行时加上行基址
            Dim actualRowIdx As Integer = lb1 + i
            Dim key As String

            If hasHeader Then
                ' Reads the first column (lb2) of each row, the transposed counterpart of
                ' ExtractKeys.
                Dim item = arr.GetValue(actualRowIdx, lb2)  ' 🟢 相对基址 + 偏移
                key = If(item Is Nothing, "", item.ToString())
                If trim Then key = key.Trim()
            Else
                key = ""
            End If

            ' 无标题时生成默认名
            If String.IsNullOrEmpty(key) Then
                ' Blank or missing row headers get Row plus the 1-based row offset.
                key = "Row" & (i + 1)
            End If

            ' 自动处理重名
            If autoRename Then
                Dim baseKey As String = key
                Dim suffix As Integer = 1
                While usedKeys.Contains(key)
                    key = baseKey & "_" & suffix
                    suffix += 1
                End While
            End If

            usedKeys.Add(key)
            keys(i) = key
        Next

        Return keys
    End Function

    ''' <summary>
    ''' 检查记录在当前批次中是否已添加（基于指纹）
    ''' 用于 AddRange2DAsDicts 的 Distinct 检测
    ''' </summary>
    Private Function IsDuplicateRecord(dict As DictionaryCOM.DictionaryCOM, cache As List(Of String)) As Boolean
        ' Linear search over the fingerprints accepted so far in this call, so cost grows with the
        ' batch size.
        Dim fingerprint As String = GetDictFingerprint(dict)
        Return cache.Contains(fingerprint)
    End Function

    ''' <summary>
    ''' 为 DictionaryCOM 生成指纹（用于整条记录去重）
    ''' 指纹格式：key1=value1|key2=value2|... （按键排序以保证一致性）
    ''' </summary>
    Private Function GetDictFingerprint(dict As DictionaryCOM.DictionaryCOM) As String
        Try
            Dim fp As New System.Text.StringBuilder
            ' The Keys result is cast to Object(); a cast failure, like any other exception here,
            ' lands in the Catch.
            Dim dictKeys As Object = dict.Keys(False) ' 返回 Object 数组
            If dictKeys IsNot Nothing Then
                Dim keys As Object() = CType(dictKeys, Object())
                ' Sorting removes insertion order from the fingerprint. Example: {b=2, a=1} and
                ' {a=1, b=2} both give "a=1|b=2|".
                Array.Sort(keys) ' 按键名排序
                For Each k As Object In keys
                    fp.Append(k.ToString()).Append("=")
                    Dim v As Object = dict(k.ToString())
                    ' Nothing is written as [NULL], so it differs from an empty string. Values
                    ' compare by ToString, so the number 1 and the string "1" give the same
                    ' fingerprint.
                    fp.Append(If(v Is Nothing, "[NULL]", v.ToString())).Append("|")
                Next
            End If
            Return fp.ToString()
        Catch
            ' A fresh GUID never equals a stored fingerprint, so a record that cannot be
            ' fingerprinted is treated as unique.
            Return Guid.NewGuid.ToString() ' 降级处理
        End Try
    End Function

    ''' <summary>
    ''' Parses the whole string first and requires an array root. Each element is converted by
    ''' ConvertJTokenToObject and filtered, and accepted items go in with one AddRange under the
    ''' lock. Blank input throws ArgumentNullException, and parse errors are rethrown as
    ''' ArgumentException with the JsonException inside. The non-array ArgumentException passes
    ''' through unchanged.
    ''' </summary>
    Public Function AddJSON(jsonString As String, Optional trimItems As Boolean = False, Optional removeEmpty As Boolean = False, Optional Distinct As Boolean = False) As ListCOM Implements IListCOM.AddJSON
        If String.IsNullOrWhiteSpace(jsonString) Then
            Throw New ArgumentNullException(NameOf(jsonString))
        End If
        Try
            Dim token As JToken = JToken.Parse(jsonString)
            If Not TypeOf token Is JArray Then
                Throw New ArgumentException("JSON root must be an array.")
            End If
            Dim rootArray As JArray = CType(token, JArray)
            Dim newItems As New List(Of Object)(rootArray.Count)
            Dim tempList As New List(Of Object)()

            For Each elementToken As JToken In rootArray
                Dim item As Object = ConvertJTokenToObject(elementToken)
                ' Trimming applies only to top-level string elements; strings inside objects or
                ' nested arrays are left as they are.
                If trimItems AndAlso TypeOf item Is String Then
                    item = CStr(item).Trim()
                End If
                If removeEmpty Then
                    ' Only JSON null and empty strings are dropped; empty objects and empty arrays
                    ' are kept as an empty DictionaryCOM or a zero-length array.
                    If item Is Nothing OrElse (TypeOf item Is String AndAlso String.IsNullOrEmpty(CStr(item))) Then
                        Continue For
                    End If
                End If
                If Distinct Then
                    ' ContainsInList compares strings ignoring case and everything else with
                    ' Object.Equals. Converted arrays compare by reference, so [1] appearing twice
                    ' is kept twice.
                    If ContainsInList(item, tempList) Then Continue For
                    tempList.Add(item)
                End If
                newItems.Add(item)
            Next
            Dim startIdx As Integer = Me.Count
            If newItems.Count > 0 Then
                SyncLock _sync
                    _list.AddRange(newItems)
                End SyncLock
                For i As Integer = 0 To newItems.Count - 1
                    RaiseEvent ItemAdded(startIdx + i, newItems(i))
                Next
            End If
            Return Me
        Catch ex As JsonException
            Throw New ArgumentException("Invalid JSON: " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Splits on the whole delimiter string, not on each character, and keeps empty parts so that
    ''' removeEmpty can decide about them. Example: "a, b,,A" with the defaults gives a, b, A; with
    ''' Distinct it gives a, b, since A matches a when case is ignored.
    ''' </summary>
    Public Function AddString(str As String,
                         Optional delimiter As String = ",",
                         Optional trimItems As Boolean = True,
                         Optional removeEmpty As Boolean = True,
                         Optional Distinct As Boolean = False) As ListCOM Implements IListCOM.AddString
        ' Empty input returns before the delimiter is checked, so an empty str with an empty
        ' delimiter does not throw.
        If String.IsNullOrEmpty(str) Then Return Me

        If String.IsNullOrEmpty(delimiter) Then
            Throw New ArgumentException("delimiter 不能为空")
        End If

        Dim parts() As String = str.Split(New String() {delimiter}, StringSplitOptions.None)
        Dim newItems As New List(Of Object)(parts.Length)
        Dim tempList As New List(Of Object)()

        For Each t As String In parts
            Dim item As String = t

            ' 处理 item：trim
            If trimItems Then item = item.Trim()

            ' 跳过空项
            If removeEmpty AndAlso String.IsNullOrEmpty(item) Then Continue For

            ' Distinct 判断
            If Distinct Then
                If ContainsInList(item, tempList) Then Continue For
                tempList.Add(item)
            End If
            newItems.Add(item)
        Next

        Dim startIdx As Integer = Me.Count
        If newItems.Count > 0 Then
            SyncLock _sync
                _list.AddRange(newItems)
            End SyncLock
            For i As Integer = 0 To newItems.Count - 1
                RaiseEvent ItemAdded(startIdx + i, newItems(i))
            Next
        End If

        Return Me
    End Function

    ''' <summary>
    ''' Recursively maps JSON to plain values: objects become DictionaryCOM, arrays become
    ''' zero-based Object() arrays, and null becomes Nothing. Every number, integer or not, becomes
    ''' Double, so 3 and 3.0 give the same value. Other token types return their JSON text.
    ''' </summary>
    Private Function ConvertJTokenToObject(token As JToken) As Object
        If token Is Nothing Then Return Nothing

        Select Case token.Type
            Case JTokenType.Object
                Dim dict As New DictionaryCOM.DictionaryCOM()
                For Each prop As JProperty In CType(token, JObject).Properties()
                    Dim key As String = prop.Name
                    Dim value As Object = ConvertJTokenToObject(prop.Value)
                    dict.Add(key, value, False)
                Next
                Return dict

            Case JTokenType.Array
                Dim arr As JArray = CType(token, JArray)
                ' An empty JSON array sizes objArray(-1), giving a zero-length array.
                Dim objArray(arr.Count - 1) As Object
                For i As Integer = 0 To arr.Count - 1
                    objArray(i) = ConvertJTokenToObject(arr(i))
                Next
                Return objArray

            Case JTokenType.String
                Return token.ToObject(Of String)()

            Case JTokenType.Integer, JTokenType.Float
                Return token.ToObject(Of Double)()

            Case JTokenType.Boolean
                Return token.ToObject(Of Boolean)()

            Case JTokenType.Date
                ' JToken.Parse with default settings turns ISO-style date strings into Date
                ' tokens, so those strings come back as DateTime rather than String.
                Return token.ToObject(Of DateTime)()

            Case JTokenType.Null
                Return Nothing

            Case Else
                Return token.ToString()
        End Select
    End Function

#End Region

#Region "数组/容器/操作数组重构"

    Public Sub CopyTo(array As Object, index As Integer) Implements IListCOM.CopyTo
        SyncLock _sync
            ' The target must really be an Object() array, because the cast and the copy both
            ' happen under the lock.
            _list.CopyTo(CType(array, Object()), index)
        End SyncLock
    End Sub

    Public Function Clone() As ListCOM Implements IListCOM.Clone
        Dim result As New ListCOM()
        SyncLock _sync
            If _list IsNot Nothing Then
                ' The copy holds the same element references, so nested ListCOM or DictionaryCOM
                ' items are shared by the original and the clone.
                result._list = New List(Of Object)(_list)
            End If
        End SyncLock
        Return result
    End Function

    ''' <summary>
    ''' Reads otherList by index while holding this list's lock. With skipDuplicates it uses
    ''' List.Contains, which relies on Object.Equals and, unlike ContainsInList, is case-sensitive
    ''' for strings. It also skips items added earlier in the same merge. Items go straight into
    ''' _list, so no ItemAdded events are raised.
    ''' </summary>
    Public Function Merge(otherList As ListCOM, Optional skipDuplicates As Boolean = False) As ListCOM Implements IListCOM.Merge
        If otherList Is Nothing Then Return Me
        SyncLock _sync
            Dim otherCount As Integer = otherList.Count
            For i As Integer = 0 To otherCount - 1
                Dim item As Object = otherList(i)
                If skipDuplicates Then
                    If Not _list.Contains(item) Then
                        _list.Add(item)
                    End If
                Else
                    _list.Add(item)
                End If
            Next
            Return Me
        End SyncLock
    End Function

    ''' <summary>
    ''' Builds a new list and leaves this one unchanged. Example: {1, {2, {3}}} gives {1, 2, {3}}
    ''' without recursive and {1, 2, 3} with it.
    ''' </summary>
    Public Function Flatten(Optional recursive As Boolean = False) As ListCOM Implements IListCOM.Flatten
        Dim result As New ListCOM()
        SyncLock _sync
            For Each elem As Object In Me._list
                FlattenElement(elem, result, recursive)
            Next
        End SyncLock
        Return result
    End Function

    ''' <summary>
    ''' Checks run in order: Nothing is kept as an element, ListCOM is expanded, then rank-1 arrays
    ''' are expanded. 2D arrays and strings are added as single elements.
    ''' </summary>
    Private Sub FlattenElement(elem As Object, target As ListCOM, recursive As Boolean)
        If elem Is Nothing Then
            target.Add(Nothing)
            Return
        End If

        ' --- ✅ 特判：嵌套 ListCOM
        Dim e = TryCast(elem, ListCOM)
        If e IsNot Nothing Then
            For i = 0 To e.Count - 1
                Dim v = e(i)
                If recursive Then FlattenElement(v, target, recursive) Else target.Add(v)
            Next
            Return
        End If

        ' --- ✅ 一维数组（类型不限，含 System.Object[]）
        Dim arr = TryCast(elem, Array)
        If arr IsNot Nothing AndAlso arr.Rank = 1 Then
            ' Walks the array's own bounds, so 1-based arrays are read in full.
            For i = arr.GetLowerBound(0) To arr.GetUpperBound(0)
                Dim v = arr.GetValue(i)
                If recursive Then FlattenElement(v, target, recursive) Else target.Add(v)
            Next
            Return
        End If

        ' --- ✅ 普通元素
        target.Add(elem)
    End Sub
#End Region

#Region "数组/容器/操作数组/拆分"
    ''' <summary>
    ''' Indices are 0-based. takeNot returns the complement, every element outside index to
    ''' index+count-1. Example: with 5 items, index 1 and count 2, it gives items 0, 3 and 4. The
    ''' complement path accepts any range, while the normal path lets List.GetRange throw for bad
    ''' ranges.
    ''' </summary>
    Public Function GetRange(index As Integer, count As Integer, Optional takeNot As Boolean = False) As ListCOM Implements IListCOM.GetRange
        SyncLock _sync
            If takeNot Then
                Dim res As New ListCOM
                For i = 0 To _list.Count - 1
                    If i < index OrElse i >= (index + count) Then
                        res._list.Add(_list(i))
                    End If
                Next
                Return res
            Else
                Dim sub_list As List(Of Object) = _list.GetRange(index, count)
                Dim result As New ListCOM()
                ' The sublist is a new List holding the same element references.
                result._list = sub_list
                Return result
            End If
        End SyncLock
    End Function

    Public Function RemoveRange(index As Integer, count As Integer) As ListCOM Implements IListCOM.RemoveRange
        SyncLock _sync
            ' 0-based; List.RemoveRange throws for a bad range, and no events are raised.
            _list.RemoveRange(index, count)
            Return Me
        End SyncLock
    End Function

    ''' <summary>
    ''' columnIndex is 1-based and counted from the array's lower bound of dimension 1: column 2 of
    ''' a 1-based array, and column 1 of a 0-based one. Nothing, Missing or an index below 1 gives
    ''' an empty list, as does a source that is neither an array nor a ListCOM.
    ''' </summary>
    Public Function ExtractColumn(source As Object, columnIndex As Integer) As ListCOM Implements IListCOM.ExtractColumn
        Dim result As New ListCOM()

        If source Is Nothing OrElse source Is System.Reflection.Missing.Value OrElse columnIndex < 1 Then
            Return result
        End If

        Dim col As Integer = columnIndex - 1

        ' --- ✅ 二维数组（1 基列索引）
        Dim arr As Array = TryCast(source, Array)
        If arr IsNot Nothing Then
            If arr.Rank <> 2 Then
                Return result
            End If

            Dim row0 = arr.GetLowerBound(0)
            Dim row1 = arr.GetUpperBound(0)
            Dim col0 = arr.GetLowerBound(1)
            Dim col1 = arr.GetUpperBound(1)

            Dim actualCol As Integer = col + col0
            ' A column past the upper bound gives an empty list rather than an error.
            If actualCol < col0 OrElse actualCol > col1 Then
                Return result
            End If

            For r = row0 To row1
                result.Add(arr.GetValue(r, actualCol))
            Next
            Return result
        End If

        ' --- ✅ ListCOM[]
        Dim sourceList As ListCOM = TryCast(source, ListCOM)
        ' Yields one entry per source row, with Nothing for rows that are not ListCOM or are too
        ' short, so the result stays aligned with the source rows.
        If sourceList IsNot Nothing Then
            For i As Integer = 0 To sourceList.Count - 1
                Dim row As ListCOM = TryCast(sourceList(i), ListCOM)
                If row IsNot Nothing AndAlso col < row.Count Then
                    result.Add(row(col))
                Else
                    result.Add(Nothing)
                End If
            Next
        End If

        Return result
    End Function

    ''' <summary>
    ''' Returns a new list of rebuilt rows and leaves Me and its rows unchanged. Only the first row
    ''' must be a ListCOM; later rows that are not become empty rows before padding. Example: rows
    ''' {a},{b,c},{d}, colIndex 2, data {x,y} give {a,x},{b,y},{d,Nothing}. Every error is rethrown
    ''' as Exception with a SetColumn prefix.
    ''' </summary>
    Public Function SetColumn(colIndex As Integer, columnData As Object) As ListCOM Implements IListCOM.SetColumn
        Try
            If Me.Count = 0 Then
                Throw New ArgumentException("当前 ListCOM 不能为空")
            End If

            Dim firstRow As ListCOM = TryCast(Me.GetValue(0), ListCOM)
            If firstRow Is Nothing Then
                Throw New ArgumentException("当前 ListCOM 必须是套 ListCOM 的二维结构")
            End If

            Dim colData As New List(Of Object)

            ' 判断 columnData 类型
            Dim sourceArray As Array = TryCast(columnData, Array)
            If sourceArray IsNot Nothing AndAlso sourceArray.Rank = 1 Then
                For i As Integer = sourceArray.GetLowerBound(0) To sourceArray.GetUpperBound(0)
                    colData.Add(sourceArray.GetValue(i))
                Next
            Else
                Dim sourceList As ListCOM = TryCast(columnData, ListCOM)
                If sourceList IsNot Nothing Then
                    For i As Integer = 0 To sourceList.Count - 1
                        colData.Add(sourceList.GetValue(i))
                    Next
                Else
                    Throw New ArgumentException("列数据必须是一维数组或 ListCOM")
                End If
            End If

            ' The index is checked only after the column data has been read, so bad data is
            ' reported before a bad index.
            If colIndex < 1 Then
                Throw New ArgumentOutOfRangeException("列索引必须从 1 开始")
            End If

            Dim columnIndexZeroBased As Integer = colIndex - 1
            Dim totalRows As Integer = Me.Count
            Dim assignCount As Integer = Math.Min(colData.Count, totalRows)

            Dim resultList As New ListCOM()

            For rowIdx As Integer = 0 To totalRows - 1
                Dim oldRow As ListCOM = TryCast(Me.GetValue(rowIdx), ListCOM)
                If oldRow Is Nothing Then oldRow = New ListCOM()

                Dim newRow As New ListCOM()
                ' Copying element by element gives each result row its own list while sharing the
                ' element references.
                For colIdx As Integer = 0 To oldRow.Count - 1
                    newRow.Add(oldRow.GetValue(colIdx))
                Next

                ' 扩展列到需要的长度（包含目标列）
                While newRow.Count <= columnIndexZeroBased
                    newRow.Add(Nothing)
                End While

                ' 设置指定列：如果 colData 有数据就赋值
                If rowIdx < assignCount Then
                    newRow.SetValue(columnIndexZeroBased, colData(rowIdx))
                End If

                resultList.Add(newRow)
            Next

            Return resultList
        Catch ex As Exception
            Throw New Exception($"SetColumn error: {ex.Message}")
        End Try
    End Function

    ''' <summary>
    ''' 在指定位置插入指定列数，不覆盖原有数据。
    ''' </summary>
    ''' <param name="colIndex">插入位置，1-based，-1表示最后位置。</param>
    ''' <param name="count">插入列数。</param>
    ''' <param name="fillValue">插入列的默认值（默认为 Nothing）。</param>
    ''' <returns>插入后的 ListCOM</returns>
    Public Function InsertColumns(colIndex As Integer, count As Integer, Optional fillValue As Object = Nothing) As ListCOM Implements IListCOM.InsertColumns
        ' Changes the rows of Me in place and returns Me; every row must be a ListCOM. Afterwards
        ' each row has maxColCount + count columns. Example: rows {a,b,c},{d}, colIndex 2, count
        ' 1, fill F give {a,F,b,c} and {d,F,Nothing,Nothing}. Errors are rethrown as Exception
        ' with an InsertColumns prefix.
        Try
            If Me.Count = 0 Then
                Throw New ArgumentException("当前 ListCOM 不能为空")
            End If

            If count <= 0 Then
                Throw New ArgumentException("插入列数必须大于0")
            End If

            ' 检查每行都要是 ListCOM
            Dim maxColCount As Integer = 0
            For i As Integer = 0 To Me.Count - 1
                Dim row As ListCOM = TryCast(Me.GetValue(i), ListCOM)
                If row Is Nothing Then
                    Throw New ArgumentException($"第{i + 1}行不是 ListCOM")
                End If
                If row.Count > maxColCount Then maxColCount = row.Count
            Next

            Dim insertIndex As Integer

            ' 插入列位置处理
            If colIndex = -1 Then
                ' -1 places the new columns after the widest row; shorter rows are padded up to
                ' that point before the fill values go in.
                insertIndex = maxColCount
            Else
                ' The valid range is 1 to maxColCount + 1, and the upper end behaves the same as
                ' -1.
                If colIndex < 1 OrElse colIndex > (maxColCount + 1) Then
                    Throw New ArgumentOutOfRangeException($"插入位置必须在 1 到 {maxColCount + 1} 之间")
                End If
                insertIndex = colIndex - 1
            End If

            Dim totalRows As Integer = Me.Count

            ' 逐行插入列
            For rowIdx As Integer = 0 To totalRows - 1
                Dim row As ListCOM = TryCast(Me.GetValue(rowIdx), ListCOM)
                While row.Count < insertIndex
                    row.Add(Nothing)
                End While
                Dim rowColCount As Integer = row.Count
                ' A row shorter than the insert point is first padded with Nothing up to it, and
                ' the padding loop below then fills its end. Example: maxColCount 3, colIndex 3,
                ' count 1, row {a}: it becomes {a, Nothing}, then {a, Nothing, fill}, then one
                ' Nothing goes at the end, giving {a, Nothing, fill, Nothing}.
                Dim insertPos As Integer = Math.Min(insertIndex, rowColCount)

                ' 插入多个列
                For i As Integer = 0 To count - 1
                    ' Inserting at consecutive positions keeps the count new columns adjacent and
                    ' in order at the insert point.
                    If insertPos + i <= row.Count Then
                        row.Insert(insertPos + i, fillValue)
                    Else
                        row.Add(fillValue)
                    End If
                Next

                ' 补全列数到预期长度
                While row.Count < (maxColCount + count)
                    row.Add(Nothing)
                End While
            Next

            Return Me
        Catch ex As Exception
            Throw New Exception($"InsertColumns error: {ex.Message}")
        End Try
    End Function

#End Region

#Region "数组/容器/操作数组/内部检查存在"

    ''' <summary>
    ''' Linear scan used by the Distinct options of AddJSON and AddString. Nothing matches only
    ''' Nothing. Two strings compare ordinally, ignoring case. Mixed types go to Object.Equals, so
    ''' "1" and 1.0 do not match.
    ''' </summary>
    Private Function ContainsInList(item As Object, list As List(Of Object)) As Boolean
        For Each existing As Object In list
            ' 处理 Nothing 值
            If item Is Nothing Then
                If existing Is Nothing Then Return True
            ElseIf TypeOf item Is String AndAlso TypeOf existing Is String Then
                ' 字符串使用不区分大小写的比较（与 DictionaryCOM 一致）
                If String.Equals(CStr(item), CStr(existing), StringComparison.OrdinalIgnoreCase) Then
                    Return True
                End If
            Else
                ' 其他类型使用相等比较
                If Object.Equals(item, existing) Then
                    Return True
                End If
            End If
        Next
        Return False
    End Function

#End Region

#Region "数组/容器/操作数组/ListBox列表集合.items"
    ''' <summary>
    ''' Takes the first column (the lower bound of dimension 1) of each 2D array into its own
    ''' ListCOM. Any other element gives an empty ListCOM, so the result has one entry per input
    ''' element. Example: a 3x2 array yields a list of its 3 first-column values.
    ''' </summary>
    Public Function UnpackListBoxLists(lists As ListCOM) As ListCOM Implements IListCOM.UnpackListBoxLists
        Dim result As New ListCOM()
        If lists Is Nothing OrElse lists.Count = 0 Then Return result

        For Each inner In lists
            Dim arr As Array = TryCast(inner, Array)
            Dim curList As New ListCOM()
            If arr IsNot Nothing AndAlso arr.Rank = 2 Then
                Dim lb0 As Integer = arr.GetLowerBound(0)
                Dim ub0 As Integer = arr.GetUpperBound(0)
                Dim lb1 As Integer = arr.GetLowerBound(1)
                For i As Integer = lb0 To ub0
                    curList.Add(arr.GetValue(i, lb1))
                Next
            End If
            result.Add(curList)
        Next

        Return result
    End Function

    ''' <summary>
    ''' The inverse shape: each ListCOM becomes a zero-based count-by-1 Object array. Elements that
    ''' are not ListCOM are skipped, so unlike UnpackListBoxLists the result can be shorter than the
    ''' input.
    ''' </summary>
    Public Function PackToListBoxLists(lists As ListCOM) As ListCOM Implements IListCOM.PackToListBoxLists
        Dim result As New ListCOM()
        If lists Is Nothing OrElse lists.Count = 0 Then Return result

        For Each inner In lists
            Dim curList As ListCOM = TryCast(inner, ListCOM)
            If curList Is Nothing Then Continue For

            Dim count As Integer = curList.Count
            ' Math.Max keeps the upper bound at -1 or more, so an empty list gives a 0-by-1 array.
            Dim tempArr(Math.Max(count - 1, -1), 0) As Object ' 二维：行 count，列 1

            For i As Integer = 0 To count - 1
                tempArr(i, 0) = curList(i)
            Next

            result.Add(tempArr)
        Next

        Return result
    End Function

#End Region

End Class
End Namespace
