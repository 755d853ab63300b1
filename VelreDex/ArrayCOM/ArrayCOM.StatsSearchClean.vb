' Provides array helpers for a COM-facing class: statistics, pattern search, binary search,
' sampling, shuffling and cleanup for one- and two-dimensional arrays, plus a column editor for 2D
' arrays, jagged arrays and nested ListCOM lists. Most public methods cast the Object argument to
' Array, check its rank, and read elements through GetArrayValueSafely or GetValue using the
' array's own lower bounds, so 0-based and 1-based arrays are both accepted. Array results are new
' arrays or clones, and the ByRef inputs are never reassigned. The methods wrapped in Try blocks
' rethrow any failure as a plain Exception whose message is prefixed with the method name, so the
' original exception type is not kept. SetArrayColumn hands a flat one-dimensional array to
' Process1DArrayUnified and handles every other shape through the Unified* container helpers.
Imports Microsoft.VisualBasic.FileIO
Imports System.Data.Common
Imports System.Diagnostics.Eventing.Reader
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Drawing.Text
Imports System.Net.Sockets
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Text.RegularExpressions ' 确保命名空间已引入
Imports System.Windows.Forms
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports iTextSharp.text.xml.simpleparser
Imports Newtonsoft.Json
Imports SuperSocket.ClientEngine
Imports System.Management
Imports WebSocket4Net
Imports System.Math

Namespace ArrayCOM
    Partial Public Class ArrayCOM

#Region "数据处理"

        ''' <summary>
        ''' Builds one key per row from the key columns, giving a 0-based Object array with one
        ''' entry per source row in source order. With a single key column the raw cell values are
        ''' returned. With several key columns, each row's ValueToKey strings are joined into one
        ''' string. Input that is not a 2D array, or a key spec that ResolveColumnsForArray turns
        ''' into no columns, yields an empty Object array. Resolved column numbers are treated as
        ''' counted from 1 relative to the column lower bound.
        ''' </summary>
        Private Function ExtractKeyColumnValues(arr2D As Object, keyCols As Object) As Object
            Dim arr As Array = TryCast(arr2D, Array)

#Region "验证输入"
            If arr Is Nothing OrElse arr.Rank <> 2 Then
                Return New Object() {}
            End If
#End Region

#Region "解析键列索引"
            Dim keyColsList As List(Of Integer) = ResolveColumnsForArray(arr, keyCols)
            If keyColsList.Count = 0 Then Return New Object() {}
#End Region

            ' 优化：如果只有1个主键列，直接返回该列的值数组

#Region "提取单列"
            If keyColsList.Count = 1 Then
                ' With a column lower bound of 1, key column 3 reads real column 3. With a 0-based
                ' array, the same key column reads real column 2.
                Dim keyColInt As Integer = keyColsList(0)

                Dim rowLowerBound = arr.GetLowerBound(0)
                Dim rowUpperBound = arr.GetUpperBound(0)
                Dim colLowerBound = arr.GetLowerBound(1)

                Dim result = New List(Of Object)()
                For rowIdx = rowLowerBound To rowUpperBound
                    ' 直接添加单个值
                    result.Add(GetArrayValueSafely(arr, rowIdx, colLowerBound + keyColInt - 1))
                Next

                Return result.ToArray()
            End If
