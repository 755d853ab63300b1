' Adds to ListCOM the row-aligned sort and filter for lists of columns, search helpers that call a
' caller-supplied object through reflection, text and JSON output, enumeration, and set operations
' with their comparison helpers. SyncSortListBoxLists and SyncFilterListBoxLists both unpack the
' input and derive a list of row indices from the chosen master column. They then rebuild every
' column from those indices, so rows stay aligned, and pass the result to PackToListBoxLists. The
' search, output and set methods read the private _list under the _sync lock. The set operations
' pass each item through ProcessItem and compare items with ObjectsEqual or the case-aware
' Contains, always building a new ListCOM; _RemoveAll is the one method here that removes items
' from _list itself.
Imports System.Collections.Generic

Namespace ListCOM
    Partial Public Class ListCOM
        Implements IListCOM, IEnumerable

#Region "同步排序"

        ''' <summary>
        ''' 按主列表的排序方式，同步排序所有列 -1 表示按照第1位排序㊎0为第0位排序
        ''' 使用规范㊚$"{nameof(ListCOM)}.第一个参数为Lists Index0=0 Index1=1 Index2=2"
        ''' 主列表排序：COM原生Sort（零不稳定）
        ''' 其他列同步：使用相同的稳定排序方法确保行对应关系
        ''' </summary>
        ''' ¤param Lists ComListCOM包含多个ListCOM的拌长的结构[列1[值1,值2,值3],列2[值1,值2,值3],列3[值1,值2,值3]]
        ''' ¤param masterIndex Long ComListCOM中作为排序主列的索引，从0开始，默认为0(第一列)指定主索引可调整排序的优先级例如排序后列1的索引仍为0
        ''' ¤param descending Boolean ComTrue降序假为升序
        ''' ¤return ListCOM ComListCOM排序后的ListCOM
        Public Function SyncSortListBoxLists(ByVal lists As ListCOM, Optional ByVal masterIndex As Integer = 0, Optional ByVal descending As Boolean = False) As ListCOM Implements IListCOM.SyncSortListBoxLists

            ' 检查参数㊚选满足条件时，才允许排序
            If lists Is Nothing OrElse lists.Count = 0 Then
                ' Nothing or an empty outer list gives a fresh empty ListCOM rather than Nothing,
                ' so callers can always use the result.
                Return New ListCOM()
            End If

            ' unpack（只读解包）
            Dim unpacked As ListCOM = UnpackListBoxLists(lists)

            If unpacked.Count = 0 Then
                ' Checked again after unpacking, because a non-empty input can still unpack to no
                ' columns.
                Return New ListCOM()
            End If

            ' masterIndex must point at an existing item that is a ListCOM; an out-of-range index
            ' or a non-ListCOM item throws here. Only this column decides the row order.
            Dim master As ListCOM = CType(unpacked(masterIndex), ListCOM)

            ' The row count comes from the master column alone. Every other column must hold at
            ' least this many items, because col(index) is read for each index; items past
            ' rowCount in a longer column are dropped from the result.
            Dim rowCount As Integer = master.Count

            ' 创建排序索引数组
            Dim indices(rowCount - 1) As Integer

            ' Starts from the identity permutation 0..rowCount-1. When rowCount is 0 the array is
            ' empty, the sort does nothing, and each output column is empty.
            For i As Integer = 0 To rowCount - 1
                indices(i) = i
            Next

            ' 排序比较函数：先按项值，再按索引（稳定排序）
            Array.Sort(indices,
                Function(ByVal x As Integer, ByVal y As Integer) As Integer

                    ' x and y are original row positions, not values, so the array being sorted is
                    ' a permutation that every column can share.
                    Dim vx As Object = master(x)
                    Dim vy As Object = master(y)

                    Dim cmp As Integer = CompareObjects(vx, vy, descending)

                    ' Array.Sort is not stable, so ties are broken by original position. For
                    ' example, if rows 0 and 2 compare equal and row 1 compares smaller, ascending
                    ' gives [1,0,2] and descending gives [0,2,1]; in both cases row 0 stays ahead
                    ' of row 2.
                    If cmp <> 0 Then Return cmp

                    ' 稳定性保障
                    Return x.CompareTo(y)
                End Function)

            ' 重新排列所有列
            Dim result_inner As New ListCOM()

            ' Each unpacked item, including the master itself, is cast to ListCOM and rebuilt, so
            ' the master column is reordered along with the others.
            For Each item As Object In unpacked

                Dim col As ListCOM = CType(item, ListCOM)
                Dim newColumn As New ListCOM()

                For Each index As Integer In indices
                    ' Position k of the new column takes the item from row indices(k) of the old
                    ' column, the same mapping for every column.
                    newColumn.Add(col(index))
                Next

                result_inner.Add(newColumn)
            Next

            ' pack

            Return PackToListBoxLists(result_inner)
        End Function

        ''' <summary>
        ''' Compares two master items in the order Sort uses (no comparer given); descending flips it.
        ''' </summary>
        Private Shared Function CompareObjects(x As Object, y As Object, descending As Boolean) As Integer
            Dim cmp As Integer = New VbaComparerAdapter(Nothing).Compare(x, y)
            ' Only the value comparison is negated. The index tie-break in the caller stays
            ' ascending, so equal rows keep their input order in both directions.
            Return If(descending, -cmp, cmp)
        End Function

#End Region

#Region "同步筛选"

        ''' <summary>
        ''' 按主列表的筛选方式，同步筛选所有列暂时不支持正则
        ''' </summary>
        ''' ¤param Lists ComListCOM包含多个ListCOM的拌长的结构[列1[值1,值2,值3],列2[值1,值2,值3],列3[值1,值2,值3]]
        ''' ¤param masterIndex Long ComListCOM中作为筛选主列的索引，从0开始，默认为0(第一列)指定主索引可调整筛选的优先级例如排序后列1的索引仍为0
        ''' ¤param searchText String Com主列中要搜索的文本包含即可确定
        ''' ¤param excludeMode Boolean ComTrue表示排除包含searchText的行假表示只保留包含searchText的行
        ''' ¤return ListCOM ComListCOM筛选后的ListCOM如果输入无效，返回空的ListCOM
        Public Function SyncFilterListBoxLists(ByVal lists As ListCOM, Optional ByVal masterIndex As Integer = 0, Optional ByVal searchText As String = "", Optional ByVal excludeMode As Boolean = True) As ListCOM Implements IListCOM.SyncFilterListBoxLists

            ' The same empty-input rule as the sort: an empty ListCOM, never Nothing.
            If lists Is Nothing OrElse lists.Count = 0 Then Return New ListCOM()

            ' unpack
            Dim unpacked As ListCOM = UnpackListBoxLists(lists)
            If unpacked.Count = 0 Then Return New ListCOM()

            ' masterIndex must point at a ListCOM column. Only this column is tested; the other
            ' columns just follow the kept rows.
            Dim master As ListCOM = CType(unpacked(masterIndex), ListCOM)

            ' 建立保留索引
            Dim keepIndices As New List(Of Integer)()

            ' Example: with master ["Apple","pear",Nothing] and searchText "AP", only row 0
            ' matches, because the test ignores case. Keep mode returns row [0]; exclude mode
            ' returns rows [1,2].
            For i As Integer = 0 To master.Count - 1

                ' A Nothing item is tested as an empty string, so it matches only when searchText
                ' is empty.
                Dim value As String = If(master(i)?.ToString(), "")
                ' An empty searchText is found at position 0 of every string, so every row
                ' matches. With the default excludeMode=True this removes all rows; with False it
                ' keeps all of them.
                Dim isMatch As Boolean = value.IndexOf(searchText, StringComparison.OrdinalIgnoreCase) >= 0

                ' keepIndices stays in ascending row order, so kept rows keep their original
                ' relative order.
                If excludeMode Then
                    If Not isMatch Then keepIndices.Add(i)
                Else
                    If isMatch Then keepIndices.Add(i)
                End If

            Next

            ' 根据索引重建所有列
            Dim result As New ListCOM()

            For Each item As Object In unpacked

                Dim col As ListCOM = CType(item, ListCOM)
                Dim newColumn As New ListCOM()

                For Each keepIndex In keepIndices
                    ' Each column is read at the kept master positions, so every column must be at
                    ' least as long as the highest kept index.
                    newColumn.Add(col(keepIndex))
                Next

                result.Add(newColumn)
            Next

            ' pack
            Return PackToListBoxLists(result)
        End Function

#End Region

#Region "_变体扩展方法"

        ''' <summary>
        ''' action is called late-bound through its Invoke member with each item as the only
        ''' argument. A delegate or any object with a public Invoke(item) works. The lock is held
        ''' during every call, and Me is returned so calls can be chained.
        ''' </summary>
        Public Function _ForEach(ByVal action As Object) As ListCOM Implements IListCOM._ForEach
            SyncLock _sync
                For Each item As Object In _list
                    action.GetType().InvokeMember("Invoke",
                        Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance Or Reflection.BindingFlags.InvokeMethod,
                        Nothing, action, New Object() {item})
                Next

                Return Me
            End SyncLock
        End Function

        ''' <summary>
        ''' Stops at the first result that converts to False; an empty list returns True. Each
        ''' result is converted with CBool, so a non-Boolean return must be convertible.
        ''' </summary>
        Public Function _TrueForAll(ByVal match As Object) As Boolean Implements IListCOM._TrueForAll
            SyncLock _sync
                For Each item As Object In _list
                    Dim result As Boolean = CBool(match.GetType().InvokeMember("Invoke",
                        Reflection.BindingFlags.InvokeMethod,
                        Nothing, match, New Object() {item}))

                    If Not result Then Return False
                Next
                Return True
            End SyncLock
        End Function

        Public Function _Exists(ByVal match As Object) As Boolean Implements IListCOM._Exists
            ' True when _FindIndex finds any position, so it uses the same callback rules and the
            ' same full-list range.
            Return _FindIndex(match) >= 0
        End Function

        Public Function _Find(ByVal match As Object) As Object Implements IListCOM._Find
            Dim idx As Integer = _FindIndex(match)
            ' When nothing matches the result is Nothing, which looks the same as a matching item
            ' that is itself Nothing. The item is read through the indexer after the search has
            ' released its lock.
            Return If(idx >= 0, Me(idx), Nothing)
        End Function

        ''' <summary>
        ''' The matching items are collected in list order into a new ListCOM; the items themselves
        ''' are added as they are.
        ''' </summary>
        Public Function _FindAll(ByVal match As Object) As ListCOM Implements IListCOM._FindAll
            Dim result As New ListCOM()

            SyncLock _sync
                For Each item As Object In _list
                    Dim hit As Boolean = CBool(match.GetType().InvokeMember("Invoke",
                        Reflection.BindingFlags.InvokeMethod,
                        Nothing, match, New Object() {item}))

                    If hit Then result.Add(item)
                Next
            End SyncLock

            Return result
        End Function

        Public Function _FindIndex(ByVal match As Object) As Integer Implements IListCOM._FindIndex
            ' Searches the whole list, from index 0 across Count items.
            Return _FindIndex(0, Count, match)
        End Function

        Public Function _FindIndex(ByVal startIndex As Integer, ByVal count As Integer, ByVal match As Object) As Integer
            SyncLock _sync
                ' The range is startIndex to startIndex+count-1. startIndex must not be negative,
                ' because _list(i) would then throw.
                For i As Integer = startIndex To startIndex + count - 1
                    ' Ends early at the end of the list, so an over-long count is cut short. For
                    ' example, startIndex 2 and count 10 on 5 items tests indices 2, 3 and 4.
                    If i >= _list.Count Then Exit For

                    Dim hit As Boolean = CBool(match.GetType().InvokeMember("Invoke",
                        Reflection.BindingFlags.InvokeMethod,
                        Nothing, match, New Object() {_list(i)}))

                    If hit Then Return i
                Next

                Return -1
            End SyncLock
        End Function

        Public Function _FindLast(ByVal match As Object) As Object Implements IListCOM._FindLast
            Dim idx As Integer = _FindLastIndex(match)
            ' Like _Find, returns Nothing both when no item matches and when the last match is
            ' itself Nothing.
            Return If(idx >= 0, Me(idx), Nothing)
        End Function

        Public Function _FindLastIndex(ByVal match As Object) As Integer Implements IListCOM._FindLastIndex
            ' Searches backwards from the last index across all items. Count 4 tests 3 down to 0.
            ' With Count 0 the loop runs from -1 to 0 with Step -1, so the body never runs and -1
            ' is returned.
            Return _FindLastIndex(Count - 1, Count, match)
        End Function

        Public Function _FindLastIndex(ByVal startIndex As Integer, ByVal count As Integer, ByVal match As Object) As Integer
            SyncLock _sync
                For i As Integer = startIndex To startIndex - count + 1 Step -1
                    ' Stops once the walk passes index 0, so a count larger than startIndex+1 is
                    ' cut short. startIndex must be less than the list's count.
                    If i < 0 Then Exit For

                    Dim hit As Boolean = CBool(match.GetType().InvokeMember("Invoke",
                        Reflection.BindingFlags.InvokeMethod,
                        Nothing, match, New Object() {_list(i)}))

                    If hit Then Return i
                Next

                Return -1
            End SyncLock
        End Function

        Public Function _RemoveAll(ByVal match As Object) As Integer Implements IListCOM._RemoveAll
            Dim removedCount As Integer = 0

            SyncLock _sync
                ' Walks from the end so that RemoveAt(i) only shifts items that have already been
                ' tested. For [a,b,a] with "is a", index 2 is removed, then index 0, giving [b]
                ' and a return of 2.
                For i As Integer = _list.Count - 1 To 0 Step -1
                    Dim hit As Boolean = CBool(match.GetType().InvokeMember("Invoke",
                        Reflection.BindingFlags.InvokeMethod,
                        Nothing, match, New Object() {_list(i)}))

                    If hit Then
                        _list.RemoveAt(i)
                        removedCount += 1
                    End If
                Next
            End SyncLock

            Return removedCount
        End Function

        Public Function AsEnumerable() As Object Implements IListCOM.AsEnumerable
            ' Returned as Object so late-bound callers can receive it; this call does not take
            ' _sync.
            Return _list.AsEnumerable()
        End Function

