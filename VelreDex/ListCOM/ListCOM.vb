' A COM-visible list of arbitrary values, backed by a List(Of Object) named _list and guarded by
' the private _sync lock object. Most mutators and readers return the same instance, so scripting
' callers can chain calls, and LCTo and LCFrom convert the contents to and from arrays,
' collections, JSON, dictionaries and data frames. Add, Insert, Remove, RemoveAt and Clear raise
' their events only after the lock is released, so handlers run outside it. Out-of-range reads and
' writes mostly return Nothing or do nothing rather than throw; Insert and GetColumn are the
' exceptions.
Namespace ListCOM
<System.Runtime.InteropServices.ComVisible(True)>
<System.Runtime.InteropServices.Guid("D85DD7AD-8E11-4623-95F6-D96AB41DB61A")>
<System.Runtime.InteropServices.ProgId("VelreDex.ListCOM")>
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)>
<System.Runtime.InteropServices.ComDefaultInterface(GetType(IListCOM))>
<System.Runtime.InteropServices.ComSourceInterfaces(GetType(IListEvents))>
Partial Public Class ListCOM
    Implements IListCOM, IEnumerable
    Private _dic As DictionaryCOM.DictionaryCOM
    Private mStr As New StringCOM.StringCOM()
    Friend mApi As New ApiHelper.ApiHelper()
    Private _items As List(Of Object) = New List(Of Object)() ' 可以存储任意类型（Object 类型）
    Public Function Version() As String Implements IListCOM.Version
        Version = "2026-08-02-02"
        Exit Function
    End Function

    ''' <summary>
    ''' The keyword goes through ArrayCOM.NormalizeKeyword before matching, so only normalized forms
    ''' reach the cases, and an empty result falls back to "1d". base_ is used only by the array
    ''' targets, and hasHeader only by "df". Every failure, including the ArgumentException for an
    ''' unknown target, is rethrown as a plain Exception prefixed "LCTo error:", so callers cannot
    ''' catch by the original type.
    ''' </summary>
    Public Function LCTo(Optional ByVal to_ As String = "1d", Optional ByVal base_ As Integer = 0, Optional ByVal hasHeader As Boolean = False) As Object Implements IListCOM.LCTo
        Try
            Dim target As String = ArrayCOM.ArrayCOM.NormalizeKeyword(If(to_, "1d"))
            If target = "" Then target = "1d"
            Select Case target
                Case "1d"
                    Return Values(base_)
                Case "2d", "row"
                    Return Me.To2DArray(base_, True)
                Case "col"
                    Return Me.To2DArray(base_, False)
                Case "listbox"
                    Return Me.ToListboxArr()
                Case "coll"
                    Return Me.ToCollection()
                Case "str"
                    Return Me.ToArrayOfStrings("")
                Case "df"
                    Return Me.ToDataframeCOM(hasHeader)
                Case Else
                    Throw New ArgumentException(String.Format("不支持的 ListCOM 目标格式: {0}。可选: 1d/arr, 2d/array, row, col/column, listbox/lb, coll/collection, str/string, df/dataframe", to_))
            End Select
        Catch ex As Exception
            Throw New Exception(String.Format("LCTo error: {0}", ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Items are appended to whatever the list already holds; nothing is cleared first. Nothing,
    ''' DBNull and Missing are treated as empty input and return the list unchanged. Errors from any
    ''' branch are rethrown as a plain Exception prefixed "LCFrom error:".
    ''' </summary>
    Public Function LCFrom(ByVal data As Object, Optional ByVal from_ As String = "") As ListCOM Implements IListCOM.LCFrom
        Try
            If data Is Nothing OrElse IsDBNull(data) OrElse TypeOf data Is System.Reflection.Missing Then Return Me

            Dim src As String = If(from_, "").Trim()

            ' 自动推断来源格式
            If src = "" Then
                If TypeOf data Is String Then
                    src = "json"
                ElseIf TypeOf data Is DictionaryCOM.DictionaryCOM Then
                    src = "dict"
                ElseIf TypeOf data Is ListCOM Then
                    src = "list"
                ElseIf TypeOf data Is DataFrameCOM.DataFrameCOM Then
                    src = "df"
                Else
                    Dim arr_ As Array
                    arr_ = TryCast(data, Array)
                    If arr_ Is Nothing Then
                        src = "coll"
                    ElseIf arr_.Rank = 1 Then
                        src = "1d"
                    Else
                        src = "2d"
                    End If
                End If
            End If

            src = ArrayCOM.ArrayCOM.NormalizeKeyword(src)

            Select Case src
                Case "2d"
                    ' 二维数组
                    Dim src2 As ListCOM = Me.From2DArray(data)
                    ' Each element of the intermediate list produced by From2DArray is appended in
                    ' order.
                    For i As Integer = 0 To src2.Count - 1
                        Me.Add(src2(i))
                    Next
                    Return Me

                Case "1d"
                    ' 一维数组
                    Dim arr As Array = TryCast(data, Array)
                    If arr Is Nothing Then Throw New ArgumentException("from_=1d 但数据不是数组")
                    ' Looping from the lower bound to the upper bound keeps 1-based arrays intact:
                    ' a VBA array with bounds 1 to 3 adds its three elements.
                    Dim lb As Integer = arr.GetLowerBound(0)
                    Dim ub As Integer = arr.GetUpperBound(0)
                    For i As Integer = lb To ub
                        Me.Add(arr.GetValue(i))
                    Next
                    Return Me

                Case "json"
                    ' JSON 字符串: 使用 JsonCOM 解析后追加
                    Dim json As New JsonCOM.JsonCOM()
                    Dim parsed As Object = json.JsonTo(CStr(data), "list", "")
                    ' If the JSON does not parse to a ListCOM, nothing is appended and no error is
                    ' raised.
                    If TypeOf parsed Is ListCOM Then
                        Dim lc As ListCOM = DirectCast(parsed, ListCOM)
                        For i As Integer = 0 To lc.Count - 1
                            Me.Add(lc.Item(i))
                        Next
                    End If
                    Return Me

                Case "dict"
                    ' Dictionary: 取值
                    If TypeOf data Is DictionaryCOM.DictionaryCOM Then
                        Dim d As DictionaryCOM.DictionaryCOM = DirectCast(data, DictionaryCOM.DictionaryCOM)
                        ' Only the values are appended, in the order returned by Values; keys are
                        ' dropped. Values is called again for each index.
                        For i As Integer = 0 To d.Count - 1
                            Me.Add(d.Values(False, "")(i))
                        Next
                        Return Me
                    End If
                    Throw New ArgumentException("from_=dict 但数据不是 DictionaryCOM")

                Case "vbadict"
                    Return Me.AddRange(data, False, False, False, 0, "")

                Case "coll"
                    ' Collection
                    Return Me.AddRange(data, False, False, False, 0, "")

                Case "df"
                    ' DataFrameCOM
                    If TypeOf data Is DataFrameCOM.DataFrameCOM Then
                        Dim df As DataFrameCOM.DataFrameCOM = DirectCast(data, DataFrameCOM.DataFrameCOM)
                        ' Each row of the frame becomes one appended element, taken from
                        ' ToListCOM(True).
                        Dim rows As ListCOM = df.ToListCOM(True)
                        For i As Integer = 0 To rows.Count - 1
                            Me.Add(rows.Item(i))
                        Next
                        Return Me
                    End If
                    Throw New ArgumentException("from_=df 但数据不是 DataFrameCOM")

                Case "list"
                    ' ListCOM 自身 (浅拷贝)
                    If TypeOf data Is ListCOM Then
                        Dim lc As ListCOM = DirectCast(data, ListCOM)
                        ' The For upper bound is evaluated once, so passing this same list appends
                        ' one copy of each existing item, doubling it, rather than looping
                        ' forever.
                        For i As Integer = 0 To lc.Count - 1
                            Me.Add(lc.Item(i))
                        Next
                        Return Me
                    End If
                    Throw New ArgumentException("from_=list 但数据不是 ListCOM")

                Case Else
                    Throw New ArgumentException(String.Format("不支持的来源类型: {0}。可选: 2d/array, 1d/arr, json, dict/dic, vbadict, coll/collection, df/dataframe, list/lc", from_))
            End Select
        Catch ex As Exception
            Throw New Exception(String.Format("LCFrom error: {0}", ex.Message))
        End Try
    End Function

    Private _debugLog As New System.Text.StringBuilder()

    ' 事件定义
    Public Event ItemAdded As ItemAddedEventHandler
    Public Event ItemInserted As ItemInsertedEventHandler
    Public Event ItemRemoved As ItemRemovedEventHandler
    Public Event ItemRemovedAt As ItemRemovedAtEventHandler
    Public Event ListCleared As ListClearedEventHandler

    ''' <summary>
    ''' The backing store used by every member shown here. Distinct and DistinctOptimized may
    ''' replace this instance, so no outside code should keep a reference to it.
    ''' </summary>
    Private _list As List(Of Object) = New List(Of Object)()
    ''' <summary>
    ''' Lock object for _list. It is exposed through SyncRoot so callers can hold the same monitor
    ''' across several calls.
    ''' </summary>
    Private ReadOnly _sync As New Object()

   

    ' 容量确保
    ' 仅在容量不足时扩容，不缩小；非线程安全版本需在同步块内调用
    Public Sub EnsureCapacity(ByVal capacity As Integer) Implements IListCOM.EnsureCapacity
        ' Capacity only grows: with a capacity of 16, a request for 10 returns at once and does
        ' not shrink the list.
        If capacity <= _list.Capacity Then
            Return
        End If

        _list.Capacity = capacity
    End Sub


    ' =============================================
    ' 暴露的公共属性（COM 可见）
    ' =============================================

    Public ReadOnly Property Count As Integer Implements IListCOM.Count
        Get
            SyncLock _sync
                Return _list.Count
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Returns the current count plus num without changing the list. For example, 5 items with the
    ''' default num give 6.
    ''' </summary>
    Public Function CountAdd(Optional ByVal num As Integer = 1, Optional ByVal 总条数加num As String = "") As Integer Implements IListCOM.CountAdd
        SyncLock _sync
            Return _list.Count + num
        End SyncLock
    End Function


    Public ReadOnly Property IsEmpty As Boolean Implements IListCOM.IsEmpty
        Get
            ' Goes through Count, so it takes the lock.
            Return Count = 0
        End Get
    End Property

    Public ReadOnly Property SyncRoot As Object Implements IListCOM.SyncRoot
        Get
            Return _sync
        End Get
    End Property

    ' =============================================
    ' 方法
    ' =============================================

    ' 添加单个元素到末尾
    Public Function Add(ByVal item As Object) As ListCOM Implements IListCOM.Add
        SyncLock _sync
            _list.Add(item)
        End SyncLock
        ' The index passed to the event is Count - 1, read after the lock has been released.
        RaiseEvent ItemAdded(_list.Count - 1, item)
        Return Me
    End Function


    ' 在指定位置插入元素
    Public Function Insert(ByVal index As Integer, ByVal item As Object) As ListCOM Implements IListCOM.Insert
        SyncLock _sync
            ' An index equal to Count is accepted and appends the item. Any other out-of-range
            ' index throws, unlike RemoveAt, which ignores it silently.
            If index < 0 OrElse index > _list.Count Then
                Throw New ArgumentOutOfRangeException("index")
            End If
            _list.Insert(index, item)
        End SyncLock
        RaiseEvent ItemInserted(index, item)
        Return Me
    End Function


    ' 移除第一个匹配项
    Public Function Remove(ByVal item As Object) As ListCOM Implements IListCOM.Remove
        Dim idx As Integer
        SyncLock _sync
            ' IndexOf uses the items' own Equals, so only the first equal item is removed. When
            ' nothing matches, no event is raised.
            idx = _list.IndexOf(item)
            If idx < 0 Then
                ' 未找到，直接返回（COM 兼容）
                Return Me
            End If
            _list.RemoveAt(idx)
        End SyncLock
        RaiseEvent ItemRemoved(item)
        Return Me
    End Function

    ' 按索引移除
    Public Function RemoveAt(ByVal index As Integer) As ListCOM Implements IListCOM.RemoveAt
        Dim removedItem As Object
        SyncLock _sync
            If index < 0 OrElse index >= _list.Count Then
                ' 越界，直接返回（COM 兼容）
                Return Me
            End If
            ' The item is captured before removal so the event can report it.
            removedItem = _list(index)
            _list.RemoveAt(index)
        End SyncLock
        RaiseEvent ItemRemovedAt(index, removedItem)
        Return Me
    End Function

    ' 移除所有重复元素（保留第一个出现的项）
    ' 注意: O(n^2) 实现，大集合建议使用 DistinctOptimized
    Public Function Distinct() As ListCOM Implements IListCOM.Distinct
        SyncLock _sync
            If _list.Count < 2 Then Return Me
            ' ContainsInList decides equality, and items keep their first-seen order. The list is
            ' replaced only when something was removed. No events are raised for the dropped
            ' items.
            Dim newList As New List(Of Object)(_list.Count)
            For Each item As Object In _list
                If Not ContainsInList(item, newList) Then
                    newList.Add(item)
                End If
            Next
            If newList.Count < _list.Count Then
                _list = newList
            End If
        End SyncLock
        Return Me
    End Function

    ' 优化去重：使用 HashSet 实现 O(n) 复杂度
    ' 字符串类型使用 OrdinalIgnoreCase 比较，Nothing 与空字符串视为相同
    ' 对于非字符串类型，按 ToString() 结果以 Ordinal 比较去重
    Public Function DistinctOptimized() As ListCOM Implements IListCOM.DistinctOptimized
        SyncLock _sync
            If _list.Count < 2 Then Return Me
            Dim newList As New List(Of Object)(_list.Count)
            Dim seenStrings As New HashSet(Of String)(System.StringComparer.OrdinalIgnoreCase)
            Dim seenOther As New HashSet(Of String)(System.StringComparer.Ordinal)
            For Each item As Object In _list
                If item Is Nothing Then
                    ' Nothing and "" share one key, so whichever appears first is kept. Strings
                    ' and non-strings use separate sets, so "1" and the integer 1 both survive.
                    ' Two non-strings with the same ToString text collapse into one. For example,
                    ' {"a","A",Nothing,"",1,1L} becomes {"a",Nothing,1}.
                    If seenStrings.Add("") Then
                        newList.Add(item)
                    End If
                ElseIf TypeOf item Is String Then
                    If seenStrings.Add(DirectCast(item, String)) Then
                        newList.Add(item)
                    End If
                Else
                    Dim key As String = item.ToString()
                    If seenOther.Add(key) Then
                        newList.Add(item)
                    End If
                End If
            Next
            If newList.Count < _list.Count Then
                _list = newList
            End If
        End SyncLock
        Return Me
    End Function


    ' 清空集合
    Public Function Clear() As ListCOM Implements IListCOM.Clear
        SyncLock _sync
            _list.Clear()
        End SyncLock
        ' Raised even when the list was already empty.
        RaiseEvent ListCleared()
        Return Me
    End Function


    ' 尝试获取指定索引的值（TryGetValue 模式）
    Public Function TryGetValue(ByVal index As Integer, ByRef value As Object) As Boolean
        SyncLock _sync
            Try
                ' Out-of-range indexes set value to Nothing and return False. This is the only
                ' accessor shown that can tell a stored Nothing apart from a missing index.
                If index >= 0 AndAlso index < _list.Count Then
                    value = _list(index)
                    Return True
                End If
            Catch ex As Exception
            End Try
            value = Nothing
            Return False
        End SyncLock
    End Function

    ' 获取指定列的所有数据，返回 ListCOM
    ' columnIndex: 列索引，从 1 开始 (Excel 风格)
    '   - 行为一维数组或 ListCOM：取每行的第 columnIndex 个元素
    '   - 普通元素：仅在 columnIndex = 1 时取元素本身
    ' 超出范围的行用 Nothing 填充
    Public Function GetColumn(ByVal columnIndex As Integer) As ListCOM Implements IListCOM.GetColumn
        Try
            If columnIndex < 1 Then
                Throw New ArgumentOutOfRangeException("columnIndex", "列索引必须从 1 开始")
            End If
            ' The result always has one entry per row, with Nothing wherever a row has no such
            ' column.
            Dim result As New ListCOM()
            If Me.Count = 0 Then Return result

            Dim colIdx0 As Integer = columnIndex - 1  ' 转为 0-based
            For rowIdx As Integer = 0 To Me.Count - 1
                Dim item As Object = Me(rowIdx)
                Dim colValue As Object = Nothing

                Dim arr As Array = TryCast(item, Array)
                If arr IsNot Nothing AndAlso arr.Rank = 1 Then
                    ' 一维数组行：取第 colIdx0 个元素
                    Dim arrLb As Integer = arr.GetLowerBound(0)
                    Dim arrUb As Integer = arr.GetUpperBound(0)
                    ' The zero-based offset is added to the array's own lower bound. For a row
                    ' with bounds 1 to 3 and columnIndex 2, rawIdx is 1 + 1 = 2, which gives the
                    ' middle element. For columnIndex 4, rawIdx is 4, which is past the bound of
                    ' 3, so the result is Nothing.
                    Dim rawIdx As Integer = arrLb + colIdx0
                    If rawIdx >= arrLb AndAlso rawIdx <= arrUb Then
                        colValue = arr.GetValue(rawIdx)
                    Else
                        colValue = Nothing
                    End If
                Else
                    Dim lc As ListCOM = TryCast(item, ListCOM)
                    If lc IsNot Nothing Then
                        ' ListCOM 行：取第 colIdx0 个元素
                        If colIdx0 >= 0 AndAlso colIdx0 < lc.Count Then
                            colValue = lc(colIdx0)
                        Else
                            colValue = Nothing
                        End If
                    Else
                        ' 普通元素（一维 ListCOM）：取整个值
                        If columnIndex = 1 Then
                            colValue = item
                        Else
                            colValue = Nothing
                        End If
                    End If
                End If

                result.Add(colValue)
            Next

            Return result
        Catch ex As ArgumentException
            ' Argument errors pass through unchanged; anything else is wrapped with a
            ' "ListCOM.GetColumn error:" prefix.
            Throw
        Catch ex As Exception
            Throw New Exception(String.Format("ListCOM.GetColumn error: {0}", ex.Message))
        End Try
    End Function


    ' 获取指定索引的值
    Public Function GetValue(ByVal index As Integer) As Object Implements IListCOM.GetValue
        SyncLock _sync
            Dim result As Object = Nothing
            ' TryGetValue takes the same lock again, which Monitor allows on the same thread. An
            ' out-of-range index returns Nothing.
            TryGetValue(index, result)
            Return result
        End SyncLock
    End Function

    ' 索引器 - 'Default' 修饰符允许作为默认索引器使用
    ' result(i) 和 result.Item(i) 都调用此 getter
    Public Default Property Item(ByVal index As Integer) As Object
        Get
            ' An out-of-range index reads as Nothing, just like a stored Nothing.
            Dim result As Object = Nothing
            TryGetValue(index, result)
            Return result
        End Get
        Set(ByVal value As Object)
            SyncLock _sync
                Try
                    ' Writes outside 0 to Count - 1 are ignored; the setter never grows the list.
                    If index >= 0 AndAlso index < _list.Count Then
                        _list(index) = value
                    End If
                Catch ex As Exception
                End Try
            End SyncLock
        End Set
    End Property

    ' 获取最后一个元素（不移除），空集合返回 Nothing
    <System.Runtime.InteropServices.ComVisible(True)>
    Public Function Last() As Object Implements IListCOM.Last
        ' An empty list returns Nothing, which looks the same as a stored Nothing in the last
        ' slot. Reads here do not take _sync.
        If _list.Count = 0 Then Return Nothing
        Return _list(_list.Count - 1)
    End Function

    ' 获取最后一个元素，带默认值（COM 可见）
    <System.Runtime.InteropServices.ComVisible(True)>
    Public Function LastOrDefault(Optional ByVal defaultValue As Object = Nothing) As Object Implements IListCOM.LastOrDefault
        ' Lets the caller choose a sentinel for the empty case instead of Nothing.
        If _list.Count = 0 Then Return defaultValue
        Return _list(_list.Count - 1)
    End Function

    ' 设置指定索引的值
    Public Function SetValue(ByVal index As Integer, ByVal value As Object) As ListCOM Implements IListCOM.SetValue
        SyncLock _sync
            ' Like the Item setter, an out-of-range index changes nothing, but this method returns
            ' the list so calls can be chained.
            If index >= 0 AndAlso index < _list.Count Then
                _list(index) = value
            End If
            Return Me
        End SyncLock
    End Function



End Class
End Namespace
