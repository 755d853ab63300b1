' Wraps a .NET Dictionary(Of String, Object) as a COM object for VBA and Excel callers. Every
' entry lives in the single field _dict, and keys are trimmed text, with blank or unconvertible
' keys rejected. Case sensitivity is changed by rebuilding _dict with a new comparer, so anything
' that captured the old dictionary stops seeing updates. Imports from delimited strings, 1-D and
' 2-D arrays, JSON via Newtonsoft, Scripting.Dictionary and other instances all write into _dict,
' and From2DArray adds grouping with aggregates. Export, filter, sort and slice methods read _dict
' and build arrays, strings, ListCOM objects or new instances, some under the _sync lock; DCTo and
' DCFrom dispatch to them by short keyword.
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions

Namespace DictionaryCOM
    ''' <summary>
    ''' ClassInterfaceType.None means no class interface is generated. COM clients reach only the
    ''' members declared on IDictionaryCOM through the default interface, so public members without
    ''' an Implements clause, such as SetValue, ContainsKey and AddRange, can be called from .NET
    ''' only.
    ''' </summary>
    <ComVisible(True)>
    <Guid("8563498E-CCC8-4AD6-A621-82B91D2466B2")>
    <ProgId("VelreDex.DictionaryCOM")>
    <ClassInterface(ClassInterfaceType.None)>
    <ComDefaultInterface(GetType(IDictionaryCOM))>
    Public Class DictionaryCOM
        Implements IDictionaryCOM
        ''' <summary>
        ''' Used by the filter and search methods, which pass every pattern test to its
        ''' MatchesPattern call. What each matchMode means is decided there, not in this class.
        ''' </summary>
        Dim mStr As New StringCOM.StringCOM
        ''' <summary>
        ''' 版本号
        ''' </summary>
        ''' <returns>2026-01-01-02</returns>
        Public Function Version() As String Implements IDictionaryCOM.Version
            ' A fixed literal returned as-is; it changes only when edited here.
            Version = "2026-01-01-02"
        End Function


        ' 存储键值对的字典
        Private ReadOnly _sync As New Object()
        ''' <summary>
        ''' The one store for all entries. The constructor and the IgnoreCase setter replace it
        ''' wholesale, so code must always go through the field rather than keep its own reference.
        ''' Its comparer decides whether "Key" and "key" are one entry.
        ''' </summary>
        Private _dict As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        ''' <summary>
        ''' Mirrors the comparer of _dict. The setter keeps the two in step, and the constructor's
        ''' ordinal dictionary matches the False default.
        ''' </summary>
        Private _ignoreCase As Boolean = False

        Public Sub New()
            ' Replaces the field initializer's case-insensitive dictionary with one using the
            ' default ordinal comparer. Every new instance therefore starts case-sensitive,
            ' including those made by Clone, the filters, sorting and JSON parsing, whatever the
            ' source instance's setting.
            _dict = New Dictionary(Of String, Object)()

        End Sub

        ' --- 属性定义 ---
        Public Property IgnoreCase() As Boolean Implements IDictionaryCOM.IgnoreCase
            Get
                Return _ignoreCase
            End Get
            Set(value As Boolean)
                ' Returning early on an unchanged value skips an O(n) copy of every entry.
                If _ignoreCase = value Then Return
                _ignoreCase = value

                ' 重新构造内部字典以应用新的键查找规则
                Dim newD As Dictionary(Of String, Object)

                ' A Dictionary's comparer cannot be changed after creation, so a new dictionary is
                ' built with the requested comparer and filled from the old one.
                If _ignoreCase Then
                    newD = New Dictionary(Of String, Object)(System.StringComparer.OrdinalIgnoreCase) ' 创建一个新的不区分大小写的字典
                Else
                    newD = New Dictionary(Of String, Object)(System.StringComparer.Ordinal) ' 创建一个新的区分大小写的字典
                End If
                ' Switching to case-insensitive can collapse keys that differ only by case. With
                ' "Name"=1 and "NAME"=2, both land on one entry whose value comes from whichever
                ' pair is enumerated last. The indexer overwrites rather than throws, so no error
                ' is raised.
                For Each kv In _dict
                    newD(kv.Key) = kv.Value
                Next
                ' After the swap, a dictionary obtained earlier through dicObject is detached:
                ' changes to it no longer reach this instance, and changes here no longer reach
                ' it.
                _dict = newD

            End Set
        End Property
        '''<summary>
        ''' 兼容vba代码,设置是否区分大小写
        ''' 0 = vbBinary 区分; 1 = vbTextCompare 不区分
        ''' </summary>
        ''' <param name="No">1为不区分大小写，其他值为区分大小写</param>
        ''' <param name="_区分大小写0_不区分大小写1">仅作提示，不参与处理</param>
        Public Sub CompareMode(Optional No As Integer = 1, Optional _区分大小写0_不区分大小写1 As String = "") Implements IDictionaryCOM.CompareMode
            ' Only 1 selects case-insensitive; 0, 2 or any other number selects case-sensitive.
            ' The second parameter is never read.
            If No = 1 Then
                IgnoreCase = True
            Else
                IgnoreCase = False
            End If
        End Sub


        ''' <summary>
        ''' 获取字典中的元素数量
        ''' </summary>
        Public ReadOnly Property Count() As Integer Implements IDictionaryCOM.Count
            Get
                Return _dict.Count
            End Get
        End Property

        ''' <summary>
        ''' 获取字典是否为空 (IsEmpty)
        ''' </summary>
        Public ReadOnly Property IsEmpty() As Boolean Implements IDictionaryCOM.IsEmpty
            Get
                Return _dict.Count = 0
            End Get
        End Property
        ''' <summary>
        ''' 获取内部字典对象
        ''' </summary>
        Public ReadOnly Property dicObject() As Dictionary(Of String, Object) Implements IDictionaryCOM.dicObject
            Get
                ' Hands out the live backing dictionary, not a copy. Writes through it skip
                ' NormalizeKey, so untrimmed or blank keys can get in, and the reference goes
                ' stale once IgnoreCase rebuilds _dict.
                Return _dict
            End Get
        End Property
        ''' <summary>
        ''' 获取或设置与指定键关联的值。
        ''' </summary>
        ''' <param name="Key">要获取或设置的值的键，允许使用 int、string、double、bool 等类型，会被转换为字符串并去除首尾空格。</param>
        ''' <value>与指定键关联的值。如果键不存在，则返回 Nothing (Empty)。</value>
        ''' <remarks>
        ''' 保证返回 Object 类型，以兼容所有 COM 客户端（如 VBA、Python 等）。
        ''' </remarks>
        Default Public Property Item(Key As Object) As Object Implements IDictionaryCOM.Item
            Get
                ' Uses the same normalisation as the setter and Add, so Item(" A ") and Item("A")
                ' reach one entry and an Integer key 3 becomes "3". A key that normalises to
                ' Nothing returns Nothing without touching the dictionary.
                Dim normalizedKey As String = NormalizeKey(Key)
                If normalizedKey Is Nothing Then Return Nothing
                Dim v As Object = Nothing
                _dict.TryGetValue(normalizedKey, v)
                ' A missing key and a key stored with value Nothing both return Nothing; Exists
                ' tells them apart.
                Return v
            End Get
            Set(value As Object)
                Dim normalizedKey As String = NormalizeKey(Key)
                ' An unusable key (Nothing, DBNull, blank or unconvertible) is dropped silently on
                ' write, whereas Add throws for it.
                If normalizedKey Is Nothing Then Return
                ' Indexer assignment overwrites an existing value or inserts a new key, unlike
                ' Add, which keeps the old value.
                _dict(normalizedKey) = value
            End Set
        End Property
        ''' <summary>
        ''' 设置指定键的值；键允许使用 int、string、double、bool 等类型，会被转换为字符串。
        ''' </summary>
        ''' <param name="rawKey">原始键</param>
        ''' <param name="value">原始值</param>
        ''' <returns>返回自身以支持方法链。</returns>
        Public Function Set_(rawKey As Object, value As Object) As DictionaryCOM Implements IDictionaryCOM.Set_
            ' Goes through the Item setter, so it overwrites existing keys and ignores blank ones.
            ' Returning Me lets VBA chain calls such as d.Set_("a",1).Set_("b",2).
            Me(rawKey) = value
            Return Me

        End Function
        ''' <summary>
        ''' Same as Set_, but without an Implements clause, so under ClassInterfaceType.None it is
        ''' not on the COM interface.
        ''' </summary>
        Public Function SetValue(rawKey As Object, value As Object) As DictionaryCOM
            Me(rawKey) = value
            Return Me

        End Function
        ''' <summary>
        ''' 按索引获取第 N 个键值对的 Value。
        ''' 索引从 0 开始；如果索引越界，返回 Nothing (Empty)。
        ''' </summary>
        ''' <param name="index">要获取值的索引 (从 0 开始)。</param>
        ''' <returns>第 index 个元素的 Value，如果索引越界则返回 Nothing。</returns>
        Public Function GetByIndex(index As Integer) As Object Implements IDictionaryCOM.GetByIndex
            ' The index counts positions in the dictionary's enumeration order. Reaching index k
            ' walks k entries, so reading every index in a loop costs O(n²).
            If index < 0 OrElse index >= _dict.Count Then Return Nothing

            Dim i As Integer = 0
            For Each kv As KeyValuePair(Of String, Object) In _dict
                ' 顺序遍历找到第 index 个
                If i = index Then
                    Return kv.Value
                End If
                i += 1
            Next
            ' 理论上不会执行到这里，除非内部状态异常
            Return Nothing
        End Function
        ''' <summary>
        ''' 返回前 N 个元素的 "序号: 键 = 值" 字符串列表。
        ''' </summary>
        ''' <param name="count">最多返回的元素数量。</param>
        ''' <returns>
        ''' ListCOM，包含前 N 个元素的键值对字符串。
        ''' </returns>
        Public Function Peek(count As Integer) As Object Implements IDictionaryCOM.Peek
            ' Returns a ListCOM of display strings rather than the entries themselves; a count of
            ' 0 or less yields an empty list.
            Dim List As New ListCOM.ListCOM ' 使用 ListCOM 类来存储 Peek 结果
            Dim i As Integer = 0
            For Each kv As KeyValuePair(Of String, Object) In _dict
                If i >= count Then Exit For
                ' Interpolation turns a Nothing value into empty text, so key "a" with no value at
                ' position 0 shows as "0: a = ".
                List.Add($"{i}: {kv.Key} = {kv.Value}")
                i += 1
            Next
            Return List
        End Function

        ''' <summary>
        ''' 按索引设置第 N 个键值对的 Value。
        ''' 索引从 0 开始；如果索引越界，操作失败。
        ''' </summary>
        ''' <param name="index">要设置值的索引 (从 0 开始)。</param>
        ''' <param name="value">要设置的新值。</param>
        ''' <returns>设置成功返回 True，索引越界返回 False。</returns>
        Public Function SetByIndex(index As Integer, value As Object) As Boolean Implements IDictionaryCOM.SetByIndex
            ' Uses the same positional walk as GetByIndex; an out-of-range index reports False
            ' instead of throwing.
            If index < 0 OrElse index >= _dict.Count Then Return False

            Dim i As Integer = 0
            For Each kv As KeyValuePair(Of String, Object) In _dict
                If i = index Then
                    ' Dictionary 不支持通过序号直接设值，我们必须通过找到的 Key 来更新值
                    _dict(kv.Key) = value
                    ' Returning right after the write means the enumerator is never advanced after
                    ' the dictionary changes. A further MoveNext on a modified dictionary could
                    ' raise InvalidOperationException.
                    Return True
                End If
                i += 1
            Next
            Return False
        End Function

        ' ----------------------------------------------------------------------
        Private Function NormalizeKey(obj As Object) As String
            ' Central key rule used by Item, Add, AddString, AddRange1D and AddRange2D: Nothing
            ' means "no usable key", and callers either skip the entry or throw. Exists, Remove
            ' and ContainsKey do not call it, so they see keys exactly as passed, spaces included.
            If obj Is Nothing Then Return Nothing
            ' DBNull and objects for which IsError is True are rejected before any conversion is
            ' tried.
            If IsDBNull(obj) OrElse IsError(obj) Then Return Nothing

            Dim s As String
            If TypeOf obj Is String Then
                s = DirectCast(obj, String).Trim()
            Else
                Try
                    ' CStr formats numbers and dates with the current culture, so a Double 1.5 may
                    ' become "1,5" on a comma-decimal system. A value CStr cannot convert makes
                    ' the key unusable instead of throwing.
                    s = CStr(obj).Trim()
                Catch ex As Exception
                    Return Nothing
                End Try
            End If

            ' A whitespace-only key trims to empty and is reported as Nothing, so " " never
            ' becomes a key.
            Return If(String.IsNullOrEmpty(s), Nothing, s)
        End Function

        ''' <summary>
        ''' 向字典中添加一个新条目，兼容 COM 调用
        ''' </summary>
        ''' <param name="key">键（将被自动 Trim 并处理空值/Null）</param>
        ''' <param name="value">值 (可以是任意值)</param>
        ''' <param name="trimValue">添加时，如果值为字符串，自动 Trim，然后添加到字典中。注意：数组类型的数据，需要自己控制写入的数据的整洁性</param>
        ''' <returns></returns>
        ''' <remarks>
        ''' 键已存在时不覆盖。
        ''' </remarks>
        Public Function Add(key As String, value As Object, Optional trimValue As Boolean = False) As DictionaryCOM Implements IDictionaryCOM.Add
            Dim id As String = NormalizeKey(key)
            ' Add is strict where the indexer is lenient: a key that normalises to Nothing raises
            ' ArgumentNullException.
            If id Is Nothing Then Throw New ArgumentNullException(NameOf(key))

            Dim v As Object = value
            ' Only String values are trimmed; numbers, arrays and objects are stored untouched.
            If trimValue AndAlso TypeOf value Is String Then v = DirectCast(value, String).Trim()

            ' An existing key keeps its old value. Add never overwrites, so Add("a",1) followed by
            ' Add("a",2) leaves 1.
            If Not _dict.ContainsKey(id) Then _dict.Add(id, v)
            Return Me
        End Function
        ''' <summary>
        ''' 仅在 ApiHelper 校验有效时添加条目；否则返回一个新的空 DictionaryCOM
        ''' </summary>
        ''' <param name="key">键（将被自动 Trim 并处理空值/Null）</param>
        ''' <param name="value">值 (可以是任意值)</param>
        ''' <param name="trimValue">添加时，如果值为字符串，自动 Trim，然后添加到字典中。注意：数组类型的数据，需要自己控制写入的数据的整洁性</param>
        ''' <returns></returns>
        Public Function AddCX(key As String, value As Object, Optional trimValue As Boolean = False) As DictionaryCOM Implements IDictionaryCOM.AddCX

            ' Gated on a shared flag outside this class; when the flag is False nothing is
            ' written.
            If ApiHelper.ApiHelper._isValid Then
                Return Add(key, value, trimValue)
            End If
            ' A fresh empty instance comes back, not Me, so further chained calls act on that
            ' separate object and this one stays unchanged.
            Return New DictionaryCOM()

        End Function

        ''' <summary>
        ''' 批量添加条目：由字符串批量生成字典，keys / values 逐项对应，自动跳过空行和空值
        ''' </summary>
        ''' <param name="strKeys">KEYs字符串，多个key用,或|或，分隔</param>
        ''' <param name="strValues">值字符串，分隔后的个数要和keys对应匹配才行</param>
        ''' <param name="strKeyValue">多个键=值的字符串,用,或|或，分隔</param>
        ''' <param name="trimValues">是否先对 values 元素 Trim()</param>
        Public Function AddString(Optional strKeys As String = "", Optional strValues As String = "", Optional strKeyValue As String = "", Optional trimValues As Boolean = False) As DictionaryCOM Implements IDictionaryCOM.AddString
            Try
                ' Key=value mode is chosen only when both strKeys and strValues are empty; passing
                ' strKeys as well makes strKeyValue be ignored.
                If String.IsNullOrEmpty(strKeys) AndAlso String.IsNullOrEmpty(strValues) AndAlso Not String.IsNullOrEmpty(strKeyValue) Then
                    ' Pairs split on ASCII comma, full-width comma and vertical bar. Empty pieces
                    ' are dropped, so "a=1,,b=2" yields two pairs.
                    Dim pairs = strKeyValue.Split(New Char() {","c, "，"c, "|"c}, StringSplitOptions.RemoveEmptyEntries)
                    Dim destKeys As New List(Of String)
                    Dim destValues As New List(Of Object)
                    For Each pair In pairs
                        Dim p = pair.Trim()
                        If String.IsNullOrEmpty(p) Then Continue For
                        Dim idx = p.IndexOf("="c)
                        ' IndexOf finds the first '='. The test idx <= 0 skips pieces with no '='
                        ' and pieces that start with '=', which have no key.
                        If idx <= 0 Then Continue For
                        Dim k = NormalizeKey(p.Substring(0, idx))
                        ' Everything after the first '=' is the value, so "k=a=b" stores "a=b" and
                        ' "k=" stores an empty string. Without trimValues, "b = 2" gives key "b"
                        ' but value " 2".
                        Dim v = If(idx < p.Length - 1, p.Substring(idx + 1), "")
                        If trimValues Then v = v.Trim()
                        If Not String.IsNullOrEmpty(k) Then
                            destKeys.Add(k)
                            destValues.Add(v)
                        End If
                    Next
                    If destKeys.Count > 0 Then
                        ' This set always ignores case, whatever IgnoreCase says, so within one
                        ' call "A=1,a=2" keeps only A=1. Entries already in _dict are still
                        ' overwritten by the indexer.
                        Dim uniqueKeys As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                        For i As Integer = 0 To destKeys.Count - 1
                            If uniqueKeys.Add(destKeys(i)) Then
                                _dict(destKeys(i)) = destValues(i)
                            End If
                        Next
                    End If
                    Return Me
                End If

                ' Two-string mode needs keys; empty strKeys with no key=value text is a no-op.
                If String.IsNullOrEmpty(strKeys) Then Return Me

                Dim keyArr() As String = strKeys.Split(New Char() {","c, "，"c, "|"c}, StringSplitOptions.RemoveEmptyEntries)
                ' RemoveEmptyEntries shifts later items left. Keys "a,b,c" with values "1,,3"
                ' therefore pair a=1 and b=3, and c is dropped.
                Dim valueArr() As String = strValues.Split(New Char() {","c, "，"c, "|"c}, StringSplitOptions.RemoveEmptyEntries)

                ' Pairs are taken up to the shorter list, so an empty strValues gives zero values
                ' and adds nothing.
                Dim total As Integer = Math.Min(keyArr.Length, valueArr.Length)
                If total = 0 Then Return Me

                Dim destKeys_() As String = New String(total - 1) {}
                Dim destValues_() As Object = New Object(total - 1) {}

                For i As Integer = 0 To total - 1
                    destKeys_(i) = NormalizeKey(keyArr(i))
                    Dim v As String = valueArr(i)
                    If trimValues Then v = v.Trim()
                    destValues_(i) = v
                Next

                ' Values were already trimmed above, hence False. AddRange1D normalises the keys
                ' again, drops blank ones and overwrites existing entries.
                AddRange1D(destKeys_, destValues_, False)
                Return Me
            Catch ex As Exception
                ' Every exception is swallowed and Me returned. Malformed input, or a Nothing
                ' strValues that fails at Split, looks the same to the caller as an empty result.
                Return Me
            End Try
        End Function

        ''' <summary>
        ''' 从一维数组批量添加元素
        ''' </summary>
        ''' <param name="keys">键的一维数组</param>
        ''' <param name="values">值的一维数组</param>
        ''' <param name="trimValues">是否先对 values 元素 Trim()</param>
        Public Function AddRange1D(keys As Object, values As Object, Optional trimValues As Boolean = False) As DictionaryCOM Implements IDictionaryCOM.AddRange1D
            ' Nothing for either argument becomes an empty array; a non-array or multi-dimensional
            ' argument makes the helpers throw ArgumentException.
            Dim keysArr As String() = ToStringArray(keys)
            Dim valuesArr As Object() = ToObjectArray(values)
            ' Lengths are compared after conversion, so Nothing keys paired with a non-empty
            ' values array fail here.
            If keysArr.Length <> valuesArr.Length Then Throw New ArgumentException("Keys and values arrays must have the same length.")

            Dim added As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For i As Integer = 0 To keysArr.Length - 1
                Dim id As String = NormalizeKey(keysArr(i))
                If String.IsNullOrEmpty(id) Then Continue For
                Dim v As Object = valuesArr(i)
                If trimValues AndAlso TypeOf v Is String Then v = DirectCast(v, String).Trim()
                ' The first occurrence of a key wins within this call (the set ignores case), but
                ' keys already in _dict are overwritten. Keys that normalise to Nothing are
                ' skipped without any report.
                If added.Add(id) Then _dict(id) = v
            Next
            Return Me
        End Function

        ''' <summary>
        ''' 从二维数组批量添加元素，自动识别并跳过标题行
        ''' </summary>
        ''' <param name="data">二维数组，通常是 Excel Range.Value</param>
        ''' <param name="keyColumn">键列引用（Object类型以兼容标题字符串），可为列号(int)、列字母(string)或标题名称(string)</param>
        ''' <param name="valueColumn">值列引用（Object类型以兼容标题字符串），可为列号(int)、列字母(string)或标题名称(string)</param>
        ''' <param name="trimValues">是否先对 values 元素 Trim()</param>
        ''' <param name="byRow">False(默认):keyColumn/valueColumn 为列引用（按列选）；True:keyColumn/valueColumn 为行引用（按行选，如1,3）</param>
        Public Function AddRange2D(data As Object,
                       keyColumn As Object,
                       valueColumn As Object,
                       Optional trimValues As Boolean = False,
                       Optional byRow As Boolean = False) As DictionaryCOM Implements IDictionaryCOM.AddRange2D

            Dim dataArr As Array = TryCast(data, Array)
            ' Only rank-2 arrays are accepted; a scalar or a 1-D array fails here with
            ' ArgumentException.
            If dataArr Is Nothing OrElse dataArr.Rank <> 2 Then Throw New ArgumentException("Data must be a 2D array (e.g., from Excel Range.Value).")
            Dim minRow As Integer = dataArr.GetLowerBound(0)
            Dim maxRow As Integer = dataArr.GetUpperBound(0)
            Dim minCol As Integer = dataArr.GetLowerBound(1)
            Dim maxCol As Integer = dataArr.GetUpperBound(1)
            ' These counts do not depend on the lower bounds, so the 1-based references checked
            ' below work for both 1-based Excel arrays and 0-based .NET arrays.
            Dim numRows As Integer = maxRow - minRow + 1
            Dim numCols As Integer = maxCol - minCol + 1

            ' 解析 keyColumn/valueColumn 为实际序号（先用 ArrayCOM.ResolveColumnRef 处理，包括标题名称和 Range 列）
            Dim ac As New ArrayCOM.ArrayCOM
            ' Tracks keys added by this call only, ignoring case. The first row with a key wins,
            ' and later duplicate rows are skipped entirely, value included.
            Dim added As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

            ' 自动检测：如果 keyColumn 或 valueColumn 是标题名（非纯数字、非列字母），则添加时跳过标题行
            Dim skipHeader As Boolean = IsTitleRef(keyColumn) OrElse IsTitleRef(valueColumn)
            ' skipHeader is decided from the references alone, before this branch. Any title-like
            ' reference assumes the first row holds titles (or the first column, in row mode) and
            ' excludes it.
            If Not byRow Then
                ' --- 按列遍历（默认）-------------------------
                ' keyColumn/valueColumn 为列引用，从第 minRow（或标题+1）行向下遍历
                Dim keyColIndex As Integer = ac.ResolveColumnRef(data, keyColumn)
                ' Whatever ResolveColumnRef returns is treated as a 1-based column position and
                ' must fall within 1..numCols. Otherwise ArgumentOutOfRangeException is raised
                ' before anything is written.
                If keyColIndex < 1 OrElse keyColIndex > numCols Then Throw New ArgumentOutOfRangeException(NameOf(keyColumn), $"键列引用无效: {If(keyColumn, "Nothing")}，必须在 1 到 {numCols} 之间")
                Dim valueColIndex As Integer = ac.ResolveColumnRef(data, valueColumn)
                If valueColIndex < 1 OrElse valueColIndex > numCols Then Throw New ArgumentOutOfRangeException(NameOf(valueColumn), $"值列引用无效: {If(valueColumn, "Nothing")}，必须在 1 到 {numCols} 之间")
                ' Maps the 1-based position onto the array's own bounds: with minCol = 1, position
                ' 3 is column 3; with minCol = 0, it is column 2.
                Dim actualKeyCol As Integer = minCol + (keyColIndex - 1)
                Dim actualValueCol As Integer = minCol + (valueColIndex - 1)
                ' With a header the scan starts one row lower; for example, rows 1..10 with a
                ' title reference read rows 2..10.
                Dim startRow As Integer = If(skipHeader, minRow + 1, minRow)
                For r As Integer = startRow To maxRow
                    Dim keyVal As Object = dataArr.GetValue(r, actualKeyCol)
                    ' Empty, DBNull and error key cells are skipped, so a blank key cell never
                    ' stops the loop.
                    If keyVal Is Nothing OrElse IsDBNull(keyVal) OrElse IsError(keyVal) Then Continue For
                    Dim id As String = NormalizeKey(keyVal)
                    If String.IsNullOrEmpty(id) Then Continue For
                    ' The value cell is read only when the key is new, so later duplicate rows
                    ' cost no value read.
                    If added.Add(id) Then
                        Dim v As Object = dataArr.GetValue(r, actualValueCol)
                        If trimValues AndAlso TypeOf v Is String Then v = DirectCast(v, String).Trim()
                        _dict(id) = v
                    End If
                Next
            Else
                ' --- 按行遍历（byRow = True）-------------------
                ' keyColumn/valueColumn 为行号，从第 minCol（或标题+1）列向右遍历
                Dim keyRowIndex As Integer = ResolveRowRef(dataArr, keyColumn)
                ' ResolveRowRef returns 0 for unresolved names, which this range check turns into
                ' ArgumentOutOfRangeException.
                If keyRowIndex < 1 OrElse keyRowIndex > numRows Then Throw New ArgumentOutOfRangeException(NameOf(keyColumn), $"键行引用无效: {If(keyColumn, "Nothing")}，必须在 1 到 {numRows} 之间")
                Dim valueRowIndex As Integer = ResolveRowRef(dataArr, valueColumn)
                If valueRowIndex < 1 OrElse valueRowIndex > numRows Then Throw New ArgumentOutOfRangeException(NameOf(valueColumn), $"值行引用无效: {If(valueColumn, "Nothing")}，必须在 1 到 {numRows} 之间")
                ' Applies the same bound mapping as the column branch, to rows.
                Dim actualKeyRow As Integer = minRow + (keyRowIndex - 1)
                Dim actualValueRow As Integer = minRow + (valueRowIndex - 1)
                ' In row mode the skipped header is the first column, which is also where
                ' ResolveRowRef looks for row names.
                Dim startCol As Integer = If(skipHeader, minCol + 1, minCol)
                For c As Integer = startCol To maxCol
                    Dim keyVal As Object = dataArr.GetValue(actualKeyRow, c)
                    If keyVal Is Nothing OrElse IsDBNull(keyVal) OrElse IsError(keyVal) Then Continue For
                    Dim id As String = NormalizeKey(keyVal)
                    If String.IsNullOrEmpty(id) Then Continue For
                    If added.Add(id) Then
                        Dim v As Object = dataArr.GetValue(actualValueRow, c)
                        If trimValues AndAlso TypeOf v Is String Then v = DirectCast(v, String).Trim()
                        _dict(id) = v
                    End If
                Next
            End If

            Return Me
        End Function

        ''' <summary>
        ''' 判断一个列引用是否为标题名（非纯数字、非 1~3 位列字母），用于自动跳过标题行
        ''' </summary>
        Private Function IsTitleRef(colRef As Object) As Boolean
            ' Decides only from the reference's form, never from the data: it returns True for
            ' text that is neither a whole number nor one to three letters.
            If colRef Is Nothing Then Return False
            ' Integer, Long and Short are column numbers. A Double such as 2.0 falls through and
            ' is judged by its text "2", which is also not a title.
            If TypeOf colRef Is Integer OrElse TypeOf colRef Is Long OrElse TypeOf colRef Is Short Then Return False
            Dim s As String = ""
            Try
                s = colRef.ToString().Trim()
            Catch
                Return False
            End Try
            If String.IsNullOrEmpty(s) Then Return False
            Dim n As Integer
            If Integer.TryParse(s, n) Then Return False
            ' One to three letters look like column letters, so "AB" and a short header such as
            ' "Qty" are both classed as letters, not titles; "Amount" or "A1" count as titles.
            If Text.RegularExpressions.Regex.IsMatch(s, "^[A-Za-z]{1,3}$") Then Return False
            Return True
        End Function

        ''' <summary>
        ''' 将行引用解析为具体的行号（1-based），支持数字、文本行号、行名
        ''' </summary>
        Private Function ResolveRowRef(dataArr As Array, rowRef As Object) As Integer
            If rowRef Is Nothing Then Return 0
            If TypeOf rowRef Is Integer OrElse TypeOf rowRef Is Long OrElse TypeOf rowRef Is Short Then
                ' Whole-number types are passed through unchecked; the caller range-checks the
                ' result.
                Return CInt(rowRef)
            End If
            Dim s As String = ""
            Try
                s = rowRef.ToString().Trim()
            Catch
                Return 0
            End Try
            If String.IsNullOrEmpty(s) Then Return 0
            Dim n As Integer
            ' Numeric text such as "3" is read as a row number before any name lookup, so a row
            ' literally named "3" cannot be reached by name.
            If Integer.TryParse(s, n) Then Return n
            ' 标题行名：在第一列查找匹配的行名
            Dim minRow As Integer = dataArr.GetLowerBound(0)
            Dim minCol As Integer = dataArr.GetLowerBound(1)
            Dim maxRow As Integer = dataArr.GetUpperBound(0)
            ' Name lookup scans the first column from top to bottom and stops at the first trimmed
            ' text equal to s, so duplicate names resolve to the topmost row.
            For r As Integer = minRow To maxRow
                Dim v As Object = dataArr.GetValue(r, minCol)
                If v IsNot Nothing AndAlso Not IsDBNull(v) AndAlso v.ToString().Trim() = s Then
                    ' Converts the array row back to a 1-based position; with minRow = 0, a match
                    ' at r = 2 returns 3.
                    Return r - minRow + 1
                End If
            Next
            ' 0 signals "not found" and lies outside the 1..numRows range the caller requires.
            Return 0
        End Function

        ''' <summary>
        ''' [已弃用] 批量添加元素，保留向后兼容
        ''' </summary>
        <Obsolete("Use AddRange1D or AddRange2D instead for clarity and performance.")>
        Public Sub AddRange(Optional keys As Object = Nothing, Optional values As Object = Nothing, Optional data As Object = Nothing, Optional keyColumn As Integer = -1, Optional valueColumn As Integer = -1)
            ' The 1-D path is taken only when data is Nothing; supplying keys, values and data
            ' together falls through to the 2-D test.
            If keys IsNot Nothing AndAlso values IsNot Nothing AndAlso data Is Nothing Then
                AddRange1D(keys, values)
            ElseIf data IsNot Nothing AndAlso keyColumn >= 0 AndAlso valueColumn >= 0 Then
                ' keyColumn 0 passes the >= 0 test here but is then rejected by AddRange2D's
                ' 1-based range check. The default of -1 routes to the error branch.
                AddRange2D(data, keyColumn, valueColumn)
            Else
                Throw New ArgumentException("Invalid argument combination.")
            End If
        End Sub

        ''' <summary>
        ''' 从 JSON 字符串中添加元素到字典
        ''' </summary>
        ''' <param name="jsonString">JSON 字符串，表示一个 JSON 对象</param>
        ''' <returns>返回当前字典实例以支持方法链</returns>
        ''' <remarks>
        ''' - JSON string representing a JSON object
        ''' - 支持解析 JSON 对象中的嵌套结构，包括数组和子对象
        ''' - 遇到解析错误时抛出异常
        ''' </remarks>
        Public Function AddJSON(jsonString As String) As DictionaryCOM Implements IDictionaryCOM.AddJSON
            ' 验证输入参数
            If String.IsNullOrWhiteSpace(jsonString) Then
                ' IsNullOrWhiteSpace also rejects text made only of spaces, which is reported as
                ' ArgumentNullException.
                Throw New ArgumentNullException(NameOf(jsonString), "JSON string cannot be null or empty.")
            End If

            Try
                ' 解析 JSON 字符串为 JToken
                Dim token As Newtonsoft.Json.Linq.JToken
                Using reader As New Newtonsoft.Json.JsonTextReader(New System.IO.StringReader(jsonString))
                    reader.DateParseHandling = Newtonsoft.Json.DateParseHandling.None
                    token = Newtonsoft.Json.Linq.JToken.Load(reader)
                    ' Reading on, as JToken.Parse does, still rejects text after the object.
                    Do While reader.Read() : Loop
                End Using

                ' 验证根节点必须是对象
                If Not TypeOf token Is Newtonsoft.Json.Linq.JObject Then
                    ' Thrown inside the Try, but it is not a JsonException, so it passes the Catch
                    ' below and reaches the caller unchanged.
                    Throw New ArgumentException("JSON root element must be an object, not array or primitive.")
                End If

                ' 转换 JObject 为字典
                ParseJObjectToDictionary(DirectCast(token, Newtonsoft.Json.Linq.JObject), Me)

                ' Entries are merged into the existing ones through Add, so a JSON key already
                ' present here keeps its old value.
                Return Me
            Catch ex As Newtonsoft.Json.JsonException
                ' Only Newtonsoft parse errors are rewrapped, with the original kept as
                ' InnerException.
                Throw New ArgumentException($"Invalid JSON format: {ex.Message}", ex)
            End Try
        End Function
        ''' <summary>
        ''' 将 JObject 解析为字典，支持嵌套结构
        ''' </summary>
        ''' <param name="jobj">JSON 对象</param>
        ''' <param name="targetDict">目标字典</param>
        Private Sub ParseJObjectToDictionary(jobj As Newtonsoft.Json.Linq.JObject, targetDict As DictionaryCOM)
            ' 遍历 JSON 对象中的所有属性
            For Each prop As Newtonsoft.Json.Linq.JProperty In jobj.Properties()
                Dim key As String = prop.Name
                ' Each value is converted first, so nested objects and arrays are fully built
                ' before insertion. The Add call that follows trims the key and raises
                ' ArgumentNullException for a blank key such as "" or " ", which AddJSON does not
                ' catch.
                Dim value As Object = ConvertJTokenToObject(prop.Value)

                ' 添加到字典，保留数据类型（字符串、数字、布尔、数组、对象）
                targetDict.Add(key, value, False)
            Next
        End Sub
        ''' <summary>
        ''' 将 JToken 转换为 VBA 兼容的对象
        ''' </summary>
        ''' <param name="token">JToken</param>
        ''' <returns>转换后的对象（String、Double、Boolean、Object[]、DictionaryCOM 等）</returns>
        Private Function ConvertJTokenToObject(token As Newtonsoft.Json.Linq.JToken) As Object
            If token Is Nothing Then Return Nothing

            Select Case token.Type
                Case Newtonsoft.Json.Linq.JTokenType.Object
                    ' JSON 对象转换为子 DictionaryCOM
                    Dim subDict As New DictionaryCOM()
                    ParseJObjectToDictionary(DirectCast(token, Newtonsoft.Json.Linq.JObject), subDict)
                    ' Each nested object becomes its own instance, which starts case-sensitive
                    ' regardless of the parent's setting.
                    Return subDict

                Case Newtonsoft.Json.Linq.JTokenType.Array
                    ' JSON 数组转换为 Object[]
                    Dim jarr As Newtonsoft.Json.Linq.JArray = DirectCast(token, Newtonsoft.Json.Linq.JArray)
                    ' For an empty JSON array, jarr.Count - 1 is -1, which declares a zero-length
                    ' array, so [] becomes an empty Object().
                    Dim resultArr(jarr.Count - 1) As Object
                    For i As Integer = 0 To jarr.Count - 1
                        resultArr(i) = ConvertJTokenToObject(jarr(i))
                    Next
                    Return resultArr

                Case Newtonsoft.Json.Linq.JTokenType.String
                    Return token.ToObject(Of String)()

                Case Newtonsoft.Json.Linq.JTokenType.Integer, Newtonsoft.Json.Linq.JTokenType.Float
                    ' Integers are widened to Double, so 42 arrives as 42.0, and integers beyond
                    ' 2^53 lose precision.
                    Return token.ToObject(Of Double)()

                Case Newtonsoft.Json.Linq.JTokenType.Boolean
                    Return token.ToObject(Of Boolean)()

                Case Newtonsoft.Json.Linq.JTokenType.Date
                    ' AddJSON reads with date parsing turned off, so date-like strings stay
                    ' String tokens; a Date token that does arrive here becomes DateTime.
                    Return token.ToObject(Of DateTime)()

                Case Newtonsoft.Json.Linq.JTokenType.Null
                    ' JSON null becomes Nothing.
                    Return Nothing

                ' Any remaining token type falls back to its text form.
                Case Else
                    ' 其他类型，尝试转换为字符串
                    Return token.ToString()
            End Select
        End Function

        ''' <summary>
        ''' 移除指定键的条目；若键不存在，操作安全。
        ''' </summary>
        ''' <param name="key">要移除的键。</param>
        ''' <returns>返回自身以支持方法链。</returns>
        Public Function Remove(key As String) As DictionaryCOM Implements IDictionaryCOM.Remove
            ' The key is used as given, without trimming, so Remove(" a ") leaves key "a" in
            ' place; a missing key is ignored by Dictionary.Remove.
            If String.IsNullOrEmpty(key) Then Return Me
            _dict.Remove(key)
            Return Me
        End Function

        ''' <summary>
        ''' 清空字典内容
        ''' </summary>
        ''' <returns>返回自身以支持方法链。</returns>
        Public Function RemoveAll() As DictionaryCOM Implements IDictionaryCOM.RemoveAll
            ' Clears the current _dict in place, so a dicObject reference obtained since the last
            ' IgnoreCase change sees the empty dictionary too.
            _dict.Clear()
            Return Me
        End Function

        ''' <summary>
        ''' 清空字典内容（兼容旧接口）
        ''' </summary>
        ''' <returns>返回自身以支持方法链。</returns>
        Public Function Clear() As DictionaryCOM Implements IDictionaryCOM.Clear
            ' Identical in effect to RemoveAll.
            _dict.Clear()
            Return Me
        End Function
        ''' <summary>
        ''' 测试字典中是否包含指定的键
        ''' </summary>
        ''' <param name="key">要测试的键</param>
        ''' <returns>如果包含指定的键，则返回 True，否则返回 False</returns>
        Public Function Exists(key As String) As Boolean Implements IDictionaryCOM.Exists
            ' Unlike Item, the key is not trimmed: with "a" stored, Exists("a") is True but
            ' Exists(" a ") is False. Case handling follows the current IgnoreCase.
            If String.IsNullOrEmpty(key) Then Return False
            Return _dict.ContainsKey(key)
        End Function
        ''' <summary>
        ''' 检查字典中是否包含指定的键 <br/>
        ''' 作用等同于 Exists <br/>
        ''' </summary>
        ''' <param name="key">要检查的键</param>
        ''' <returns></returns>
        Public Function ContainsKey(key As String) As Boolean
            ' Performs the same test as Exists but is not on IDictionaryCOM, so COM clients cannot
            ' call it.
            If String.IsNullOrEmpty(key) Then Return False
            Return _dict.ContainsKey(key)
        End Function
        ''' <summary>
        ''' 检查字典中是否包含指定的值
        ''' </summary>
        ''' <param name="value">要检查的值</param>
        ''' <returns>如果包含指定的值，则返回 True，否则返回 False</returns>
        Public Function ExistsValue(value As Object) As Boolean Implements IDictionaryCOM.ExistsValue
            ' Uses the default Equals of the stored values, so types must match: a stored Integer
            ' 1 does not equal a Double 1.0, and arrays or objects match only the same instance.
            ' Passing Nothing finds stored Nothing values.
            Return _dict.ContainsValue(value)
        End Function

        ''' <summary>
        ''' 以一维数组形式返回字典中的所有键
        ''' </summary>
        ''' <returns>OBJECT ARRAY ["a","b","c"]</returns>
        Public Overloads Function Keys(Optional as2DRow As Boolean = False) As Object Implements IDictionaryCOM.Keys
            SyncLock _sync
                ' Copies the keys into a new array while holding _sync, so later changes do not
                ' alter the returned array.
                Dim arr() As Object = System.Linq.Enumerable.ToArray(_dict.Keys)
                If Not as2DRow Then Return arr

                ' 转换为 1 行 N 列的二维数组
                Dim n As Integer = arr.Length
                ' An empty dictionary in 2-D form gives one cell holding Nothing, never a
                ' zero-size array.
                If n = 0 Then Return New Object(0, 0) {}
                ' Builds a 1 × N row: keys a, b, c give res(0,0)="a" through res(0,2)="c".
                Dim res(0, n - 1) As Object
                For i As Integer = 0 To n - 1
                    res(0, i) = arr(i)
                Next
                Return res
            End SyncLock
        End Function
        ''' <summary>
        ''' 返回字典中的所有键并生成List（每个元素为一个键）
        ''' </summary>
        ''' <returns>ListCOM</returns>
        Public Function KeysAsList() As ListCOM.ListCOM Implements IDictionaryCOM.KeysAsList
            SyncLock _sync

                ' Keys are added in enumeration order, and the ListCOM is a new object detached
                ' from this dictionary.
                Dim result As New ListCOM.ListCOM()
                For Each key As Object In _dict.Keys
                    result.Add(key)
                Next
                Return result
            End SyncLock
        End Function

        ''' <summary>
        ''' 返回字典中的所有键的字符串
        ''' </summary>
        ''' <param name="separator">分隔符，默认为逗号</param>
        ''' <returns>STRING &quot;a,b,c&quot;</returns>
        Public Function KeysStr(Optional separator As String = ",") As String Implements IDictionaryCOM.KeysStr
            ' Keys are joined in enumeration order without escaping, so a key that contains the
            ' separator cannot be split back unambiguously.
            Return String.Join(separator, System.Linq.Enumerable.ToArray(_dict.Keys))
        End Function

        ''' <summary>
        ''' 字典中所有的值（Items 写法）
        ''' </summary>
        ''' <param name="separator">分隔符，默认为逗号</param>
        ''' <returns>String &quot;a,b,c&quot;</returns>
        Public Function ItemStr(Optional separator As String = ",") As String Implements IDictionaryCOM.ItemStr
            ' Produces the same output as ValuesStr; String.Join turns each value into text.
            Return String.Join(separator, System.Linq.Enumerable.ToArray(_dict.Values))
        End Function

        ''' <summary>
        ''' 以一维数组形式返回字典中的所有值
        ''' </summary>
        ''' <returns>OBJECT ARRAY ["a","b","c"]</returns>
        Public Overloads Function Items(Optional as2DRow As Boolean = False) As Object Implements IDictionaryCOM.Items
            ' Delegates with no field list, so all values come back in enumeration order.
            Return Values(as2DRow)
        End Function

        ''' <summary>
        ''' 以一维或2D数组形式返回字典中的所有值（可选字段列表）
        ''' </summary>
        ''' <param name="as2DRow">是否返回为二维数组（True 返回 1 行 N 列）</param>
        ''' <param name="fieldList">可选的字段列表（以逗号分隔），用于控制返回顺序并在缺失时以空占位</param>
        ''' <returns>一维或二维 Object 数组</returns>
        ''' <remarks>
        ''' 使用 fieldList 时，返回值顺序与 fieldList 中指定的键顺序一致；不存在的键将产生空（Nothing）占位。
        ''' 这便于从字典中提取表格形式的数据到工作表。
        ''' </remarks>
        Public Function Values(Optional as2DRow As Boolean = False, Optional fieldList As String = "") As Object Implements IDictionaryCOM.Values
            SyncLock _sync
                Dim resList As New List(Of Object)

                ' With a field list, the output is driven by the list, not by the dictionary: one
                ' slot per listed name, in list order.
                If Not String.IsNullOrWhiteSpace(fieldList) Then
                    ' 支持逗号、竖线、全角逗号
                    Dim sep() As Char = {","c, "|"c, "，"c}
                    ' StringSplitOptions.None keeps empty pieces, so "a,,b" yields three slots
                    ' with Nothing in the middle and positions stay aligned with the list.
                    Dim parts() As String = fieldList.Split(sep, StringSplitOptions.None)
                    For Each p As String In parts
                        Dim key As String = p.Trim()
                        ' Names are trimmed but not otherwise normalised, and matching follows the
                        ' dictionary's comparer, so case matters unless IgnoreCase is True.
                        If _dict.ContainsKey(key) Then
                            resList.Add(_dict(key))
                        Else
                            ' 缺失的字段用空占位
                            resList.Add(Nothing)
                        End If
                    Next
                Else
                    resList = _dict.Values.ToList()
                End If

                Dim itemCount As Integer = resList.Count

                If Not as2DRow Then
                    ' An empty result still has array type: a zero-length 1-D array, or a 1 × 1
                    ' 2-D array holding Nothing.
                    If itemCount = 0 Then Return New Object() {}
                    Return resList.ToArray()
                Else
                    If itemCount = 0 Then Return New Object(0, 0) {}
                    Dim arr(0, itemCount - 1) As Object
                    For i As Integer = 0 To itemCount - 1
                        arr(0, i) = resList(i)
                    Next
                    Return arr
                End If
            End SyncLock
        End Function
        ''' <summary>
        ''' 返回字典中的所有值并生成List（每个元素为一个值），可选字段列表
        ''' </summary>
        ''' <param name="fieldList">可选的字段列表（以逗号分隔），控制输出顺序并在缺失时占位为 Nothing</param>
        ''' <returns>ListCOM</returns>
        Public Function ValuesAsList(Optional fieldList As String = "") As ListCOM.ListCOM Implements IDictionaryCOM.ValuesAsList
            SyncLock _sync
                Dim result As New ListCOM.ListCOM()

                ' Follows the same field-list rule as Values: missing or empty names produce
                ' Nothing entries, so the list length equals the number of listed names.
                If Not String.IsNullOrWhiteSpace(fieldList) Then
                    Dim sep() As Char = {","c, "|"c, "，"c}
                    Dim parts() As String = fieldList.Split(sep, StringSplitOptions.None)
                    For Each p As String In parts
                        Dim key As String = p.Trim()
                        If _dict.ContainsKey(key) Then
                            result.Add(_dict(key))
                        Else
                            result.Add(Nothing)
                        End If
                    Next
                Else
                    For Each value As Object In _dict.Values
                        result.Add(value)
                    Next
                End If

                Return result
            End SyncLock
        End Function
        ''' <summary>
        ''' 字典中所有的值
        ''' </summary>
        ''' <param name="separator">分隔符，默认为逗号</param>
        ''' <returns>String &quot;a,b,c&quot;</returns>
        Public Function ValuesStr(Optional separator As String = ",") As String Implements IDictionaryCOM.ValuesStr
            Return String.Join(separator, System.Linq.Enumerable.ToArray(_dict.Values))
        End Function

        ''' <summary>
        ''' 将字典序列化为 JSON 字符串。
        ''' 支持基元类型(string, number, boolean)、Object[]、ListCOM、DictionaryCOM，其他类型序列化为字符串
        ''' </summary>
        ''' <param name="fieldList">可选的字段列表，用逗号/分号/竖线分隔。若提供，将仅序列化指定字段。</param>
        ''' <returns>合法的 JSON 字符串。</returns>
        ''' <remarks>
        ''' 安全处理字符串转义，支持中文和特殊字符。
        ''' </remarks>
        Public Function ToJson(Optional fieldList As String = "") As String Implements IDictionaryCOM.ToJson
            Try
                ' Passes the raw Dictionary, so serialisation enters the Dictionary(Of String,
                ' Object) branch. fieldList filters only this top level, because nested values are
                ' serialised without it.
                Return SerializeToJson(_dict, fieldList)
            Catch ex As System.Exception
                ' Any failure becomes InvalidOperationException carrying the original message
                ' text; the original exception is not attached as InnerException.
                Throw New System.InvalidOperationException($"Failed to serialize to JSON: {ex.Message}")
            End Try
        End Function

        ''' <summary>
        ''' 将 DictionaryCOM 转换为 VBA 的 Scripting.Dictionary 对象。
        ''' VBA 端使用: Set vbDict = DLL.ToDictionary()
        ''' 字符串、数值、布尔、日期直接写入；Nothing 写为空字符串；其他类型转换为字符串。
        ''' </summary>
        ''' <param name="转为vba字典">仅为兼容保留，不参与处理</param>
        ''' <returns></returns>
        Public Function ToDictionary(Optional 转为vba字典 As String = "") As Object Implements IDictionaryCOM.ToDictionary
            Try
                ' 动态创建 Scripting.Dictionary 对象
                Dim vbDict As Object = CreateObject("Scripting.Dictionary")
                If _dict Is Nothing Then Return vbDict
                ' 遍历所有键值对，逐一添加到 vbDict
                For Each kvp As KeyValuePair(Of String, Object) In _dict
                    ' 键必须为 String
                    Dim keyStr As String = kvp.Key
                    ' 值可以是任意类型，直接赋值
                    Dim valueObj As Object = kvp.Value
                    ' 如果 value 是字符串、数值、布尔等基础类型，直接赋值
                    If TypeOf valueObj Is String OrElse
                   TypeOf valueObj Is Integer OrElse
                   TypeOf valueObj Is Long OrElse
                   TypeOf valueObj Is Short OrElse
                   TypeOf valueObj Is Double OrElse
                   TypeOf valueObj Is Boolean OrElse
                   TypeOf valueObj Is Date Then
                        ' The listed types go across unchanged. Single, Decimal, Byte and other
                        ' unlisted types take the ToString path, so a Decimal arrives as text.
                        vbDict.Add(keyStr, valueObj)
                    Else
                        ' 如果是 null，赋空字符串
                        If valueObj Is Nothing Then
                            ' Nothing becomes an empty string rather than Empty.
                            vbDict.Add(keyStr, "")
                        Else
                            ' 其他类型（如数组、对象等），尝试转换为字符串
                            vbDict.Add(keyStr, valueObj.ToString())
                        End If
                    End If
                Next
                ' Arrays and nested instances were flattened to their ToString text above; for
                ' example, an Object() value arrives as "System.Object[]".
                Return vbDict
            Catch ex As Exception
                ' 发生异常时，返回一个空的 Scripting.Dictionary
                Return CreateObject("Scripting.Dictionary")
            End Try
        End Function
        ''' <summary>
        ''' 将所有键值对拼接为字符串：键与值之间用 keyValueSeparator 连接，各键值对之间用 pairSeparator 连接
        ''' </summary>
        ''' <param name="keyValueSeparator">键与值之间的分隔符，"chr(9)" 表示 Tab</param>
        ''' <param name="pairSeparator">键值对之间的分隔符，"chr(10)" 表示换行</param>
        ''' <returns>空字典返回空字符串</returns>
        Public Function KeyValueStr(Optional keyValueSeparator As String = "chr(9)", Optional pairSeparator As String = "chr(10)") As String Implements IDictionaryCOM.KeyValueStr

            ' An empty dictionary returns before the separator translation.
            If _dict.Count = 0 Then Return ""


            ' Only the exact texts "chr(9)" and "chr(10)" are translated, to tab and line feed.
            ' Any other value, including "chr(44)", is used literally as separator text.
            If keyValueSeparator = "chr(9)" Then
                keyValueSeparator = vbTab ' 使用 Tab 作为键与值的分隔符
            End If
            If pairSeparator = "chr(10)" Then
                pairSeparator = vbLf ' 使用换行符作为键值对的分隔符
            End If
            ' Pre-sized to the entry count, one string per entry.
            Dim arr As New List(Of String)(_dict.Count)

            ' 遍历字典中的所有键
            SyncLock _sync

                ' With default separators, entries a=1 and b=Nothing give "a" & Tab & "1" & LF &
                ' "b" & Tab.
                For Each kv As KeyValuePair(Of String, Object) In _dict
                    ' 获取键名（转换为字符串）
                    Dim keyStr As String = kv.Key

                    ' 获取对应的值（可能是任意类型，转换为字符串）
                    Dim valueStr As String = If(kv.Value Is Nothing, "", kv.Value.ToString())

                    ' 构建 键+分隔符+值，并添加到列表中
                    arr.Add(keyStr & keyValueSeparator & valueStr)
                Next
            End SyncLock

            ' 用 pairSeparator 拼接所有键值对
            Return String.Join(pairSeparator, arr)
        End Function

        ''' <summary>
        ''' 获取排序后的键数组。
        ''' </summary>
        ''' <param name="sortByValue">是否按值排序。</param>
        ''' <param name="ascending">排序方向，True = 升序。</param>
        ''' <returns>排序后的 Key 数组。</returns>
        Public Function GetSortedKeys(sortByValue As Boolean, ascending As Boolean) As Object Implements IDictionaryCOM.GetSortedKeys
            ' 将键值对集合转换为 List
            Dim sortedList As List(Of KeyValuePair(Of String, Object)) = _dict.ToList()

            ' 使用自定义比较器进行排序
            sortedList.Sort(New KeyValuePairComparer(sortByValue, ascending))

            ' 提取排序后的 Key 数组
            Dim resultKeys(sortedList.Count - 1) As String
            ' Sorting runs on a copied list and leaves _dict untouched. List.Sort is not stable,
            ' so entries the comparer calls equal may come out in any order.
            For i As Integer = 0 To sortedList.Count - 1
                resultKeys(i) = sortedList(i).Key
            Next

            ' Returned as String(), not Object(). An empty dictionary gives a zero-length array,
            ' because resultKeys(-1) declares no elements.
            Return resultKeys
        End Function

        ' --- 辅助比较类 ---
        ''' <summary>
        ''' 用于字典排序的比较器。内部类，用于排序。
        ''' </summary>
        Private Class KeyValuePairComparer
            Implements IComparer(Of KeyValuePair(Of String, Object))
            ''' <summary>
            ''' Both flags are fixed at construction; the comparer holds no other state.
            ''' </summary>
            Private _sortByValue As Boolean
            Private _ascending As Boolean

            Public Sub New(sortByValue As Boolean, ascending As Boolean)
                _sortByValue = sortByValue
                _ascending = ascending
            End Sub

            ''' <summary>
            ''' Value mode calls the left value's CompareTo, which throws for unlike types such as
            ''' Double against String; List.Sort then raises InvalidOperationException.
            ''' </summary>
            Public Function Compare(x As KeyValuePair(Of String, Object), y As KeyValuePair(Of String, Object)) As Integer Implements IComparer(Of KeyValuePair(Of String, Object)).Compare
                Dim result As Integer

                If _sortByValue Then
                    ' 按值排序
                    Dim value1 = x.Value
                    Dim value2 = y.Value
                    If TypeOf value1 Is IComparable AndAlso TypeOf value2 Is IComparable Then
                        result = DirectCast(value1, IComparable).CompareTo(value2)
                    Else
                        ' Nothing and non-comparable values compare equal to everything, so their
                        ' final positions are unpredictable.
                        result = 0 ' 无法比较则视为相等
                    End If
                Else
                    ' 按键排序（忽略大小写）
                    result = String.Compare(x.Key, y.Key, StringComparison.OrdinalIgnoreCase)
                End If

                ' Descending order comes from negating the comparison: keys "b" and "a" with
                ' ascending False come out b, a. Key mode always ignores case, regardless of
                ' IgnoreCase.
                Return If(_ascending, result, -result)
            End Function
        End Class

        ''' <summary>
        ''' 将另一个 DictionaryCOM 的内容合并到当前实例中。
        ''' </summary>
        ''' <param name="otherDict">要合并的另一个 DictionaryCOM 实例。</param>
        ''' <param name="overwriteExisting">如果键已存在，是否覆盖旧值。</param>
        ''' <returns>合并后的 DictionaryCOM 实例。</returns>
        Public Function Merge(otherDict As DictionaryCOM, Optional overwriteExisting As Boolean = False) As DictionaryCOM Implements IDictionaryCOM.Merge
            ' Nothing is a no-op; the merge reads otherDict through its own Keys and Item members.
            If otherDict Is Nothing Then Return Me
            SyncLock _sync
                ' 遍历另一个字典的所有键
                ' otherDict.Keys 返回 Object 数组
                Dim otherKeys() As Object = otherDict.Keys()
                ' Keys() returns a copied array, so merging an instance into itself does not
                ' modify a collection that is being enumerated.
                For Each keyObj As Object In otherKeys
                    Dim keyStr As String = keyObj.ToString()

                    ' 检查是否需要添加
                    If Not String.IsNullOrEmpty(keyStr) Then
                        ' Without overwrite, existing keys keep their values; with it, incoming
                        ' values replace them. Existence is tested with this dictionary's
                        ' comparer, so in case-insensitive mode an incoming "A" updates an
                        ' existing "a".
                        If overwriteExisting OrElse Not _dict.ContainsKey(keyStr) Then
                            ' 通过默认属性 Item 获取值
                            _dict(keyStr) = otherDict(keyStr)
                        End If
                    End If
                Next
                Return Me
            End SyncLock
        End Function

        ''' <summary>
        ''' 执行字典的浅拷贝（克隆）。
        ''' </summary>
        ''' <returns>返回一个新的 DictionaryCOM 实例，包含原实例的所有键值对。</returns>
        Public Function Clone() As DictionaryCOM Implements IDictionaryCOM.Clone
            ' 1. 创建一个新的空的 DictionaryCOM 实例
            Dim newDict As New DictionaryCOM()

            ' 2. 遍历源字典的所有键值对，并将其拷贝到新字典中
            For Each kv As KeyValuePair(Of String, Object) In _dict
                ' Shallow copy: nested DictionaryCOM values, arrays and ListCOM objects are
                ' shared, so changing them through either copy shows in both. The copy starts
                ' case-sensitive.
                newDict._dict(kv.Key) = kv.Value
            Next

            ' 3. 返回新字典
            Return newDict
        End Function

        ''' <summary>
        ''' 将字典的内容返回为二维数组（跨 COM 安全）。
        ''' </summary>
        ''' <param name="fieldList">
        ''' 可选的字段过滤/排序：以逗号、全角逗号或竖线分隔的 key 列表。
        ''' 指定后，返回的值顺序与 fieldList 指定的顺序一致；不存在的 key 返回 Nothing。
        ''' </param>
        ''' <param name="transpose">默认模式下是否转置输出。False：N 行×2 列（适写入工作表）；True：2 行×N 列。</param>
        ''' <param name="layout">
        ''' 布局模式：
        ''' ""或省略：默认模式，由 transpose 参数决定方向。
        ''' "right"：每行放 groupsPerRow 组 key,value，向右排列，满后换行。
        ''' "bottom"：每 groupsPerRow 个 key 放一行，对应的值放在下一行。
        ''' 其他值等同于默认模式。
        ''' </param>
        ''' <param name="groupsPerRow">right/bottom 模式下每行的组数，小于 1 时按 1 处理。</param>
        ''' <returns>
        ''' 二维 Object 数组。调用方可直接赋给 Excel Range.Value 或 VBA 数组变量。
        ''' </returns>
        Public Function ToArray(Optional fieldList As String = "", Optional transpose As Boolean = False, Optional layout As String = "", Optional groupsPerRow As Integer = 1) As Object Implements IDictionaryCOM.ToArray

            ' ---------- 第一步：收集 keys/values（经过 fieldList 过滤/排序）----------
            Dim keyList As New List(Of String)
            Dim valueList As New List(Of Object)

            ' With a field list, keyList holds the requested names even when they are missing, so
            ' the output always has one group per listed name.
            If Not String.IsNullOrWhiteSpace(fieldList) Then
                Dim sepChars() As Char = {","c, "|"c, "，"c}
                Dim parts() As String = fieldList.Split(sepChars, StringSplitOptions.None)
                For Each p As String In parts
                    Dim k As String = p.Trim()
                    ' Even an empty piece, as in "a,,b", becomes a slot with key "" and value
                    ' Nothing.
                    keyList.Add(k)
                    If _dict.ContainsKey(k) Then
                        valueList.Add(_dict(k))
                    Else
                        valueList.Add(Nothing)
                    End If
                Next
            Else
                For Each kv As KeyValuePair(Of String, Object) In _dict
                    keyList.Add(kv.Key)
                    valueList.Add(kv.Value)
                Next
            End If

            ' The key and value lists are always the same length, so itemCount indexes both.
            Dim itemCount As Integer = keyList.Count

            ' ---------- 第二步：空字典处理----------
            If itemCount = 0 Then
                ' An empty dictionary still yields a 2-D array, shaped to match the requested
                ' layout.
                Return BuildEmptyFormArray(layout, transpose)
            End If

            ' ---------- 第三步：根据模式组装 ----------
            Dim mode As String = If(layout Is Nothing, "", layout.Trim().ToLowerInvariant())
            ' The mode is trimmed and lower-cased, so "Right" and " RIGHT " both select right. A
            ' groupsPerRow of 0 or less is treated as 1.
            Dim n As Integer = If(groupsPerRow < 1, 1, groupsPerRow)

            If mode = "right" Then
                ' ---- right 模式：key,value 向右排列 ----
                ' 输出为 ceil(count/n) 行 × 2n 列的二维数组
                ' 每行：key1, val1, key2, val2, ...
                Dim totalCols As Integer = 2 * n
                ' Rows are rounded up: 5 items with n = 2 give 3 rows of 4 columns.
                Dim rows As Integer = CInt(Math.Ceiling(CDbl(itemCount) / n))
                Dim result(rows - 1, totalCols - 1) As Object
                For idx As Integer = 0 To itemCount - 1
                    ' Item idx goes to row idx \ n and group idx Mod n. For idx 4 and n 2 that is
                    ' row 2, columns 0 and 1, and columns 2 and 3 of that last row stay Nothing.
                    Dim rowIdx As Integer = idx \ n
                    Dim colInGroup As Integer = idx Mod n
                    Dim keyCol As Integer = colInGroup * 2
                    Dim valCol As Integer = keyCol + 1
                    result(rowIdx, keyCol) = keyList(idx)
                    result(rowIdx, valCol) = valueList(idx)
                Next
                Return result

            ElseIf mode = "bottom" Then
                ' ---- bottom 模式：key 一行排列，值对应向下 ----
                ' 输出 2*ceil(count/n) 行 × n 列
                ' 每 n 个 key 放一行，对应的 value 放下一行
                Dim rowBlocks As Integer = CInt(Math.Ceiling(CDbl(itemCount) / n))
                ' Each block needs a key row and a value row: 5 items with n = 2 give 3 blocks, so
                ' 6 rows × 2 columns.
                Dim totalRows As Integer = rowBlocks * 2
                Dim result(totalRows - 1, n - 1) As Object
                For idx As Integer = 0 To itemCount - 1
                    ' For idx 3 and n 2: block 1, column 1, key at row 2 and value at row 3.
                    ' Unused cells in the final block stay Nothing.
                    Dim rowIdx As Integer = idx \ n
                    Dim colIdx As Integer = idx Mod n
                    Dim keyRow As Integer = rowIdx * 2
                    Dim valRow As Integer = keyRow + 1
                    result(keyRow, colIdx) = keyList(idx)
                    result(valRow, colIdx) = valueList(idx)
                Next
                Return result

            Else
                ' ---- 默认模式（layout="" 或无法识别）----
                ' transpose=False（默认）：N 行 × 2 列（每行一组 key-value，适写入工作表）
                ' transpose=True：2 行 × N 列（第一行全部 key，第二行全部 value，横向展开）
                If transpose Then
                    ' Transposed output puts keys in row 0 and values in row 1. transpose has no
                    ' effect in the right and bottom layouts.
                    Dim result(1, itemCount - 1) As Object
                    For i As Integer = 0 To itemCount - 1
                        result(0, i) = keyList(i)
                        result(1, i) = valueList(i)
                    Next
                    Return result
                Else
                    ' The default layout has one row per entry, with the key in column 0 and the
                    ' value in column 1, in a 0-based array.
                    Dim result(itemCount - 1, 1) As Object
                    For i As Integer = 0 To itemCount - 1
                        result(i, 0) = keyList(i)
                        result(i, 1) = valueList(i)
                    Next
                    Return result
                End If
            End If
        End Function
        ''' <summary>
        ''' 构建空的表单数组（无 key-value 时返回的默认形状）
        ''' </summary>
        Private Function BuildEmptyFormArray(layout As String, transpose As Boolean) As Object
            ' Normalises layout the same way as ToArray, so both choose the same branch.
            Dim mode As String = If(layout Is Nothing, "", layout.Trim().ToLowerInvariant())

            ' Each empty shape holds one placeholder group, key "" and value Nothing, oriented as
            ' the non-empty result would be.
            If mode = "right" Then
                ' right 空：1 行 × 2 列（一组 key-value 的空壳）
                Dim result(0, 1) As Object
                result(0, 0) = ""
                result(0, 1) = Nothing
                Return result

            ElseIf mode = "bottom" Then
                ' bottom 空：2 行 × 1 列
                Dim result(1, 0) As Object
                ' Bottom and transposed default both give 2 rows × 1 column, key cell above value
                ' cell.
                result(0, 0) = ""
                result(1, 0) = Nothing
                Return result

            Else
                ' 默认空：占位一组，保持调用方得到 2D 数组
                If transpose Then
                    ' 转置空：2 行 × 1 列（一组横向）
                    Dim result(1, 0) As Object
                    result(0, 0) = ""
                    result(1, 0) = Nothing
                    Return result
                Else
                    ' 默认空：1 行 × 2 列（一组 key-value）
                    Dim result(0, 1) As Object
                    result(0, 0) = ""
                    result(0, 1) = Nothing
                    Return result
                End If
            End If
        End Function

        ''' <summary>
        ''' 按键名模式匹配，返回第一个匹配键对应的值
        ''' </summary>
        ''' <param name="pattern">搜索模式；为空时返回 Nothing</param>
        ''' <param name="matchMode">Contains/StartsWith/EndsWith/Regex</param>
        ''' <returns>找到匹配则返回其值（Nothing 表示未找到或值本身为 Nothing）</returns>
        Public Function ItemFuzzy(pattern As String, Optional matchMode As String = "Contains") As Object Implements IDictionaryCOM.ItemFuzzy
            ' An empty pattern is treated as a miss rather than as matching everything.
            If String.IsNullOrEmpty(pattern) Then Return Nothing
            ' Stops at the first key in enumeration order that matches, so with several matches
            ' the result depends on that order. A Nothing return does not distinguish no match
            ' from a Nothing value.
            Dim key As String = FindKeyInternal(pattern, matchMode)
            If key Is Nothing Then Return Nothing
            Dim v As Object = Nothing
            _dict.TryGetValue(key, v)
            Return v
        End Function

        ''' <summary>
        ''' 按键名模式匹配，返回所有匹配的键名集合（列表）
        ''' </summary>
        ''' <param name="pattern">搜索模式。为空时返回空列表</param>
        ''' <param name="matchMode">Contains/StartsWith/EndsWith/Regex</param>
        Public Function FindKeys(pattern As String, Optional matchMode As String = "Contains", Optional 模式 As String = "Contains/StartsWith/EndsWith/Regex") As ListCOM.ListCOM Implements IDictionaryCOM.FindKeys
            ' Always returns a new ListCOM, and an empty pattern gives an empty list rather than
            ' all keys. The 模式 parameter only lists the accepted modes and is never read.
            Dim result As New ListCOM.ListCOM()
            If String.IsNullOrEmpty(pattern) Then Return result

            ' 使用内部辅助方法获取所有匹配的键名
            Dim matchingKeys() As String = FindKeysInternal(pattern, matchMode)

            ' 将匹配到的所有键名添加到 ListCOM
            For Each keyName As String In matchingKeys
                result.Add(keyName)
            Next

            Return result
        End Function

        ''' <summary>
        ''' 按键名模式匹配，返回一个新 DictionaryCOM，只包含匹配键的键值对
        ''' </summary>
        ''' <param name="pattern">搜索模式。为空时返回空字典</param>
        ''' <param name="matchMode">Contains/StartsWith/EndsWith/Regex</param>
        Public Function FilterByKey(pattern As String, Optional matchMode As String = "Contains", Optional 模式 As String = "Contains/StartsWith/EndsWith/Regex") As DictionaryCOM Implements IDictionaryCOM.FilterByKey
            ' The result starts empty and case-sensitive. Only keys found by FindKeysInternal are
            ' copied, and their values are shared, not cloned.
            Dim result As New DictionaryCOM()
            If String.IsNullOrEmpty(pattern) Then Return result

            ' 使用内部辅助方法获取所有匹配的键名
            Dim matchingKeys() As String = FindKeysInternal(pattern, matchMode)

            ' 将匹配的键值对复制到新字典
            For Each keyName As String In matchingKeys
                Dim v As Object = Nothing
                ' TryGetValue rechecks each key, because the key list was taken under a lock that
                ' has already been released.
                If _dict.TryGetValue(keyName, v) Then
                    result._dict(keyName) = v
                End If
            Next

            Return result
        End Function



        ''' <summary>
        ''' 按值模式匹配，返回一个新 DictionaryCOM，只包含值匹配的键值对
        ''' </summary>
        ''' <param name="pattern">搜索模式。为空时返回空字典</param>
        ''' <param name="matchMode">Contains/StartsWith/EndsWith/Regex</param>
        Public Function FilterByValue(pattern As String, Optional matchMode As String = "Contains", Optional 模式 As String = "Contains/StartsWith/EndsWith/Regex") As DictionaryCOM Implements IDictionaryCOM.FilterByValue
            ' Values are tested by their ToString text, with Nothing as empty text, so a Double
            ' 2.5 is matched in the current culture's formatting.
            Dim result As New DictionaryCOM()
            If String.IsNullOrEmpty(pattern) Then Return result

            SyncLock _sync
                For Each kv As KeyValuePair(Of String, Object) In _dict
                    Dim valStr As String = If(kv.Value Is Nothing, "", kv.Value.ToString())
                    If mStr.MatchesPattern(valStr, pattern, matchMode) Then
                        result._dict(kv.Key) = kv.Value
                    End If
                Next
            End SyncLock

            Return result
        End Function

        ''' <summary>
        ''' 反向按键名模式匹配，返回一个新 DictionaryCOM，只包含不匹配指定模式的键值对
        ''' </summary>
        ''' <param name="pattern">搜索模式。为空时返回全部键值对</param>
        ''' <param name="matchMode">Contains/StartsWith/EndsWith/Regex</param>
        Public Function FilterNotByKey(pattern As String, Optional matchMode As String = "Contains", Optional 模式 As String = "Contains/StartsWith/EndsWith/Regex") As DictionaryCOM Implements IDictionaryCOM.FilterNotByKey
            ' Inverse of FilterByKey. An empty pattern excludes nothing, so the result is a
            ' shallow copy of every entry.
            Dim result As New DictionaryCOM()

            SyncLock _sync
                ' 如果 pattern 为空，则没有需要排除的键，复制所有键值对
                If String.IsNullOrEmpty(pattern) Then
                    For Each kv In _dict
                        result._dict(kv.Key) = kv.Value
                    Next
                    Return result
                End If
                ' 遍历所有键值对，如果键不匹配，则添加到结果中
                For Each kv As KeyValuePair(Of String, Object) In _dict
                    If Not mStr.MatchesPattern(kv.Key, pattern, matchMode) Then
                        result._dict(kv.Key) = kv.Value
                    End If
                Next
            End SyncLock

            Return result
        End Function

        ''' <summary>
        ''' 反向按值模式匹配，返回一个新 DictionaryCOM，只包含不匹配指定模式的键值对
        ''' </summary>
        ''' <param name="pattern">搜索模式。为空时返回全部键值对</param>
        ''' <param name="matchMode">Contains/StartsWith/EndsWith/Regex</param>
        Public Function FilterNotByValue(pattern As String, Optional matchMode As String = "Contains", Optional 模式 As String = "Contains/StartsWith/EndsWith/Regex") As DictionaryCOM Implements IDictionaryCOM.FilterNotByValue
            ' Inverse of FilterByValue. Nothing values are tested as empty text, so whether they
            ' are kept depends on how MatchesPattern treats empty input.
            Dim result As New DictionaryCOM()

            SyncLock _sync
                ' 如果 pattern 为空串，则没有需要排除的值，复制所有键值对
                If String.IsNullOrEmpty(pattern) Then
                    For Each kv In _dict
                        result._dict(kv.Key) = kv.Value
                    Next
                    Return result
                End If

                ' 遍历所有键值对，如果值不匹配，则添加到结果中
                For Each kv As KeyValuePair(Of String, Object) In _dict
                    Dim valStr As String = If(kv.Value Is Nothing, "", kv.Value.ToString())
                    If Not mStr.MatchesPattern(valStr, pattern, matchMode) Then
                        result._dict(kv.Key) = kv.Value
                    End If
                Next
            End SyncLock

            Return result
        End Function
        ''' <summary>
        ''' 按索引范围截取字典，返回包含指定索引范围内键值对的新 DictionaryCOM。
        ''' </summary>
        ''' <remarks>
        ''' 类似 python listdict[2:6:2]，切片操作时，如果start 超过上标，返回空，如果end超过上标，返回到末位
        ''' </remarks>
        ''' <param name="startIndex">起始索引（含，0-based）。负数表示从末尾计算。</param>
        ''' <param name="endIndex">结束索引（不含）。如果等于 -1 (默认)，则返回到末尾。</param>
        ''' <param name="step_">步长。正数向前取，负数从末尾向前取。默认 1</param>
        ''' <returns>包含截取键值对的 DictionaryCOM 实例。</returns>
        Public Function Slice(startIndex As Integer, Optional endIndex As Integer = -1, Optional step_ As Integer = 1) As DictionaryCOM Implements IDictionaryCOM.Slice
            ' Positions follow the key list taken below, in enumeration order. The result is a new
            ' instance whose values are shared.
            Dim result As New DictionaryCOM()
            ' 获取所有键。通过 Keys.ToList() 方法将其转换为 List<String> 以便按索引访问
            Dim allKeys As List(Of String) = _dict.Keys.ToList()
            Dim totalCount As Integer = allKeys.Count

            ' Step 0 returns an empty result at once; a VB For loop with Step 0 would otherwise
            ' never end.
            If totalCount = 0 OrElse step_ = 0 Then Return result

            ' --- 索引规范化 ---

            ' 规范化起始索引（负索引处理）
            Dim start As Integer = startIndex
            ' A negative start counts from the end: with 5 keys, -2 becomes 3. A value still below
            ' 0 after this is clamped to 0 further down.
            If start < 0 Then
                start += totalCount
            End If

            ' 规范化结束索引
            Dim p_end As Integer
            ' 如果 endIndex = -1（默认）且 startIndex 非负，则将 p_end 设置为总个数（表示切到末尾）
            If endIndex = -1 AndAlso startIndex >= 0 Then
                ' An end of -1 means "to the end" only when startIndex is non-negative. With a
                ' negative start it falls to the next branch, which also gives totalCount.
                p_end = totalCount
            ElseIf endIndex < 0 Then
                ' Other negative ends are offset by one: with 5 keys, -2 gives 4, so Slice(0, -2)
                ' takes indexes 0..3 and drops only the last key.
                p_end = totalCount + endIndex + 1
            Else
                p_end = endIndex
            End If

            ' 确保索引在有效范围内 [0, totalCount]
            start = Math.Max(0, Math.Min(start, totalCount))
            ' Clamping makes out-of-range input yield fewer items, or none, instead of throwing; a
            ' start past the end gives an empty result.
            p_end = Math.Max(0, Math.Min(p_end, totalCount))

            ' --- 切片执行 ---

            If step_ > 0 Then
                ' 步长为正：从 start 向前取到 p_end（不含）
                For i As Integer = start To p_end - 1 Step step_
                    ' Forward example with 5 keys: Slice(1, 4) takes indexes 1, 2 and 3, and
                    ' Slice(0, -1, 2) takes 0, 2 and 4.
                    Dim kName As String = allKeys(i)
                    result.Add(kName, _dict(kName), False)
                Next
            Else
                ' 步长为负（向后取）：从 p_end - 1 向后取到 start（含）
                For i As Integer = p_end - 1 To start Step step_
                    ' The backward walk starts at p_end - 1: with 5 keys, Slice(0, -1, -2) takes
                    ' 4, 2 and 0, and start stays the inclusive lower limit.
                    Dim kName As String = allKeys(i)
                    result.Add(kName, _dict(kName), False)
                Next
            End If

            Return result
        End Function

        ''' <summary>
        ''' 解析搜索条件：先按 orDelim 拆分为 OR 组，每组再按 andDelim 拆分为 AND 条件
        ''' </summary>
        Private Function ParseCriteria(criteria As String, andDelim As String, orDelim As String) As List(Of List(Of String))
            ' Returns OR groups of AND terms: "abc;123,xyz" with ";" and "," becomes [[abc, 123],
            ' [xyz]].
            Dim result As New List(Of List(Of String))()
            If String.IsNullOrEmpty(criteria) Then Return result

            ' OR splitting comes first, so AND binds tighter than OR. The delimiters may be
            ' multi-character strings.
            Dim orParts() As String = criteria.Split(New String() {orDelim}, StringSplitOptions.None)
            For Each orPart As String In orParts
                Dim andList As New List(Of String)()
                Dim andParts() As String = orPart.Split(New String() {andDelim}, StringSplitOptions.None)
                For Each andPart As String In andParts
                    Dim cond As String = andPart.Trim()
                    ' Terms are trimmed and empty ones dropped, so "a; ;b" behaves the same as
                    ' "a;b".
                    If Not String.IsNullOrEmpty(cond) Then andList.Add(cond)
                Next
                ' A group left with no terms is dropped, so criteria made only of delimiters give
                ' an empty tree.
                If andList.Count > 0 Then result.Add(andList)
            Next
            Return result
        End Function

        ''' <summary>
        ''' 按条件树判断输入是否匹配：任一 OR 组内所有 AND 条件都匹配即为匹配
        ''' </summary>
        Private Function MatchesConditionTree(input As String, conditionTree As List(Of List(Of String)), matchMode As String) As Boolean
            ' Empty input never matches. A Nothing value, tested as "", is therefore never
            ' selected by the positive filters and always kept by the negative ones.
            If String.IsNullOrEmpty(input) Then Return False
            ' An empty condition tree matches nothing. FilterNotByKeyMulti and
            ' FilterNotByValueMulti can reach this with criteria made only of delimiters, such as
            ' ";;". No entry then counts as matched, so every entry is kept.
            If conditionTree Is Nothing OrElse conditionTree.Count = 0 Then Return False

            For Each andGroup As List(Of String) In conditionTree
                ' A group matches only if every term matches; the first failing term ends that
                ' group early.
                Dim allMatch As Boolean = True
                For Each cond As String In andGroup
                    If String.IsNullOrEmpty(cond) Then Continue For
                    If Not mStr.MatchesPattern(input, cond, matchMode) Then
                        allMatch = False
                        Exit For
                    End If
                Next
                ' The first matching group short-circuits the OR.
                If allMatch Then Return True
            Next
            Return False
        End Function

        ''' <summary>
        ''' 多条件 AND/OR 关系搜索（键名），返回满足条件的 DictionaryCOM
        ''' AND 条件用 ";" 分隔, OR 条件用 "," 分隔，每个条件按 matchMode 匹配
        ''' </summary>
        ''' <param name="searchCriteria">搜索条件，支持 AND/OR 关系。例如 "abc;123,xyz" 表示 (abc 且 123) 或 xyz</param>
        ''' <param name="andDelimiter">AND 条件分隔符</param>
        ''' <param name="orDelimiter">OR 条件分隔符</param>
        ''' <param name="matchMode">"Contains/StartsWith/EndsWith/Regex"</param>
        Public Function FilterByKeyMulti(searchCriteria As String, Optional andDelimiter As String = ";", Optional orDelimiter As String = ",", Optional matchMode As String = "Contains", Optional 模式 As String = "Contains/StartsWith/EndsWith/Regex") As DictionaryCOM Implements IDictionaryCOM.FilterByKeyMulti
            ' Empty criteria, or a tree with no terms, give an empty result; in the same case
            ' FilterNotByKeyMulti returns everything.
            Dim result As New DictionaryCOM()
            If String.IsNullOrEmpty(searchCriteria) Then Return result

            ' 解析复杂的搜索条件
            Dim conditionTree As List(Of List(Of String)) = ParseCriteria(searchCriteria, andDelimiter, orDelimiter)
            If conditionTree.Count = 0 Then Return result

            SyncLock _sync
                For Each kv As KeyValuePair(Of String, Object) In _dict
                    Dim keyStr As String = kv.Key

                    ' 使用条件树评估键名是否匹配
                    If MatchesConditionTree(keyStr, conditionTree, matchMode) Then
                        result._dict(kv.Key) = kv.Value
                    End If
                Next
            End SyncLock

            Return result
        End Function

        ''' <summary>
        ''' 多条件 AND/OR 关系搜索（值），返回满足条件的 DictionaryCOM
        ''' AND 条件用 ";" 分隔, OR 条件用 "," 分隔，每个条件按 matchMode 匹配
        ''' </summary>
        ''' <param name="searchCriteria">搜索条件，支持 AND/OR 关系。例如 "abc;123,xyz" 表示 (abc 且 123) 或 xyz</param>
        ''' <param name="andDelimiter">AND 条件分隔符</param>
        ''' <param name="orDelimiter">OR 条件分隔符</param>
        ''' <param name="matchMode">"Contains/StartsWith/EndsWith/Regex"</param>
        Public Function FilterByValueMulti(searchCriteria As String, Optional andDelimiter As String = ";", Optional orDelimiter As String = ",", Optional matchMode As String = "Contains", Optional 模式 As String = "Contains/StartsWith/EndsWith/Regex") As DictionaryCOM Implements IDictionaryCOM.FilterByValueMulti
            Dim result As New DictionaryCOM()
            If String.IsNullOrEmpty(searchCriteria) Then Return result

            ' 解析复杂的搜索条件
            Dim conditionTree As List(Of List(Of String)) = ParseCriteria(searchCriteria, andDelimiter, orDelimiter)
            If conditionTree.Count = 0 Then Return result

            SyncLock _sync
                For Each kv As KeyValuePair(Of String, Object) In _dict
                    ' Values are tested as ToString text. Nothing becomes "", which
                    ' MatchesConditionTree never matches.
                    Dim valStr As String = If(kv.Value Is Nothing, "", kv.Value.ToString())

                    ' 使用条件树评估值是否匹配
                    If MatchesConditionTree(valStr, conditionTree, matchMode) Then
                        result._dict(kv.Key) = kv.Value
                    End If
                Next
            End SyncLock

            Return result
        End Function

        ''' <summary>
        ''' 反向多条件 AND/OR 关系搜索（键名），返回不满足条件的 DictionaryCOM
        ''' AND 条件用 ";" 分隔, OR 条件用 "," 分隔
        ''' 使用示例:
        ''' FilterNotByKeyMulti("abc;123,xyz")</summary>
        ''' <param name="searchCriteria">搜索条件，支持 AND/OR 关系。为空时返回全部键值对</param>
        ''' <param name="andDelimiter">AND 条件分隔符</param>
        ''' <param name="orDelimiter">OR 条件分隔符</param>
        ''' <param name="matchMode">"Contains/StartsWith/EndsWith/Regex"</param>
        Public Function FilterNotByKeyMulti(searchCriteria As String, Optional andDelimiter As String = ";", Optional orDelimiter As String = ",", Optional matchMode As String = "Contains", Optional 模式 As String = "Contains/StartsWith/EndsWith/Regex") As DictionaryCOM Implements IDictionaryCOM.FilterNotByKeyMulti
            ' Empty criteria copy everything under the lock and return. Otherwise the lock is
            ' released, the criteria are parsed, and the lock is taken again for the scan.
            Dim result As New DictionaryCOM()

            SyncLock _sync
                If String.IsNullOrEmpty(searchCriteria) Then
                    ' 搜索条件为空，没有需要排除的项目，返回全部键值对
                    For Each kv In _dict
                        result._dict(kv.Key) = kv.Value
                    Next
                    Return result
                End If
            End SyncLock


            ' 解析条件
            Dim conditionTree As List(Of List(Of String)) = ParseCriteria(searchCriteria, andDelimiter, orDelimiter)

            SyncLock _sync
                ' 遍历字典，添加不匹配条件的项目
                For Each kv As KeyValuePair(Of String, Object) In _dict
                    Dim keyStr As String = kv.Key

                    ' 使用条件树评估键名是否匹配
                    If Not MatchesConditionTree(keyStr, conditionTree, matchMode) Then
                        result._dict(kv.Key) = kv.Value
                    End If
                Next
            End SyncLock

            Return result
        End Function

        ''' <summary>
        ''' 反向多条件 AND/OR 关系搜索（值），返回不满足条件的 DictionaryCOM
        ''' AND 条件用 ";" 分隔, OR 条件用 "," 分隔
        ''' 使用示例:
        ''' FilterNotByValueMulti("abc;123,xyz")</summary>
        ''' <param name="searchCriteria">搜索条件，支持 AND/OR 关系。为空时返回全部键值对</param>
        ''' <param name="andDelimiter">AND 条件分隔符</param>
        ''' <param name="orDelimiter">OR 条件分隔符</param>
        ''' <param name="matchMode">"Contains/StartsWith/EndsWith/Regex"</param>
        Public Function FilterNotByValueMulti(searchCriteria As String, Optional andDelimiter As String = ";", Optional orDelimiter As String = ",", Optional matchMode As String = "Contains", Optional 模式 As String = "Contains/StartsWith/EndsWith/Regex") As DictionaryCOM Implements IDictionaryCOM.FilterNotByValueMulti
            ' Mirrors FilterNotByKeyMulti, applied to value text; a Nothing value never matches
            ' and is therefore always kept.
            Dim result As New DictionaryCOM()

            SyncLock _sync
                If String.IsNullOrEmpty(searchCriteria) Then
                    ' 搜索条件为空，没有需要排除的项目，返回全部键值对
                    For Each kv In _dict
                        result._dict(kv.Key) = kv.Value
                    Next
                    Return result
                End If
            End SyncLock


            ' 解析条件
            Dim conditionTree As List(Of List(Of String)) = ParseCriteria(searchCriteria, andDelimiter, orDelimiter)

            SyncLock _sync
                ' 遍历字典，添加不匹配条件的项目
                For Each kv As KeyValuePair(Of String, Object) In _dict
                    Dim valStr As String = If(kv.Value Is Nothing, "", kv.Value.ToString())

                    ' 使用条件树评估值是否匹配
                    If Not MatchesConditionTree(valStr, conditionTree, matchMode) Then
                        result._dict(kv.Key) = kv.Value
                    End If
                Next
            End SyncLock

            Return result
        End Function


        ''' <summary>
        ''' Collects every matching key under the lock and returns a copy, so callers read _dict
        ''' afterwards without enumerating it live.
        ''' </summary>
        Private Function FindKeysInternal(pattern As String, matchMode As String) As String()
            Dim results As New List(Of String)
            SyncLock _sync
                ' 遍历所有键进行匹配
                For Each key As String In _dict.Keys
                    If mStr.MatchesPattern(key, pattern, matchMode) Then
                        results.Add(key)
                    End If
                Next
            End SyncLock

            Return results.ToArray()
        End Function
        ''' <summary>
        ''' Called here only with findAll False, which returns on the first match; SyncLock releases
        ''' the lock on that Return.
        ''' </summary>
        Private Function FindKeyInternal(pattern As String, matchMode As String, Optional findAll As Boolean = False) As String
            ' 默认只搜索第一个结果，避免不必要的列表创建
            Dim firstMatch As String = Nothing
            SyncLock _sync
                For Each key As String In _dict.Keys
                    If mStr.MatchesPattern(key, pattern, matchMode) Then
                        ' 如果需要返回第一个匹配，则直接返回
                        If Not findAll Then
                            Return key
                        End If
                        firstMatch = key
                    End If
                Next
            End SyncLock
            Return firstMatch ' 未找到时返回 Nothing；findAll=True 时返回最后一个匹配
        End Function

        ' ----------------------------------------------------------------------
#Region "DictionaryCOM.cls"
        ''' <summary>
        ''' 按键排序：返回一个新的 DictionaryCOM 实例，其键按字母/序数排序。
        ''' </summary>
        ''' <param name="ignoreCase">比较时是否忽略大小写。默认 True。</param>
        ''' <returns>排序后的 DictionaryCOM。</returns>
        Public Function SortedByKey(Optional ignoreCase As Boolean = True) As DictionaryCOM Implements IDictionaryCOM.SortedByKey
            ' The result is a new case-sensitive instance. The ignoreCase argument affects only
            ' the sort order, not lookups in the result.
            Dim result As New DictionaryCOM()

            SyncLock _sync
                If _dict.Count = 0 Then Return result

                ' 1. 创建一个包含所有键的列表
                Dim keyList As New List(Of String)(_dict.Keys)

                ' 2. 设置比较器
                Dim comparer As StringComparer
                ' Ordinal comparison sorts by character code. Case-sensitively "B" comes before
                ' "a" (66 < 97); ignoring case, "a" comes before "B".
                If ignoreCase Then
                    comparer = StringComparer.OrdinalIgnoreCase ' 不区分大小写的序数比较
                Else
                    comparer = StringComparer.Ordinal ' 区分大小写的序数比较
                End If

                ' 3. 根据比较器排序键列表
                keyList.Sort(comparer)

                ' 4. 按照排序后的键顺序填充新的 DictionaryCOM
                For Each keyName As String In keyList
                    ' The sort is conveyed only through the order in which entries are inserted
                    ' into the new dictionary.
                    result._dict(keyName) = _dict(keyName)
                Next
            End SyncLock

            Return result
        End Function

        ''' <summary>
        ''' 按键反向排序：返回一个新的 DictionaryCOM 实例，其键按字母/序数反向排序。
        ''' </summary>
        ''' <param name="ignoreCase">比较时是否忽略大小写。默认 True。</param>
        ''' <returns>反向排序后的 DictionaryCOM。</returns>
        Public Function ReverseByKey(Optional ignoreCase As Boolean = True) As DictionaryCOM Implements IDictionaryCOM.ReverseByKey
            ' Sorts ascending and then reverses, with the same comparer rules and the same
            ' case-sensitive result as SortedByKey.
            Dim result As New DictionaryCOM()

            SyncLock _sync
                If _dict.Count = 0 Then Return result

                ' 1. 创建一个包含所有键的列表
                Dim keyList As New List(Of String)(_dict.Keys)

                ' 2. 设置比较器
                Dim comparer As StringComparer
                If ignoreCase Then
                    comparer = StringComparer.OrdinalIgnoreCase
                Else
                    comparer = StringComparer.Ordinal
                End If

                ' 3. 先按正向排序
                keyList.Sort(comparer)

                ' 4. 反转列表
                keyList.Reverse()

                ' 5. 按照反向排序后的键顺序填充新的 DictionaryCOM
                For Each keyName As String In keyList
                    result._dict(keyName) = _dict(keyName)
                Next
            End SyncLock

            Return result
        End Function
        ''' <summary>
        ''' 将每个键的值转换为字符串：数组或 ListCOM 的元素用分隔符连接，其他值直接转为字符串，Nothing 转为空字符串。
        ''' 返回新的 DictionaryCOM。
        ''' </summary>
        ''' <param name="delimiter">默认为","，用于分隔值的分隔符</param>
        Public Function JoinValues(Optional delimiter As String = ",") As DictionaryCOM Implements IDictionaryCOM.JoinValues
            ' Builds a new instance in which every value becomes a String; keys are copied through
            ' Add.
            Dim ret As New DictionaryCOM()
            ' An empty delimiter falls back to ",".
            If String.IsNullOrEmpty(delimiter) Then delimiter = ","

            SyncLock _sync
                If _dict.Count = 0 Then Return ret

                For Each kv As KeyValuePair(Of String, Object) In _dict
                    Dim v As Object = kv.Value
                    If v Is Nothing Then
                        ret.Add(kv.Key, "", False)
                        Continue For
                    End If

                    ' 数组类型
                    If TypeOf v Is Array Then
                        ' Indexes run over dimension 0 from its lower bound, so 1-based VBA arrays
                        ' are read fully. Nothing elements leave an empty slot between delimiters:
                        ' {1, Nothing, 3} gives "1,,3".
                        Dim arr As Array = DirectCast(v, Array)
                        If arr.Length = 0 Then
                            ret.Add(kv.Key, "", False)
                            Continue For
                        End If
                        Dim sb As New Text.StringBuilder()
                        For i As Integer = arr.GetLowerBound(0) To arr.GetUpperBound(0)
                            If i > arr.GetLowerBound(0) Then sb.Append(delimiter)
                            Dim elem As Object = arr.GetValue(i)
                            If elem IsNot Nothing Then sb.Append(elem.ToString())
                        Next
                        ret.Add(kv.Key, sb.ToString(), False)
                        Continue For
                    End If

                    ' ListCOM 类型
                    If TypeOf v Is ListCOM.ListCOM Then
                        ' ListCOM values are read through Count and Item, with the same empty-slot
                        ' rule as arrays.
                        Dim lst As ListCOM.ListCOM = DirectCast(v, ListCOM.ListCOM)
                        If lst.Count = 0 Then
                            ret.Add(kv.Key, "", False)
                            Continue For
                        End If
                        Dim sb As New Text.StringBuilder()
                        For i As Integer = 0 To lst.Count - 1
                            If i > 0 Then sb.Append(delimiter)
                            Dim elem As Object = lst.Item(i)
                            If elem IsNot Nothing Then sb.Append(elem.ToString())
                        Next
                        ret.Add(kv.Key, sb.ToString(), False)
                        Continue For
                    End If

                    ' 其他类型，直接转换为字符串
                    ret.Add(kv.Key, v.ToString(), False)
                Next
            End SyncLock

            Return ret
        End Function

        ''' <summary>
        ''' 从二维数组构建字典，支持单值/多值列、日期等任意类型。
        ''' </summary>
        ''' <param name="data">二维数组，通常来自 Excel Range.Value</param>
        ''' <param name="keyColumns">键列。支持：单列/列号(int/string)、ListCOM(多列)、Range(单列/多列)、逗号分隔字符串</param>
        ''' <param name="valueColumns">
        ''' 值列(可选)。支持：单列/列号、ListCOM(多列)、Range(多列)、逗号分隔字符串
        ''' 不指定时自动选用除键列以外的所有列
        ''' </param>
        ''' <param name="keyDelimiter">组合键的分隔符,默认为"-"</param>
        ''' <param name="valueMode">
        ''' 值取法:
        ''' "first":第一条 | "last":最后一条(默认) | "sum":求和 | "avg":均值
        ''' "max":最大 | "min":最小 | "count":计数 | "join":连接
        ''' 多值列时按列分别聚合
        ''' </param>
        ''' <param name="valueDelimiter">join 模式下多个值之间的分隔符,默认为","</param>
        ''' <param name="addRowIndex">True:附加 key_"__rows" 存行号列表（起始数据行计为 1）</param>
        ''' <example>
        ''' ' 场景:Excel选区 = A1:C10, 第1行为标题(发票号码/公司名称/金额)
        ''' ' 第2行起: 发票号码 | 公司名称 | 金额 | 日期...
        ''' ' 单键 + 其余各列作值 (无需指定valueColumns)
        ''' Dim d As New DictionaryCOM
        ''' d.From2DArray(rng, 1)
        ''' ' 串联键 + 单值列取第一条
        ''' d.From2DArray(rng, Array("A","B"), 3, "-", "first")
        ''' ' 多键 + 多值列 → 键对应整行
        ''' d.From2DArray(rng, "A,B", "C,D,E")
        ''' </example>
        Public Function From2DArray(data As Object,
                           keyColumns As Object,
                           Optional valueColumns As Object = Nothing,
                           Optional keyDelimiter As String = "-",
                           Optional valueMode As String = "last",
                           Optional valueDelimiter As String = ",",
                           Optional addRowIndex As Boolean = False) As DictionaryCOM Implements IDictionaryCOM.From2DArray
            ' Unlike AddRange2D, bad input returns Me silently instead of throwing.
            Dim dataArr As Array = TryCast(data, Array)
            If dataArr Is Nothing OrElse dataArr.Rank <> 2 Then Return Me
            Dim minRow As Integer = dataArr.GetLowerBound(0)
            Dim maxRow As Integer = dataArr.GetUpperBound(0)
            Dim minCol As Integer = dataArr.GetLowerBound(1)
            Dim numCols As Integer = dataArr.GetUpperBound(1) - minCol + 1
            ' Empty delimiters fall back to the defaults rather than gluing parts together.
            If String.IsNullOrEmpty(keyDelimiter) Then keyDelimiter = "-"
            If String.IsNullOrEmpty(valueDelimiter) Then valueDelimiter = ","
            ' The mode is matched case-insensitively. "first" and "last" take the direct path;
            ' every other mode goes through grouping, where unknown names behave like last.
            Dim mode As String = valueMode.ToLower().Trim()
            If mode = "" Then mode = "last"

            ' 自动跳过标题行:若 keyColumns 或 valueColumns 含标题名引用则从第2行开始遍历
            ' (列号如 1 / 3 或列字母不跳行)
            Dim startRow As Integer = If(IsTitleRefMulti(keyColumns) OrElse IsTitleRefMulti(valueColumns), minRow + 1, minRow)

            ' ---- 解析 keyColumns 为列索引列表 ----
            '  keyColumns 直接传入调用者给的值, 不做任何加减偏移
            Dim actualKeyCols As List(Of Integer) = ResolveColumnsMulti(dataArr, keyColumns, numCols)
            ' startRow above skips one row whenever any key or value reference is title-like, by
            ' the same test as AddRange2D. References resolve to 1-based table positions, and if
            ' no key column resolves, nothing is added.
            If actualKeyCols.Count = 0 Then Return Me

            ' ---- 解析 valueColumns 为列索引列表 ----
            ' 不指定时自动取除键列以外的所有列; 指定时直接传入,不加减
            Dim actualValCols As New List(Of Integer)
            ' An omitted valueColumns, or one that resolves to no columns, falls back to every
            ' column not used as a key.
            If valueColumns IsNot Nothing Then
                actualValCols = ResolveColumnsMulti(dataArr, valueColumns, numCols)
            End If
            If actualValCols.Count = 0 Then
                For i As Integer = 1 To numCols
                    If Not actualKeyCols.Contains(i) Then actualValCols.Add(i)
                Next
            End If
            ' If every column is a key column there is nothing to store, so nothing is added.
            If actualValCols.Count = 0 Then Return Me

            ' With one value column the bare cell is stored; with several, an Object() in
            ' value-column order.
            Dim isSingleVal As Boolean = (actualValCols.Count = 1)
            Dim numKeyCols As Integer = actualKeyCols.Count
            Dim numValCols As Integer = actualValCols.Count

            ' ---- 预计算数组列号 ----
            ' GetValue(r, arrCol): arrCol = minCol + (table列号 - 1)
            '   ac: table列号=1 → arrCol=minCol ✔  table列号3 → minCol+2 ✔
            ' 调用者传入的列号本身就是 table 列号(表头内列号), 直接用
            Dim actualKeyArrCols() As Integer = New Integer(numKeyCols - 1) {}
            ' Converts table positions to array indexes: minCol 1 and position 3 give index 3,
            ' while minCol 0 gives 2.
            For i As Integer = 0 To numKeyCols - 1
                actualKeyArrCols(i) = minCol + (actualKeyCols(i) - 1)
            Next
            Dim actualValArrCols() As Integer = New Integer(numValCols - 1) {}
            For i As Integer = 0 To numValCols - 1
                actualValArrCols(i) = minCol + (actualValCols(i) - 1)
            Next

            ' Row lists are tracked only when requested, and their keys compare ignoring case,
            ' like the grouping below.
            Dim addedRowsKeys As Dictionary(Of String, List(Of Integer)) = Nothing
            If addRowIndex Then addedRowsKeys = New Dictionary(Of String, List(Of Integer))(StringComparer.OrdinalIgnoreCase)

            ' ---- 遍历数据 ----
            If mode = "first" OrElse mode = "last" Then
                ' Ignores case regardless of IgnoreCase, so in first mode a later "AB" is skipped
                ' after "ab" even when _dict is case-sensitive.
                Dim addedKeys As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                For r As Integer = startRow To maxRow
                    Dim sb As New Text.StringBuilder()
                    For j As Integer = 0 To numKeyCols - 1
                        If j > 0 Then sb.Append(keyDelimiter)
                        Dim v0 As Object = dataArr.GetValue(r, actualKeyArrCols(j))
                        If v0 IsNot Nothing AndAlso Not IsDBNull(v0) Then sb.Append(v0.ToString())
                    Next
                    ' The composite key joins the cell texts with keyDelimiter, with empty or
                    ' DBNull cells giving empty pieces, then trims. Key cells "X" and empty give
                    ' "X-"; two empty cells give "-", which is not blank and so is kept.
                    Dim keyStr As String = sb.ToString().Trim()
                    If String.IsNullOrEmpty(keyStr) Then Continue For

                    ' Row numbers count from the first data row: with a header at row 1 and
                    ' startRow 2, array row 5 gives 4.
                    Dim ridx As Integer = r - startRow + 1
                    If mode = "first" Then
                        ' First mode keeps the earliest row for a key and ignores later ones. An
                        ' entry already in _dict from an earlier call is still overwritten once.
                        If addedKeys.Add(keyStr) Then
                            _dict(keyStr) = ExtractRowValue(dataArr, r, actualValArrCols, isSingleVal)
                            If addedRowsKeys IsNot Nothing Then
                                Dim lst As New List(Of Integer)()
                                lst.Add(ridx)
                                addedRowsKeys(keyStr) = lst
                            End If
                        End If
                    Else
                        ' Last mode writes every row, so the final row for a key wins and its row
                        ' list is replaced by that single row.
                        addedKeys.Add(keyStr)
                        _dict(keyStr) = ExtractRowValue(dataArr, r, actualValArrCols, isSingleVal)
                        If addedRowsKeys IsNot Nothing Then
                            Dim lst As New List(Of Integer)()
                            lst.Add(ridx)
                            addedRowsKeys(keyStr) = lst
                        End If
                    End If
                Next
            Else
                ' Grouping gathers every row's value cells per key, in row order, before any
                ' aggregation.
                Dim grouped As New Dictionary(Of String, List(Of Object()))(StringComparer.OrdinalIgnoreCase)
                For r As Integer = startRow To maxRow
                    Dim sb As New Text.StringBuilder()
                    For j As Integer = 0 To numKeyCols - 1
                        If j > 0 Then sb.Append(keyDelimiter)
                        Dim v0 As Object = dataArr.GetValue(r, actualKeyArrCols(j))
                        If v0 IsNot Nothing AndAlso Not IsDBNull(v0) Then sb.Append(v0.ToString())
                    Next
                    Dim keyStr As String = sb.ToString().Trim()
                    If String.IsNullOrEmpty(keyStr) Then Continue For

                    ' Each row's value cells are copied into their own array in value-column
                    ' order; aggregation later reads column c of each array.
                    Dim rowVals(numValCols - 1) As Object
                    For c As Integer = 0 To numValCols - 1
                        rowVals(c) = dataArr.GetValue(r, actualValArrCols(c))
                    Next

                    Dim lst As List(Of Object()) = Nothing
                    ' The first row for a key fixes the spelling stored in the dictionary; later
                    ' rows whose keys differ only in case join the same group.
                    If Not grouped.TryGetValue(keyStr, lst) Then
                        lst = New List(Of Object())()
                        grouped(keyStr) = lst
                        If addedRowsKeys IsNot Nothing Then addedRowsKeys(keyStr) = New List(Of Integer)()
                    End If
                    lst.Add(rowVals)
                    ' Group mode lists every row number per key: a key seen in data rows 1, 4 and
                    ' 7 gets [1, 4, 7].
                    If addedRowsKeys IsNot Nothing Then addedRowsKeys(keyStr).Add(r - startRow + 1)
                Next
                For Each kv As KeyValuePair(Of String, List(Of Object())) In grouped
                    Dim k As String = kv.Key : Dim rows As List(Of Object()) = kv.Value
                    ' count stores the number of rows as an Integer and ignores the value columns
                    ' entirely.
                    If mode = "count" Then
                        _dict(k) = rows.Count
                    Else
                        If isSingleVal Then
                            ' With a single value column the aggregate itself is stored; with
                            ' several, an Object() of per-column aggregates.
                            _dict(k) = AggregateColumn(rows, 0, mode, valueDelimiter)
                        Else
                            Dim arr(numValCols - 1) As Object
                            For c As Integer = 0 To numValCols - 1
                                arr(c) = AggregateColumn(rows, c, mode, valueDelimiter)
                            Next
                            _dict(k) = arr
                        End If
                    End If
                Next
            End If

            ' Row lists are written after the data, as key & "__rows" entries holding ListCOM
            ' objects. They are ordinary entries, included in Count and in Keys.
            If addedRowsKeys IsNot Nothing Then
                For Each kv As KeyValuePair(Of String, List(Of Integer)) In addedRowsKeys
                    Dim cl As New ListCOM.ListCOM()
                    For Each ridx As Integer In kv.Value
                        cl.Add(ridx)
                    Next
                    _dict(kv.Key & "__rows") = cl
                Next
            End If

            Return Me
        End Function

        Private Function ExtractRowValue(dataArr As Array, r As Integer, actualValCols() As Integer, isSingleVal As Boolean) As Object
            If isSingleVal Then
                ' A single column returns the cell itself, keeping its type.
                Return dataArr.GetValue(r, actualValCols(0))
            Else
                Dim arr(actualValCols.Length - 1) As Object
                For c As Integer = 0 To actualValCols.Length - 1
                    arr(c) = dataArr.GetValue(r, actualValCols(c))
                Next
                Return arr
            End If
        End Function

        Private Function SumColumn(rows As List(Of Object()), colIdx As Integer) As Double
            Dim sum As Double = 0
            For Each row As Object() In rows
                Dim d As Double
                ' Cells that do not read as numbers are skipped, and a column with no numbers sums
                ' to 0.
                If TryParseNumeric(row(colIdx), d) Then sum += d
            Next
            Return sum
        End Function

        ''' <summary>
        ''' 辅助方法:聚合单列的所有行值(用于分组模式)
        ''' </summary>
        Private Function AggregateColumn(rows As List(Of Object()), colIdx As Integer, mode As String, valueDelimiter As String) As Object
            ' From2DArray has already lower-cased mode, so only lower-case aliases are needed
            ' here.
            Select Case mode
                Case "sum" : Return SumColumn(rows, colIdx)
                Case "avg", "average" : Return AvgColumn(rows, colIdx)
                Case "max", "maximum" : Return MaxColumn(rows, colIdx)
                Case "min", "minimum" : Return MinColumn(rows, colIdx)
                Case "countnums", "countnumbers", "countnum" : Return CountNumsColumn(rows, colIdx)
                Case "product", "prod" : Return ProductColumn(rows, colIdx)
                Case "stddev", "stdev" : Return StdDevColumn(rows, colIdx, isSample:=True)
                Case "stddevp", "stdevp" : Return StdDevColumn(rows, colIdx, isSample:=False)
                Case "var" : Return VarColumn(rows, colIdx, isSample:=True)
                Case "varp" : Return VarColumn(rows, colIdx, isSample:=False)
                Case "join" : Return JoinColumn(rows, colIdx, valueDelimiter)
                ' Unknown modes return the last row's cell for this column, matching last mode.
                ' rows is never empty here, since a group is created only when a row is added to
                ' it.
                Case Else : If rows.Count = 0 Then Return Nothing Else Return rows(rows.Count - 1)(colIdx)
            End Select
        End Function

        ''' <summary>
        ''' 辅助方法:尝试将对象转换为 Double
        ''' </summary>
        Private Function TryParseNumeric(val As Object, ByRef result As Double) As Boolean
            ' Nothing and DBNull are non-numeric rather than zero, so they are left out of sums,
            ' averages and counts.
            If val Is Nothing OrElse IsDBNull(val) Then
                result = 0
                Return False
            End If
            ' Boxed numeric types convert directly without text parsing; a Decimal 2.5 gives 2.5.
            If TypeOf val Is Double Then
                result = DirectCast(val, Double) : Return True
            ElseIf TypeOf val Is Single Then
                result = DirectCast(val, Single) : Return True
            ElseIf TypeOf val Is Integer Then
                result = DirectCast(val, Integer) : Return True
            ElseIf TypeOf val Is Long Then
                result = DirectCast(val, Long) : Return True
            ElseIf TypeOf val Is Decimal Then
                result = Convert.ToDouble(DirectCast(val, Decimal)) : Return True
            ElseIf TypeOf val Is Short Then
                result = DirectCast(val, Short) : Return True
            End If
            ' Other types are judged by their text, using Double.TryParse under the invariant
            ' culture, then the current one. A Boolean's text "True" does not parse, so Booleans
            ' never count as numbers.
            Return Double.TryParse(val.ToString(), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, result) _
                OrElse Double.TryParse(val.ToString(), result)
        End Function

        ''' <summary>
        ''' 辅助方法:收集所有行的数值到 List(Of Double)
        ''' </summary>
        Private Function CollectDoubles(rows As List(Of Object()), colIdx As Integer) As List(Of Double)
            ' Only values that pass TryParseNumeric are collected: 2, "4", "x" and Nothing give
            ' [2, 4].
            Dim ds As New List(Of Double)(rows.Count)
            For Each row As Object() In rows
                Dim d As Double
                If TryParseNumeric(row(colIdx), d) Then ds.Add(d)
            Next
            Return ds
        End Function

        ''' <summary>平均值</summary>
        Private Function AvgColumn(rows As List(Of Object()), colIdx As Integer) As Double
            Dim ds = CollectDoubles(rows, colIdx)
            ' No numbers gives 0, not Nothing; [2, 4] averages to 3.
            If ds.Count = 0 Then Return 0
            Dim sum As Double = 0
            For i As Integer = 0 To ds.Count - 1 : sum += ds(i) : Next
            Return sum / ds.Count
        End Function

        ''' <summary>最大值</summary>
        Private Function MaxColumn(rows As List(Of Object()), colIdx As Integer) As Object
            Dim ds = CollectDoubles(rows, colIdx)
            ' No numbers gives Nothing, unlike avg and sum, which give 0.
            If ds.Count = 0 Then Return Nothing
            Dim m As Double = ds(0)
            For i As Integer = 1 To ds.Count - 1
                If ds(i) > m Then m = ds(i)
            Next
            Return m
        End Function

        ''' <summary>最小值</summary>
        Private Function MinColumn(rows As List(Of Object()), colIdx As Integer) As Object
            Dim ds = CollectDoubles(rows, colIdx)
            If ds.Count = 0 Then Return Nothing
            Dim m As Double = ds(0)
            For i As Integer = 1 To ds.Count - 1
                If ds(i) < m Then m = ds(i)
            Next
            Return m
        End Function

        ''' <summary>计数(仅计算数值)</summary>
        Private Function CountNumsColumn(rows As List(Of Object()), colIdx As Integer) As Integer
            ' Counts numeric cells, not rows; the "count" mode in From2DArray counts rows instead.
            Dim cnt As Integer = 0
            For Each row As Object() In rows
                Dim d As Double
                If TryParseNumeric(row(colIdx), d) Then cnt += 1
            Next
            Return cnt
        End Function

        ''' <summary>连乘(仅乘数值)</summary>
        Private Function ProductColumn(rows As List(Of Object()), colIdx As Integer) As Double
            Dim ds = CollectDoubles(rows, colIdx)
            ' No numbers gives 0 rather than the empty product 1.
            If ds.Count = 0 Then Return 0
            Dim p As Double = 1
            For i As Integer = 0 To ds.Count - 1 : p *= ds(i) : Next
            Return p
        End Function

        ''' <summary>标准差</summary>
        Private Function StdDevColumn(rows As List(Of Object()), colIdx As Integer, isSample As Boolean) As Double
            Dim ds = CollectDoubles(rows, colIdx)
            Dim n As Integer = ds.Count
            If n = 0 Then Return 0
            ' Sample statistics need at least two numbers; with only one, 0 is returned instead of
            ' dividing by zero.
            If isSample AndAlso n < 2 Then Return 0
            Dim sum As Double = 0
            For i As Integer = 0 To n - 1 : sum += ds(i) : Next
            Dim mean As Double = sum / n
            Dim varSum As Double = 0
            For i As Integer = 0 To n - 1
                Dim diff As Double = ds(i) - mean : varSum += diff * diff
            Next
            ' [2, 4] has mean 3 and squared deviations summing to 2. The sample divisor 1 gives √2
            ' ≈ 1.414; the population divisor 2 gives 1.
            Dim divisor As Integer = If(isSample, n - 1, n)
            Return Math.Sqrt(varSum / divisor)
        End Function

        ''' <summary>方差</summary>
        Private Function VarColumn(rows As List(Of Object()), colIdx As Integer, isSample As Boolean) As Double
            Dim ds = CollectDoubles(rows, colIdx)
            Dim n As Integer = ds.Count
            If n = 0 Then Return 0
            ' Same rules as StdDevColumn without the square root: [2, 4] gives 2 for the sample
            ' and 1 for the population.
            If isSample AndAlso n < 2 Then Return 0
            Dim sum As Double = 0
            For i As Integer = 0 To n - 1 : sum += ds(i) : Next
            Dim mean As Double = sum / n
            Dim varSum As Double = 0
            For i As Integer = 0 To n - 1
                Dim diff As Double = ds(i) - mean : varSum += diff * diff
            Next
            Dim divisor As Integer = If(isSample, n - 1, n)
            Return varSum / divisor
        End Function

        ''' <summary>连接</summary>
        Private Function JoinColumn(rows As List(Of Object()), colIdx As Integer, delimiter As String) As String
            ' Empty cells keep their place: "a", Nothing, "b" joined with "," give "a,,b".
            If rows.Count = 0 Then Return ""
            ' A single row yields its text with no delimiter.
            If rows.Count = 1 Then
                Dim v As Object = rows(0)(colIdx)
                Return If(v IsNot Nothing AndAlso Not IsDBNull(v), v.ToString(), "")
            End If
            Dim sb As New Text.StringBuilder()
            For i As Integer = 0 To rows.Count - 1
                If i > 0 Then sb.Append(delimiter)
                Dim v As Object = rows(i)(colIdx)
                If v IsNot Nothing AndAlso Not IsDBNull(v) Then sb.Append(v.ToString())
            Next
            Return sb.ToString()
        End Function

        ''' <summary>
        ''' 判断 keyColumns/valueColumns 是否包含标题名型引用（非纯数字、非列字母）
        ''' </summary>
        Private Function IsTitleRefMulti(cols As Object) As Boolean
            ' Applies the IsTitleRef test to each element of an array, a ListCOM or a
            ' comma-separated string; one title-like element is enough.
            If cols Is Nothing Then Return False
            If TypeOf cols Is Integer OrElse TypeOf cols Is Long OrElse TypeOf cols Is Short Then Return False
            If TypeOf cols Is Array Then
                Dim arr As Array = DirectCast(cols, Array)
                ' Elements are read by flat index from 0 through GetValue, which expects a
                ' one-dimensional array.
                For i As Integer = 0 To arr.Length - 1
                    If IsTitleRef(arr.GetValue(i)) Then Return True
                Next
                Return False
            End If
            If TypeOf cols Is ListCOM.ListCOM Then
                Dim lst As ListCOM.ListCOM = DirectCast(cols, ListCOM.ListCOM)
                ' ListCOM items are read through Item from 1 to Count.
                For i As Integer = 1 To lst.Count
                    If IsTitleRef(lst.Item(i)) Then Return True
                Next
                Return False
            End If
            Dim cs As String = ""
            Try
                cs = cols.ToString().Trim()
            Catch
                Return False
            End Try
            If String.IsNullOrEmpty(cs) Then Return False
            ' Only ASCII commas split here; "A,Name" is a title reference because of "Name".
            If cs.Contains(",") Then
                For Each p As String In cs.Split(","c)
                    If IsTitleRef(p.Trim()) Then Return True
                Next
                Return False
            End If
            Return IsTitleRef(cs)
        End Function

        ''' <summary>
        ''' 将 cols 参数解析为实际的一维列索引数组。
        ''' </summary>
        Private Function ResolveColumnsMulti(dataArr As Array, cols As Object, totalCols As Integer) As List(Of Integer)
            ' Returns 1-based table column positions. Unresolved references are dropped without
            ' any report, and duplicates are kept.
            Dim result As New List(Of Integer)()
            If cols Is Nothing Then Return result

            If TypeOf cols Is Integer OrElse TypeOf cols Is Long OrElse TypeOf cols Is Short Then
                Dim ci As Integer = CInt(cols)
                ' Negative numbers count from the right: with 5 columns, -1 gives 5 and -2 gives
                ' 4. A value of 0 adds nothing.
                If ci > 0 Then
                    result.Add(ci)
                ElseIf ci < 0 Then
                    ' 负数列号: -1=最后一列, -2=倒数第二列...
                    result.Add(totalCols + ci + 1)
                End If
                Return result
            End If

            If TypeOf cols Is Array Then
                Dim arr As Array = DirectCast(cols, Array)
                Dim ac As New ArrayCOM.ArrayCOM()
                For i As Integer = 0 To arr.Length - 1
                    ' Each element goes through ResolveColumnRef, and only results above 0 are
                    ' kept.
                    Dim idx As Integer = ac.ResolveColumnRef(dataArr, arr.GetValue(i))
                    If idx > 0 Then result.Add(idx)
                Next
                Return result
            End If

            If TypeOf cols Is ListCOM.ListCOM Then
                Dim lst As ListCOM.ListCOM = DirectCast(cols, ListCOM.ListCOM)
                Dim ac As New ArrayCOM.ArrayCOM()
                For i As Integer = 1 To lst.Count
                    Dim idx As Integer = ac.ResolveColumnRef(dataArr, lst.Item(i))
                    If idx > 0 Then result.Add(idx)
                Next
                Return result
            End If

            Dim cs As String = ""
            Try
                cs = cols.ToString().Trim()
            Catch
                Return result
            End Try
            If String.IsNullOrEmpty(cs) Then Return result

            ' A comma list is resolved part by part, so "A,C" gives two columns.
            If cs.Contains(",") Then
                Dim ac As New ArrayCOM.ArrayCOM()
                For Each p As String In cs.Split(","c)
                    Dim idx As Integer = ac.ResolveColumnRef(dataArr, p.Trim())
                    If idx > 0 Then result.Add(idx)
                Next
                Return result
            End If

            ' A single reference string is resolved as a whole.
            Dim ac2 As New ArrayCOM.ArrayCOM()
            Dim idx2 As Integer = ac2.ResolveColumnRef(dataArr, cs)
            If idx2 > 0 Then result.Add(idx2)
            Return result
        End Function

        ''' <summary>
        ''' 将字典内容输出为二维数组：第 1 列为键，其后各列为值（值为数组时展开到多列）。
        ''' 与 From2DArray 配套的逆操作，用于展示/中转/计算。
        ''' </summary>
        ''' <param name="includeHeader">是否包含标题行(默认 False)</param>
        ''' <param name="keyTitle">键列标题名(为空时为 "Key")</param>
        ''' <param name="valueTitles">值列标题，逗号分隔如 "Name,Sum,Date"；未提供标题的列为 "Value1","Value2"...</param>
        ''' <returns>二维数组(1 键列 + N 值列, 每行一个键)</returns>
        ''' <example>
        ''' Dim out = d.To2DArray(True, "编号", "金额,名称")
        ''' ' 返回:
        ''' '  [编号, 金额, 名称]
        ''' '  [ 417, 990.0, A公司 ]
        ''' </example>
        Public Function To2DArray(Optional includeHeader As Boolean = False, Optional keyTitle As String = "", Optional valueTitles As String = "") As Object Implements IDictionaryCOM.To2DArray
            ' The whole build runs under _sync, so the width measured in the first pass fits the
            ' rows written in the second.
            SyncLock _sync
                ' 空字典:返回 1 行 1 列(可选标题)
                If _dict.Count = 0 Then
                    ' An empty dictionary gives a 1 × 1 array holding the key title when a header
                    ' is requested, and Nothing otherwise.
                    Dim emptyArr(0, 0) As Object
                    If includeHeader Then
                        emptyArr(0, 0) = If(String.IsNullOrEmpty(keyTitle), "Key", keyTitle)
                    End If
                    Return emptyArr
                End If

                ' 探测最大值列数(取所有数组值中最长的长度)
                Dim maxValueCount As Integer = 1
                ' The width is 1 key column plus the longest array value, at least 1; values
                ' [1,2,3] and "x" give 4 columns.
                For Each kvp As KeyValuePair(Of String, Object) In _dict
                    Dim v As Object = kvp.Value
                    If v Is Nothing Then Continue For
                    If TypeOf v Is Array Then
                        Dim va As Array = DirectCast(v, Array)
                        If va.Length > maxValueCount Then maxValueCount = va.Length
                    End If
                Next

                Dim numCols As Integer = 1 + maxValueCount   ' 1 key 列 + N value 列
                Dim numDataRows As Integer = _dict.Count
                Dim numRows As Integer = If(includeHeader, numDataRows + 1, numDataRows)
                Dim result(numRows - 1, numCols - 1) As Object

                ' ---- 写标题 ----
                If includeHeader Then
                    result(0, 0) = If(String.IsNullOrEmpty(keyTitle), "Key", keyTitle)
                    Dim titles() As String = Nothing
                    ' Titles split on ASCII commas. Extra titles are ignored, and missing ones
                    ' become Value1, Value2 and so on by position.
                    If Not String.IsNullOrEmpty(valueTitles) Then titles = valueTitles.Split(","c)
                    For vi As Integer = 0 To maxValueCount - 1
                        If titles IsNot Nothing AndAlso vi < titles.Length Then
                            result(0, vi + 1) = titles(vi).Trim()
                        Else
                            result(0, vi + 1) = "Value" & (vi + 1).ToString()
                        End If
                    Next
                End If

                ' ---- 写数据 ----
                Dim r As Integer = If(includeHeader, 1, 0)
                ' Rows follow enumeration order. A scalar value fills column 1 and the rest of its
                ' row stays Nothing: key b with "x" gives b, x, Nothing, Nothing.
                For Each kvp As KeyValuePair(Of String, Object) In _dict
                    result(r, 0) = kvp.Key
                    Dim v As Object = kvp.Value
                    If v Is Nothing Then
                        ' 默认空行
                    ElseIf TypeOf v Is Array Then
                        Dim va As Array = DirectCast(v, Array)
                        ' Array elements are read by flat index from 0 through GetValue, which
                        ' expects one-dimensional arrays such as those From2DArray stores.
                        For vc As Integer = 0 To va.Length - 1
                            result(r, vc + 1) = va.GetValue(vc)
                        Next
                    Else
                        result(r, 1) = v
                    End If
                    r += 1
                Next

                Return result
            End SyncLock
        End Function

        ''' <summary>
        ''' 替换所有匹配指定模式的键名 (Ignore Case)
        ''' 正则表达式，不区分大小写。替换后，原值会转移到新键名下。
        ''' </summary>
        ''' <param name="pattern">要匹配的正则表达式模式</param>
        ''' <param name="replacement">替换字符串，支持正则替换语法（如 $1, $2）</param>
        ''' <returns>替换的键数量</returns>
        ''' <remarks>
        ''' 逐步匹配正则表达式，并将键名从匹配的旧名称替换为新名称。
        ''' 值不变，仅键更新。
        ''' </remarks>
        Public Function ReplaceKeys(pattern As String, replacement As String) As Integer Implements IDictionaryCOM.ReplaceKeys
            Dim replacedCount As Integer = 0
            ' An empty pattern renames nothing. The regex always ignores case, whatever IgnoreCase
            ' says, and any exception, including an invalid pattern, ends the method with the
            ' count so far.
            If String.IsNullOrEmpty(pattern) Then Return 0

            Dim keysToReplace As New List(Of KeyValuePair(Of String, String))
            ' Uses the dictionary's own comparer, so two old keys that would produce the same new
            ' key are caught. With "a1" and "a2", pattern "\d" and replacement "", only the first
            ' becomes "a" and the other stays as it is.
            Dim pendingKeys As New HashSet(Of String)(_dict.Comparer)
            Try
                ' 1. 创建正则表达式对象，忽略大小写
                Dim rgx As New Text.RegularExpressions.Regex(pattern, Text.RegularExpressions.RegexOptions.IgnoreCase)

                ' 2. 遍历所有键，确定哪些键需要被替换
                For Each key As String In _dict.Keys
                    ' Matches are only recorded here; renaming inside this loop would change the
                    ' dictionary during enumeration.
                    If rgx.IsMatch(key) Then
                        ' 计算新键名
                        Dim newKey As String = rgx.Replace(key, replacement)

                        ' 确保新键名有效且不与已有的键冲突
                        If Not String.IsNullOrEmpty(newKey) AndAlso Not _dict.ContainsKey(newKey) AndAlso pendingKeys.Add(newKey) Then
                            ' A rename is skipped when the new key is empty, already exists, or is
                            ' already claimed. A result equal to the old key under the comparer,
                            ' such as "abc" to "ABC" in case-insensitive mode, counts as existing
                            ' and is skipped.
                            keysToReplace.Add(New KeyValuePair(Of String, String)(key, newKey))
                        End If
                    End If
                Next

                ' 3. 执行实际的键值转移和删除
                For i As Integer = keysToReplace.Count - 1 To 0 Step -1
                    ' Renames are applied in reverse order of discovery; each one moves the value
                    ' to the new key and drops the old key.
                    Dim kvPair = keysToReplace(i)
                    Dim oldKey As String = kvPair.Key
                    Dim newKey As String = kvPair.Value

                    Dim val As Object = Nothing
                    If _dict.TryGetValue(oldKey, val) Then
                        _dict.Remove(oldKey)     ' 删除旧键
                        _dict(newKey) = val   ' 添加新键和值
                        replacedCount += 1
                    End If
                Next

            Catch ex As Exception
                ' 捕获正则表达式错误
            End Try

            Return replacedCount
        End Function


        ''' <summary>
        ''' 替换所有匹配指定模式的值 (Ignore Case)
        ''' 目前仅支持字符串类型的值进行替换。替换结果为新的值。
        ''' </summary>
        ''' <param name="pattern">要匹配的正则表达式模式</param>
        ''' <param name="replacement">替换字符串</param>
        ''' <returns>替换的值数量</returns>
        ''' <remarks>
        ''' 逐步匹配正则表达式，并将值替换为新的值。如果新值与旧值相同，则不进行替换。
        ''' </remarks>
        Public Function ReplaceValues(pattern As String, replacement As String) As Integer Implements IDictionaryCOM.ReplaceValues
            ' Only String values are rewritten, with a case-insensitive regex; numbers, dates and
            ' arrays are left alone even if their text would match.
            Dim replacedCount As Integer = 0
            If String.IsNullOrEmpty(pattern) Then Return 0

            Try
                ' 1. 创建正则表达式对象，忽略大小写
                Dim rgx As New Text.RegularExpressions.Regex(pattern, Text.RegularExpressions.RegexOptions.IgnoreCase)

                ' 用于存储需要更新的键和新值
                Dim updates As New List(Of KeyValuePair(Of String, String))

                ' The scan and the updates run under one lock, but the updates are gathered first
                ' so _dict is not written while it is being enumerated.
                SyncLock _sync
                    ' 2. 遍历所有键值对，确定哪些值需要被替换
                    For Each kv As KeyValuePair(Of String, Object) In _dict
                        Dim key As String = kv.Key
                        Dim value As Object = kv.Value

                        ' 仅处理字符串类型的值
                        If TypeOf value Is String Then
                            Dim stringValue As String = DirectCast(value, String)

                            If rgx.IsMatch(stringValue) Then
                                ' 计算新值
                                Dim newValue As String = rgx.Replace(stringValue, replacement)

                                ' 只有当值确实发生了变化时，才添加到更新列表
                                If newValue <> stringValue Then
                                    ' Unchanged results are not recorded, so the return value
                                    ' counts only values that actually changed.
                                    updates.Add(New KeyValuePair(Of String, String)(key, newValue))
                                End If
                            End If
                        End If
                    Next

                    ' 3. 执行实际的值替换
                    For Each updatePair In updates
                        _dict(updatePair.Key) = updatePair.Value ' 更新字典中的值
                        replacedCount += 1
                    Next
                End SyncLock

            Catch ex As Exception
                ' 捕获正则表达式错误或其他异常
            End Try

            ' An invalid pattern is swallowed and gives 0.
            Return replacedCount
        End Function


        ' ----------------------------------------------------------------------
#End Region


        ' --- COM 辅助方法：类型转换 ---

        ''' <summary>
        ''' 将一维 COM Object 数组转换为 String() 数组 (用于 AddRange1D)
        ''' </summary>
        Private Function ToStringArray(arrObj As Object) As String()
            ' Nothing means no keys and gives an empty array; only rank-1 arrays are accepted.
            If arrObj Is Nothing Then Return New String() {}
            Dim arr As Array = TryCast(arrObj, Array)
            If arr Is Nothing OrElse arr.Rank <> 1 Then Throw New ArgumentException("Expected a 1D array.")
            Dim l As Integer = arr.GetLowerBound(0)
            Dim u As Integer = arr.GetUpperBound(0)
            Dim n As Integer = u - l + 1
            Dim res(n - 1) As String
            For i As Integer = 0 To n - 1
                ' Reads from the array's own lower bound, so 1-based VBA arrays work. CStr formats
                ' numbers with the current culture.
                res(i) = CStr(arr.GetValue(l + i))
            Next
            Return res
        End Function

        ''' <summary>
        ''' 将一维 COM Object 数组转换为 Object() 数组 (保留原始类型)
        ''' </summary>
        Private Function ToObjectArray(arrObj As Object) As Object()
            ' Same walk as ToStringArray, but each element keeps its original type.
            If arrObj Is Nothing Then Return New Object() {}
            Dim arr As Array = TryCast(arrObj, Array)
            If arr Is Nothing OrElse arr.Rank <> 1 Then Throw New ArgumentException("Expected a 1D array.")
            Dim l As Integer = arr.GetLowerBound(0)
            Dim u As Integer = arr.GetUpperBound(0)
            Dim n As Integer = u - l + 1
            Dim res(n - 1) As Object
            For i As Integer = 0 To n - 1
                res(i) = arr.GetValue(l + i)
            Next
            Return res
        End Function

        ''' <summary>
        ''' 将 COM 兼容对象序列化为 JSON 字符串。支持嵌套结构：字典、数组、列表（递归处理）。
        ''' </summary>
        Private Function SerializeToJson(obj As Object, Optional fieldList As String = "") As String
            ' Recursive: Nothing becomes null, and nested DictionaryCOM, Dictionary and array
            ' values call back into this method without the field list.
            If obj Is Nothing Then
                Return "null"
            End If

            ' Build optional HashSet of allowed fields (if fieldList provided)
            Dim allowedFields As HashSet(Of String) = Nothing
            ' This list also accepts ";" and full-width ";", unlike Values and ToArray. Missing
            ' fields are simply absent, and output order follows the dictionary, not the list.
            If Not String.IsNullOrWhiteSpace(fieldList) Then
                Dim parts As String() = fieldList.Split(New Char() {","c, "，"c, ";"c, "；"c, "|"c}, StringSplitOptions.RemoveEmptyEntries)
                Dim cleaned = parts.Select(Function(s) s.Trim()).Where(Function(s) Not String.IsNullOrEmpty(s))
                allowedFields = New HashSet(Of String)(cleaned, StringComparer.OrdinalIgnoreCase)
            End If

            ' Select Case True takes the first matching branch, so the type checks run top to
            ' bottom; dates and any other type end up as quoted ToString text.
            Select Case True
                Case TypeOf obj Is String
                    Return """" & EscapeJson(CStr(obj)) & """"

                Case TypeOf obj Is Double OrElse TypeOf obj Is Single OrElse TypeOf obj Is Integer OrElse TypeOf obj Is Long OrElse TypeOf obj Is Short OrElse TypeOf obj Is Decimal
                    ' Numbers use the invariant culture, so 1.5 is written "1.5" whatever the
                    ' system's decimal separator.
                    Return Convert.ToString(obj, System.Globalization.CultureInfo.InvariantCulture)

                Case TypeOf obj Is Boolean
                    Return If(CBool(obj), "true", "false")

                Case TypeOf obj Is DictionaryCOM
                    Dim dict As DictionaryCOM = DirectCast(obj, DictionaryCOM)
                    Dim entries As New List(Of String)
                    For Each kvp As KeyValuePair(Of String, Object) In dict._dict
                        ' 如果指定了字段列表，则只包含列出的字段
                        If allowedFields IsNot Nothing AndAlso Not allowedFields.Contains(kvp.Key) Then
                            Continue For
                        End If
                        ' Keys go through the String branch, so they are quoted and escaped like
                        ' values.
                        entries.Add(SerializeToJson(kvp.Key) & ":" & SerializeToJson(kvp.Value))
                    Next
                    Return "{" & String.Join(",", entries) & "}"

                Case TypeOf obj Is Dictionary(Of String, Object)
                    Dim dict As Dictionary(Of String, Object) = DirectCast(obj, Dictionary(Of String, Object))
                    Dim entries As New List(Of String)
                    For Each kvp As KeyValuePair(Of String, Object) In dict
                        If allowedFields IsNot Nothing AndAlso Not allowedFields.Contains(kvp.Key) Then
                            Continue For
                        End If
                        entries.Add(SerializeToJson(kvp.Key) & ":" & SerializeToJson(kvp.Value))
                    Next
                    Return "{" & String.Join(",", entries) & "}"

                Case TypeOf obj Is ListCOM.ListCOM
                    Dim lst As ListCOM.ListCOM = DirectCast(obj, ListCOM.ListCOM)
                    ' ListCOM produces its own JSON, which is inserted as-is.
                    Return lst.ToJson(False)

                Case TypeOf obj Is Array
                    Dim arr As Array = DirectCast(obj, Array)
                    Dim parts As New List(Of String)
                    For i As Integer = 0 To arr.Length - 1
                        ' GetValue with one index works only on one-dimensional arrays; a
                        ' multi-dimensional value throws, and ToJson reports that as
                        ' InvalidOperationException.
                        parts.Add(SerializeToJson(arr.GetValue(i)))
                    Next
                    Return "[" & String.Join(",", parts) & "]"

                Case Else
                    ' 其他类型转为字符串后转义
                    Return """" & EscapeJson(obj.ToString()) & """"
            End Select
        End Function

        ''' <summary>
        ''' JSON 字符串转义
        ''' </summary>
        Private Function EscapeJson(s As String) As String
            ' Nothing and "" pass through unchanged.
            If String.IsNullOrEmpty(s) Then Return s
            ' Backslash must be escaped first. Otherwise the backslashes added for quotes and
            ' control characters would be doubled, and a newline would end up as "\\n".
            Return s.Replace("\", "\\") _
                    .Replace("""", "\""") _
                    .Replace("/", "\/") _
                    .Replace(vbBack, "\b") _
                    .Replace(vbLf, "\n") _
                    .Replace(vbCr, "\r") _
                    .Replace(vbTab, "\t")
        End Function

        ' =====================================================================
        '  DCTo / DCFrom — 统一格式转换入口
        ' =====================================================================

        ''' <summary>
        ''' 以统一的关键字映射规范化输入字符串为内部短码
        ''' </summary>
        Private Shared Function NormalizeDCKeyword(s As String) As String
            ' Maps aliases to one short code. An unknown word comes back trimmed and lower-cased,
            ' so it reaches the Case Else error of DCTo or DCFrom.
            If String.IsNullOrEmpty(s) Then Return ""
            s = s.Trim().ToLowerInvariant()
            Select Case s
                Case "j", "json" : Return "j"
                Case "kv" : Return "kv"
                Case "2d", "array" : Return "2d"
                Case "vba" : Return "vba"
                Case "2dh", "h" : Return "2dh"
                Case "r", "right" : Return "r"
                Case "b", "bottom" : Return "b"
                Case "f", "flat" : Return "f"
                Case "k", "keys" : Return "k"
                Case "kh", "keysh" : Return "kh"
                Case "v", "values" : Return "v"
                Case "vh", "valuesh" : Return "vh"
                Case "kl" : Return "kl"        ' KeysAsList
                Case "vl" : Return "vl"        ' ValuesAsList
                Case "ks" : Return "ks"        ' KeysStr
                Case "vs" : Return "vs"        ' ValuesStr
                Case "is" : Return "is"        ' ItemStr
                Case "2s" : Return "2s"        ' 2 string pairs as keys/values
                Case "2a" : Return "2a"        ' two arrays: keys array + values array -> dict
                Case "dc", "dic" : Return "dc"   ' DictionaryCOM
                Case Else : Return s
            End Select
        End Function

        ''' <summary>
        ''' 统一导出：通过 to_ 参数选择导出格式
        ''' </summary>
        ''' <param name="to_">
        ''' 导出模式（不区分大小写，多种写法均有效）：
        '''   "j"  / "json"       → JSON 字符串                  ToJson
        '''   "kv"                → 键值对字符串                  KeyValueStr(sep_, 换行)
        '''   "2d" / "array"      → 2D 数组（N行×2列）            ToArray
        '''      Excel：Range.value = d_data.DCTo("2d")
        '''   "vba"               → VBA Scripting.Dictionary     ToDictionary
        '''   "2dh" / "h"         → 2D 数组（转置 2行×N列）       ToArray(fieldList, True)
        '''   "r" / "right"       → 横向排列                      ToArray(fieldList, False, "right")
        '''   "b" / "bottom"      → 2N行×1列 纵向排列              ToArray(fieldList, False, "bottom")
        '''   "f" / "flat"        → 键列 + 值列                   To2DArray
        '''   "k"/"kh"/"v"/"vh"/"kl"/"vl"/"ks"/"vs"/"is" → 键/值的数组、列表或字符串
        ''' </param>
        ''' <param name="fieldList">仅部分模式有效：j/2d/2dh/r/b/v/vh/vl 时按字段过滤/排序</param>
        ''' <param name="sep_">ks/vs/is 模式的分隔符；kv 模式的键值分隔符（默认','）</param>
        Public Function DCTo(Optional to_ As String = "2d",
                         Optional fieldList As String = "",
                         Optional sep_ As String = ",") As Object Implements IDictionaryCOM.DCTo
            ' The shared keyword table includes import-only codes (2s, 2a, dc); in DCTo these
            ' reach Case Else and throw.
            Select Case NormalizeDCKeyword(to_)
                ' JSON 字符串
                Case "j"
                    Return ToJson(fieldList)
                Case "2d"
                    ' fieldList applies to j, 2d, 2dh, r, b, v, vh and vl; f, vba and the key
                    ' codes ignore it.
                    Return ToArray(fieldList, False, "")                ' N行×2列
                Case "vba"
                    Return ToDictionary("")             ' vba中一对一接收
                Case "2dh"
                    Return ToArray(fieldList, True, "")                 ' 2行×N列（转置）
                Case "r"
                    Return ToArray(fieldList, False, "right")           ' 横向排列
                Case "b"
                    Return ToArray(fieldList, False, "bottom")          ' 2N行×1列（纵向排列）
                Case "f"
                    Return To2DArray(False, "", "")                     ' 键列 + 值列，数组值展开为多列
                Case "k"
                    Return Keys()                                       ' 一维键数组
                Case "kh"
                    Return Keys(True)                                   ' 1行N列的二维键数组
                Case "v"
                    Return Values(False, fieldList)
                Case "vh"
                    Return Values(True, fieldList)
                Case "kl"
                    Return KeysAsList()
                Case "vl"
                    Return ValuesAsList(fieldList)
                Case "ks"
                    Return KeysStr(sep_)
                Case "vs"
                    Return ValuesStr(sep_)
                Case "is"
                    Return ItemStr(sep_)
                Case "kv"
                    ' Here sep_ separates each key from its value, and pairs are separated by line
                    ' feeds; with the default ",", entries a=1 and b=2 give "a,1" LF "b,2".
                    Return KeyValueStr(sep_, vbLf)
                Case Else
                    ' The message echoes to_ as the caller wrote it, not the normalised code.
                    Throw New ArgumentException("DCTo 不支持的关键字: '" & to_ & "'。有效关键字: j/2d/2dh/r/b/f/k/kh/v/vh/kl/vl/ks/vs/is/kv/vba")
            End Select
        End Function

        ' =====================================================================
        '  DCFrom — 统一导入入口
        ' =====================================================================


        ' ----------------------------------------------------------------------