#End Region

            ' 多主键：将多主键组合成字符串作为键
            Dim rowLowerBound2 = arr.GetLowerBound(0)
            Dim rowUpperBound2 = arr.GetUpperBound(0)
            Dim colLowerBound2 = arr.GetLowerBound(1)

            Dim result_multi = New List(Of Object)()
            For rowIdx = rowLowerBound2 To rowUpperBound2
                ' The null-character separator keeps combinations such as ("ab","c") and
                ' ("a","bc") distinct, as long as no ValueToKey result itself contains a null
                ' character.
                Dim keyValues = New List(Of String)()

                For Each keyColInt As Integer In keyColsList
                    Dim value = GetArrayValueSafely(arr, rowIdx, colLowerBound2 + keyColInt - 1)
                    ' 转换为字符串表示
                    keyValues.Add(ValueToKey(value))
                Next

                ' 按主键值组合成一个键字符串，使用null分隔符
                result_multi.Add(String.Join(ControlChars.NullChar, keyValues))
            Next

            Return result_multi.ToArray()
        End Function

        ''' <summary>
        ''' Returns a shuffled copy of a one-dimensional array. The swaps act on a Clone, which
        ''' keeps the element type and lower bound but copies references shallowly, so the input
        ''' keeps its order. No seed is given to Random, so an order cannot be reproduced between
        ''' calls. Empty and single-element arrays come back as unchanged copies because the loop
        ''' body never runs.
        ''' </summary>
        Public Function Shuffle1D(ByRef arr As Object) As Object Implements IArrayCOM.Shuffle1D

            Try
                Dim inputArr As Array = TryCast(arr, Array)
                If inputArr Is Nothing OrElse inputArr.Rank <> 1 Then
                    Throw New ArgumentException("输入必须是一维数组")
                End If

                Dim lowerBound As Integer = inputArr.GetLowerBound(0)
                Dim length As Integer = inputArr.Length

                ' 创建新数组并复制原数组数据
                Dim newArr As Array = CType(inputArr.Clone(), Array)
                Dim rng As New Random()

                ' Fisher-Yates 洗牌算法 - 直接在新数组上操作
                For i As Integer = length - 1 To 1 Step -1
                    ' This is Fisher-Yates: slot i swaps with a random j in 0..i inclusive (Next
                    ' excludes its upper bound, hence i + 1). For length 4 the loop visits i = 3,
                    ' 2, 1, and the offsets are shifted by lowerBound before reading or writing.
                    Dim j As Integer = rng.Next(0, i + 1)

                    ' 直接交换元素
                    Dim temp As Object = newArr.GetValue(lowerBound + i)
                    newArr.SetValue(newArr.GetValue(lowerBound + j), lowerBound + i)
                    newArr.SetValue(temp, lowerBound + j)
                Next

                Return newArr

            Catch ex As Exception
                Throw New Exception(String.Format("Shuffle1D error: {0}", ex.Message))
            End Try
        End Function

        ''' <summary>
        ''' Shuffles only the order of the rows of a 2D array, keeping each row's cells together.
        ''' The result is always a new array written from index 1 in both dimensions, whatever the
        ''' input's bounds. A permutation of real row indices is built first. Output row i + 1 then
        ''' copies input row rowIndices(i) cell by cell through GetArrayValueSafely.
        ''' </summary>
        Public Function Shuffle2DRows(ByRef arr As Object) As Object Implements IArrayCOM.Shuffle2DRows

            Try
                Dim inputArr As Array = TryCast(arr, Array)
                If inputArr Is Nothing OrElse inputArr.Rank <> 2 Then
                    Throw New ArgumentException("输入必须是二维数组")
                End If

                Dim rowLowerBound As Integer = inputArr.GetLowerBound(0)
                Dim rowUpperBound As Integer = inputArr.GetUpperBound(0)
                Dim colLowerBound As Integer = inputArr.GetLowerBound(1)
                Dim colUpperBound As Integer = inputArr.GetUpperBound(1)
                Dim rowCount As Integer = rowUpperBound - rowLowerBound + 1
                Dim colCount As Integer = colUpperBound - colLowerBound + 1

                ' 创建行索引数组用于打乱顺序
                Dim rowIndices(0 To rowCount - 1) As Integer
                Dim rng As Random
                Dim newArr As Array
                Dim r As Integer
                ' rowIndices holds real row indices offset by rowLowerBound, so rows 1..3 of a
                ' 1-based array start as {1, 2, 3} before the shuffle.
                For r = 0 To rowCount - 1
                    rowIndices(r) = rowLowerBound + r
                Next

                ' Fisher-Yates 洗牌算法来打乱行索引
                rng = New Random()
                Dim p As Integer, q As Integer, temp As Integer
                For p = rowCount - 1 To 1 Step -1
                    q = rng.Next(0, p + 1)
                    temp = rowIndices(p)
                    rowIndices(p) = rowIndices(q)
                    rowIndices(q) = temp
                Next

                ' 使用Create1Based2DArray创建新的1基索引数组
                newArr = Create1Based2DArray(rowCount, colCount, False)

                ' 按打乱后的顺序复制数据到新1基索引数组
                For i As Integer = 0 To rowCount - 1
                    ' 复制整行数据
                    For j As Integer = 0 To colCount - 1
                        ' 从原数组获取数据
                        Dim value As Object = GetArrayValueSafely(inputArr, rowIndices(i), colLowerBound + j)
                        ' 写入新数组（1基）
                        newArr.SetValue(value, i + 1, j + 1)
                    Next
                Next

                Return newArr

            Catch ex As Exception
                Throw New Exception(String.Format("Shuffle2DRows error: {0}", ex.Message))
            End Try
        End Function

        ''' <summary>
        ''' Draws sampleSize elements from a 1D array into a new 0-based Object array. With
        ''' allowDuplicate, each draw is independent, so the result may be longer than the input and
        ''' may repeat values. Without it, the size is capped at the input length and no position is
        ''' drawn twice. A zero or negative size returns an empty Object array before any other
        ''' work.
        ''' </summary>
        Public Function Sample1D(ByRef arr As Object, sampleSize As Integer, Optional allowDuplicate As Boolean = False) As Object Implements IArrayCOM.Sample1D
            Try
                Dim inputArr As Array = TryCast(arr, Array)
                If inputArr Is Nothing OrElse inputArr.Rank <> 1 Then
                    Throw New ArgumentException("输入必须是一维数组")
                End If

                If Not (sampleSize > 0) Then
                    Return Array.CreateInstance(GetType(Object), 0)
                End If

                Dim lowerBound As Integer = inputArr.GetLowerBound(0)
                Dim length As Integer = inputArr.Length
                Dim resultArr As Object()
                Dim rng As Random
                Dim i As Integer, randomIndex As Integer

                ' 允许重复抽样（有放回抽样）
                If allowDuplicate Then
                    ' 有放回抽样：sampleSize可以大于length
                    resultArr = New Object(0 To sampleSize - 1) {}
                    rng = New Random()

                    For i = 0 To sampleSize - 1
                        ' Next(0, length) yields offsets 0..length-1, which are shifted by
                        ' lowerBound so non-zero-based arrays are read at real indices.
                        randomIndex = rng.Next(0, length)
                        resultArr(i) = GetArrayValueSafely(inputArr, lowerBound + randomIndex, -1)
                    Next

                    Return resultArr
                End If

                ' 无放回抽样
                If sampleSize > length Then
                    ' 如果请求的样本数大于数组长度，则使用整个数组
                    sampleSize = length
                End If

                ' 创建索引数组并打乱以进行无替换采样
                Dim sampleIndices(0 To length - 1) As Integer
                Dim rng2 As Random
                Dim sampleResult As Object()
                Dim idx As Integer
                For idx = 0 To length - 1
                    sampleIndices(idx) = idx
                Next

                ' 打乱索引
                rng2 = New Random()
                Dim i2 As Integer, j As Integer, temp As Integer
                ' This is a partial Fisher-Yates that settles only the last sampleSize slots, each
                ' by swapping in a random index from the still-unchosen front part. For length 5
                ' and sampleSize 2, the loop runs i2 = 4 then 3, and the chosen positions end up
                ' in sampleIndices(4) and sampleIndices(3).
                For i2 = length - 1 To length - sampleSize Step -1
                    j = rng2.Next(0, i2 + 1)
                    temp = sampleIndices(i2)
                    sampleIndices(i2) = sampleIndices(j)
                    sampleIndices(j) = temp
                Next

                ' 收集采样结果
                sampleResult = New Object(0 To sampleSize - 1) {}
                For k As Integer = 0 To sampleSize - 1
                    ' The settled tail is read from the end backwards, so sampleResult(0) comes
                    ' from sampleIndices(length - 1). When sampleSize equals length, every element
                    ' appears exactly once in shuffled order.
                    sampleResult(k) = GetArrayValueSafely(inputArr, lowerBound + sampleIndices(length - 1 - k), -1)
                Next

                Return sampleResult

            Catch ex As Exception
                Throw New Exception(String.Format("Sample1D error: {0}", ex.Message))
            End Try
        End Function

        ''' <summary>
        ''' Adds the numeric elements of a 1D array as Double and skips Nothing, DBNull, error
        ''' values and anything IsNumeric rejects. Because IsNumeric accepts numeric strings, {1,
        ''' "2.5", "x"} sums to 3.5. An array with no numeric element returns 0.
        ''' </summary>
        Public Function Sum1D(ByRef arr As Object) As Double Implements IArrayCOM.Sum1D
            Try
                Dim inputArr As Array = TryCast(arr, Array)
                If inputArr Is Nothing OrElse inputArr.Rank <> 1 Then
                    Throw New ArgumentException("输入必须是一维数组")
                End If

                Dim sum As Double = 0
                Dim lowerBound = inputArr.GetLowerBound(0)

                For idx As Integer = 0 To inputArr.Length - 1
                    Dim value As Object = GetArrayValueSafely(inputArr, lowerBound + idx, -1)

                    ' 检查是否为空值、DBNull或错误值
                    If value IsNot Nothing AndAlso
               Not IsDBNull(value) AndAlso
               Not IsError(value) AndAlso
               IsNumeric(value) Then
                        sum += Convert.ToDouble(value)
                    End If
                Next

                Return sum

            Catch ex As Exception
                Throw New Exception(String.Format("Sum1D error: {0}", ex.Message))
            End Try
        End Function

        ''' <summary>
        ''' Averages only the elements that pass the same numeric filter as Sum1D, so skipped cells
        ''' do not count toward the divisor: {2, "4", Nothing} gives 6 / 2 = 3.
        ''' </summary>
        Public Function Average1D(ByRef arr As Object) As Double Implements IArrayCOM.Average1D
            Try
                Dim inputArr As Array = TryCast(arr, Array)
                If inputArr Is Nothing OrElse inputArr.Rank <> 1 Then
                    Throw New ArgumentException("输入必须是一维数组")
                End If

                Dim sum As Double = 0
                Dim count As Integer = 0
                Dim lowerBound = inputArr.GetLowerBound(0)

                For idx As Integer = 0 To inputArr.Length - 1
                    Dim value As Object = GetArrayValueSafely(inputArr, lowerBound + idx, -1)

                    ' 检查是否为空值、DBNull或错误值
                    If value IsNot Nothing AndAlso
               Not IsDBNull(value) AndAlso
               Not IsError(value) AndAlso
               IsNumeric(value) Then
                        sum += Convert.ToDouble(value)
                        count += 1
                    End If
                Next

                ' With no numeric element the method returns 0 instead of dividing by zero, so an
                ' empty input and an input of zeros give the same answer.
                Return If(count > 0, sum / count, 0)

            Catch ex As Exception
                Throw New Exception(String.Format("Average1D error: {0}", ex.Message))
            End Try
        End Function

        ''' <summary>
        ''' Returns the largest numeric element in its original form, not as the converted Double,
        ''' so a winning string "10" comes back as that string. Nothing is returned when no element
        ''' is numeric.
        ''' </summary>
        Public Function Max1D(ByRef arr As Object) As Object Implements IArrayCOM.Max1D

            Try
                Dim inputArr As Array = TryCast(arr, Array)
                If inputArr Is Nothing OrElse inputArr.Rank <> 1 Then
                    Throw New ArgumentException("输入必须是一维数组")
                End If

                Dim maxValue As Object = Nothing
                Dim lowerBound = inputArr.GetLowerBound(0)

                For idx As Integer = 0 To inputArr.Length - 1
                    Dim value As Object = GetArrayValueSafely(inputArr, lowerBound + idx, -1)

                    ' 检查是否为空值、DBNull或错误值
                    If value IsNot Nothing AndAlso
               Not IsDBNull(value) AndAlso
               Not IsError(value) AndAlso
               IsNumeric(value) Then

                        Dim numValue As Double = Convert.ToDouble(value)
                        ' The comparison is strict, so the first of several equal maxima is kept.
                        ' maxValue is converted on every comparison because it is stored in its
                        ' original form.
                        If maxValue Is Nothing OrElse numValue > Convert.ToDouble(maxValue) Then
                            maxValue = value
                        End If
                    End If
                Next

                Return maxValue

            Catch ex As Exception
                Throw New Exception(String.Format("Max1D error: {0}", ex.Message))
            End Try
        End Function

        ''' <summary>
        ''' Mirrors Max1D with a &lt; comparison: the smallest numeric element is returned in its
        ''' original form, the first of equal minima wins, and Nothing means no element was numeric.
        ''' </summary>
        Public Function Min1D(ByRef arr As Object) As Object Implements IArrayCOM.Min1D

            Try
                Dim inputArr As Array = TryCast(arr, Array)
                If inputArr Is Nothing OrElse inputArr.Rank <> 1 Then
                    Throw New ArgumentException("输入必须是一维数组")
                End If

                Dim minValue As Object = Nothing
                Dim lowerBound = inputArr.GetLowerBound(0)

                For idx As Integer = 0 To inputArr.Length - 1
                    Dim value As Object = GetArrayValueSafely(inputArr, lowerBound + idx, -1)

                    ' 检查是否为空值、DBNull或错误值
                    If value IsNot Nothing AndAlso
               Not IsDBNull(value) AndAlso
               Not IsError(value) AndAlso
               IsNumeric(value) Then

                        Dim numValue As Double = Convert.ToDouble(value)
                        If minValue Is Nothing OrElse numValue < Convert.ToDouble(minValue) Then
                            minValue = value
                        End If
                    End If
                Next

                Return minValue

            Catch ex As Exception
                Throw New Exception(String.Format("Min1D error: {0}", ex.Message))
            End Try
        End Function

        ''' <summary>
        ''' Finds the first element whose text matches a VB Like pattern (*, ?, #, [charlist]) and
        ''' returns its position counted from 0 relative to the lower bound, or -1 if none matches.
        ''' startIndex is relative too, so on a 1-based array startIndex 2 starts the scan at real
        ''' index 3. Nothing elements are tested as an empty string, so the pattern "*" matches
        ''' them.
        ''' </summary>
        Public Function FindIndex(ByRef arr As Object, predicate As String, Optional startIndex As Integer = 0) As Integer Implements IArrayCOM.FindIndex

            Try
                Dim inputArr As Array = TryCast(arr, Array)
                If inputArr Is Nothing OrElse inputArr.Rank <> 1 Then
                    Throw New ArgumentException("输入必须是一维数组")
                End If

                ' 获取数组的下界和上界
                Dim lowerBound As Integer = inputArr.GetLowerBound(0)
                Dim upperBound As Integer = inputArr.GetUpperBound(0)

                ' 确保起始索引有效
                If startIndex < 0 Then
                    ' A negative start is clamped to the first element. A start past the end
                    ' leaves the loop empty, so the method returns -1.
                    startIndex = 0
                End If

                ' 从startIndex开始遍历到数组末尾，查找匹配项
                For i As Integer = lowerBound + startIndex To upperBound
                    Dim value As Object = GetArrayValueSafely(inputArr, i, -1)
                    Dim valueStr As String = If(value Is Nothing, "", value.ToString())

                    ' 使用通配符匹配条件
                    If valueStr Like predicate Then
                        ' 返回相对于数组起始位置的索引（0基索引）
                        Return i - lowerBound
                    End If
                Next

                ' 未找到匹配项，返回-1
                Return -1
            Catch ex As Exception
                Throw New Exception(String.Format("FindIndex error: {0}", ex.Message))
            End Try
        End Function

        ''' <summary>
        ''' Collects, in ascending order, every position (counted from 0 relative to the lower
        ''' bound) whose element text matches the Like pattern. The result is an Integer array that
        ''' is empty when nothing matches. Nothing elements are tested as an empty string.
        ''' </summary>
        Public Function FindAllIndices(ByRef arr As Object, predicate As String) As Object Implements IArrayCOM.FindAllIndices

            Try
                Dim inputArr As Array = TryCast(arr, Array)
                If inputArr Is Nothing OrElse inputArr.Rank <> 1 Then
                    Throw New ArgumentException("输入必须是一维数组")
                End If

                ' 获取数组的下界
                Dim lowerBound As Integer = inputArr.GetLowerBound(0)
                Dim indices As New List(Of Integer)

                For idx As Integer = lowerBound To inputArr.GetUpperBound(0)
                    Dim value As Object = GetArrayValueSafely(inputArr, idx, -1)
                    Dim valueStr As String = If(value Is Nothing, "", value.ToString())

                    ' 使用通配符匹配条件
                    If valueStr Like predicate Then
                        ' 返回相对于数组起始位置的索引
                        indices.Add(idx - lowerBound)
                    End If
                Next

                ' 将结果转换为数组
                Return indices.ToArray()

            Catch ex As Exception
                Throw New Exception(String.Format("FindAllIndices error: {0}", ex.Message))
            End Try
        End Function

        ''' <summary>
        ''' Runs Array.BinarySearch over the whole array with the default comparer. The answer is
        ''' meaningful only when the elements are sorted ascending and comparable with value;
        ''' incomparable types make it throw, and that error is rewrapped below. With duplicates,
        ''' any one of the equal positions may be returned.
        ''' </summary>
        Public Function BinarySearch1D(ByRef arr As Object, value As Object) As Integer Implements IArrayCOM.BinarySearch1D

            Try
                Dim inputArr As Array = TryCast(arr, Array)
                If inputArr Is Nothing OrElse inputArr.Rank <> 1 Then
                    Throw New ArgumentException("输入必须是一维数组")
                End If

                ' 获取数组的下界
                Dim lowerBound As Integer = inputArr.GetLowerBound(0)
                Dim length As Integer = inputArr.Length

                ' 使用Array.BinarySearch方法查找值
                Dim result As Integer = Array.BinarySearch(inputArr, lowerBound, length, value)

                ' 如果result >= 0，表示找到了值，返回相对于数组起始位置的索引
                ' 如果result < 0，表示未找到值，返回-1
                If result < 0 Then
                    Return -1
                Else
                    ' BinarySearch is given the real lower bound, so it returns a real index that
                    ' is turned into an offset: a hit at index 3 of a 1-based array returns 2. A
                    ' negative result (no match) always collapses to -1.
                    Return result - lowerBound
                End If
            Catch ex As Exception
                Throw New Exception(String.Format("BinarySearch1D error: {0}", ex.Message))
            End Try
        End Function

        ''' <summary>
        ''' Returns a Clone of a 1D or 2D array in which every String element has leading and
        ''' trailing whitespace removed. Other element types are left as they are. Arrays of any
        ''' other rank pass the Nothing check and come back as an untouched clone.
        ''' </summary>
        Public Function TrimAll(ByRef arr As Object) As Object Implements IArrayCOM.TrimAll

            Try
                Dim inputArr As Array = TryCast(arr, Array)
                If inputArr Is Nothing Then
                    Throw New ArgumentException("输入不能为Nothing")
                End If

                ' 创建输出数组
                Dim resultArr As Array = CType(inputArr.Clone(), Array)

                If inputArr.Rank = 1 Then
                    ' 一维数组处理
                    Dim lowerBound = resultArr.GetLowerBound(0)
                    For idx As Integer = 0 To resultArr.Length - 1
                        Dim value As Object = resultArr.GetValue(lowerBound + idx)
                        If TypeOf value Is String Then
                            resultArr.SetValue(CStr(value).Trim(), lowerBound + idx)
                        End If
                    Next
                ElseIf inputArr.Rank = 2 Then
                    ' 二维数组处理
                    Dim rowLowerBound = resultArr.GetLowerBound(0)
                    Dim rowUpperBound = resultArr.GetUpperBound(0)
                    Dim colLowerBound = resultArr.GetLowerBound(1)
                    Dim colUpperBound = resultArr.GetUpperBound(1)

                    For row As Integer = rowLowerBound To rowUpperBound
                        For col As Integer = colLowerBound To colUpperBound
                            Dim value As Object = resultArr.GetValue(row, col)
                            If TypeOf value Is String Then
                                resultArr.SetValue(CStr(value).Trim(), row, col)
                            End If
                        Next
                    Next
                End If

                Return resultArr

            Catch ex As Exception
                Throw New Exception(String.Format("TrimAll error: {0}", ex.Message))
            End Try
        End Function

        ''' <summary>
        ''' Builds a new 0-based Object array from the 1D input, dropping Nothing and DBNull. When
        ''' removeEmptyString is True it also drops strings that are empty or whitespace only. Order
        ''' is kept, so {" a", "", Nothing, 0} gives {" a", 0}: zero is not treated as empty, and
        ''' kept strings are not trimmed.
        ''' </summary>
        Public Function RemoveEmpty(ByRef arr As Object, Optional removeEmptyString As Boolean = True) As Object Implements IArrayCOM.RemoveEmpty
            Try
                Dim inputArr As Array = TryCast(arr, Array)
                If inputArr Is Nothing OrElse inputArr.Rank <> 1 Then
                    Throw New ArgumentException("输入必须是一维数组")
                End If

                Dim result As New List(Of Object)
                Dim lowerBound = inputArr.GetLowerBound(0)

                For idx As Integer = 0 To inputArr.Length - 1
                    Dim Value As Object = GetArrayValueSafely(inputArr, lowerBound + idx, -1)
                    Dim isEmpty As Boolean = (Value Is Nothing OrElse Value Is DBNull.Value)

                    If Not isEmpty Then
                        If removeEmptyString AndAlso TypeOf Value Is String Then
                            isEmpty = String.IsNullOrWhiteSpace(CStr(Value))
                        End If
                    End If

                    If Not isEmpty Then
                        result.Add(Value)
                    End If
                Next

                Return result.ToArray()
            Catch ex As Exception
                Throw New Exception(String.Format("RemoveEmpty error: {0}", ex.Message))
            End Try
        End Function

        ''' <summary>
        ''' Replaces elements equal to oldValue in a Clone of a 1D or 2D array, leaving the input
        ''' unchanged. Object.Equals on boxed values also compares types, so Integer 1 does not
        ''' match Double 1.0, and the string "1" matches neither. With all set to False, only the
        ''' first match is replaced, scanning each row's columns before moving to the next row.
        ''' Other ranks return an unchanged clone.
        ''' </summary>
        Public Function ReplaceInArray(ByRef arr As Object, oldValue As Object, newValue As Object, Optional all As Boolean = True) As Object Implements IArrayCOM.ReplaceInArray

            Try
                Dim inputArr As Array = TryCast(arr, Array)
                If inputArr Is Nothing Then
                    Throw New ArgumentException("输入不能为Nothing")
                End If

                ' 创建输出数组
                Dim resultArr As Array = CType(inputArr.Clone(), Array)

                If inputArr.Rank = 1 Then
                    ' 一维数组处理
                    Dim lowerBound = resultArr.GetLowerBound(0)
                    For idx As Integer = 0 To resultArr.Length - 1
                        If Object.Equals(resultArr.GetValue(lowerBound + idx), oldValue) Then
                            resultArr.SetValue(newValue, lowerBound + idx)
                            If Not all Then
                                Exit For
                            End If
                        End If
                    Next
                ElseIf inputArr.Rank = 2 Then
                    ' 二维数组处理
                    Dim rowLowerBound = resultArr.GetLowerBound(0)
                    Dim rowUpperBound = resultArr.GetUpperBound(0)
                    Dim colLowerBound = resultArr.GetLowerBound(1)
                    Dim colUpperBound = resultArr.GetUpperBound(1)

                    For row As Integer = rowLowerBound To rowUpperBound
                        For col As Integer = colLowerBound To colUpperBound
                            If Object.Equals(resultArr.GetValue(row, col), oldValue) Then
                                resultArr.SetValue(newValue, row, col)
                                ' 非全部替换时，找到第一个就停止
                                If Not all Then
                                    ' Return is used because Exit For would leave only the inner
                                    ' column loop, and the scan would go on into the next row.
                                    Return resultArr ' 使用Return退出函数并返回结果
                                End If
                            End If
                        Next
                    Next
                End If

                Return resultArr

            Catch ex As Exception
                Throw New Exception(String.Format("ReplaceInArray error: {0}", ex.Message))
            End Try
        End Function

        ''' <summary>
        ''' Describes an array's shape as a flat 0-based Object array: the rank, then each
        ''' dimension's length, then each lower bound, then each upper bound. A 3 by 4 array with
        ''' both dimensions starting at 1 gives {2, 3, 4, 1, 1, 3, 4}. A non-array gets a fixed
        ''' four-item result whose first item is a message instead of a rank.
        ''' </summary>
        Public Function GetArrayInfo(ByRef arr As Object) As Object Implements IArrayCOM.GetArrayInfo

            Try
                Dim inputArr As Array = TryCast(arr, Array)
                If inputArr Is Nothing Then
                    Return New Object() {"Not an array", 0, 0, 0}
                End If

                Dim rank As Integer = inputArr.Rank
                Dim result As New List(Of Object)

                ' 添加维度数
                result.Add(rank)

                ' 添加各维度长度
                Dim i As Integer
                For i = 0 To rank - 1
                    result.Add(inputArr.GetLength(i))
                Next

                ' 添加各维度下界
                Dim j As Integer
                For j = 0 To rank - 1
                    result.Add(inputArr.GetLowerBound(j))
                Next

                ' 添加各维度上界
                For k As Integer = 0 To rank - 1
                    result.Add(inputArr.GetUpperBound(k))
                Next

                Return result.ToArray()

            Catch ex As Exception
                Throw New Exception(String.Format("GetArrayInfo error: {0}", ex.Message))
            End Try
        End Function

        ''' <summary>
        ''' Rewrites, inserts or deletes one column and returns a new container of the same kind
        ''' built by UnifiedCreateContainer, reading the source only. It accepts a 2D array, a
        ''' jagged array of row arrays, or a ListCOM of ListCOM rows, and Nothing input returns
        ''' Nothing. Modes: 1 set to text, 2 number upward from text, 22 add text's number to the
        ''' old number, 6 group numbering, 7 prefix, 8 suffix, 3 insert a column holding text, 4
        ''' insert a numbered column, 5 delete the column. A flat 1D array goes to
        ''' Process1DArrayUnified, which takes its own mode numbers.
        ''' </summary>
        Public Function SetArrayColumn(dataRange As Object,
                  Optional Column_可负一 As Integer = 1,
                  Optional text As String = "",
                  Optional mode As Integer = 1) As Object Implements IArrayCOM.SetArrayColumn ' 1:赋值, 2:递增, 3:插入行, 4:追加列, 5:删除列
            If dataRange Is Nothing Then Return Nothing

            ' --- 1. 类型判定 ---
            ' 声明布尔变量用于类型判断
            Dim isTwoDArray As Boolean = False
            Dim isJaggedArray As Boolean = False
            Dim isListCOM As Boolean = False 'True 表示数据源是 ListCOM (数据库)

            ' 将边界变量提升到函数顶部，以便后续所有分支使用它们来计算 insertPos
            Dim r0 As Integer = 0, r1 As Integer = 0, c0 As Integer = 0, c1 As Integer = 0
            Dim RowsContainer As Integer = 0, ColsContainer As Integer = 0
            Dim insertPos, startVal As Integer
            Dim result As Object
            Dim currentVal As Integer

            If TypeOf dataRange Is Array Then
                Dim arr As Array = DirectCast(dataRange, Array)
                If arr.Rank = 1 Then
                    ' 1. 处理一维数组
                    If arr.Length > 0 AndAlso TypeOf arr.GetValue(arr.GetLowerBound(0)) Is Array Then
                        isJaggedArray = True
                    Else
                        ' 纯一维数组（非交错）单独处理，结果也是一维数组
                        Dim arr1D As Array
                        If TypeOf dataRange Is Array Then
                            arr1D = DirectCast(dataRange, Array)
                            Return Process1DArrayUnified(arr1D, text, mode)
                        End If
                    End If
                ElseIf arr.Rank = 2 Then
                    isTwoDArray = True
                Else
                    Throw New ArgumentException("不支持超过二维的数组")
                End If
            ElseIf TypeOf dataRange Is ListCOM.ListCOM Then
                ' --- ListCOM (交错对象) 处理 ---
                isListCOM = True
            Else
                Throw New ArgumentException("不支持的数据类型")
            End If

            ' --- 2. 预计算 ---
            '读取数据到容器：
            If isTwoDArray Then
                Dim arr2 As Array = DirectCast(dataRange, Array)
                r0 = arr2.GetLowerBound(0) : r1 = arr2.GetUpperBound(0) : RowsContainer = arr2.GetLength(0)
                c0 = arr2.GetLowerBound(1) : c1 = arr2.GetUpperBound(1) : ColsContainer = arr2.GetLength(1)

            ElseIf isJaggedArray Then
                Dim arr2 As Array = DirectCast(dataRange, Array)
                r0 = arr2.GetLowerBound(0)
                r1 = arr2.GetUpperBound(0)
                RowsContainer = arr2.Length
                Dim firstRow As Array = DirectCast(arr2.GetValue(r0), Array)
                c0 = firstRow.GetLowerBound(0)
                c1 = firstRow.GetUpperBound(0)
                ColsContainer = firstRow.Length
            ElseIf isListCOM Then

                ' Handle ListCOM object similar to jagged array but access via item indexer
                Dim coml As ListCOM.ListCOM = DirectCast(dataRange, ListCOM.ListCOM)
                RowsContainer = coml.Count
                ' ListCOM rows are addressed from 0 through the Item indexer, so r0 and c0 are
                ' fixed at 0, and the column count again comes from the first row.
                r0 = 0
                r1 = RowsContainer - 1
                If RowsContainer > 0 AndAlso TypeOf coml.Item(0) Is ListCOM.ListCOM Then
                    Dim firstRow As ListCOM.ListCOM = DirectCast(coml.Item(0), ListCOM.ListCOM)
                    ColsContainer = firstRow.Count
                    c0 = 0
                    c1 = ColsContainer - 1
                Else
                    Throw New ArgumentException("ListCOM必须套ListCOM结构")
                End If
            End If
            '确定物理插入位置的索引 (Column_可负一 = -1 表示追加到末尾)
            insertPos = If(Column_可负一 = -1, c1 + 1, c0 + Column_可负一 - 1)

            ' 数值起点计算 (只对 2、4、21、22 模式有效)
            startVal = 0

            ' insertPos, computed above, turns the column number (counted from 1) into a real
            ' index. With c0 = 1, column 3 is index 3; with c0 = 0 it is index 2. The value -1
            ' means c1 + 1, one past the last column, which the range-checked modes 1, 2, 6, 7, 8
            ' and 22 reject. For modes 2, 4, 21 and 22 the text is parsed as a starting number,
            ' and a non-integer text leaves startVal at 0.
            Select Case mode
                Case 2, 4, 21, 22
                    Integer.TryParse(text, startVal)
            End Select
            '   核心逻辑分发：根据模式构建结果
            result = Nothing
            currentVal = 0

            Select Case mode
                Case 1, 2, 6, 7, 8, 22
                    ' These modes keep the column count, so the target must be an existing column.
                    ' The whole source is copied into the new container first, so only the target
                    ' column ends up different.
                    If insertPos < c0 OrElse insertPos > c1 Then Throw New ArgumentOutOfRangeException("列号超出范围")
                    result = UnifiedCreateContainer(isTwoDArray, isJaggedArray, isListCOM, r0, r1, c0, c1)
                    ' 在写入新列的值之前，将所有数据从原范围复制到结果容器中
                    For i As Integer = r0 To r1
                        For v As Integer = c0 To c1
                            UnifiedSetVal(result, i, v, UnifiedGetVal(dataRange, i, v, isTwoDArray, isJaggedArray, isListCOM), isTwoDArray, isJaggedArray, isListCOM)
                        Next
                    Next
                    For i As Integer = r0 To r1
                        Dim newVal As Object = UnifiedGetVal(dataRange, i, insertPos, isTwoDArray, isJaggedArray, isListCOM)

                        Select Case mode
                            Case 1 '赋值
                                newVal = text
                            Case 2 '递增
                                ' Mode 2 numbers rows from startVal upward: text "10" over three
                                ' rows writes 10, 11, 12.
                                newVal = startVal + currentVal
                                currentVal += 1
                            Case 22 '开头递增
                                ' Mode 22 adds startVal to the old cell's integer value, and an
                                ' old value that is Nothing or not an integer counts as 0. With
                                ' text "5", the cells 3, "x" and Nothing become 8, 5 and 5.
                                Dim currentnumb As Integer = 0
                                Dim numText As String = newVal?.ToString()
                                If numText Is Nothing Then
                                    numText = "0"
                                End If
                                Integer.TryParse(numText, currentnumb)
                                newVal = startVal + currentnumb
                            Case 6 '等差
                                ' Mode 6 reads text as a group size, where an unparsable or sub-1
                                ' value becomes 1, and numbers rows in blocks. With text "3", the
                                ' rows from r0 receive 1, 1, 1, 2, 2, 2, 3, and so on.
                                Dim stepVal As Integer = 1
                                Integer.TryParse(text, stepVal)
                                If stepVal < 1 Then stepVal = 1
                                newVal = (i - r0) \ stepVal + 1
                            Case 7 '在旧列值前面加上 Text
                                ' Modes 7 and 8 turn the old value into text. A Nothing old value
                                ' contributes nothing, so the cell becomes text alone.
                                newVal = text & newVal?.ToString()
                            Case 8 '在旧列值后面加上 Text
                                newVal = newVal?.ToString() & text
                            Case 3 '插入行 (不处理)
                            Case 4 '追加列 (不处理)
                            Case 5 '删除列 (不处理)
                        End Select

                        UnifiedSetVal(result, i, insertPos, newVal, isTwoDArray, isJaggedArray, isListCOM)
                    Next
                Case 3, 4 ' 插入行 (3) 或 追加列 (4)
                    ' Modes 3 and 4 build a container one column wider (upper column c1 + 1) and
                    ' walk output columns c0..c1+1. Columns before insertPos copy straight across,
                    ' insertPos gets the new value, and later columns take the source column to
                    ' their left. With c0 = 1, c1 = 3 and insertPos 2, output columns 1..4 come
                    ' from source 1, new, 2, 3. With Column_可负一 = -1, the new value lands after
                    ' all the originals.
                    Dim targetColCount As Integer = c1 + 1 ' 输出列上界 = 原列上界 + 1
                    result = UnifiedCreateContainer(isTwoDArray, isJaggedArray, isListCOM, r0, r1, c0, targetColCount)
                    currentVal = 0
                    For i As Integer = r0 To r1
                        Dim outputCol As Integer = c0

                        For v2 As Integer = c0 To c1 + 1 ' 遍历输出列：从起始列到原列上界+1
                            Dim outputVal As Object

                            If v2 < insertPos Then
                                '   1. 插入列之前的列：从原数据复制
                                outputVal = UnifiedGetVal(dataRange, i, v2, isTwoDArray, isJaggedArray, isListCOM)

                            ElseIf v2 = insertPos Then
                                '   2. 插入/新增列的目标位置
                                If mode = 3 Then ' 插入行模式：赋值 Text
                                    outputVal = text
                                Else ' 追加列模式：执行递增
                                    ' Mode 4 numbering runs on across rows, as in mode 2:
                                    ' startVal, startVal + 1, and so on.
                                    outputVal = startVal + currentVal
                                    currentVal += 1
                                End If

                            Else ' v2 > insertPos
                                ' 3. 插入/新增列之后的列：将原数据的第 v2-1 列复制到新数据的第 v2 列。
                                outputVal = UnifiedGetVal(dataRange, i, v2 - 1, isTwoDArray, isJaggedArray, isListCOM)
                            End If

                            UnifiedSetVal(result, i, outputCol, outputVal, isTwoDArray, isJaggedArray, isListCOM)
                            outputCol += 1
                        Next
                    Next
                Case 5 ' 删除列 (Deletion)
                    ' 1. 至少要有两列才能删除一列
                    If Not (ColsContainer > 1) Then
                        Throw New InvalidOperationException("只剩一列，无法删除")
                    End If

                    ' The new container's upper column is c1 - 1. Each row copies every source
                    ' column except insertPos, packing the rest to the left through outputCol.
                    ' With c0 = 1, c1 = 4 and insertPos 2, output columns 1..3 hold source columns
                    ' 1, 3 and 4.
                    Dim newColCount As Integer = c1 - 1
                    result = UnifiedCreateContainer(isTwoDArray, isJaggedArray, isListCOM, r0, r1, c0, newColCount)

                    For i As Integer = r0 To r1
                        Dim outputCol As Integer = c0

                        ' 2. 遍历原数据所有列 (v)
                        For v As Integer = c0 To c1

                            ' 3. 核心过滤逻辑：跳过要删除的列
                            If Not (v = insertPos) Then
                                UnifiedSetVal(result, i, outputCol, UnifiedGetVal(dataRange, i, v, isTwoDArray, isJaggedArray, isListCOM), isTwoDArray, isJaggedArray, isListCOM)
                                outputCol += 1
                            End If
                        Next
                    Next
                Case Else
                    Throw New ArgumentException("不支持的操作模式: " & mode)
            End Select

            Return result
        End Function

        ''' <summary>
        ''' 处理只传入一维数组的情况，结果也是一维数组返回
        ''' </summary>
        Private Function Process1DArrayUnified(arr As Array, text As String, mode As Integer) As Object
            ' Modes accepted here: 11 set to text, 21 number upward, 22 add to the old number, 71
            ' prefix, 81 suffix. The 2D mode numbers 1 to 8 other than 22 fall to Case Else and
            ' throw.
            Dim LowerBound As Integer = arr.GetLowerBound(0)
            Dim UpperBound As Integer = arr.GetUpperBound(0)
            Dim Length As Integer = UpperBound - LowerBound + 1

            ' The copy is a new Object array with the same length and lower bound, so indices line
            ' up with the input, and a typed input such as a String array can still receive the
            ' integers written by modes 21 and 22. Array.Copy with a length copies from the start
            ' of both arrays, which matches because the bounds are equal.
            Dim result As Array = Array.CreateInstance(GetType(Object), New Integer() {Length}, New Integer() {LowerBound})
            Array.Copy(arr, result, Length)

            Dim i As Integer = 0
            Dim startVal As Integer = 0

            If mode = 21 OrElse mode = 22 Then
                Integer.TryParse(text, startVal)
            End If

            Select Case mode
                Case 11 ' 一维赋值
                    For idx As Integer = LowerBound To UpperBound
                        result.SetValue(text, idx)
                    Next
                Case 21 ' 一维递增到行
                    For idx As Integer = LowerBound To UpperBound
                        ' Mode 21 overwrites every item with startVal, startVal + 1, and so on, in
                        ' index order.
                        result.SetValue(startVal + i, idx)
                        i += 1
                    Next
                Case 22 ' 一维填充到行
                    For idx As Integer = LowerBound To UpperBound
                        Dim oldVal As Integer = 0
                        ' As in 2D mode 22, old values that are Nothing or not integers count as
                        ' 0. With text "10", the items "5" and "abc" become 15 and 10.
                        Integer.TryParse(If(result.GetValue(idx)?.ToString(), "0"), oldVal)
                        result.SetValue(startVal + oldVal, idx)
                    Next

                Case 71 ' 一维前加值
                    For idx As Integer = LowerBound To UpperBound
                        ' A Nothing item is treated as an empty string, so it becomes text alone
                        ' in modes 71 and 81.
                        Dim oldVal As String = If(result.GetValue(idx)?.ToString(), "")
                        result.SetValue(text & oldVal, idx)
                    Next
                Case 81 ' 一维后加值
                    For idx As Integer = LowerBound To UpperBound
                        Dim oldVal As String = If(result.GetValue(idx)?.ToString(), "")
                        result.SetValue(oldVal & text, idx)
                    Next
                Case Else
                    Throw New ArgumentException("一维数组不支持模式: " & mode)
            End Select

            Return result
        End Function

#End Region

    End Class
End Namespace