#End Region

#Region "ToString 方法"

        Public Overrides Function ToString() As String
            ' The default form joins every item with a comma and no display limit.
            Return ToString(",", 0)
        End Function

        Public Overloads Function ToString(ByVal separator As String,
                         Optional ByVal maxDisplay As Integer = 0) As String
            SyncLock _sync
                ' An empty list gives an empty string, so no "等" suffix can appear.
                If _list.Count = 0 Then Return String.Empty
                Dim sb As New Text.StringBuilder()
                Dim displayCount As Integer = _list.Count

                ' A maxDisplay of 0 or less means no limit. For example, 5 items with maxDisplay 3
                ' give the first three items followed by "等".
                If maxDisplay > 0 AndAlso _list.Count > maxDisplay Then
                    displayCount = maxDisplay
                End If

                For i As Integer = 0 To displayCount - 1
                    If i > 0 Then sb.Append(separator)
                    ' A Nothing item adds no text but still gets its separator, so [a,Nothing,b]
                    ' gives "a,,b".
                    If _list(i) IsNot Nothing Then sb.Append(_list(i).ToString())
                Next

                If displayCount < _list.Count Then
                    sb.Append("等")
                End If

                Return sb.ToString()
            End SyncLock
        End Function

        Private Function IListCOM_ToString(Optional ByVal separator As String = ",") As String Implements IListCOM.ToString
            ' The interface version always uses the unlimited form, with the separator the caller
            ' chooses.
            Return ToString(separator, 0)
        End Function