#Region "DictionaryCOM.cls"
        ''' <summary>
        ''' 统一导入：通过 from_ 参数选择导入格式；不指定时自动识别：
        ''' 字符串首字符为 "{" → json；字符串含 "=" → kv；DictionaryCOM 类型 → dc
        ''' </summary>
        ''' <param name="data">输入数据，类型随 from_ 而定：
        '''   "j"      → String（JSON 字符串，如 "{"a":1}"）
        '''   "kv"     → String（"k=v,k=v" 格式）
        '''   "2s"     → String（key 字符串），extra=String（value 字符串）
        '''   "2a"     → Object()（keys 数组），extra=Object()（values 数组）
        '''   "2d"     → 二维 Object 数组（如 Excel Range.Value），extra="keyCol,valCol" 或 "A|B"(列名,列号,列字母)
        '''   "dc"     → DictionaryCOM 实例（extra 为是否覆盖同名 key）
        '''   "vba"    → VBA Scripting.Dictionary 对象（extra 为是否覆盖同名 key）
        ''' </param>
        ''' <param name="from_">
        ''' 导入来源类型（不区分大小写，多种写法均有效）：
        '''   "j" / "json"    → 解析 JSON 字符串到字典                AddJSON
        '''   "kv"            → 解析 "k=v,k=v" 格式字符串              AddString(strKeyValue:=)
        '''   "2s"            → 两个字符串分别作为 keys 和 values     AddString(strKeys:=, strValues:=)
        '''   "2a"            → extra=values 数组，data=keys 数组      AddRange1D
        '''   "2d"            → extra="keyCol,valCol"，如 "1,2"        AddRange2D
        '''   "dc" / "dic"    → DictionaryCOM 实例合并                 Merge
        '''   "vba"           → VBA Scripting.Dictionary 对象          AddFromVbaDict
        ''' </param>
        ''' <param name="extra">
        '''   "2s" 时为 value 字符串，"2a" 时为 values 数组，"2d" 时为 "keyCol,valCol"（如 "1,2"）
        '''   "dc"/"vba" 时为是否覆盖已有 key 的值 (True/1/yes/overwrite/覆盖 覆盖; False/0/no/skip/跳过 跳过)
        ''' </param>
        ''' <param name="trim_">Trim 值（仅 2s/2a/2d/kv 模式有效）</param>
        Public Function DCFrom(data As Object, Optional from_ As String = "", Optional extra As Object = Nothing, Optional trim_ As Boolean = False) As DictionaryCOM Implements IDictionaryCOM.DCFrom
            Dim kw As String
            ' Auto-detection runs only when from_ is empty, and only for strings and
            ' DictionaryCOM; arrays and Scripting.Dictionary objects always need an explicit
            ' from_.
            If String.IsNullOrEmpty(from_) Then
                ' 自动识别
                If TypeOf data Is String Then
                    Dim s As String = DirectCast(data, String).Trim()
                    ' The text is trimmed before the test, so " {..." counts as JSON; any other
                    ' text containing "=", such as "a=1,b=2", is treated as key=value.
                    If s.StartsWith("{") Then
                        kw = "j"
                    ElseIf s.Contains("=") Then
                        kw = "kv"
                    Else
                        Throw New ArgumentException("DCFrom: 无法自动识别字符串来源，请明确指定 from_（j/kv/2s/2a/2d/dc/vba）")
                    End If
                ElseIf TypeOf data Is DictionaryCOM Then
                    kw = "dc"
                Else
                    Throw New ArgumentException("DCFrom: 无法自动识别来源类型，请明确指定 from_（j/kv/2s/2a/2d/dc/vba）")
                End If
            Else
                kw = NormalizeDCKeyword(from_)
            End If

            Select Case kw
                Case "j"
                    If TypeOf data Is String Then
                        Return AddJSON(DirectCast(data, String))
                    End If
                    Throw New ArgumentException("DCFrom j: data 必须是 JSON 字符串")
                Case "kv"
                    If TypeOf data Is String Then
                        ' Key=value text goes through AddString, which swallows parse errors
                        ' instead of raising them.
                        Return AddString(strKeyValue:=DirectCast(data, String), trimValues:=trim_)
                    End If
                    Throw New ArgumentException("DCFrom kv: data 必须是 'k=v,k=v' 格式字符串")
                Case "2s"
                    ' Two-string mode takes the keys from data and the values from extra.
                    ' Reflection.Missing, which COM passes for an omitted optional argument, is
                    ' treated like Nothing.
                    Return AddString(If(data Is Nothing, "", data.ToString()), If(extra Is Nothing OrElse TypeOf extra Is Reflection.Missing, "", extra.ToString()), "", trim_)
                Case "2a"
                    ' Values are mandatory. If data is Nothing while extra is present, the keys
                    ' become an empty array and AddRange1D's length check fails.
                    If extra Is Nothing OrElse TypeOf extra Is Reflection.Missing Then
                        Throw New ArgumentException("DCFrom 2a: extra 参数必须提供 values 数组")
                    End If
                    Return AddRange1D(data, extra, trim_)
                Case "2d"
                    Dim dataArr As Array = TryCast(data, Array)
                    If dataArr Is Nothing OrElse dataArr.Rank <> 2 Then
                        Throw New ArgumentException("DCFrom 2d: data 必须是二维数组（如 Range.Value）")
                    End If
                    Dim kc As Object = Nothing, vc As Object = Nothing
                    ' extra 是字符串: "keyCol,valCol"，如 "1,2" / "A|B" / "姓名|年龄"
                    If extra IsNot Nothing AndAlso Not TypeOf extra Is Reflection.Missing AndAlso Not String.IsNullOrEmpty(extra.ToString()) Then
                        Dim colStr As String = extra.ToString()
                        ' A "|" anywhere makes "|" the separator, otherwise ",". Only the first
                        ' two parts are used, so "A|B|C" gives key column A and value column B.
                        Dim sep As Char = If(colStr.Contains("|"), "|"c, ","c)
                        Dim colParts As String() = colStr.Split(sep)
                        If colParts.Length >= 2 Then
                            ' References stay strings even when numeric, such as "1" and "2";
                            ' IsTitleRef does not class these as titles, so no header row is
                            ' skipped.
                            kc = colParts(0).Trim()
                            vc = colParts(1).Trim()
                        End If
                    End If
                    If kc Is Nothing OrElse vc Is Nothing Then
                        Throw New ArgumentException("DCFrom 2d: extra 必须是 'keyCol,valCol' 格式，如 '1,2' 或 'A|B' 或 '姓名|年龄'")
                    End If
                    ' Always uses column mode; no argument here reaches AddRange2D's byRow.
                    Return AddRange2D(data, kc, vc, trim_)
                Case "dc"
                    If Not TypeOf data Is DictionaryCOM Then
                        Throw New ArgumentException("DCFrom dc: data 必须是 DictionaryCOM 实例")
                    End If
                    ' overwrite defaults to False, so keys already present keep their values.
                    Dim ow As Boolean = ParseBooleanExtra(extra, False)
                    Return Merge(DirectCast(data, DictionaryCOM), ow)
                Case "vba"
                    Dim ow As Boolean = ParseBooleanExtra(extra, False)
                    ' data is handed on without a type check; an object without Keys and Items
                    ' leaves the dictionary unchanged.
                    Return AddFromVbaDict(data, ow)
                Case Else
                    ' Echoes from_ as given.
                    Throw New ArgumentException("DCFrom 不支持的关键字: '" & from_ & "'。有效关键字: j/kv/2s/2a/2d/dc/vba")
            End Select
        End Function

        ''' <summary>
        ''' extra 参数解析为 Boolean:支持 True/False/1/0/"yes"/"no"/"overwrite"/"skip"/"覆盖"/"跳过"
        ''' </summary>
        Private Shared Function ParseBooleanExtra(extra As Object, defaultVal As Boolean) As Boolean
            ' Missing or Nothing means the default.
            If extra Is Nothing OrElse TypeOf extra Is Reflection.Missing Then Return defaultVal
            If TypeOf extra Is Boolean Then Return CBool(extra)
            ' Whole numbers count as True when non-zero. A Double such as 1.0 is none of the
            ' tested types and falls to the default.
            If TypeOf extra Is Integer OrElse TypeOf extra Is Long OrElse TypeOf extra Is Short Then Return CInt(extra) <> 0
            If TypeOf extra Is String Then
                ' Strings are compared trimmed and lower-cased; any unlisted word, such as
                ' "maybe", gives the default.
                Dim s As String = CStr(extra).Trim().ToLowerInvariant()
                If s = "true" OrElse s = "1" OrElse s = "yes" OrElse s = "overwrite" OrElse s = "覆盖" Then Return True
                If s = "false" OrElse s = "0" OrElse s = "no" OrElse s = "skip" OrElse s = "跳过" Then Return False
            End If
            Return defaultVal
        End Function


        ''' <summary>
        ''' 从 VBA Scripting.Dictionary 批量导入键值对到当前字典（COM 后期绑定，无需引用 Scripting）
        ''' </summary>
        ''' <param name="vbaDict">由 VBA 传入的 CreateObject("Scripting.Dictionary") 或 Nothing（Empty）</param>
        ''' <param name="overwrite">覆盖已有值：True=覆盖，False=跳过（默认 False）</param>
        Public Function AddFromVbaDict(vbaDict As Object, Optional overwrite As Boolean = False) As DictionaryCOM Implements IDictionaryCOM.AddFromVbaDict
            ' Works through late binding: vbaDict needs Keys and Items methods that return arrays,
            ' as Scripting.Dictionary has.
            If vbaDict Is Nothing Then Return Me
            Try
                ' 通过 IDispatch 后期绑定调用 VBA Dictionary 的 Keys / Items
                Dim keysObj As Object = Nothing
                Dim itemsObj As Object = Nothing
                Try
                    ' Each call is guarded separately; a failure leaves the object Nothing, and
                    ' the import then ends quietly below.
                    keysObj = vbaDict.Keys()
                Catch ex As Exception
                End Try
                Try
                    itemsObj = vbaDict.Items()
                Catch ex As Exception
                End Try
                If keysObj Is Nothing OrElse itemsObj Is Nothing Then Return Me

                Dim keysArr As Array = TryCast(keysObj, Array)
                Dim valsArr As Array = TryCast(itemsObj, Array)
                ' Non-array results also end the import quietly, with no change.
                If keysArr Is Nothing OrElse valsArr Is Nothing Then Return Me

                SyncLock _sync
                    ' Pairs are read up to the shorter array, from index 0, matching the 0-based
                    ' arrays that Scripting.Dictionary returns.
                    Dim n As Integer = Math.Min(keysArr.Length, valsArr.Length)
                    For i As Integer = 0 To n - 1
                        Dim k As Object = keysArr.GetValue(i)
                        If k Is Nothing Then Continue For
                        ' Keys are converted with ToString but not trimmed or normalised, so " a "
                        ' is stored with its spaces, unlike with Item and Add; a numeric key 1
                        ' becomes "1".
                        Dim keyStr As String = k.ToString()
                        If String.IsNullOrEmpty(keyStr) Then Continue For
                        Dim v As Object = valsArr.GetValue(i)
                        ' Existence is tested with this dictionary's comparer; without overwrite,
                        ' existing keys keep their values.
                        If overwrite OrElse Not _dict.ContainsKey(keyStr) Then
                            _dict(keyStr) = v
                        End If
                    Next
                End SyncLock
            Catch ex As Exception
                ' 导入失败时静默返回当前实例
            End Try
            ' Errors inside the lock are swallowed, and entries written before a failure stay in
            ' place.
            Return Me
        End Function

        ' ----------------------------------------------------------------------
#End Region

    End Class
End Namespace
