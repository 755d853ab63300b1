' Converts, joins, transposes, re-bases, slices and fills arrays passed across COM, bridging VBA's
' 1-based Variant arrays and .NET's 0-based arrays. Most methods take an untyped Object, cast it
' to System.Array and check its rank. They then walk it by offsets from each dimension's lower
' bound, so any base works, and write into a fresh Object array whose bounds are set explicitly.
' Slicing strings go through ParseIndexString, which resolves negative positions with
' ResolveIndexValue and returns 1-based positions that callers add to the source lower bound. Many
' public methods catch every exception and rethrow a plain Exception prefixed with the method
' name, so the original exception type is lost.
Imports System.Runtime.InteropServices


Namespace ArrayCOM
Partial Public Class ArrayCOM
    Implements IArrayCOM


    ''' <summary>
    ''' Copies a one-dimensional array of any lower bound into a new 0-based Object array of the
    ''' same length, turning DBNull elements into Nothing. For example, a VBA array with bounds 1 to
    ''' 3 is read at 1, 2 and 3 and written to result(0) through result(2).
    ''' </summary>
    <ComVisible(True)>
    Public Function VbaArrayToObjectArray(comArray As Object) As Object() Implements IArrayCOM.VbaArrayToObjectArray
        ' A missing array gives an empty array, not Nothing, so callers can always read Length.
        If comArray Is Nothing Then
            Return New Object() {}
        End If

        ' 获取底层 Array 对象
        Dim arr = TryCast(comArray, System.Array)
        ' A non-array argument and a multi-dimensional array both end up here, so both raise the
        ' same ArgumentException.
        If arr Is Nothing OrElse arr.Rank <> 1 Then
            Throw New ArgumentException("仅支持一维 VBA 数组")
        End If

        Dim lowerBound = arr.GetLowerBound(0)
        ' Despite its name this holds the element count, not the upper bound; the loop below runs
        ' from offset 0 to count minus 1.
        Dim upperBound = arr.Length

        ' VB array declarations give the upper index, so count minus 1 yields exactly count slots;
        ' a zero-length source gives an empty array.
        Dim result(upperBound - 1) As Object

        For i = 0 To upperBound - 1
            ' Reading at lowerBound plus the offset maps any source base onto the 0-based result.
            Dim value = arr.GetValue(lowerBound + i)

            ' 关键：处理 VBA 框架封送包装器
            ' 在 .NET 解码阶段，VBA 数组的元素可能是 System.DBNull，未初始化元素则为 null
            ' 我们需要将不兼容的包装器转换为实际值
            ' 处理 dBNULL 和 Empty（null）
            If value Is Nothing OrElse Convert.IsDBNull(value) Then
                result(i) = Nothing
                Continue For
            End If

            ' Every other value, including strings and numbers, is stored by reference with no
            ' conversion.
            result(i) = value
        Next

        Return result
    End Function

    ' 将 .NET 对象数组转换为 VBA 数组
    ' 在 .NET 中，我们只需返回对象数组，COM 封送器会自动将其转换为 VBA 的 Variant 数组
    ' 使用 COM 方法的 ByRef 参数模式时
    Public Function NetArrayToObjectArray(netArray() As Object) As Object() Implements IArrayCOM.NetArrayToObjectArray
        ' Nothing becomes an empty array; any other input is returned as the very same array
        ' instance, so changes made through either reference are seen by both.
        If netArray Is Nothing Then
            Return New Object() {}
        End If

        ' 直接返回对象数组
        ' COM 封送器会处理：Object[] -> SAFEARRAY(VARIANT)
        Return netArray
    End Function

    'NET处理2维数组的优先方案，与VBA不兼容的改动较大，不兼容加载，VBA传来的数组，NET处理前需要降维
    ''' <summary>
    ''' 将任意二维数组转换为 1-based object 数组（VBA 兼容）
    ''' </summary>
    ''' <param name="source">支持：object[,]、object[][]</param>
    ''' <returns>object[,] (1-based)</returns>
    Public Function ToVBA2DArray(source As Object) As Object(,) Implements IArrayCOM.ToVBA2DArray

        ' Nothing in, Nothing out, unlike the 1D converter above, which returns an empty array.
        If source Is Nothing Then Return Nothing

        Dim arr = TryCast(source, Array)
        If arr Is Nothing Then
            ' Any argument that is not an array is rejected before the rank is checked.
            Throw New ArgumentException("source 必须是一维或二维数组")
        End If

        Dim rowCount As Integer
        Dim colCount As Integer

        ' ===== case 1: Object[,]
        If arr.Rank = 2 Then

            ' 快速路径：已经是 1-based
            If arr.GetLowerBound(0) = 1 AndAlso arr.GetLowerBound(1) = 1 Then
                ' When both lower bounds are already 1, the input itself is returned rather than a
                ' copy.
                Return DirectCast(arr, Object(,))
            End If

            ' Lengths rather than upper bounds are used, so sources based at 0 or any other value
            ' give the same result shape.
            rowCount = arr.GetLength(0)
            colCount = arr.GetLength(1)

            ' Array.CreateInstance with lower bounds {1, 1} is how .NET builds a non-zero-based
            ' array, which then reaches VBA with 1-based indexing.
            Dim result As Object(,) = DirectCast(Array.CreateInstance(GetType(Object), New Integer() {rowCount, colCount}, New Integer() {1, 1}), Object(,))

            ' Array.Copy treats both arrays as flat row-major sequences whose indices start at the
            ' first dimension's lower bound. Destination index 1 is therefore result(1,1), and
            ' the source's first lower bound is its first element. Row-major order keeps
            ' every cell in the same row and column.
            Array.Copy(arr, arr.GetLowerBound(0), result, 1, arr.Length)

            ' The copy keeps shape and cell order; only the index base changes, for example a
            ' 0-based 2×3 array's (0,0) lands at (1,1) and (1,2) at (2,3).
            Return result

        End If

        ' ===== case 2: Object[][]
        If arr.Rank = 1 AndAlso arr.GetType().GetElementType().IsArray Then

            ' The jagged branch is taken only for a one-dimensional array whose element type is
            ' itself an array.
            Dim rows = DirectCast(arr, Object()())
            rowCount = rows.Length

            ' An empty jagged input yields an empty 1-based array with no rows and no columns.
            If rowCount = 0 Then Return DirectCast(Array.CreateInstance(GetType(Object), New Integer() {0, 0}, New Integer() {1, 1}), Object(,))

            ' The first row sets the column count; every later row must match it or the check
            ' below throws.
            colCount = rows(0).Length

            ' Rows become the first dimension and columns the second, both starting at 1.
            Dim result As Object(,) = DirectCast(Array.CreateInstance(GetType(Object), New Integer() {rowCount, colCount}, New Integer() {1, 1}), Object(,))

            For i As Integer = 0 To rowCount - 1

                ' Each inner array is read from index 0, so jagged rows are taken as ordinary
                ' 0-based arrays.
                Dim row = rows(i)

                If row.Length <> colCount Then
                    Throw New ArgumentException("锯齿数组每行长度不一致")
                End If

                ' The destination index is a flat row-major position counted from 1. With 3
                ' columns, row i = 1 starts at 1 * 3 + 1 = 4, which is result(2,1).
                Array.Copy(row, 0, result, i * colCount + 1, colCount)

            Next

            Return result

        End If

        ' Reached by a one-dimensional array of non-array elements and by arrays of rank 3 or
        ' more.
        Throw New ArgumentException("不支持的数组类型")

    End Function

    ''' <summary>
    ''' Copies a two-dimensional array of any bounds into a new 0-based Object(,) of the same shape,
    ''' the reverse of ArrayNetToVba.
    ''' </summary>
    Public Function ArrayVbaToNet(vbaArray As Object) As Object(,) Implements IArrayCOM.ArrayVbaToNet

        If vbaArray Is Nothing Then Return Nothing

        ' CType throws an InvalidCastException here for a non-array argument, rather than the
        ' ArgumentException used elsewhere.
        Dim arr = CType(vbaArray, Array)

        ' VBA 参数

        ' 确保输入数组是二维数组
        If arr.Rank <> 2 Then
            Throw New ArgumentException("仅支持二维数组")
        End If

        ' 获取行数和列数
        Dim rowCount = arr.GetLength(0)
        ' Lengths, not bounds, size the result, so a VBA array indexed 1 to 3 by 1 to 2 becomes a
        ' 3×2 array indexed from 0.
        Dim colCount = arr.GetLength(1)

        ' 分配结果数组（.NET array → 0-based）
        Dim result(rowCount - 1, colCount - 1) As Object

        ' 拷贝（二维专属最高效）
        System.Array.Copy(arr, CType(result, Array), arr.Length)

        ' Array.Copy walks both arrays in flat row-major order, so cell (r, c) of the source lands
        ' at (r - lower0, c - lower1) in the result.
        Return result

    End Function

    ''' <summary>
    ''' Builds a 1-based copy of a 0-based Object(,) so VBA can index it from 1, the mirror of
    ''' ArrayVbaToNet.
    ''' </summary>
    Public Function ArrayNetToVba(netArray As Object(,)) As System.Array Implements IArrayCOM.ArrayNetToVba

        ' Nothing is passed straight back instead of raising an error.
        If netArray Is Nothing Then Return Nothing

        ' .NET → VBA 参数
        Dim lens(1) As Integer
        lens(0) = netArray.GetLength(0)        ' 行数
        lens(1) = netArray.GetLength(1)        ' 列数

        Dim bases(1) As Integer
        bases(0) = 1      '行数下标（VBA兼容）
        bases(1) = 1      '列数下标（VBA兼容）

        ' 创建 VBA 兼容的二维数组（从 1 开始）
        Dim result = Array.CreateInstance(GetType(Object), lens, bases)
        ' The flat copy keeps every cell in place: netArray(0,0) becomes result(1,1) and
        ' netArray(2,1) becomes result(3,2).
        Array.Copy(netArray, result, netArray.Length)

        ' The return type is System.Array because an array with non-zero lower bounds cannot be
        ' typed as Object(,) with 0-based indexing.
        Return result

    End Function

    ''' <summary>
    ''' Joins a 2D array into text: cells within a row are joined by columnSeparator and rows by
    ''' rowSeparator. For example {{1,2},{3,4}} with the defaults gives "1,2" and "3,4" separated by
    ''' a CR LF pair.
    ''' </summary>
    Public Function Join2DArray(array As Object, Optional columnSeparator As String = ",", Optional rowSeparator As String = vbCrLf) As String Implements IArrayCOM.Join2DArray
        Try
            ' Nothing yields an empty string rather than an error.
            If array Is Nothing Then Return ""

            Dim lyArray As System.Array = TryCast(array, System.Array)
            If lyArray Is Nothing OrElse lyArray.Rank <> 2 Then
                Throw New ArgumentException("输入必须是二维数组")
            End If

            Dim lowerIdx0 As Integer = lyArray.GetLowerBound(0)
            Dim lowerIdx1 As Integer = lyArray.GetLowerBound(1)
            Dim rowCount As Integer = lyArray.GetLength(0)
            Dim colCount As Integer = lyArray.GetLength(1)

            ' A shape with no rows or no columns gives an empty string, so no separators are
            ' emitted.
            If rowCount = 0 OrElse colCount = 0 Then Return ""

            Dim sb As New List(Of String)

            For r As Integer = 0 To rowCount - 1
                Dim lyLine As New List(Of String)
                For c As Integer = 0 To colCount - 1
                    ' Indices are rebuilt from each dimension's lower bound plus the offset, so
                    ' 0-based and 1-based inputs join the same way.
                    Dim value As Object = GetArrayValueSafely(lyArray, lowerIdx0 + r, lowerIdx1 + c)
                    ' Nothing and DBNull both become empty text, so an empty cell still keeps its
                    ' separator position, for example "1,,3".
                    Dim strValue As String = If(value Is Nothing OrElse value Is DBNull.Value, "", value.ToString())
                    lyLine.Add(strValue)
                Next
                sb.Add(String.Join(columnSeparator, lyLine))
            Next

            Return String.Join(rowSeparator, sb)

        Catch ex As Exception
            ' Every failure, including the rank check above, comes back as a plain Exception whose
            ' message is prefixed with the method name.
            Throw New Exception($"Join2DArray error: {ex.Message}")
        End Try
    End Function

    ''' <summary>
    ''' Joins a 1D array of any lower bound into one string, rendering Nothing and DBNull as empty
    ''' text between separators.
    ''' </summary>
    Public Function Join1DArray(array As Object, Optional separator As String = ",") As String Implements IArrayCOM.Join1DArray
        Try
            If array Is Nothing Then Return ""

            Dim lyArray As System.Array = TryCast(array, System.Array)
            If lyArray Is Nothing OrElse lyArray.Rank <> 1 Then
                Throw New ArgumentException("输入必须是一维数组")
            End If

            Dim lowerIdx As Integer = lyArray.GetLowerBound(0)
            Dim totalLen As Integer = lyArray.Length

            ' A zero-length array returns "" before any separator work.
            If totalLen = 0 Then Return ""

            ' 小数组用String.Join，简单高效
            Dim parts(totalLen - 1) As String
            For i = 0 To totalLen - 1
                ' The second argument -1 selects the one-dimensional read in the shared
                ' GetArrayValueSafely helper used by the 2D join too.
                Dim value As Object = GetArrayValueSafely(lyArray, lowerIdx + i, -1)
                parts(i) = If(value Is Nothing OrElse value Is DBNull.Value, "", value.ToString())
            Next
            Return String.Join(separator, parts)

        Catch ex As Exception
            ' Wraps all errors, so callers see a generic Exception with a prefixed message.
            Throw New Exception($"Join1DArray error: {ex.Message}")
        End Try
    End Function

    ' ==================== 二维数组高级操作 ====================

    ' 转置二维数组（将行和列互换）
    Public Function Transpose2D(ByRef arr As Object) As Object Implements IArrayCOM.Transpose2D
        ' Builds a new array whose rows are the source columns and whose columns are the source
        ' rows, indexed from 1 whatever the source base. The ByRef argument is only read, never
        ' reassigned.
        Try
            ' 确定行列范围
            Dim tyArray As System.Array = TryCast(arr, System.Array)
            If tyArray Is Nothing OrElse tyArray.Rank <> 2 Then
                Throw New ArgumentException("输入必须是二维数组")
            End If

            Dim orgLowerIdx0 As Integer = tyArray.GetLowerBound(0)
            Dim orgUpperIdx0 As Integer = tyArray.GetUpperBound(0)
            Dim orgLowerIdx1 As Integer = tyArray.GetLowerBound(1)
            Dim orgUpperIdx1 As Integer = tyArray.GetUpperBound(1)
            ' Counts come from upper minus lower plus 1, so a source indexed 0..1 by 0..2 gives 2
            ' rows and 3 columns.
            Dim rowCount As Integer = orgUpperIdx0 - orgLowerIdx0 + 1
            Dim colCount As Integer = orgUpperIdx1 - orgLowerIdx1 + 1

            ' An empty dimension on either side gives a 0×0 result instead of a 0×n one.
            If rowCount <= 0 OrElse colCount <= 0 Then Return Create1Based2DArray(0, 0, False)

            ' 创建转置后的数组
            Dim result As System.Array = Create1Based2DArray(colCount, rowCount, False)

            ' Offsets r and c run from 0, so reads add the source lower bounds and writes add 1;
            ' source offset (0,2) of a 2×3 array lands at result(3,1).
            For r As Integer = 0 To rowCount - 1
                For c As Integer = 0 To colCount - 1
                    ' 获取原数组值
                    Dim value As Object = GetArrayValueSafely(tyArray, orgLowerIdx0 + r, orgLowerIdx1 + c)
                    ' 如果是错误值，转为字符串
                    If value IsNot Nothing AndAlso IsError(value) Then value = CStr(value)
                    ' 赋值到转置位置
                    result.SetValue(value, c + 1, r + 1)
                Next
            Next

            ' The result is a fresh array; the source is left unchanged.
            Return result

        Catch ex As Exception
            Throw New Exception($"Transpose2D error: {ex.Message}")
        End Try
    End Function

    ' 转置一维数组为行向量（1行n列）或列向量（n行1列）
    ' 参数：asRow - 如果为True，转换为1行n列；False转换为n行1列
    '       baseIndex - 新数组的起始索引（默认1）
    Public Function Transpose1D(ByRef arr As Object, Optional asRow As Boolean = True, Optional baseIndex As Integer = 1) As Object Implements IArrayCOM.Transpose1D
        ' Turns a 1D array into a 2D row vector (1×n) or column vector (n×1), with both dimensions
        ' starting at baseIndex.
        Try
            ' 获取原数组属性
            Dim tyArray As System.Array = TryCast(arr, System.Array)
            If tyArray Is Nothing OrElse tyArray.Rank <> 1 Then
                Throw New ArgumentException("输入必须是一维数组")
            End If

            Dim orgLowerIdx As Integer = tyArray.GetLowerBound(0)
            Dim orgUpperIdx As Integer = tyArray.GetUpperBound(0)
            ' For a 1-based array with bounds 1..4 this gives 4 elements, read below at offsets
            ' 0..3 from the lower bound.
            Dim elementCount As Integer = orgUpperIdx - orgLowerIdx + 1

            ' An empty input still returns a 2D array, with the fixed dimension kept at 1 so the
            ' result keeps its row or column orientation.
            If elementCount <= 0 Then
                ' 空数组处理
                If asRow Then
                    Return Array.CreateInstance(GetType(Object), New Integer() {1, 0}, New Integer() {baseIndex, baseIndex})
                Else
                    Return Array.CreateInstance(GetType(Object), New Integer() {0, 1}, New Integer() {baseIndex, baseIndex})
                End If
            End If

            ' Filled by exactly one of the two branches below, chosen by asRow.
            Dim result As System.Array

            ' For {a, b, c} with baseIndex 1, the row form places them at (1,1), (1,2), (1,3); the
            ' column form below uses (1,1), (2,1), (3,1).
            If asRow Then
                ' 转换为1行n列（行向量）
                result = Array.CreateInstance(GetType(Object), New Integer() {1, elementCount}, New Integer() {baseIndex, baseIndex})
                For i As Integer = 0 To elementCount - 1
                    ' 获取原数组值
                    Dim value As Object = tyArray.GetValue(orgLowerIdx + i)
                    ' 如果是错误值，转为字符串
                    If value IsNot Nothing AndAlso IsError(value) Then value = CStr(value)
                    ' 赋值到转置位置
                    result.SetValue(value, baseIndex, baseIndex + i)
                Next
            Else
                ' 转换为n行1列（列向量）
                result = Array.CreateInstance(GetType(Object), New Integer() {elementCount, 1}, New Integer() {baseIndex, baseIndex})
                For i As Integer = 0 To elementCount - 1
                    ' 获取原数组值
                    Dim value As Object = tyArray.GetValue(orgLowerIdx + i)
                    ' 如果是错误值，转为字符串
                    If value IsNot Nothing AndAlso IsError(value) Then value = CStr(value)
                    ' 赋值到转置位置
                    result.SetValue(value, baseIndex + i, baseIndex)
                Next
            End If

            ' Any baseIndex is accepted, so the result may be 0-based, 1-based or some other base
            ' in both dimensions.
            Return result

        Catch ex As Exception
            Throw New Exception($"Transpose1D error: {ex.Message}")
        End Try
    End Function


    ' 一维数组转为列向量（方便JSON封送，1列n行）
    Public Function Array1DToColumn(ByRef arr As Object, Optional baseIndex As Integer = 0) As Object Implements IArrayCOM.Array1DToColumn
        ' Defaults to base 0, unlike Array1DToRow's base 1, so the two wrappers give differently
        ' based results when called without baseIndex.
        Try
            ' A failure inside Transpose1D is wrapped twice, giving a message such as
            ' "Array1DToColumn error: Transpose1D error: ...".
            Return Transpose1D(arr, asRow:=False, baseIndex:=baseIndex)
        Catch ex As Exception
            Throw New Exception($"Array1DToColumn error: {ex.Message}")
        End Try
    End Function

    ''' <summary>
    ''' Row-vector counterpart of Array1DToColumn with a default base of 1.
    ''' </summary>
    Public Function Array1DToRow(ByRef arr As Object, Optional baseIndex As Integer = 1) As Object Implements IArrayCOM.Array1DToRow
        Try
            Return Transpose1D(arr, asRow:=True, baseIndex:=baseIndex)
        Catch ex As Exception
            Throw New Exception($"Array1DToRow error: {ex.Message}")
        End Try
    End Function

    ''' <summary>
    ''' Copies a 1D or 2D array so that every dimension starts at newBase, keeping each element at
    ''' the same offset from the start.
    ''' </summary>
    Public Function ResetArrayBounds(ByRef arr As Object, Optional newBase As Integer = 0) As Object Implements IArrayCOM.ResetArrayBounds
        Try
            ' Nothing and non-array values both fail this cast and get the same error.
            Dim tyArray As System.Array = TryCast(arr, System.Array)
            If tyArray Is Nothing Then
                Throw New ArgumentException("输入必须是数组")
            End If

            Dim rank As Integer = tyArray.Rank

            ' 一维数组处理
            If rank = 1 Then
                ' 如果已经是目标索引，直接返回（避免不必要的拷贝）
                If tyArray.GetLowerBound(0) = newBase Then
                    ' Already at the target base, the input itself is returned rather than a copy,
                    ' so later writes to the result also change the original.
                    Return tyArray
                End If

                Dim orgLowerIdx As Integer = tyArray.GetLowerBound(0)
                Dim elementCount As Integer = tyArray.GetLength(0)
                ' The copy always has Object elements, whatever the source's element type.
                Dim result As System.Array = Array.CreateInstance(GetType(Object), _
                                                                  {elementCount}, _
                                                                  {newBase})

                ' 逐元素复制（安全但不够高效）
                For i As Integer = 0 To elementCount - 1
                    ' Reading at the old lower bound plus i and writing at newBase plus i moves a
                    ' 1-based {a, b} to a 0-based {a, b} with a at index 0.
                    Dim value As Object = tyArray.GetValue(orgLowerIdx + i)
                    ' 如果是错误值，转为字符串
                    If value IsNot Nothing AndAlso IsError(value) Then value = CStr(value)
                    ' 赋值到新数组（保持元素相对位置）
                    result.SetValue(value, newBase + i)
                Next

                Return result

            ElseIf rank = 2 Then
                ' 二维数组处理
                '检查是否已为目标索引
                If tyArray.GetLowerBound(0) = newBase AndAlso tyArray.GetLowerBound(1) = newBase Then
                    ' Skips the copy only when both dimensions already start at newBase; a mix of
                    ' bases is always copied.
                    Return tyArray
                End If

                Dim orgRowLower As Integer = tyArray.GetLowerBound(0)
                Dim orgColLower As Integer = tyArray.GetLowerBound(1)
                Dim rowCount As Integer = tyArray.GetLength(0)
                Dim colCount As Integer = tyArray.GetLength(1)
                ' Both dimensions get the same newBase, so a result can never have mixed bases.
                Dim result As System.Array = Array.CreateInstance(GetType(Object), _
                                                                  {rowCount, colCount}, _
                                                                  {newBase, newBase})

                For r As Integer = 0 To rowCount - 1
                    For c As Integer = 0 To colCount - 1
                        ' 获取原数组值
                        Dim value As Object = tyArray.GetValue(orgRowLower + r, orgColLower + c)
                        ' 如果是错误值，转为字符串
                        If value IsNot Nothing AndAlso IsError(value) Then value = CStr(value)
                        ' 赋值到新数组（保持相对位置）
                        result.SetValue(value, newBase + r, newBase + c)
                    Next
                Next

                ' Shape is kept; only index origins change, so source (lowerRow + r, lowerCol + c)
                ' becomes (newBase + r, newBase + c).
                Return result
            Else
                ' Arrays of rank 3 or more are refused here, and the message is then wrapped by
                ' the Catch below.
                Throw New ArgumentException("仅支持一维或二维数组的下标重置")
            End If

        Catch ex As Exception
            Throw New Exception($"ResetArrayBounds error: {ex.Message}")
        End Try
    End Function

    ' 辅助函数：解析索引字符串，支持冒号范围和逗号分隔
    Private Function ParseIndexString(indexStr As String, maxIndex As Integer) As List(Of Integer)
        ' Turns an index spec into a list of distinct 1-based positions in first-seen order. For
        ' example with maxIndex 5, "2:-2,1,3" gives 2, 3, 4 from the range, then 1, and the
        ' repeated 3 is skipped.
        Dim indices As New List(Of Integer)

        ' 如果索引为空，返回所有索引
        If String.IsNullOrWhiteSpace(indexStr) Then
            ' Null, empty or whitespace-only specs select every position from 1 to maxIndex.
            Dim position As Integer
            For position = 1 To maxIndex : indices.Add(position) :Next
            Return indices
        End If

        Dim trimmed As String = indexStr.Trim()

        ' 整行给个冒号，确定取所有行
        If trimmed = ":" Then
            Dim position As Integer
            For position = 1 To maxIndex : indices.Add(position) :Next
            Return indices
        End If

        ' 存储已添加的索引，避免重复
        Dim addedIndices As New HashSet(Of Integer)

        ' 按逗号分割各个部分
        Dim parts() As String = trimmed.Split(","c)

        For Each part In parts
            part = part.Trim()

            ' Empty pieces from doubled or trailing commas, such as "1,,3," are ignored instead of
            ' failing.
            If String.IsNullOrEmpty(part) Then
                Continue For
            End If

            ' 检查是否包含冒号（范围表示法）
            If part.Contains(":") Then
                ' Only the first two pieces are read, so any text after a second colon is ignored.
                Dim rangeParts() As String = part.Split(":"c)

                ' 解析起始索引（默认从1开始）
                Dim startIdx As Integer = 1
                ' An empty start such as ":3" keeps the default 1, so ":3" means positions 1 to 3.
                If rangeParts.Length >= 1 AndAlso rangeParts(0).Trim() <> "" Then
                    startIdx = ResolveIndexValue(rangeParts(0).Trim(), maxIndex)
                End If

                ' 解析结束索引（默认到maxIndex）
                Dim endIdx As Integer = maxIndex
                ' An empty end such as "2:" runs to maxIndex.
                If rangeParts.Length >= 2 AndAlso rangeParts(1).Trim() <> "" Then
                    Dim endStr As String = rangeParts(1).Trim()
                    Dim actualEnd As Integer = ResolveIndexValue(endStr, maxIndex)
                    endIdx = actualEnd
                End If

                ' 验证范围
                If startIdx < 1 Then startIdx = 1
                If endIdx > maxIndex Then endIdx = maxIndex
                ' A reversed range such as "4:2" adds nothing rather than counting down.
                If endIdx < startIdx Then Continue For

                ' 生成范围内的所有索引
                For idx = startIdx To endIdx
                    If addedIndices.Add(idx) Then
                        indices.Add(idx)
                    End If
                Next

            Else
                ' 单个索引
                Dim idx As Integer = ResolveIndexValue(part, maxIndex)
                ' Single indices that resolve outside 1..maxIndex, such as 0 or 9 when maxIndex is
                ' 5, are silently dropped rather than clamped.
                If idx >= 1 AndAlso idx <= maxIndex AndAlso addedIndices.Add(idx) Then
                    indices.Add(idx)
                End If
            End If
        Next

        ' The result can be empty when every part is out of range, and callers check for that.
        Return indices
    End Function

    ''' <summary>
    ''' Parses one index; a negative number counts from the end, so with maxIndex 5, -1 gives 5 and
    ''' -2 gives 4. Positive values pass through unchecked, and range checks are left to the caller.
    ''' </summary>
    Private Function ResolveIndexValue(s As String, maxIndex As Integer) As Integer
        Dim i As Integer
        If Not Integer.TryParse(s, i) Then
            ' Any non-integer text, including decimals, fails the whole spec with an
            ' ArgumentException.
            Throw New ArgumentException($"索引必须为整数：{s}")
        End If
        ' VBA 风格负索引：-1 表示最后一个
        If i < 0 Then
            ' Values below -maxIndex resolve to 0 or less; for example -6 with maxIndex 5 gives 0,
            ' which callers then drop or clamp.
            i = maxIndex + i + 1
        End If
        Return i
    End Function


    ''' <summary>
    ''' Picks elements of a 1D array by an index spec of 1-based positions, whatever the array's own
    ''' base, and returns a new array that keeps the source lower bound.
    ''' </summary>
    Public Function Slice1DByIndices(ByRef arr As Object, indices As String) As Object Implements IArrayCOM.Slice1DByIndices
        Try
            ' 参数校验
            Dim tyArray As System.Array = TryCast(arr, System.Array)
            If tyArray Is Nothing OrElse tyArray.Rank <> 1 Then
                Throw New ArgumentException("输入必须是一维数组")
            End If

            Dim arrayLowerBound As Integer = tyArray.GetLowerBound(0)
            Dim arrayUpperBound As Integer = tyArray.GetUpperBound(0)
            Dim arrayLength As Integer = arrayUpperBound - arrayLowerBound + 1

            ' A blank spec returns a full copy with the source lower bound rather than the same
            ' instance.
            If String.IsNullOrWhiteSpace(indices) Then
                Dim lyArrayClone = Array.CreateInstance(GetType(Object), {arrayLength}, {arrayLowerBound})
                Array.Copy(tyArray, lyArrayClone, arrayLength)
                Return lyArrayClone
            End If

            ' 解析索引字符串，支持冒号范围和逗号分隔
            Dim indexList As List(Of Integer) = ParseIndexString(indices, arrayLength)

            ' An empty selection gives an empty array that still carries the source lower bound.
            If indexList.Count = 0 Then Return Array.CreateInstance(GetType(Object), New Integer() {0}, New Integer() {arrayLowerBound})

            ' 创建切片数组（使用原数组的下标基数）
            Dim lyArraySliced As System.Array = Array.CreateInstance(GetType(Object), New Integer() {indexList.Count}, New Integer() {arrayLowerBound})

            ' 尝试保持原数组的下标基数
            For i As Integer = 0 To indexList.Count - 1
                ' Positions are counted from 1, so on a 0-based source the spec "2,4" reads
                ' indices 1 and 3 into result(0) and result(1).
                Dim originalIndex As Integer = arrayLowerBound + (indexList(i) - 1)  ' 将1-based索引转为原数组下标
                ' Results are packed from the source lower bound in spec order, so "3,1" reverses
                ' those two elements.
                lyArraySliced.SetValue(GetArrayValueSafely(tyArray, originalIndex, -1), arrayLowerBound + i)
            Next

            Return lyArraySliced

        Catch ex As Exception
            Throw New Exception($"Slice1DByIndices error: {ex.Message}")
        End Try
    End Function


    ' 根据索引选择二维数组的子集（返回1-based数组）
    ' 参数说明:
    '   arr - 原二维数组
    '   rowIndices - 行索引，支持冒号范围 "1:3" 或逗号分隔 "1,3,5"（如果为空或":"，则选择所有行）
    '   colIndices - 列索引（可选） - 可以是索引、范围或列名数组
    ' 返回: 一个新的1-based二维数组，只包含指定的行列
    Public Function Slice2DByIndices(ByRef arr As Object,
                                    Optional rowIndices As String = "",
                                    Optional colIndices As Object = "") As Object Implements IArrayCOM.Slice2DByIndices
        ' Selects a subset of rows and columns from a 2D array into a new 1-based array, with rows
        ' given by an index spec string and columns given by any value ResolveColumnsForArray
        ' accepts.
        Try
            Dim lySourceArray As System.Array = TryCast(arr, System.Array)
            If lySourceArray Is Nothing OrElse lySourceArray.Rank <> 2 Then
                Throw New ArgumentException("输入必须是二维数组")
            End If

            Dim sourceRowLower As Integer = lySourceArray.GetLowerBound(0)
            Dim sourceRowUpper As Integer = lySourceArray.GetUpperBound(0)
            Dim sourceColLower As Integer = lySourceArray.GetLowerBound(1)
            Dim sourceColUpper As Integer = lySourceArray.GetUpperBound(1)

            ' Counts give the maxIndex used to resolve negative and open-ended indices,
            ' independent of the source base.
            Dim sourceRowCount As Integer = sourceRowUpper - sourceRowLower + 1
            Dim sourceColCount As Integer = sourceColUpper - sourceColLower + 1

            ' 特殊情况：如果没有索引过滤指示，返回原数组
            Dim isEmptyRowIdx As Boolean = String.IsNullOrWhiteSpace(rowIndices)
            ' Only Nothing or a blank string counts as "no column filter"; any other value, such
            ' as an array, goes to ResolveColumnsForArray.
            Dim isEmptyColIdx As Boolean = (colIndices Is Nothing OrElse (TypeOf colIndices Is String AndAlso String.IsNullOrWhiteSpace(DirectCast(colIndices, String))))
            If isEmptyRowIdx AndAlso isEmptyColIdx Then
                ' With no filter at all, the same array instance is returned, not a copy, so edits
                ' to the result also change the source.
                Return arr '返回原数组
            End If

            ' ===== 冒号范围优化路径 =====
            ' 检测：如果行索引是纯 "start:end" 范围（无逗号），用高效直接拷贝
            ' This fast path applies only when colIndices is empty/null (select all columns)
            ' and rowIndices contains only a simple "start:end" range (no commas).
            If isEmptyColIdx AndAlso (Not isEmptyRowIdx) Then
                Dim rowStr = rowIndices.Trim()
                ' The fast path handles only one "start:end" range with no comma, where duplicates
                ' and reordering cannot occur.
                If (Not rowStr.Contains(",")) AndAlso rowStr.Contains(":") Then
                    Dim parts = rowStr.Split(":"c)
                    Dim startIdx As Integer = 1
                    Dim endIdx As Integer = sourceRowCount
                    ' Resolved the same way as ParseIndexString, so with 10 rows "-3:" gives start
                    ' 8 and end 10, that is 3 rows.
                    If parts.Length >= 1 AndAlso parts(0).Trim() <> "" Then startIdx = ResolveIndexValue(parts(0).Trim(), sourceRowCount)
                    If parts.Length >= 2 AndAlso parts(1).Trim() <> "" Then
                        Dim endStr = parts(1).Trim()
                        Dim actualEnd = ResolveIndexValue(endStr, sourceRowCount)
                        endIdx = actualEnd
                    End If
                    ' 边界校验（防越界）
                    If startIdx < 1 Then startIdx = 1
                    If endIdx > sourceRowCount Then endIdx = sourceRowCount
                    ' A reversed range skips the fast path and reaches the general path, where
                    ' ParseIndexString also yields no rows and a 0×0 result is returned.
                    If endIdx >= startIdx Then
                        Dim resultRowCount As Integer = endIdx - startIdx + 1
                        Dim resultArr As System.Array = Create1Based2DArray(resultRowCount, sourceColCount, False)
                        ' 按列批量拷贝（内存连续，高效）
                        Dim srcRowOffset As Integer = sourceRowLower + startIdx - 1
                        For ri As Integer = 0 To resultRowCount - 1
                            Dim srcR As Integer = srcRowOffset + ri
                            Dim dstR As Integer = ri + 1
                            For ci As Integer = 0 To sourceColCount - 1
                                ' Every column is copied, and the destination is 1-based in both
                                ' dimensions.
                                resultArr.SetValue(lySourceArray.GetValue(srcR, sourceColLower + ci), dstR, ci + 1)
                            Next
                        Next
                        Return resultArr
                    End If
                End If
            End If

            ' ===== 通用路径（支持逗号分隔/范围混合，及列子集）=====
            ' 解析行索引
            Dim rowIndexList As New List(Of Integer)
            ' The general path runs for comma lists, column filters and reversed ranges.
            If isEmptyRowIdx Then
                ' 未指定行筛选条件：选择所有行
                Dim rowNo As Integer
                For rowNo = 1 To sourceRowCount : rowIndexList.Add(rowNo) : Next
            Else
                ' Rows may come back reordered or partly dropped as ParseIndexString allows, and
                ' the result follows that order.
                rowIndexList = ParseIndexString(rowIndices, sourceRowCount)
            End If

            ' 解析列索引列表 - 支持多种指定方式
            Dim colIndexList As New List(Of Integer)
            If isEmptyColIdx Then
                ' 未指定列筛选条件：选择所有列
                Dim colNo As Integer
                For colNo = 1 To sourceColCount : colIndexList.Add(colNo) : Next
            Else
                ' Column positions are expected to be 1-based, since they are offset from the
                ' source column lower bound below.
                colIndexList = ResolveColumnsForArray(lySourceArray, colIndices)
            End If


            ' 如果没有符合条件的行列，返回空数组
            If rowIndexList.Count = 0 OrElse colIndexList.Count = 0 Then
                ' An empty selection in either dimension returns 0×0, losing the count of the
                ' other dimension.
                Return Create1Based2DArray(0, 0, False)
            End If

            ' 创建结果数组（1-based）
            Dim resultArray As System.Array = Create1Based2DArray(rowIndexList.Count, colIndexList.Count, False)

            ' 填充结果数组
            For resultR As Integer = 0 To rowIndexList.Count - 1
                ' Row positions from the lists are 1-based, so subtracting 1 and adding the lower
                ' bound gives the real source index.
                Dim sourceR As Integer = sourceRowLower + (rowIndexList(resultR) - 1)  ' 行索引从1开始
                For resultC As Integer = 0 To colIndexList.Count - 1
                    Dim sourceC As Integer = sourceColLower + (colIndexList(resultC) - 1)  ' 列索引从1开始
                    Dim value As Object = lySourceArray.GetValue(sourceR, sourceC)
                    resultArray.SetValue(value, resultR + 1, resultC + 1)  ' 结果数组从1开始
                Next
            Next

            ' Values are copied by reference; reference-type cells point to the same objects as
            ' the source.
            Return resultArray

        Catch ex As Exception
            Throw New Exception($"Slice2DByIndices error: {ex.Message}")
        End Try
    End Function

    ''' <summary>
    ''' Returns the first n elements of a 1D array, or the first n rows with every column of a 2D
    ''' array. n is clamped to 0..length, so n = 20 on a 7-element array takes 7.
    ''' </summary>
    Public Function Head(data As Object, Optional n As Integer = 5) As Object Implements IArrayCOM.Head
        ' Nothing returns Nothing, and exceptions here are not wrapped, unlike the Try-based
        ' methods.
        If data Is Nothing Then Return Nothing

        Dim arr = TryCast(data, Array)
        If arr Is Nothing Then Throw New ArgumentException("输入必须是数组")

        If arr.Rank = 1 Then
            Dim lowerIdx = arr.GetLowerBound(0)
            Dim length = arr.GetUpperBound(0) - lowerIdx + 1
            Dim take = Math.Min(Math.Max(n, 0), length)
            ' An empty 1D result keeps the source lower bound, matching the non-empty case below.
            If take = 0 Then Return Array.CreateInstance(GetType(Object), New Integer() {0}, New Integer() {lowerIdx})
            ' A 1D result keeps the source lower bound, so element k stays at the same index it
            ' had in the source.
            Dim result = Array.CreateInstance(GetType(Object), {take}, {lowerIdx})
            For i As Integer = 0 To take - 1
                result.SetValue(GetArrayValueSafely(arr, lowerIdx + i, -1), lowerIdx + i)
            Next
            Return result
        ElseIf arr.Rank = 2 Then
            Dim rowLower = arr.GetLowerBound(0)
            Dim rowUpper = arr.GetUpperBound(0)
            Dim colLower = arr.GetLowerBound(1)
            ' Despite the name this is the upper bound of the column dimension, used only to
            ' compute colCount.
            Dim total_col = arr.GetUpperBound(1)
            Dim rowCount = rowUpper - rowLower + 1
            Dim colCount = total_col - colLower + 1
            Dim take = Math.Min(Math.Max(n, 0), rowCount)
            ' Even an empty 2D result keeps the column count, giving a 0-row array with the
            ' source's column count.
            If take = 0 Then Return Create1Based2DArray(0, colCount, False)
            Dim result = Create1Based2DArray(take, colCount, False)
            For i As Integer = 0 To take - 1
                For j As Integer = 0 To colCount - 1
                    ' 2D results are always 1-based, whatever the source base.
                    result.SetValue(GetArrayValueSafely(arr, rowLower + i, colLower + j), i + 1, j + 1)
                Next
            Next
            Return result
        Else
            Throw New ArgumentException("仅支持一维或二维数组")
        End If
    End Function

    ''' <summary>
    ''' Returns the last n elements or rows, clamped like Head, placed from the source lower bound
    ''' in 1D and from 1 in 2D.
    ''' </summary>
    Public Function Tail(data As Object, Optional n As Integer = 5) As Object Implements IArrayCOM.Tail
        If data Is Nothing Then Return Nothing

        Dim arr = TryCast(data, Array)
        If arr Is Nothing Then Throw New ArgumentException("输入必须是数组")

        If arr.Rank = 1 Then
            Dim lowerIdx = arr.GetLowerBound(0)
            Dim length = arr.GetUpperBound(0) - lowerIdx + 1
            Dim take = Math.Min(Math.Max(n, 0), length)
            If take = 0 Then Return Array.CreateInstance(GetType(Object), New Integer() {0}, New Integer() {lowerIdx})
            Dim result = Array.CreateInstance(GetType(Object), {take}, {lowerIdx})
            ' The starting offset skips the leading elements; for 7 elements and n = 3, start is 4
            ' and offsets 4, 5 and 6 are read.
            Dim start = length - take
            For i As Integer = 0 To take - 1
                ' Copied elements are re-packed from the lower bound, so the tail of a 1-based
                ' array starts again at index 1.
                result.SetValue(GetArrayValueSafely(arr, lowerIdx + start + i, -1), lowerIdx + i)
            Next
            Return result
        ElseIf arr.Rank = 2 Then
            Dim rowLower = arr.GetLowerBound(0)
            Dim rowUpper = arr.GetUpperBound(0)
            Dim colLower = arr.GetLowerBound(1)
            Dim total_col = arr.GetUpperBound(1)
            Dim rowCount = rowUpper - rowLower + 1
            Dim colCount = total_col - colLower + 1
            Dim take = Math.Min(Math.Max(n, 0), rowCount)
            ' A take of 0 still keeps the column count, as in Head.
            If take = 0 Then Return Create1Based2DArray(0, colCount, False)
            Dim result = Create1Based2DArray(take, colCount, False)
            ' For 10 rows and n = 4, start is 6 and rows at offsets 6 to 9 become result rows 1 to
            ' 4.
            Dim start = rowCount - take
            For i As Integer = 0 To take - 1
                For j As Integer = 0 To colCount - 1
                    result.SetValue(GetArrayValueSafely(arr, rowLower + start + i, colLower + j), i + 1, j + 1)
                Next
            Next
            Return result
        Else
            Throw New ArgumentException("仅支持一维或二维数组")
        End If
    End Function

    ''' <summary>
    ''' Builds a 0-based 1D array of the given length, either all set to fillValue or, when
    ''' startValue and fillValue are both numeric, as an arithmetic series with fillValue as the
    ''' step.
    ''' </summary>
    Public Function FillArray(length As Integer, fillValue As Object, Optional startValue As Object = Nothing) As Object Implements IArrayCOM.FillArray
        Try
            ' Zero or negative lengths give an empty array rather than an error.
            If length <= 0 Then Return Array.CreateInstance(GetType(Object), 0)

            Dim result(length - 1) As Object

            ' A series needs a non-Nothing startValue and IsNumeric on both values; otherwise
            ' fillValue is copied into every cell.
            If startValue IsNot Nothing AndAlso IsNumeric(startValue) AndAlso IsNumeric(fillValue) Then
                ' 递增模式（例如填充 1, 2, 3, ...）
                Dim start As Double = Convert.ToDouble(startValue)
                Dim step_value As Double = Convert.ToDouble(fillValue)
                For i = 0 To length - 1
                    ' Values are Doubles, for example length 4, step 2, start 1 gives 1, 3, 5, 7.
                    result(i) = start + i * step_value
                Next
            Else
                ' 常量填充
                For i = 0 To length - 1
                    ' For a reference-type fillValue, every cell holds the same object.
                    result(i) = fillValue
                Next
            End If

            Return result
        Catch ex As Exception
            Throw New Exception($"FillArray error: {ex.Message}")
        End Try
    End Function

    ' 创建新的空二维数组（1-based）
    ' 参数说明:
    '   rows - 行数
    '   cols - 列数
    '   fillValue - 填充值
    ' 返回: 一个新的1-based二维数组
    Public Function FillArray2D(rows As Integer, cols As Integer, fillValue As Object) As Object Implements IArrayCOM.FillArray2D
        ' Creates a rows×cols array indexed from 1 with every cell set to fillValue.
        Try
            ' A non-positive count in either dimension gives a 0×0 array, so a 3×0 request loses
            ' its row count.
            If rows <= 0 OrElse cols <= 0 Then
                Return Create1Based2DArray(0, 0, False)
            End If

            Dim result As System.Array = Create1Based2DArray(rows, cols, False)
            ' Loops run from 1 to match the 1-based result, for example rows 2 and cols 3 set
            ' (1,1) through (2,3).
            For row = 1 To rows
                For col = 1 To cols
                    result.SetValue(fillValue, row, col)
                Next
            Next

            Return result
        Catch ex As Exception
            ' All failures are wrapped in a plain Exception with a prefixed message.
            Throw New Exception($"FillArray2D error: {ex.Message}")
        End Try
    End Function

    ' ==================== 批量对象创建函数 ====================

    ' 批量创建指定数量的 DictionaryCOM 实例
    ' 返回值：包含 count 个 DictionaryCOM 对象的数组
    Public Function CreateDictionaries(count As Integer) As Object Implements IArrayCOM.CreateDictionaries
        ' Zero or negative counts give an empty array instead of an error.
        If count <= 0 Then Return New Object() {}

        Dim result(count - 1) As Object
        For i = 0 To count - 1
            ' Each slot gets its own new DictionaryCOM, so the objects share no state.
            result(i) = New Global.VelreDex.DictionaryCOM.DictionaryCOM()
        Next
        Return result
    End Function


End Class
End Namespace