#End Region

#Region "ToJson 方法"

        Public Function ToJson(Optional ByVal formatted As Boolean = False) As String Implements IListCOM.ToJson
            SyncLock _sync
                ' Each item goes through ConvertItemToJToken, so nested DictionaryCOM, ListCOM and
                ' array values become JSON objects and arrays instead of being serialized as plain
                ' objects.
                Dim arr As New Newtonsoft.Json.Linq.JArray()

                For Each item As Object In _list
                    arr.Add(ConvertItemToJToken(item))
                Next

                ' formatted=True gives indented JSON; False gives a single line.
                Return arr.ToString(If(formatted, Newtonsoft.Json.Formatting.Indented, Newtonsoft.Json.Formatting.None))
            End SyncLock
        End Function

        ''' <summary>
        ''' 将项转换为JToken支持DictionaryCOM、ListCOM和数组
        ''' </summary>
        Private Function ConvertItemToJToken(ByVal item As Object) As Newtonsoft.Json.Linq.JToken
            If item Is Nothing Then
                ' Nothing becomes a JSON null entry rather than being skipped, so array positions
                ' are kept.
                Return Newtonsoft.Json.Linq.JValue.CreateNull()
                ' 处理 DictionaryCOM：转为 JObject key-value
            ElseIf TypeOf item Is VelreDex.DictionaryCOM.DictionaryCOM Then

                Dim obj As VelreDex.DictionaryCOM.DictionaryCOM = CType(item, VelreDex.DictionaryCOM.DictionaryCOM)
                Dim jobj As New Newtonsoft.Json.Linq.JObject()
                ' The keys are read once as an Object array and each one is converted to text with
                ' CStr, which becomes the JSON property name. The value is then read back through
                ' the indexer with that key.
                Dim keys As Object() = CType(obj.Keys(False), Object())

                For Each kobj As Object In keys
                    Dim key As String = CStr(kobj)
                    Dim value As Object = obj(key) ' 用 key 索引

                    ' 递归转换 value（支持嵌套）
                    jobj.Add(key, ConvertItemToJToken(value))
                Next

                Return jobj

                ' 处理 ListCOM：递归转为 JArray
            ElseIf TypeOf item Is ListCOM Then
                ' A nested ListCOM is converted under its own lock by ToJsonAsJArray, recursing
                ' through the same converter.
                Return CType(item, ListCOM).ToJsonAsJArray()

                ' 处理普通数组：递归处理每个元素
            ElseIf TypeOf item Is Array Then
                ' Any .NET array, of any element type, becomes a JArray whose elements are
                ' converted one by one. Everything else falls through to JToken.FromObject.
                Dim arr As New Newtonsoft.Json.Linq.JArray()

                For Each i As Object In CType(item, Array)
                    arr.Add(ConvertItemToJToken(i))
                Next

                Return arr
            Else
                ' 其他类型：由 JToken.FromObject 转换
                Return Newtonsoft.Json.Linq.JToken.FromObject(item)
            End If
        End Function

        ''' <summary>
        ''' 将ListCOM转换为JArray内部方法
        ''' </summary>
        Private Function ToJsonAsJArray() As Newtonsoft.Json.Linq.JArray
            ' Does the same work as ToJson but returns the JArray itself, so a parent can nest it
            ' without parsing text again.
            SyncLock _sync
                Dim arr As New Newtonsoft.Json.Linq.JArray()

                For Each item As Object In _list
                    arr.Add(ConvertItemToJToken(item))
                Next

                Return arr
            End SyncLock
        End Function

