' Declares the COM-visible dual contract for a fluent wrapper around array data. Most members
' return IArrayChain so that calls can be chained one after another. The conversion, statistics,
' lookup and Join members end the chain by returning plain objects, arrays, strings, numbers or
' Booleans. The current data and its shape are read back through read-only properties, and these
' properties are also the only status channel the chaining members leave for LastError and
' HasError.
Imports System.Runtime.InteropServices

Namespace ArrayCOM

    ''' <summary>
    ''' ComVisible, a fixed Guid and InterfaceIsDual expose these members both to late-bound
    ''' IDispatch callers such as VBA and to early-bound vtable callers. Vtable slots follow
    ''' declaration order, so inserting, removing or reordering members, or changing the Guid,
    ''' breaks clients compiled against the current layout.
    ''' </summary>
    <ComVisible(True)>
    <Guid("5813F542-1C18-49E5-8CE5-9562D722C700")>
    <InterfaceType(ComInterfaceType.InterfaceIsDual)>
    Public Interface IArrayChain

        ' ==================== 属性 ====================

        ReadOnly Property Value As Object

        ''' <summary>
        ''' No property here declares a setter, so a COM caller can change the data only through the
        ''' methods below.
        ''' </summary>
        ReadOnly Property Rank As Integer
        ReadOnly Property RowCount As Integer
        ReadOnly Property ColumnCount As Integer
        ReadOnly Property IsEmpty As Boolean
        ''' <summary>
        ''' LastError and HasError are read-only, so a caller checks them between calls rather than
        ''' through the return values of chaining members.
        ''' </summary>
        ReadOnly Property LastError As String
        ReadOnly Property HasError As Boolean

        ' ==================== 赋值方法 ====================

        Function From(data As Object) As IArrayChain  ' 浅拷贝
        Function Load(data As Object) As IArrayChain  ' 深拷贝
        Function Reset(data As Object) As IArrayChain ' 直接赋值

        ' ==================== 数据筛选 ====================

        Function Filter(Optional column As Object = 1, Optional pattern As String = "") As IArrayChain
        ''' <summary>
        ''' The default sortType "ta" matches the tag noted on SortMode.TextAscending, which lists
        ''' td, na and nd beside it.
        ''' </summary>
        Function Sort(Optional columnSpec As String = "", Optional sortType As String = "ta") As IArrayChain
        Function TrimAll() As IArrayChain
        Function RemoveEmptyRows() As IArrayChain
        Function Shuffle() As IArrayChain
        Function Sample(size As Integer) As IArrayChain
        Function Distinct(Optional column As Object = 1) As IArrayChain

        ' ==================== 数据处理 ====================

        Function Replace(oldValue As Object, newValue As Object) As IArrayChain
        ''' <summary>
        ''' GetRow takes an Integer while GetColumn takes Object, so through this signature rows can
        ''' be addressed only by number.
        ''' </summary>
        Function GetColumn(Optional index As Object = 1) As IArrayChain
        Function GetRow(Optional index As Integer = 1) As IArrayChain
        Function Transpose() As IArrayChain
        Function Flatten() As IArrayChain
        Function Range2D(address As String) As IArrayChain

        ' ==================== 结构修改 ====================

        Function AddColumn(Optional data As Object = Nothing, Optional index As Integer = -1) As IArrayChain
        Function AddRow(Optional data As Object = Nothing, Optional index As Integer = -1) As IArrayChain
        Function RemoveColumn(Optional index As Object = 1) As IArrayChain
        Function RemoveRow(Optional index As Integer = 1) As IArrayChain

        ' ==================== 数据转换 ====================

        Function [To1D]() As Object
        ''' <summary>
        ''' To2D returns a rectangular Object(,) and ToJagged an Object(). Through COM these surface
        ''' as SAFEARRAYs of VARIANT, which a VBA caller can assign to a Variant.
        ''' </summary>
        Function To2D() As Object(,)
        Function ToJagged() As Object()
        Function ToJson(Optional hasHeader As Boolean = False) As String
        Function ToJson2D(Optional section As Object = Nothing, Optional titles As Object = Nothing, Optional keyMapping As Object = Nothing,
                             Optional isImport As Boolean = True, Optional extend As Boolean = True) As String

        ' ==================== 统计分析 ====================

        Function Sum(column As Object) As Double
        Function Average(column As Object) As Double
        Function Max(column As Object) As Object
        Function Min(column As Object) As Object
        Function Count() As Integer
        Function IndexOf(value As Object) As Integer

        ' ==================== 调试辅助 ====================

        Function DebugDump(Optional label As String = "[ArrayChain]") As IArrayChain
        ''' <summary>
        ''' The ParamArray lets a COM caller pass a variable number of trailing arguments after the
        ''' action string.
        ''' </summary>
        Function IfThen(condition As Boolean, action As String, ParamArray args() As Object) As IArrayChain
        Function IfEmpty(defaultValue As Object) As IArrayChain

        ' ==================== 便捷方法 ====================

        Function Head(Optional n As Integer = 5) As IArrayChain
        Function Tail(Optional n As Integer = 5) As IArrayChain
        Function Reverse() As IArrayChain
        ''' <summary>
        ''' Row and column selections arrive as strings rather than arrays. An empty colIndices is
        ''' the default.
        ''' </summary>
        Function SliceByIndices(rowIndices As String, Optional colIndices As String = "") As IArrayChain

        ' ==================== 集合运算 ====================

        Function Concat(other As Object) As IArrayChain
        Function ConcatH(other As Object) As IArrayChain
        ''' <summary>
        ''' Join and Join2D end the chain with a String. Join2D defaults to "," between columns and
        ''' vbCrLf between rows.
        ''' </summary>
        Function Join(Optional separator As String = ",") As String
        Function Join2D(Optional colSep As String = ",", Optional rowSep As String = vbCrLf) As String

        ' ==================== 高级查找 ====================

        Function Contains(value As Object) As Boolean
        Function FindFirst(value As Object) As Object
        Function FindLast(value As Object) As Object
        Function FindAll(value As Object) As IArrayChain
        ''' <summary>
        ''' Predicates are passed as Strings because an Automation signature has no delegate
        ''' parameter type. The startIndex default of 0 differs from the 1 used by the index
        ''' defaults above.
        ''' </summary>
        Function FindIndex(predicate As String, Optional startIndex As Integer = 0) As Integer
        Function FindAllIndices(predicate As String) As Object
        Function BinarySearch(value As Object) As Integer

        ' ==================== 集合运算增强 ====================

        Function Intersect(other As Object) As IArrayChain
        Function Except(other As Object) As IArrayChain
        Function Union(other As Object) As IArrayChain

        Function EqualsTo(other As Object, Optional ignoreCase As Boolean = False) As Boolean

        ' ==================== 高级转换 ====================

        Function Map(mode As Integer, param As Object, Optional val As Object = Nothing, Optional keyColumn As Object = 1) As IArrayChain
        Function ConvertType(typeName As String, Optional columnIndex As Object = -1, Optional dateFormat As String = "") As IArrayChain

        ' ==================== 赋值运算 ====================

        Function SetColumn(index As Object, data As Object) As IArrayChain
        Function SetRow(index As Integer, data As Object) As IArrayChain

        ' ==================== 给数组属性 ====================

        Function GetInfo() As Object

        ' ==================== 序列生成 ====================

        Function Sequence(startNum As Double, endNum As Double, Optional stepValue As Double = 1) As IArrayChain

        ' ==================== 正则筛选 ====================

        Function RegexFilter(pattern As String, Optional keyColumn As Object = 1,
                             Optional returnOriginal As Boolean = False, Optional emptyValue As Object = Nothing) As IArrayChain

        ''' <summary>
        ''' op defaults to "=" and value to Nothing, so a bare colSpec call compares against
        ''' Nothing.
        ''' </summary>
        Function Where(colSpec As Object, Optional op As String = "=", Optional value As Object = Nothing, Optional takeNot As Boolean = False,
                           Optional includeHeader As Boolean = False, Optional addRowIndex As Boolean = False) As IArrayChain

        ' ===== ===== 合并行/列（2D）Set Operations ===== =====

        '2D行/列筛选 — Set Operations for 2D data（union, intersect, except ...）
        Function SetOp2D(op As String, with_ As Object, keyCols As Object,
                         Optional returnMode As String = "rows", Optional ignoreCase As Boolean = False) As IArrayChain
        Function GroupBy(groupCol As Object, aggCol As Object, Optional aggType As Object = 0) As IArrayChain
        'aggTypes = 0/"count" 计数(忽略空值), 1/"sum" 求和
        Function GroupByAdvanced(groupCols As Object, aggCols As Object, aggTypes As Object,
                                 Optional addGrandTotal As Boolean = True) As IArrayChain
        ''' <summary>
        ''' expandMode defaults to "same", the same default the query interface uses for its
        ''' expandMode parameter.
        ''' </summary>
        Function Pick(spec As Object, Optional arg As Object = Nothing,
                      Optional includeHeader As Boolean = False,
                      Optional addRowIndex As Boolean = False,
                      Optional returnFirst As Boolean = False,
                      Optional expandJudge As Object = Nothing, Optional expandMode As String = "same",
                      Optional returnMode As String = "") As IArrayChain
        ''' <summary>
        ''' endCol defaults to -1, unlike the 1-based defaults used for single-column members.
        ''' </summary>
        Function GetColumns(startCol As Object, Optional endCol As Object = -1) As IArrayChain
        Function RemoveRows(rowIndices As Object) As IArrayChain
        Function RemoveColumns(colIndices As Object) As IArrayChain
        ''' <summary>
        ''' count has no default here or in InsertColumns, so callers must always say how many rows
        ''' or columns to insert.
        ''' </summary>
        Function InsertRows(rowIndex As Integer, count As Integer, Optional fillValue As Object = Nothing) As IArrayChain
        Function InsertColumns(colIndex As Integer, count As Integer, Optional fillValue As Object = Nothing) As IArrayChain
        ''' <summary>
        ''' The separator defaults to a tab character, and mergeMode to 0.
        ''' </summary>
        Function MergeColumns(mergeCols As Object, Optional separator As String = vbTab, Optional mergeMode As Integer = 0) As IArrayChain
        ''' <summary>
        ''' The trailing underscores in to_ and with_ exist because To and With are Visual Basic
        ''' keywords. The same naming is applied to spec_ and base_.
        ''' </summary>
        Function Cast(to_ As String, Optional spec_ As String = "", Optional base_ As Integer = 0, Optional arg As Object = Nothing) As IArrayChain

        '全列表合并（不拆分）
        Function ConcatList(list As Object) As IArrayChain
        '逐链拼接（每个list元素拆分合并）
        Function ConcatListH(list As Object) As IArrayChain

    End Interface

End Namespace
