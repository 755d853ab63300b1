' Resizes, searches and converts the element types of arrays passed in from COM callers such as
' VBA, while keeping each array's own lower bounds. ResizeArray checks the rank and then calls a
' one- or two-dimensional resize helper. Each search method validates a one-dimensional array and
' reports hits as offsets from its lower bound, and ExistsValue, FindFirst and FindLast reuse
' IndexOf or LastIndexOf. ConvertArrayType sends each element through ConvertValue, which relies
' on ParseDate and NormalizeDateFormat for date modes. Public COM methods catch any failure and
' rethrow a plain Exception whose message is prefixed with the method name, so the original
' exception type does not reach the caller.
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Text
Imports VelreDex.ListCOM

Namespace ArrayCOM
Partial Public Class ArrayCOM
    Implements IArrayCOM
    ' -------------------------修改数组大小--------------------------------------

    Private Function GetJaggedElementLength(item As Object) As Integer
        ' Returns -1 as a sentinel for anything that is not a ListCOM or a one-dimensional array,
        ' including Nothing and multi-dimensional arrays.
        If item Is Nothing Then
            Return -1
        ElseIf TypeOf item Is ListCOM.ListCOM Then
            Return DirectCast(item, ListCOM.ListCOM).Count
        ElseIf TypeOf item Is Array Then
            Dim arr As Array = DirectCast(item, Array)
            If arr.Rank = 1 Then Return arr.Length
        End If
        Return -1
    End Function

    ''' <summary>
    ''' Index is a zero-based offset; for arrays it is added to the lower bound, so index 0 of an
    ''' array declared 1 To 3 reads element 1. Any other input gives Nothing.
    ''' </summary>
    Private Function GetJaggedElementValue(item As Object, index As Integer) As Object
        If TypeOf item Is ListCOM.ListCOM Then
            Dim list As ListCOM.ListCOM = DirectCast(item, ListCOM.ListCOM)
            Return list(index)
        ElseIf TypeOf item Is Array Then
            Dim arr As Array = DirectCast(item, Array)
            Dim lb As Integer = arr.GetLowerBound(0)
            Return arr.GetValue(lb + index)
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' The resized array is the return value; arr itself is not reassigned here. Only rank 1 and
    ''' rank 2 are handled, and every failure is rethrown as a generic Exception carrying the inner
    ''' message.
    ''' </summary>
    Public Function ResizeArray(ByRef arr As Object, newSize As Object) As Object Implements IArrayCOM.ResizeArray
        Try
            ' 参数检查
            If arr Is Nothing Then
                Throw New ArgumentNullException("arr")
            End If
            Dim inputArray As Array = TryCast(arr, Array)
            If inputArray Is Nothing Then
                Throw New ArgumentException("输入必须是数组")
            End If

            Select Case inputArray.Rank
                Case 1
                    Return Resize1DArray(inputArray, newSize)
                Case 2
                    Return Resize2DArray(inputArray, newSize)
                Case Else
                    Throw New ArgumentException("仅支持一维或二维数组")
            End Select

        Catch ex As Exception
            Throw New System.Exception(String.Format("ResizeArray error: {0}", ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Builds a new array of the same element type and lower bound, then copies the overlapping
    ''' prefix. For example, an array 1 To 5 with newSize 3 becomes 1 To 3 holding the first three
    ''' values, while newSize 7 keeps all five values and leaves two default slots.
    ''' </summary>
    Private Function Resize1DArray(inputArray As Array, newSize As Object) As Array
        Dim newLength As Integer

        ' 转换新大小为整数
        If TypeOf newSize Is Integer OrElse TypeOf newSize Is Long OrElse TypeOf newSize Is Short Then
            ' A Long outside the Integer range makes CInt throw an overflow, which ResizeArray
            ' wraps. Double and other numeric types are not accepted and reach the Else branch.
            newLength = CInt(newSize)
        ElseIf TypeOf newSize Is String Then
            If Not Integer.TryParse(newSize.ToString(), newLength) Then
                Throw New ArgumentException("一维数组的新大小必须是整数")
            End If
        Else
            Throw New ArgumentException("一维数组的新大小必须是整数")
        End If

        If newLength < 0 Then
            Throw New ArgumentOutOfRangeException("newLength")
        End If


        ' 创建新数组
        Dim elementType As Type = inputArray.GetType().GetElementType()
        Dim lbNew As Integer = inputArray.GetLowerBound(0)

        ' Passing the old lower bound keeps VBA-style 1-based arrays 1-based after the resize.
        Dim newArray As Array = Array.CreateInstance(elementType, {newLength}, {lbNew})

        ' 复制元素
        Dim copyLength As Integer = Math.Min(inputArray.Length, newLength)
        If copyLength > 0 Then
            ' Source and destination indices are both lbNew because the two arrays share that
            ' lower bound.
            Array.Copy(inputArray, lbNew, newArray, lbNew, copyLength)
        End If

        Return newArray
    End Function

    ''' <summary>
    ''' newSize can be a number (rows only), a string such as "3x4", "3,4" or "3;4", or an array
    ''' whose first one or two elements give rows and columns. Whenever only rows are given, the
    ''' current column count is kept.
    ''' </summary>
    Private Function Resize2DArray(inputArray As Array, newSize As Object) As Array
        Dim newRows As Integer = 0
        Dim newCols As Integer = 0

        ' 解析新大小
        If TypeOf newSize Is Integer OrElse TypeOf newSize Is Long OrElse TypeOf newSize Is Short Then
            ' 单个数字：调整行数，列数保持不变
            newRows = CInt(newSize)
            newCols = inputArray.GetLength(1)
        ElseIf TypeOf newSize Is String Then
            Dim sizeStr As String = newSize.ToString()
            ' Only a lowercase x is a separator, so "3X4" stays a single part, fails TryParse and
            ' throws. "3x" yields an empty second part, which also fails.
            Dim parts As String() = sizeStr.Split(New Char() {"x"c, ","c, ";"c})

            If parts.Length = 1 Then
                ' 单个数字：调整行数，列数保持不变
                If Not Integer.TryParse(parts(0), newRows) Then
                    Throw New ArgumentException("二维数组的新大小格式不正确")
                End If
                newCols = inputArray.GetLength(1)
            ElseIf parts.Length = 2 Then
                ' 两个数字：行数和列数
                If Not Integer.TryParse(parts(0), newRows) OrElse Not Integer.TryParse(parts(1), newCols) Then
                    Throw New ArgumentException("二维数组的新大小格式不正确")
                End If
            Else
                Throw New ArgumentException("二维数组的新大小格式应为 '行数' 或 '行数x列数'")
            End If
        ElseIf TypeOf newSize Is Array Then
            Dim sizeArray As Array = DirectCast(newSize, Array)
            If sizeArray.Rank = 1 AndAlso sizeArray.Length >= 1 Then
                If sizeArray.Length = 1 Then
                    ' 一个元素：调整行数，列数保持不变
                    newRows = CInt(sizeArray.GetValue(sizeArray.GetLowerBound(0)))
                    newCols = inputArray.GetLength(1)
                ElseIf sizeArray.Length >= 2 Then
                    ' 两个或更多元素：行数和列数
                    newRows = CInt(sizeArray.GetValue(sizeArray.GetLowerBound(0)))
                    ' Elements after the second are ignored. CInt on a non-numeric element throws
                    ' and is wrapped by ResizeArray.
                    newCols = CInt(sizeArray.GetValue(sizeArray.GetLowerBound(0) + 1))
                End If
            Else
                Throw New ArgumentException("二维数组的新大小数组格式不正确")
            End If
        Else
            Throw New ArgumentException("二维数组的新大小格式不正确")
        End If

        If newRows < 0 OrElse newCols < 0 Then
            Throw New ArgumentOutOfRangeException("新大小不能为负数")
        End If


        ' 创建新数组
        Dim elementType As Type = inputArray.GetType().GetElementType()
        Dim lbFirst As Integer = inputArray.GetLowerBound(0)
        Dim lbSecond As Integer = inputArray.GetLowerBound(1)

        ' Both original lower bounds are reused, so a 1-based two-dimensional range stays 1-based
        ' in both dimensions.
        Dim newArray As Array = Array.CreateInstance(elementType, {newRows, newCols}, {lbFirst, lbSecond})

        ' 复制元素（按行优先顺序）
        Dim copyRows As Integer = Math.Min(inputArray.GetLength(0), newRows)
        ' Only the overlapping block is copied. Resizing a 2x5 array to "3x4" copies 2 rows by 4
        ' columns, and the third row is left at the element type's default.
        Dim copyCols As Integer = Math.Min(inputArray.GetLength(1), newCols)

        If copyRows > 0 AndAlso copyCols > 0 Then
            For r As Integer = 0 To copyRows - 1
                Dim oldR As Integer = lbFirst + r
                ' oldR equals newR, and oldC equals newC, because the old and new arrays share
                ' lower bounds; element-by-element copying is needed since Array.Copy works on the
                ' flattened row-major data.
                Dim newR As Integer = lbFirst + r
                For c As Integer = 0 To copyCols - 1
                    Dim oldC As Integer = lbSecond + c
                    Dim newC As Integer = lbSecond + c
                    Dim val As Object = inputArray.GetValue(oldR, oldC)
                    newArray.SetValue(val, newR, newC)
                Next
            Next
        End If

        Return newArray
    End Function

    ' -------------------------数组搜索--------------------------------------


    Public Function IndexOf(ByRef arr As Object, value As Object, Optional startIndex As Integer = -1) As Integer Implements IArrayCOM.IndexOf
        Try
            Dim inputArray As Array = TryCast(arr, Array)
            If inputArray Is Nothing OrElse inputArray.Rank <> 1 Then
                Throw New ArgumentException("仅支持一维数组")
            End If

            Dim lowerBound As Integer = inputArray.GetLowerBound(0)
            Dim upperBound As Integer = inputArray.GetUpperBound(0)

            Dim actualStart As Integer
            If startIndex = -1 Then
                actualStart = lowerBound
            Else
                actualStart = startIndex
            End If
            ' A start outside the array's bounds throws instead of silently clamping, so an empty
            ' array always throws here.
            If actualStart < lowerBound OrElse actualStart > upperBound Then
                Throw New ArgumentOutOfRangeException("startIndex")
            End If

            For i As Integer = actualStart To upperBound
                Dim currentValue As Object = GetArrayValueSafely(inputArray, i, -1)
                ' Object.Equals compares boxed values by type as well as value, so an Integer 1
                ' does not match a Double 1.0 or the string "1".
                If Object.Equals(currentValue, value) Then
                    Return i - lowerBound  ' 返回相对于数组起始索引的偏移量
                End If
            Next

            Return -1  ' 未找到

        Catch ex As Exception
            Throw New System.Exception(String.Format("IndexOf error: {0}", ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Mirrors IndexOf but scans downward from startIndex, or from the upper bound when it is -1,
    ''' and returns the offset of the last match found.
    ''' </summary>
    Public Function LastIndexOf(ByRef arr As Object, value As Object, Optional startIndex As Integer = -1) As Integer Implements IArrayCOM.LastIndexOf
        Try
            Dim inputArray As Array = TryCast(arr, Array)
            If inputArray Is Nothing OrElse inputArray.Rank <> 1 Then
                Throw New ArgumentException("仅支持一维数组")
            End If

            Dim lowerBound As Integer = inputArray.GetLowerBound(0)
            Dim upperBound As Integer = inputArray.GetUpperBound(0)

            Dim actualStart As Integer
            If startIndex = -1 Then
                actualStart = upperBound
            Else
                actualStart = startIndex
            End If
            If actualStart < lowerBound OrElse actualStart > upperBound Then
                Throw New ArgumentOutOfRangeException("startIndex")
            End If

            For i As Integer = actualStart To lowerBound Step -1
                Dim currentValue As Object = GetArrayValueSafely(inputArray, i, -1)
                If Object.Equals(currentValue, value) Then
                    Return i - lowerBound  ' 返回相对于数组起始索引的偏移量
                End If
            Next

            Return -1  ' 未找到

        Catch ex As Exception
            Throw New System.Exception(String.Format("LastIndexOf error: {0}", ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Any validation error raised by IndexOf is wrapped a second time, so the message carries both
    ''' prefixes.
    ''' </summary>
    Public Function ExistsValue(ByRef arr As Object, value As Object) As Boolean Implements IArrayCOM.ExistsValue
        Try
            Return IndexOf(arr, value, -1) >= 0
        Catch ex As Exception
            Throw New System.Exception(String.Format("ExistsValue error: {0}", ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Returns the stored element rather than the argument, turning IndexOf's relative offset back
    ''' into an absolute index. Nothing means no match, which cannot be told apart from a matching
    ''' element that is itself Nothing.
    ''' </summary>
    Public Function FindFirst(ByRef arr As Object, value As Object) As Object Implements IArrayCOM.FindFirst
        Try
            Dim index As Integer = IndexOf(arr, value, -1)
            If index >= 0 Then
                ' DirectCast is safe here because IndexOf has already rejected anything that is
                ' not a one-dimensional array.
                Dim inputArray As Array = DirectCast(arr, Array)
                Dim absoluteIndex As Integer = inputArray.GetLowerBound(0) + index
                Return GetArrayValueSafely(inputArray, absoluteIndex, -1)
            End If
            Return Nothing  ' 未找到
        Catch ex As Exception
            Throw New System.Exception(String.Format("FindFirst error: {0}", ex.Message))
        End Try
    End Function

    Public Function FindLast(ByRef arr As Object, value As Object) As Object Implements IArrayCOM.FindLast
        Try
            Dim index As Integer = LastIndexOf(arr, value, -1)
            If index >= 0 Then
                Dim inputArray As Array = DirectCast(arr, Array)
                Dim absoluteIndex As Integer = inputArray.GetLowerBound(0) + index
                Return GetArrayValueSafely(inputArray, absoluteIndex, -1)
            End If
            Return Nothing  ' 未找到
        Catch ex As Exception
            Throw New System.Exception(String.Format("FindLast error: {0}", ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Collects every element equal to value into a zero-based Object array, which is empty when
    ''' nothing matches.
    ''' </summary>
    Public Function FindAllMatches(ByRef arr As Object, value As Object) As Object Implements IArrayCOM.FindAllMatches
        Try
            Dim inputArray As Array = TryCast(arr, Array)
            If inputArray Is Nothing OrElse inputArray.Rank <> 1 Then
                Throw New ArgumentException("仅支持一维数组")
            End If

            Dim matches As New List(Of Object)()

            Dim lowerBound As Integer = inputArray.GetLowerBound(0)
            Dim upperBound As Integer = inputArray.GetUpperBound(0)

            For i As Integer = lowerBound To upperBound
                Dim currentValue As Object = GetArrayValueSafely(inputArray, i, -1)
                If Object.Equals(currentValue, value) Then
                    matches.Add(currentValue)
                End If
            Next

            Return matches.ToArray()

        Catch ex As Exception
            Throw New Exception(String.Format("FindAllMatches error: {0}", ex.Message))
        End Try
    End Function

    ' -------------------------数组转换--------------------------------------

    Public Function ConvertArrayType(ByRef arr As Object, conversionType As String, Optional columnIndex As Integer = -1, Optional dateFormat As String = "", Optional return2D As Boolean = False, Optional dateFailReturnOriginal As Boolean = True) As Object Implements IArrayCOM.ConvertArrayType
        ' Results are always new zero-based Object arrays whatever the input bounds. Input is
        ' tried as ListCOM, then as a rank-1 or rank-2 Array, then as any IList, in that order.
        Try
            If arr Is Nothing OrElse IsDBNull(arr) OrElse TypeOf arr Is Missing Then
                ' Nothing, DBNull or a Missing optional argument give an empty array instead of an
                ' error.
                Return {}
            End If

            ' conversionType is lowercased once so that ConvertValue can match its lowercase case
            ' labels.
            Dim conv As String = conversionType.ToLowerInvariant()

            Dim list As ListCOM.ListCOM = TryCast(arr, ListCOM.ListCOM)
            If list IsNot Nothing Then
                Dim cnt As Integer = list.Count
                ' With an empty list cnt - 1 is -1, which declares a zero-length array.
                Dim res(cnt - 1) As Object
                For i As Integer = 0 To cnt - 1
                    res(i) = ConvertValue(list(i), conv, dateFormat, dateFailReturnOriginal)
                Next i
                Return res
            End If

            Dim arrIn As Array = TryCast(arr, Array)
            If arrIn IsNot Nothing Then
                If arrIn.Rank = 2 Then
                    If columnIndex < 1 Then
                        Throw New ArgumentException("二维数组必须指定有效的列号（1-based）")
                    End If

                    Dim iLower As Integer = arrIn.GetLowerBound(0)
                    Dim iUpper As Integer = arrIn.GetUpperBound(0)
                    Dim jLower As Integer = arrIn.GetLowerBound(1)
                    Dim jUpper As Integer = arrIn.GetUpperBound(1)

                    ' 验证列有效性（1-based 列号）
                    Dim targetColAbsolute As Integer = jLower + columnIndex - 1
                    If targetColAbsolute < jLower OrElse targetColAbsolute > jUpper Then
                        Throw New ArgumentOutOfRangeException($"列号 {columnIndex} 超出有效范围 [{jLower + 1} - {jUpper + 1}]")
                    End If

                    Dim rowCount As Integer = iUpper - iLower + 1

                    If return2D Then
                        ' 返回二维结果：整个数组结构，但只有指定列被转换
                        Dim result(rowCount - 1, jUpper - jLower) As Object
                        For i As Integer = 0 To rowCount - 1
                            For j As Integer = 0 To jUpper - jLower
                                ' Only the target column is converted; the other cells are copied
                                ' unchanged.
                                If j = targetColAbsolute - jLower Then
                                    result(i, j) = ConvertValue(arrIn.GetValue(iLower + i, jLower + j), conv, dateFormat, dateFailReturnOriginal)
                                Else
                                    result(i, j) = arrIn.GetValue(iLower + i, jLower + j)
                                End If
                            Next
                        Next
                        Return result
                    Else
                        ' 返回一维结果：只包含转换后的指定列
                        Dim result(rowCount - 1) As Object
                        For i As Integer = 0 To rowCount - 1
                            result(i) = ConvertValue(arrIn.GetValue(iLower + i, targetColAbsolute), conv, dateFormat, dateFailReturnOriginal)
                        Next
                        Return result
                    End If
                End If

                If arrIn.Rank = 1 Then
                    Dim lower As Integer = arrIn.GetLowerBound(0)
                    Dim len As Integer = arrIn.Length
                    Dim res(len - 1) As Object
                    For i As Integer = 0 To len - 1
                        res(i) = ConvertValue(arrIn.GetValue(lower + i), conv, dateFormat, dateFailReturnOriginal)
                    Next
                    Return res
                End If
            End If

            ' Reached for non-array collections and for arrays whose rank is neither 1 nor 2,
            ' since Array implements IList.
            Dim listIn As IList = TryCast(arr, IList)
            If listIn IsNot Nothing Then
                Dim cnt As Integer = listIn.Count
                Dim res(cnt - 1) As Object
                For i As Integer = 0 To cnt - 1
                    res(i) = ConvertValue(listIn(i), conv, dateFormat, dateFailReturnOriginal)
                Next
                Return res
            End If

            Throw New ArgumentException("不支持的输入类型，仅支持一维数组、二维数组（需指定列）或 ListCOM")

        Catch ex As Exception
            Throw New System.Exception(String.Format("ConvertArrayType error: {0}", ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Nothing, DBNull and Missing map to a neutral value for each mode, and Nothing for date
    ''' modes. Any conversion that throws returns the original value unchanged, so callers never see
    ''' a conversion error.
    ''' </summary>
    Private Function ConvertValue(val As Object, conversionType As String, Optional dateFormat As String = "",
                                  Optional dateFailReturnOriginal As Boolean = True) As Object
        If val Is Nothing OrElse IsDBNull(val) OrElse TypeOf val Is Missing Then
            Select Case conversionType
                Case "string", "str", "toupper", "tolower", "datestring", "datetimestring"
                    Return ""
                Case "double", "number"
                    Return 0.0
                Case "integer", "int"
                    Return 0
                Case "boolean", "bool"
                    Return False
                Case "date", "datetime"
                    Return Nothing
                Case Else
                    ' Unknown modes pass the value through untouched, both here and in the main
                    ' Select.
                    Return val
            End Select
        End If

        Try
            Select Case conversionType
                Case "string", "str"
                    Return CStr(val)
                Case "double", "number"
                    Return CDbl(val)
                Case "integer", "int"
                    Return CInt(val)
                Case "boolean", "bool"
                    Return CBool(val)
                Case "toupper"
                    Return CStr(val).ToUpper()
                Case "tolower"
                    Return CStr(val).ToLower()
                Case "date", "datetime"
                    Dim d = ParseDate(val)
                    ' When parsing fails, dateFailReturnOriginal decides between the original
                    ' input and Nothing.
                    If d Is Nothing Then Return If(dateFailReturnOriginal, val, Nothing) Else Return d
                Case "datestring"
                    Dim d = ParseDate(val)
                    If d Is Nothing Then Return If(dateFailReturnOriginal, val, "")
                    ' A caller-supplied format goes through NormalizeDateFormat, so VBA-style
                    ' patterns such as "yyyy-mm-dd hh:nn:ss" are read as .NET patterns.
                    Dim fmt As String = If(String.IsNullOrEmpty(dateFormat), "yyyy-MM-dd", NormalizeDateFormat(dateFormat))
                    Return DirectCast(d, Date).ToString(fmt)
                Case "datetimestring"
                    Dim d = ParseDate(val)
                    If d Is Nothing Then Return If(dateFailReturnOriginal, val, "")
                    Dim fmt As String = If(String.IsNullOrEmpty(dateFormat), "yyyy-MM-dd HH:mm:ss", NormalizeDateFormat(dateFormat))
                    Return DirectCast(d, Date).ToString(fmt)
                Case Else
                    Return val
            End Select
        Catch
            Return val
        End Try
    End Function

    ' VBA 调用时可传 "YYYY-MM-DD" 或 "yyyy-MM-dd"，内部统一转换为.NET能接受的"yyyy-MM-dd"，同时避免把分钟 mm 和月 MM 混淆
    Private Function NormalizeDateFormat(fmt As String) As String
        If String.IsNullOrEmpty(fmt) Then Return fmt

        ' 先用占位符替换 nn（分钟）
        Dim tmp As String = fmt.Replace("nn", "\x01")

        ' 时间大小写统一
        tmp = tmp.Replace("hh", "HH")

        Dim sb As New Text.StringBuilder(tmp.Length)
        Dim i As Integer = 0

        While i < tmp.Length
            ' Pairs are consumed two characters at a time, so in "mmmm" the characters are judged
            ' as two separate pairs.
            If i + 1 < tmp.Length AndAlso tmp(i) = "m"c AndAlso tmp(i + 1) = "m"c Then
                ' 向左/向右找最近的日期或时间字母
                Dim leftToken As Char = GetNearestTokenLetter(tmp, i - 1, -1)   ' 向左找
                Dim rightToken As Char = GetNearestTokenLetter(tmp, i + 2, 1)   ' 向右找

                ' 日期环境（y 或 d 在 m 的左边或右边）
                Dim isDateContext As Boolean = leftToken = "y"c OrElse leftToken = "d"c _
                                           OrElse rightToken = "y"c OrElse rightToken = "d"c

                ' 时间环境（h 或 s 在 m 的左边或右边）
                Dim isTimeContext As Boolean = leftToken = "h"c OrElse leftToken = "s"c _
                                           OrElse rightToken = "h"c OrElse rightToken = "s"c

                ' 只有时间环境时为分钟，否则视为月份 → 大写
                If isTimeContext AndAlso Not isDateContext Then
                    sb.Append("mm")
                Else
                    sb.Append("MM")
                End If

                i += 2
            Else
                sb.Append(tmp(i))
                i += 1
            End If
        End While

        Return sb.ToString().Replace("\x01", "mm")
    End Function

    ' ========= 辅助函数：智能找最近的一个“真正的日期/时间字母” =========
    Private Function GetNearestTokenLetter(fmt As String, startPos As Integer, direction As Integer) As Char
        Dim pos As Integer = startPos
        While pos >= 0 AndAlso pos < fmt.Length AndAlso Not Char.IsLetter(fmt(pos))
            pos += direction
        End While
        If pos < 0 OrElse pos >= fmt.Length Then Return " "c

        If direction > 0 Then
            Return Char.ToLower(fmt(pos))           ' 向右第一个有效字母
        Else
            ' 关键：向左时，往回找整个单词（如找到 'h' 前面的 'h' 才是真正的小时）
            Dim wordStart As Integer = pos
            ' Walking left stops at the end of a letter run, so the first letter of that run is
            ' reported, for example the first H of "HH".
            While wordStart > 0 AndAlso Char.IsLetter(fmt(wordStart - 1))
                wordStart -= 1
            End While
            Return Char.ToLower(fmt(wordStart))
        End If
    End Function

    ' 解析各种 VBA/.NET 日期表示（已完全兼容 Excel 序列浮点数）
    Private Function ParseDate(val As Object) As Object
        If TypeOf val Is DateTime Then Return val
        If TypeOf val Is Date Then Return CDate(val)

        Dim s As String = Convert.ToString(val).Trim()
        If String.IsNullOrEmpty(s) Then Return Nothing

        ' 1. 标准字符串解析（最优先）
        Dim d As DateTime
        ' DateTime.TryParse uses the current culture, so ambiguous day/month strings are resolved
        ' by the machine's regional settings before the explicit formats are tried.
        If DateTime.TryParse(s, d) Then Return d

        ' 2. Excel 序列日期
        Dim oa As Double
        If Double.TryParse(s, oa) AndAlso oa > 0 Then
            Try
                ' FromOADate throws for values outside its supported range; swallowing that lets
                ' long digit strings such as an eight-digit yyyyMMdd value fall through to the
                ' exact formats below.
                Return DateTime.FromOADate(oa)
            Catch
            End Try
        End If

        ' 3. 手动尝试几种常见旧格式
        Dim formats = {
        "yyyy-MM-dd", "yyyy/MM/dd", "dd/MM/yyyy", "MM/dd/yyyy",
        "yyyyMMdd", "yyyy年MM月dd日", "yyyy-MM-dd HH:mm:ss", "yyyy/MM/dd HH:mm:ss"
    }
        If DateTime.TryParseExact(s, formats, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, d) Then
            Return d
        End If

        Return Nothing
    End Function
    '用于 pqtoda 一键转换PQ与DA的模块
    ' 返回 T 类型数组，兼容所有常见 VBA 数值/字符串/布尔/日期类型
    <ComVisible(False)>
    Public Function VbaArrayToNet(Of T)(comArray As Object) As T()
        If comArray Is Nothing Then Return New T() {}

        Dim arr As Array = TryCast(comArray, Array)
        If arr Is Nothing OrElse arr.Rank <> 1 Then
            Throw New ArgumentException("仅支持一维 VBA 数组")
        End If

        Dim lb As Integer = arr.GetLowerBound(0)
        Dim count As Integer = arr.Length
        Dim result(count - 1) As T

        For i As Integer = 0 To count - 1
            Dim item As Object = arr.GetValue(lb + i)

            If item IsNot Nothing AndAlso Not Convert.IsDBNull(item) Then
                result(i) = CType(Convert.ChangeType(item, GetType(T)), T)
            Else
                ' 注意：泛型下不能直接写 New T()
                Dim defaultVal As T = Nothing
                result(i) = defaultVal
            End If
        Next

        Return result
    End Function

    <ComVisible(False)>
    Public Function NetArrayToVba(Of T)(netArray As T()) As Object()
        If netArray Is Nothing Then Return New Object() {}
        Return Enumerable.Cast(Of Object)(netArray).ToArray()

    End Function
End Class
End Namespace