#End Region

#Region "IEnumerable"

        ''' <summary>
        ''' 提供 IEnumerable 接口的 GetEnumerator 方法用于 VBA 的 For Each 循环
        ''' </summary>
        Public Function GetEnumerator() As Object Implements IListCOM.GetEnumerator
            ' The interface version returns Object for late-bound callers; both this and
            ' GetEnumerator1 build a ListEnum over the same _list.
            Return New ListEnum(_list)
        End Function

        Public Function GetEnumerator1() As Collections.IEnumerator Implements Collections.IEnumerable.GetEnumerator
            Return New ListEnum(_list)
        End Function

#End Region

#Region "内部辅助方法"

#Region "集合操作"

        ''' <summary>
        ''' 并集当前集合与目标集合的所有元素（去重）缺省为按值比较
        ''' </summary>
        ''' ¤param other ComListCOM要合并的目标集合
        ''' ¤param ignoreCase ComTrue表示忽略大小写（仅对字符串有效）
        ''' ¤param trimItems ComTrue表示去除每个元素首尾的空白
        ''' ¤param removeEmpty ComTrue表示移除空元素
        ''' ¤return ListCOM ComListCOM包含两个集合的所有不重复元素
        Public Function Union(ByVal other As ListCOM, Optional ByVal ignoreCase As Boolean = False, Optional ByVal trimItems As Boolean = False, Optional ByVal removeEmpty As Boolean = False) As ListCOM Implements IListCOM.Union
            ' Unlike SetEquals, a missing other set is an error here.
            If other Is Nothing Then Throw New ArgumentNullException("other")

            Dim result As New ListCOM()

            ' 1. 添加当前集合的元素
            SyncLock _sync
                ' Items from this list come first, in their order, and items new in other follow.
                ' Example: this ["a","A"," b"], other ["B","c"], ignoreCase and trimItems True:
                ' "A" is skipped as equal to "a", " b" becomes "b", "B" is skipped, and the result
                ' is [a,b,c].
                For Each item As Object In _list

                    Dim processedItem As Object = ProcessItem(item, trimItems, removeEmpty)
                    ' When removeEmpty is True, Nothing and strings that ProcessItem turned into
                    ' Nothing are left out. Otherwise a single Nothing can be kept, because the
                    ' Contains check also removes duplicate Nothing items.
                    If (processedItem IsNot Nothing OrElse Not removeEmpty) AndAlso Not result.Contains(processedItem, ignoreCase) Then
                        result.Add(processedItem)
                    End If
                Next
            End SyncLock
            ' 2. 添加目标集合的元素
            Dim otherItems As Object() = CType(other.Values(0), Object())

            ' other's items are read through Values(0) as an Object array, outside this list's
            ' lock.
            For Each item As Object In otherItems
                Dim processedItem As Object = ProcessItem(item, trimItems, removeEmpty)
                If processedItem IsNot Nothing Then
                    If Not result.Contains(processedItem, ignoreCase) Then
                        result.Add(processedItem)
                    End If

                ElseIf Not removeEmpty Then
                    ' 允许添加 Nothing（如果removeEmpty=False）
                    If Not result.Contains(Nothing, False) Then
                        ' With removeEmpty False, Nothing is kept at most once; the Contains call
                        ' passes False for case because Nothing is not a string.
                        result.Add(Nothing)
                    End If
                End If

            Next

            Return result
        End Function

        ''' <summary>
        ''' 交集获取当前集合与目标集合的共有元素缺省为按值比较
        ''' </summary>
        ''' ¤param other ComListCOM要求交集的目标集合
        ''' ¤param ignoreCase ComTrue表示忽略大小写（仅对字符串有效）
        ''' ¤param trimItems ComTrue表示去除每个元素首尾的空白
        ''' ¤param removeEmpty ComTrue表示移除空元素
        ''' ¤return ListCOM ComListCOM包含两个集合都存在的所有元素
        Public Function Intersect(ByVal other As ListCOM, Optional ByVal ignoreCase As Boolean = False, Optional ByVal trimItems As Boolean = False, Optional ByVal removeEmpty As Boolean = False) As ListCOM Implements IListCOM.Intersect
            ' Duplicates in either input appear at most once in the result, in this list's order.
            If other Is Nothing Then Throw New ArgumentNullException("other")

            Dim result As New ListCOM()

            ' 获取目标集合的所有元素用于快速查找
            Dim otherItems As Object() = CType(other.Values(0), Object())
            ' otherSet is a list with duplicates removed, searched by linear scans, so the cost
            ' grows with the product of the two sizes.
            Dim otherSet As New List(Of Object)()

            For Each item As Object In otherItems
                Dim processedItem As Object = ProcessItem(item, trimItems, removeEmpty)
                ' With removeEmpty True, Nothing never enters otherSet, so items that ProcessItem
                ' turns into Nothing can never match.
                If processedItem IsNot Nothing OrElse Not removeEmpty Then
                    ' 对于字符串，需要考虑忽略大小写的情况
                    Dim exists As Boolean = False

                    For Each existingItem As Object In otherSet

                        If ObjectsEqual(existingItem, processedItem, ignoreCase) Then

                            exists = True
                            Exit For
                        End If
                    Next

                    If Not exists Then
                        otherSet.Add(processedItem)
                    End If

                End If
            Next

            SyncLock _sync
                ' 遍历当前集合，查找在目标集合中存在的元素
                For Each item As Object In _list

                    ' This list's items go through the same trimming and empty handling before
                    ' comparison, so " x" matches "x" only when trimItems is True.
                    Dim processedItem As Object = ProcessItem(item, trimItems, removeEmpty)
                    Dim exists As Boolean = False

                    For Each existingItem As Object In otherSet

                        If ObjectsEqual(processedItem, existingItem, ignoreCase) Then

                            exists = True
                            Exit For
                        End If
                    Next

                    If exists Then
                        ' 避免重复添加
                        Dim alreadyAdded As Boolean = False
                        ' The result is read back as an array on every hit to keep out duplicates,
                        ' again with a linear scan.
                        Dim resultItems As Object() = CType(result.Values(0), Object())

                        For Each resultItem As Object In resultItems

                            If ObjectsEqual(resultItem, processedItem, ignoreCase) Then
                                alreadyAdded = True
                                Exit For
                            End If
                        Next

                        If Not alreadyAdded Then

                            result.Add(processedItem)
                        End If

                    End If

                Next
            End SyncLock

            Return result
        End Function

        ''' <summary>
        ''' 差集从当前集合中移除目标集合的所有元素缺省为按值比较
        ''' </summary>
        ''' ¤param other ComListCOM要排除的目标集合
        ''' ¤param ignoreCase ComTrue表示忽略大小写（仅对字符串有效）
        ''' ¤param trimItems ComTrue表示去除每个元素首尾的空白
        ''' ¤param removeEmpty ComTrue表示移除空元素
        ''' ¤return ListCOM ComListCOM包含在当前集合中但不在目标集合中的元素
        Public Function Except(ByVal other As ListCOM, Optional ByVal ignoreCase As Boolean = False, Optional ByVal trimItems As Boolean = False, Optional ByVal removeEmpty As Boolean = False) As ListCOM Implements IListCOM.Except
            ' A missing other set throws, as in Union and Intersect.
            If other Is Nothing Then Throw New ArgumentNullException("other")

            Dim result As New ListCOM()

            ' 获取目标集合的所有元素用于快速查找
            Dim otherItems As Object() = CType(other.Values(0), Object())
            Dim otherSet As New List(Of Object)()

            For Each item As Object In otherItems
                Dim processedItem As Object = ProcessItem(item, trimItems, removeEmpty)

                ' otherSet is not deduplicated and may hold Nothing. A duplicate only adds scan
                ' work, and a Nothing there just marks items that become Nothing as present in
                ' other.
                otherSet.Add(processedItem)
            Next

            SyncLock _sync
                ' 遍历当前集合，将不在目标集合中的元素添加到结果中
                For Each item As Object In _list

                    ' Example: this ["x"," ","x","y"], other ["y"], with trimItems and removeEmpty
                    ' True. " " becomes Nothing and is dropped, the second "x" is a duplicate, and
                    ' "y" is in other, so the result is [x].
                    Dim processedItem As Object = ProcessItem(item, trimItems, removeEmpty)
                    Dim existsInOther As Boolean = False

                    For Each other_item As Object In otherSet

                        If ObjectsEqual(processedItem, other_item, ignoreCase) Then

                            existsInOther = True
                            Exit For
                        End If
                    Next

                    ' 只有当元素不在目标集合中时才添加
                    If Not existsInOther AndAlso (processedItem IsNot Nothing OrElse Not removeEmpty) Then
                        ' 避免重复添加
                        Dim alreadyAdded As Boolean = False
                        Dim resultItems As Object() = CType(result.Values(0), Object())

                        For Each resultItem As Object In resultItems

                            If ObjectsEqual(resultItem, processedItem, ignoreCase) Then
                                alreadyAdded = True
                                Exit For
                            End If
                        Next

                        If Not alreadyAdded Then

                            result.Add(processedItem)
                        End If

                    End If
                Next
            End SyncLock

            Return result
        End Function

        ''' <summary>
        ''' 对称差获取两个集合独有的元素即只在一个集合中出现的元素缺省为按值比较
        ''' </summary>
        ''' ¤param other ComListCOM要比较的目标集合
        ''' ¤param ignoreCase ComTrue表示忽略大小写（仅对字符串有效）
        ''' ¤param trimItems ComTrue表示去除每个元素首尾的空白
        ''' ¤param removeEmpty ComTrue表示移除空元素
        ''' ¤return ListCOM ComListCOM包含只在一个集合中出现的所有元素
        Public Function SymmetricExcept(ByVal other As ListCOM, Optional ByVal ignoreCase As Boolean = False, Optional ByVal trimItems As Boolean = False, Optional ByVal removeEmpty As Boolean = False) As ListCOM Implements IListCOM.SymmetricExcept
            If other Is Nothing Then Throw New ArgumentNullException("other")

            ' 对称差等于两者差集的并集
            Dim thisOnly As ListCOM = Except(other, ignoreCase, trimItems, removeEmpty)
            ' The reverse difference uses the same options, so both halves are trimmed and
            ' filtered the same way before the union.
            Dim otherOnly As ListCOM = other.Except(Me, ignoreCase, trimItems, removeEmpty)

            ' Union runs ProcessItem again on items that are already processed. Trimming a trimmed
            ' string changes nothing, so the result stays the same. Example: [a,b] and [b,c] give
            ' [a] and [c], and the final result is [a,c].
            Return thisOnly.Union(otherOnly, ignoreCase, trimItems, removeEmpty)
        End Function

        ''' <summary>
        ''' 判断当前集合是否是目标集合的子集缺省为按值比较
        ''' </summary>
        ''' ¤param other ComListCOM要检查的目标集合
        ''' ¤param ignoreCase ComTrue表示忽略大小写（仅对字符串有效）
        ''' ¤return Boolean ComTrue表示当前集合的所有元素都在目标集合中否则返回False
        Public Function IsSubsetOf(ByVal other As ListCOM, Optional ByVal ignoreCase As Boolean = False) As Boolean Implements IListCOM.IsSubsetOf
            If other Is Nothing Then Throw New ArgumentNullException("other")

            ' An empty list is a subset of any list, including an empty one.
            If Count = 0 Then Return True ' 空集是所有集合的子集

            SyncLock _sync
                For Each item As Object In _list

                    ' Raw items are compared with no trimming or empty removal; duplicates in this
                    ' list don't matter.
                    If Not other.Contains(item, ignoreCase) Then
                        Return False
                    End If
                Next
            End SyncLock

            Return True
        End Function

        ''' <summary>
        ''' 判断当前集合是否是目标集合的超集缺省为按值比较
        ''' </summary>
        ''' ¤param other ComListCOM要检查的目标集合
        ''' ¤param ignoreCase ComTrue表示忽略大小写（仅对字符串有效）
        ''' ¤return Boolean ComTrue表示目标集合的所有元素都在当前集合中否则返回False
        Public Function IsSupersetOf(ByVal other As ListCOM, Optional ByVal ignoreCase As Boolean = False) As Boolean Implements IListCOM.IsSupersetOf
            If other Is Nothing Then Throw New ArgumentNullException("other")

            ' Implemented as the reverse subset test, so it keeps the same raw, untrimmed
            ' comparison.
            Return other.IsSubsetOf(Me, ignoreCase)
        End Function

        ''' <summary>
        ''' 判断两个集合是否有共同元素缺省为按值比较
        ''' </summary>
        ''' ¤param other ComListCOM要检查的目标集合
        ''' ¤param ignoreCase ComTrue表示忽略大小写（仅对字符串有效）
        ''' ¤return Boolean ComTrue表示两个集合至少有一个共同元素否则返回False
        Public Function Overlaps(ByVal other As ListCOM, Optional ByVal ignoreCase As Boolean = False) As Boolean Implements IListCOM.Overlaps
            If other Is Nothing Then Throw New ArgumentNullException("other")

            SyncLock _sync
                For Each item As Object In _list

                    ' Returns at the first shared item. An empty list on either side gives False.
                    If other.Contains(item, ignoreCase) Then
                        Return True
                    End If
                Next
            End SyncLock


            Return False
        End Function

        ''' <summary>
        ''' 判断两个集合是否包含相同的元素内容缺省为按值比较
        ''' </summary>
        ''' ¤param other ComListCOM要比较的目标集合
        ''' ¤param ignoreCase ComTrue表示忽略大小写（仅对字符串有效）
        ''' ¤return Boolean ComTrue表示两个集合包含完全相同的元素内容否则返回False
        Public Function SetEquals(ByVal other As ListCOM, Optional ByVal ignoreCase As Boolean = False) As Boolean Implements IListCOM.SetEquals
            ' Returns False for Nothing instead of throwing, unlike the other set methods.
            If other Is Nothing Then Return False

            ' Mutual subset testing ignores order and duplicates, so [a,a,b] equals [b,a].
            Return IsSubsetOf(other, ignoreCase) AndAlso other.IsSubsetOf(Me, ignoreCase)
        End Function

#End Region

#Region "比较辅助方法"

        ''' <summary>
        ''' 检查列表是否包含指定元素支持忽略大小写
        ''' </summary>
        Private Function Contains(ByVal item As Object, ByVal ignoreCase As Boolean) As Boolean
            ' Only a string search with ignoreCase takes the custom scan; all other cases use the
            ' single-argument Contains.
            If ignoreCase AndAlso TypeOf item Is String Then
                ' 忽略大小写比较
                Dim stringItem As String = DirectCast(item, String)

                SyncLock _sync
                    For Each listItem As Object In _list

                        ' List strings are compared without regard to case. Items that are not
                        ' strings fall back to Object.Equals against the search string.
                        If TypeOf listItem Is String Then

                            If String.Equals(DirectCast(listItem, String), stringItem, StringComparison.OrdinalIgnoreCase) Then
                                Return True
                            End If

                        ElseIf Object.Equals(listItem, item) Then
                            Return True
                        End If
                    Next
                End SyncLock

                Return False
            Else
                ' 标准比较
                Return Contains(item)
            End If
        End Function

        ''' <summary>
        ''' 处理元素去除空白、移除空元素等
        ''' </summary>
        Private Function ProcessItem(ByVal item As Object, ByVal trim As Boolean, ByVal removeEmpty As Boolean) As Object
            If item Is Nothing Then
                ' Nothing stays Nothing either way; the removeEmpty flag only matters for strings.
                Return If(removeEmpty, Nothing, item)
            End If

            If TypeOf item Is String Then
                Dim strItem As String = DirectCast(item, String)

                ' Trimming applies to strings only. Other values pass through unchanged even when
                ' trimItems is True.
                If trim Then strItem = strItem.Trim()
                ' Empty strings become Nothing, so callers test for Nothing to drop them. Without
                ' trimming, "  " is not empty and is kept.
                If removeEmpty AndAlso String.IsNullOrEmpty(strItem) Then Return Nothing
                Return strItem
            End If

            Return item
        End Function

        ''' <summary>
        ''' 比较两个对象是否相等支持忽略大小写
        ''' </summary>
        Private Function ObjectsEqual(ByVal itemA As Object, ByVal itemB As Object, ByVal ignoreCase As Boolean) As Boolean
            ' Two Nothing values are equal; Nothing never equals a value.
            If itemA Is Nothing AndAlso itemB Is Nothing Then Return True
            If itemA Is Nothing OrElse itemB Is Nothing Then Return False

            If TypeOf itemA Is String AndAlso TypeOf itemB Is String Then

                If ignoreCase Then
                    Return String.Equals(DirectCast(itemA, String), DirectCast(itemB, String), StringComparison.OrdinalIgnoreCase)

                Else
                    Return String.Equals(DirectCast(itemA, String), DirectCast(itemB, String), StringComparison.Ordinal)
                End If
            Else
                ' Values that are not strings use the first item's Equals, so Integer 1 and Long 1
                ' are not equal, and "1" never equals 1.
                Return itemA.Equals(itemB)
            End If
        End Function

        ''' <summary>
        ''' 获取比较器考虑大小写
        ''' </summary>
        Private Function GetComparer(ByVal ignoreCase As Boolean) As IEqualityComparer(Of Object)
            ' 返回默认比较器，具体比较在 ObjectsEqual 方法中处理
            Return EqualityComparer(Of Object).Default
        End Function

        ''' <summary>
        ''' 前置校验：确保内部列表中所有元素均为 ValueType 或 String。
        ''' <para>
        ''' 目的：保证集合是完全单值的，便于后续的比较、排序、集合运算等操作
        ''' 安全处理，避免因数组/集合等复合类型导致的非确定性行为。
        ''' </para>
        ''' <para>
        ''' 规则：
        ''' - 允许 Nothing（在比较/包含操作中视为逻辑空值）；
        ''' - 允许 ValueType（数字、布尔、日期等）和 String；
        ''' - 拒绝数组、集合（ICollection/IEnumerable）、字典等复合类型；
        ''' - 若发现不受支持的元素，立即抛出 InvalidOperationException 并指明实际类型。
        ''' </para>
        ''' </summary>
        Private Sub ValidateAllScalar()
            ' Reads _list by index without taking _sync. The first unsupported item stops the scan
            ' with an exception that names its index.
            For i As Integer = 0 To _list.Count - 1
                Dim item As Object = _list(i)

                ' 允许 Nothing（空值在集合中表示为空）
                If item Is Nothing Then
                    Continue For
                End If

                ' 允许 String（引用类型，但语义上是可文本化的单值）
                If TypeOf item Is String Then
                    ' String must be accepted before the IEnumerable check below, because String
                    ' implements IEnumerable and would otherwise be rejected.
                    Continue For
                End If

                ' 允许 ValueType（数字、布尔、日期、枚举等）
                ' 但排除 DBNull 和复合类型
                If TypeOf item Is ValueType OrElse TypeOf item Is DBNull Then
                    ' DBNull is a class, not a ValueType, so it only reaches this branch through
                    ' the second test, and is always rejected here.
                    If TypeOf item Is DBNull Then
                        Throw New InvalidOperationException(
                        $"ListCOM 前置校验失败：索引 {i} 处的元素为 DBNull，不属于可文本化的单值类型。")
                    End If
                    Continue For
                End If

                ' 拒绝数组
                If TypeOf item Is Array Then
                    ' Arrays are checked before ICollection and IEnumerable, which they also
                    ' implement, so the message names the array case.
                    Throw New InvalidOperationException(
                    $"ListCOM 前置校验失败：索引 {i} 处的元素为数组（类型：{item.GetType().Name}），不属于单值类型。" &
                    $"请确保列表中仅包含字符串、数字、布尔值等单值元素。")
                End If

                ' 拒绝集合和字典
                If TypeOf item Is ICollection OrElse TypeOf item Is IDictionary Then
                    ' ICollection or IDictionary items are rejected together with one message.
                    Throw New InvalidOperationException(
                    $"ListCOM 前置校验失败：索引 {i} 处的元素为集合/字典类型（{item.GetType().Name}），不属于单值类型。")
                End If

                ' 拒绝其他可枚举但非 ValueType 的对象（如自定义容器）
                If TypeOf item Is IEnumerable Then
                    ' Any remaining enumerable is rejected. Other reference types that are not
                    ' enumerable pass the check unchanged.
                    Throw New InvalidOperationException(
                    $"ListCOM 前置校验失败：索引 {i} 处的元素为可枚举类型（{item.GetType().Name}），不属于单值类型。")
                End If
            Next
        End Sub

#End Region

#End Region

    End Class

End Namespace
