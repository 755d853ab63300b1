' Provides list-box helpers and array utilities that pair, join and regroup columns of 1D and 2D
' arrays for callers such as Excel. ZipJoin1D first flattens each input through
' NormalizeToObjArray and then pairs the items by position. ZipJoin2D, MergeColumns2D and
' MergeColumnsBatch2D take a 2D array whose bounds can start at any value. They address columns or
' rows by 1-based positions relative to the lower bound, and they write zero-based results;
' MergeColumns2D and MergeColumnsBatch2D sometimes do this through ExtractColumnsFromArray. Column
' and row specs are resolved by ResolveSingleColumnEx and ResolveColumnsForArray, and any resolved
' value of zero or below is treated as a failure.
Imports System
Imports System.Array
Imports System.Runtime.InteropServices
Imports System.Reflection
Imports System.Windows.Forms
Imports System.Collections.Generic
Imports VelreDex.ExcelHelper
Imports VelreDex.ListCOM
Imports Newtonsoft.Json.Linq


Namespace ArrayCOM
Partial Public Class ArrayCOM
    Implements IArrayCOM

    '---------------------------------------------------------------------------------
    '1409.清空多个ListBox列表（直接传listbox范围和多个单独的listbox都支持）
    Private Sub ClearListBoxes(listBoxes As Object)
        ' Calls Clear late-bound on each element of an array or ListCOM, or on the single object
        ' passed, and swallows every error.
        If listBoxes Is Nothing Then Return

        Try
            If TypeOf listBoxes Is Array Then
                Dim arr As Array = DirectCast(listBoxes, Array)
                For i = 0 To arr.Length - 1
                    Try
                        ' Each call has its own Try, so one element without a usable Clear method
                        ' does not stop the loop from clearing the rest.
                        CallByName(arr.GetValue(i), "Clear", CallType.Method)
                    Catch
                    End Try
                Next
            ElseIf TypeOf listBoxes Is ListCOM.ListCOM Then
                Dim listObj As ListCOM.ListCOM = DirectCast(listBoxes, ListCOM.ListCOM)
                For i = 0 To listObj.Count - 1
                    Try
                        CallByName(listObj.Item(i), "Clear", CallType.Method)
                    Catch
                    End Try
                Next
            Else
                Try
                    CallByName(listBoxes, "Clear", CallType.Method)
                Catch
                End Try
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Appends the resolved list-box objects to the caller's result list without clearing it first,
    ''' and returns False when nothing usable was found or something threw.
    ''' </summary>
    Private Function ResolveListBoxList(listBoxes As Object, ByRef result As List(Of Object), Optional formName As String = "") As Boolean
        If listBoxes Is Nothing Then Return False

        Try
            If TypeOf listBoxes Is String Then
                Dim [single] = CStr(listBoxes).Trim()
                If String.IsNullOrEmpty([single]) Then Return False
                ' Splits the text on commas and turns bare integers into control names: "1, 3,Foo"
                ' becomes ListBox1, ListBox3 and Foo, and blank pieces such as the one in "1,,2"
                ' are skipped.
                Dim items = [single].Split(","c)
                Dim names As New List(Of String)
                For Each it In items
                    Dim t = it.Trim()
                    If String.IsNullOrEmpty(t) Then Continue For
                    Dim num As Integer
                    If Integer.TryParse(t, num) Then
                        names.Add("ListBox" & num)
                    Else
                        names.Add(t)
                    End If
                Next
                If names.Count = 0 Then Return False

                Dim helper As New ExcelHelper.ExcelHelper()
                ' Looks up the form named by formName through ExcelHelper; if no form comes back,
                ' the string input yields False.
                Dim userForm As Object = helper.GetUserForm(formName, "GetUserForm", "", "excel")

                If userForm Is Nothing Then
                    Return False
                Else
                    For Each nm In names
                        Dim ctl As Object = Nothing
                        Try
                            ' A name that the form's Controls collection does not know raises an
                            ' error here or returns Nothing, and either way the name is skipped.
                            ctl = userForm.Controls(nm)
                        Catch
                            ctl = Nothing
                        End Try
                        If ctl IsNot Nothing Then result.Add(ctl)
                    Next

                    Try
                        ' Releases the COM reference to the form after every control has been
                        ' looked up, and ignores any failure from the release.
                        Marshal.ReleaseComObject(userForm)
                    Catch
                    End Try
                End If

                ' The count includes any entries the list held before this call, so a list that
                ' was already non-empty gives True even if no control matched.
                Return result.Count > 0
            ElseIf TypeOf listBoxes Is ListCOM.ListCOM Then
                Dim listObj As ListCOM.ListCOM = DirectCast(listBoxes, ListCOM.ListCOM)
                For i = 0 To listObj.Count - 1
                    result.Add(listObj.Item(i))
                Next
                ' A ListCOM is copied item by item and gives True even when it is empty.
                Return True
            ElseIf TypeOf listBoxes Is Array Then
                Dim arr As Array = DirectCast(listBoxes, Array)
                ' Only one-dimensional arrays are accepted, so a 2D range value returns False.
                If arr.Rank <> 1 Then Return False
                For i = 0 To arr.Length - 1
                    result.Add(arr.GetValue(i))
                Next
                Return True
            Else
                ' Any other object is taken as one list box as it stands.
                result.Add(listBoxes)
                Return True
            End If
        Catch
            ' Any exception gives False, and that includes a result list that is Nothing.
            Return False
        End Try
    End Function


    '------------------------------------------------------------------------------------------
    '1410.拉链拼接两列一维数组，得到一维连接值数组
    '说明：array1 array2都是一维数组,将array1的第1个和array2的第1个进行拼接，将array1的第2个和array2的第2个进行拼接……
    'nullAsEmpty 控制空值处理：True = Nothing/Empty 视为空字符串，False = 显示为 NothingEmpty 为 Excel 空单元格视为空字符串
    'prefix与suffix参数可以给拼接值左右加上特定的字符串，默认为空
    '拉链拼接两列一维数组，得到一维连接值数组
    '返回的是一维数组
    Public Function ZipJoin1D(array1 As Object, array2 As Object,
                          Optional separator As String = "-",
                          Optional nullAsEmpty As Boolean = True,
                          Optional prefix As String = "",
                          Optional suffix As String = "") As Object() Implements IArrayCOM.ZipJoin1D
        ' Pairs the items of two inputs by position and joins each pair into one string; the
        ' result is a zero-based array as long as the longer input.
        Try
            ' 归一化输入为一维 Object 数组
            Dim arr1 = NormalizeToObjArray(array1)  ' Object()
            Dim arr2 = NormalizeToObjArray(array2)  ' Object()

            Dim maxLen = Math.Max(arr1.Length, arr2.Length)
            ' When both inputs normalize to no elements, the result is an empty array rather than
            ' an error.
            If maxLen = 0 Then Return New Object(-1) {}

            Dim result(maxLen - 1) As Object

            For k As Integer = 0 To maxLen - 1
                Dim s1 As String = ""
                Dim s2 As String = ""

                ' Past the end of the shorter input, s1 or s2 keeps its default "", so the shorter
                ' side is padded with empty text.
                If k < arr1.Length Then
                    Dim v = arr1(k)
                    If v Is Nothing OrElse TypeOf v Is DBNull Then
                        ' With nullAsEmpty False, a Nothing or DBNull item is shown as the literal
                        ' text "Nothing" rather than left blank.
                        If Not nullAsEmpty Then s1 = "Nothing"
                    Else
                        s1 = v.ToString()
                    End If
                End If

                If k < arr2.Length Then
                    Dim v = arr2(k)
                    If v Is Nothing OrElse TypeOf v Is DBNull Then
                        If Not nullAsEmpty Then s2 = "Nothing"
                    Else
                        s2 = v.ToString()
                    End If
                End If

                ' The prefix and suffix wrap each side on its own. With {"A","B"} and {1},
                ' separator "-", prefix "[" and suffix "]", the result is "[A]-[1]" and "[B]-[]".
                result(k) = prefix & s1 & suffix & separator & prefix & s2 & suffix
            Next

            Return result
        Catch ex As Exception
            ' Any failure, including the ArgumentException that NormalizeToObjArray throws for a
            ' multi-dimensional input, is rethrown with only its message, after the prefix
            ' "ZipJoin1D error:".
            Throw New Exception($"ZipJoin1D error: {ex.Message}")
        End Try
    End Function

    '1411.拉链拼接两列二维数组，得到一维连接值数组
    Public Function ZipJoin2D(data As Object,
                          spec1 As Object,  ' 第一列标识
                          spec2 As Object,  ' 第二列标识
                          Optional byRow As Boolean = False, ' False = 按列指定（默认），True = 按行指定
                          Optional separator As String = "-",
                          Optional nullAsEmpty As Boolean = True,
                          Optional prefix As String = "",
                          Optional suffix As String = "") As Object() Implements IArrayCOM.ZipJoin2D
        ' Joins two chosen columns row by row or, when byRow is True, two chosen rows column by
        ' column, and returns one string per row or per column.
        Try
            ' ------------------- 输入检查 -------------------
            If data Is Nothing Then Return New Object(-1) {}
            Dim arr As Array = TryCast(data, Array)
            If arr Is Nothing OrElse arr.Rank <> 2 Then Return New Object(-1) {}

            Dim rowLower = arr.GetLowerBound(0)
            Dim rowUpper = arr.GetUpperBound(0)
            Dim colLower = arr.GetLowerBound(1)
            Dim colUpper = arr.GetUpperBound(1)

            Dim rowCount = rowUpper - rowLower + 1
            Dim colCount = colUpper - colLower + 1
            ' A 2D array with a zero-length dimension gives an empty result.
            If rowCount = 0 OrElse colCount = 0 Then Return New Object(-1) {}

            ' ------------------- 按行指定（byRow=True） -------------------
            If byRow Then
                ' 解析两个行标识
                Dim col1 = ResolveSingleColumnEx(arr, spec1, rowCount) ' rowCount 用于处理负数索引
                Dim col2 = ResolveSingleColumnEx(arr, spec2, rowCount)

                ' Both specs are resolved against the row count here, and a result of zero or
                ' below for either one ends the call with an empty array.
                If col1 <= 0 OrElse col2 <= 0 Then Return New Object(-1) {}

                ' 拉链拼接：按列遍历（列是遍历维度，行是拼接维度）
                Dim result(colCount - 1) As Object

                ' The resolved row number is 1-based relative to rowLower: for an Excel range with
                ' rowLower 1, row 2 reads index 2, and for a zero-based array it reads index 1.
                For j As Integer = 0 To colCount - 1
                    Dim s1 As String = ""
                    Dim s2 As String = ""

                    ' 获取第一行在第j列的值（col1是实际行号，需要调整索引）
                    Dim v = arr.GetValue(rowLower + col1 - 1, colLower + j)
                    If v Is Nothing OrElse TypeOf v Is DBNull Then
                        If Not nullAsEmpty Then s1 = "Nothing"
                    Else
                        s1 = v.ToString()
                    End If

                    ' 获取第二行在第j列的值
                    v = arr.GetValue(rowLower + col2 - 1, colLower + j)
                    If v Is Nothing OrElse TypeOf v Is DBNull Then
                        If Not nullAsEmpty Then s2 = "Nothing"
                    Else
                        s2 = v.ToString()
                    End If

                    ' 拼接（结果按列索引存储）
                    result(j) = prefix & s1 & suffix & separator & prefix & s2 & suffix
                Next

                Return result
            End If

            ' ------------------- 按列指定（byRow=False，默认） -------------------
            ' 解析列号/列名
            Dim r1 = ResolveSingleColumnEx(arr, spec1, colCount) ' colCount 用于处理负数索引
            Dim r2 = ResolveSingleColumnEx(arr, spec2, colCount)

            ' In the default column mode, the two specs resolve to 1-based column numbers relative
            ' to colLower, and a failed resolution gives an empty array.
            If r1 <= 0 OrElse r2 <= 0 Then Return New Object(-1) {}

            ' 拉链拼接：按行遍历（行是遍历维度，列是拼接维度）
            Dim resultRows(rowCount - 1) As Object

            ' Each output entry i comes from row rowLower + i, so the result is zero-based
            ' whatever the input's lower bound.
            For i As Integer = 0 To rowCount - 1
                Dim s1 As String = ""
                Dim s2 As String = ""

                ' 获取第一列在第i行的值（注意：r1是实际列号，需要调整索引）
                Dim v = arr.GetValue(rowLower + i, colLower + r1 - 1)
                If v Is Nothing OrElse TypeOf v Is DBNull Then
                    If Not nullAsEmpty Then s1 = "Nothing"
                Else
                    s1 = v.ToString()
                End If

                ' 获取第二列在第i行的值
                v = arr.GetValue(rowLower + i, colLower + r2 - 1)
                If v Is Nothing OrElse TypeOf v Is DBNull Then
                    If Not nullAsEmpty Then s2 = "Nothing"
                Else
                    s2 = v.ToString()
                End If

                ' 拼接
                resultRows(i) = prefix & s1 & suffix & separator & prefix & s2 & suffix
            Next

            Return resultRows

        Catch ex As Exception
            ' Errors are rethrown with the message and the prefix "ZipJoin2D error:".
            Throw New Exception($"ZipJoin2D error: {ex.Message}")
        End Try
    End Function

    ' ------------------- 辅助函数：将输入数据归一化为一维 Object 数组 -------------------
    Private Function NormalizeToObjArray(input As Object) As Object()
        ' 处理 null 和空值
        If input Is Nothing Then
            ' Turns the accepted input shapes into a zero-based Object array. Nothing gives an
            ' empty array.
            Return New Object(-1) {}
        End If

        ' 如果已经是 ListCOM
        If TypeOf input Is ListCOM.ListCOM Then
            Dim lst = DirectCast(input, ListCOM.ListCOM)
            ' With an empty ListCOM, Count - 1 is -1, so this declares an empty array and the loop
            ' does not run.
            Dim arr(lst.Count - 1) As Object
            For i As Integer = 0 To lst.Count - 1
                Dim v = lst(i)  ' 使用 lst(i) 而不是 lst.Item(i)
                ' Reflection.Missing items become Nothing, so the callers' null handling covers
                ' omitted optional values too.
                If TypeOf v Is Reflection.Missing Then v = Nothing
                arr(i) = v
            Next
            Return arr
        End If

        ' 如果是数组（包括从 ListBox 创建的临时数组）
        If TypeOf input Is Array Then
            Dim arr As Array = DirectCast(input, Array)
            If arr.Rank <> 1 Then
                ' A multi-dimensional array is rejected here instead of being flattened.
                Throw New ArgumentException("输入必须是一维数组")
            End If

            ' Reading from GetLowerBound(0) rebases arrays with any lower bound, such as 1-based
            ' COM arrays, to index 0.
            Dim lower = arr.GetLowerBound(0)
            Dim result(arr.Length - 1) As Object
            For i As Integer = 0 To arr.Length - 1
                Dim v = arr.GetValue(lower + i)
                If TypeOf v Is Reflection.Missing Then v = Nothing
                result(i) = v
            Next
            Return result
        End If

        ' 如果是 Missing.Value（未传入参数）
        If TypeOf input Is Reflection.Missing Then
            ' Missing on its own means the argument was omitted and gives an empty array. Any
            ' other single value, a string included, becomes a one-element array.
            Return New Object(-1) {}
        End If

        ' 其他单一值
        Return {input}
    End Function


    '------------------------------------------------------------------------------------------
    '1413.合列（将多列合为一列）
    '应用场景:
    '用于动态表格数据归类，比如日期、品牌、产品、价格作为输入数组，希望日期、品牌、产品作为一组数据，另一组数据仅为价格。该函数可以(实际中可能不止3个品类，如果更多品类则也可以扩展) 轻松实现。
    '输入:
    'arr: 任意二维数组（上界、下界不限）
    'mergeColumns: 指定合并的列，可以是数字（如2,3,4,6）或字符串（如"日期,产品,规格"）或数组
    '6,7,8或"日期,产品,规格"或["日期","产品","规格"]。
    'separator: 合并时使用的连接字符串，默认为制表符（\t）。
    '返回:
    '一个合并后的二维数组，行数与输入相同，合并后的单元格包含制表符分隔字符串。
    Public Function MergeColumns2D(data As Object,
                          mergeColumns As Object,
                          Optional separator As String = vbTab,
                          Optional mergeMode As Integer = 0) As Object(,) Implements IArrayCOM.MergeColumns2D
        ' ------------------- 基本检查 -------------------
        If data Is Nothing Then Return New Object(0, 0) {}
        ' Failed input checks return New Object(0, 0), which is a 1×1 array holding Nothing and
        ' not a zero-sized array.
        Dim arr = TryCast(data, Array)
        If arr Is Nothing OrElse arr.Rank <> 2 Then Return New Object(0, 0) {}

        Dim rLower = arr.GetLowerBound(0), rUpper = arr.GetUpperBound(0)
        Dim cLower = arr.GetLowerBound(1), cUpper = arr.GetUpperBound(1)
        Dim rowCount = rUpper - rLower + 1
        Dim colCount = cUpper - cLower + 1
        If rowCount = 0 OrElse colCount = 0 Then Return New Object(0, 0) {}

        ' ------------------- 解析列索引 -------------------
        Dim mergeCols = ResolveColumnsForArray(arr, mergeColumns)
        ' The resolved list holds 1-based column numbers relative to cLower, and an unresolvable
        ' spec throws an error that shows the spec's text.
        If mergeCols.Count = 0 Then
            Throw New ArgumentException("无法解析合并列参数: " & If(mergeColumns Is Nothing, "Nothing", mergeColumns.ToString()))
        End If

        ' ------------------- 单列合并（mergeCols.Count == 1）-------------------
        If mergeCols.Count = 1 Then
            ' With a single merge column there is nothing to join, so mode 1 and the default both
            ' return that column as an N×1 array, and mode 2 returns every other column.
            Select Case mergeMode
                Case 1  ' 模式1：仅保留参数列（单列）
                    Return ExtractColumnsFromArray(arr, mergeCols, rLower, rUpper, cLower)
                Case 2  ' 模式2：保留参数列之外的列（单列）
                    Dim keepCols As New List(Of Integer)
                    For c = 1 To colCount
                        If Not mergeCols.Contains(c) Then keepCols.Add(c)
                    Next
                    If keepCols.Count = 0 Then Return New Object(0, 0) {}  ' 没有其他列，返回空2D数组
                    Return ExtractColumnsFromArray(arr, keepCols, rLower, rUpper, cLower)
                Case Else  ' 默认：直接返回单列（二维数组）
                    Return ExtractColumnsFromArray(arr, mergeCols, rLower, rUpper, cLower)
            End Select
        End If

        ' ------------------- 构建处理后的数据数组 -------------------
        ' 按用户参数顺序去重后获取列索引（actualCol）
        Dim distinctCols As New List(Of Integer)
        ' Removes duplicate columns but keeps their first order, so "4,2,4" becomes {4,2}. The
        ' first column is the one whose position is kept, and the rest are folded into it.
        For Each col In mergeCols
            If Not distinctCols.Contains(col) Then
                distinctCols.Add(col)
            End If
        Next
        ' 第一个合并列（用于保留原位置）
        Dim actualCol = distinctCols(0)
        ' 剩余合并列（distinctCols.Skip(1) → 第二个合并列开始）
        Dim restMerge As New List(Of Integer)
        For i = 1 To distinctCols.Count - 1
            restMerge.Add(distinctCols(i))
        Next

        ' 按 mergeMode 产生最终要返回的二维数组
        Select Case mergeMode
            Case 1
                ' 模式1：把 mergeCols 的所有列合并进一个单元格（多列全部保留并合并）
                Dim singleCol(rowCount - 1, 0) As Object
                ' Mode 1 returns one column per row holding the joined values of all merge
                ' columns, with Nothing and DBNull written as "".
                For r = 0 To rowCount - 1
                    Dim vals As New List(Of String)
                    For Each c In distinctCols
                        Dim v = arr.GetValue(rLower + r, cLower + c - 1)
                        vals.Add(If(v Is Nothing OrElse TypeOf v Is DBNull, "", v.ToString()))
                    Next
                    singleCol(r, 0) = String.Join(separator, vals.ToArray())
                Next
                Return singleCol

            Case 2
                ' 模式2：仅保留 mergeCols 之外的列（不合并）
                ' 排除所有 distinctCols（去重后的合并列）
                Dim keepCols As New List(Of Integer)
                ' Mode 2 drops every merge column, keeps the others in their original order and
                ' joins nothing.
                For c = 1 To colCount
                    If Not distinctCols.Contains(c) Then keepCols.Add(c)
                Next

                If keepCols.Count = 0 Then Return New Object(0, 0) {}  ' 仅有合并列，没有保留列，返回空2D数组

                Return ExtractColumnsFromArray(arr, keepCols, rLower, rUpper, cLower)
            Case Else
                ' 默认：保留第一个出现的参数列（actualCol)，合并剩余的所有列（restMerge）
                ' 计算保留的列数：原始列数 - 剩余合并列数
                Dim keepColCount = colCount - restMerge.Count
                ' Only the columns folded into actualCol disappear. With 5 columns and merge
                ' "4,2", actualCol is 4 and restMerge is {2}, so the result has 4 columns.
                Dim res(rowCount - 1, keepColCount - 1) As Object

                ' 构建列索引映射（将原始列索引映射到结果列索引）
                Dim newColIndexMap As New Dictionary(Of Integer, Integer)
                Dim currentNewCol = 0
                ' Gives every column not in restMerge the next 1-based result slot, in original
                ' order. Continuing the example, 1→1, 3→2, 4→3 and 5→4.
                For c = 1 To colCount
                    If restMerge.Contains(c) Then Continue For ' 跳过剩余要合并的列
                    If c = actualCol Then
                        ' 这是我们要保留的列
                        ' 注意：现在行级合并的值也放在这个列位置
                        currentNewCol += 1
                        newColIndexMap(c) = currentNewCol
                    Else
                        ' 其他列都需要保留
                        currentNewCol += 1
                        newColIndexMap(c) = currentNewCol
                    End If
                Next

                ' 填充数据
                For r = 0 To rowCount - 1
                    ' 先构建合并的值
                    Dim values As New List(Of String)
                    ' The joined text follows the distinct spec order, so in the example result
                    ' slot 3 holds column 4's value, then the separator, then column 2's value.
                    For Each c In distinctCols
                        Dim v = arr.GetValue(rLower + r, cLower + c - 1)
                        values.Add(If(v Is Nothing OrElse TypeOf v Is DBNull, "", v.ToString()))
                    Next
                    ' 把合并结果放到第一个合并列对应的新列位置（actualCol）
                    res(r, newColIndexMap(actualCol) - 1) = String.Join(separator, values.ToArray())

                    ' 复制其他需要保留的列
                    For c = 1 To colCount
                        ' Non-merge columns are copied as they stand, keeping their original
                        ' types, while the merged cell is always a string.
                        If Not distinctCols.Contains(c) Then
                            ' 这是非合并列，需要保留
                            If newColIndexMap.ContainsKey(c) Then
                                res(r, newColIndexMap(c) - 1) = arr.GetValue(rLower + r, cLower + c - 1)
                            End If
                        End If
                    Next
                Next

                Return res
        End Select

    End Function


    ' ------------------- 批量合并 -------------------
    Public Function MergeColumnsBatch2D(data As Object,
                                 colSpecs As Object,
                                 Optional separator As String = vbTab,
                                 Optional keepExtraColumns As Boolean = True) As Object(,) Implements IArrayCOM.MergeColumnsBatch2D
        ' ------------------- 基本检查 -------------------
        If data Is Nothing Then Return New Object(0, 0) {}
        ' Builds one output column for each group spec, followed, if requested, by every column
        ' that no group used, with all rows kept.
        Dim arr = TryCast(data, Array)
        If arr Is Nothing OrElse arr.Rank <> 2 Then Return New Object(0, 0) {}

        ' 将所有形式的输入转换为 List(Of String)
        Dim colSpecList As New List(Of String)

        If colSpecs Is Nothing Then Return New Object(0, 0) {}

        ' A single string makes exactly one group, even when it names several columns.
        If TypeOf colSpecs Is String Then
            ' 单分组字符串
            colSpecList.Add(CStr(colSpecs))
        ElseIf TypeOf colSpecs Is Array Then
            ' 二维数组的一列（每个元素是一个分组字符串）
            Dim arrSpec = DirectCast(colSpecs, Array)
            ' For Each visits every element of an array of any rank, so a one-column 2D range
            ' gives one group per cell, and a Nothing element gives an empty group.
            For Each specItem In arrSpec
                colSpecList.Add(If(specItem Is Nothing, "", specItem.ToString()))
            Next
        ElseIf TypeOf colSpecs Is ListCOM.ListCOM Then
            ' ListCOM（假设每个元素是一个分组字符串）
            Dim lst = DirectCast(colSpecs, ListCOM.ListCOM)
            For i As Integer = 0 To lst.Count - 1
                colSpecList.Add(If(lst(i) Is Nothing, "", lst(i).ToString()))
            Next
        Else
            ' 不支持的类型
            Return New Object(0, 0) {}
        End If

        If colSpecList.Count = 0 Then Return New Object(0, 0) {}

        Dim rowLower = arr.GetLowerBound(0), rowUpper = arr.GetUpperBound(0)
        Dim colLower = arr.GetLowerBound(1)
        ' GetLength(1) is the column count, and columns are numbered from 1 relative to colLower.
        Dim colCount = arr.GetLength(1)
        Dim rowCount = rowUpper - rowLower + 1
        If rowCount = 0 OrElse colCount = 0 Then Return New Object(0, 0) {}

        ' ------------------- 解析所有分组 -------------------
        Dim groupList As New List(Of List(Of Integer))
        Dim mergedColSet As New HashSet(Of Integer)

        For Each spec In colSpecList
            ' 解析分组中的列号
            Dim cols As New List(Of Integer)

            ' 分割分组内的列标识
            Dim items = spec.Split(","c)
            ' Within a group, tokens are split on commas and trimmed, and empty tokens are
            ' ignored.
            For Each item In items
                Dim trimmed = item.Trim()
                If String.IsNullOrEmpty(trimmed) Then Continue For

                Dim c = ResolveSingleColumnEx(arr, trimmed, colCount)
                ' Tokens that resolve to zero or below are dropped quietly. A column named in more
                ' than one group appears in each of them.
                If c > 0 Then
                    cols.Add(c)
                    mergedColSet.Add(c)
                End If
            Next

            groupList.Add(cols)
        Next

        ' ------------------- 确定要保留的额外列 -------------------
        Dim keepCols As New List(Of Integer)
        ' Leftover columns keep their original left-to-right order and come after all group
        ' columns.
        If keepExtraColumns Then
            For c = 1 To colCount
                If Not mergedColSet.Contains(c) Then keepCols.Add(c)
            Next
        End If

        ' ------------------- 构建结果数组 -------------------
        Dim resultColCount = groupList.Count + keepCols.Count
        ' The only way to reach zero here is an empty spec list, which was already rejected above,
        ' so in practice this case is when every group failed and keepExtraColumns is False... no,
        ' an empty group still counts; this returns the 1×1 placeholder only if there are no
        ' groups and no kept columns.
        If resultColCount = 0 Then Return New Object(0, 0) {}

        Dim result(rowCount - 1, resultColCount - 1) As Object

        ' 按顺序填充数据（分组值在前，保留原列在后）
        For r = 0 To rowCount - 1
            Dim actualRow = rowLower + r
            Dim resultCol = 0

            ' 先填充所有分组
            For Each group In groupList
                ' An empty group still takes a column, filled with "", so the output columns stay
                ' aligned with the specs.
                If group.Count = 0 Then
                    result(r, resultCol) = ""
                ElseIf group.Count = 1 Then
                    ' A one-column group copies the raw value and its type, while groups of two or
                    ' more give joined strings.
                    result(r, resultCol) = arr.GetValue(actualRow, colLower + group(0) - 1)
                Else
                    Dim vals As New List(Of String)
                    For Each c In group
                        ' Only Nothing becomes "" here; any other value, DBNull included, is added
                        ' through ToString.
                        vals.Add(If(arr.GetValue(actualRow, colLower + c - 1) Is Nothing,
                           "", arr.GetValue(actualRow, colLower + c - 1).ToString()))
                    Next
                    result(r, resultCol) = String.Join(separator, vals.ToArray())
                End If
                resultCol += 1
            Next

            ' 然后填充保留的额外列
            For Each c In keepCols
                result(r, resultCol) = arr.GetValue(actualRow, colLower + c - 1)
                resultCol += 1
            Next
        Next

        Return result
    End Function

    '辅助函数：将数组指定列提取成二维数组
    Private Function ExtractColumnsFromArray(arr As Array, keepCols As List(Of Integer),
                                        rowLower As Integer, rowUpper As Integer,
                                        colLower As Integer) As Object(,)
        ' Copies the listed 1-based columns, relative to colLower, in list order into a new
        ' zero-based rows × columns array, keeping each value as it stands.
        Dim rowCount = rowUpper - rowLower + 1
        Dim res(rowCount - 1, keepCols.Count - 1) As Object
        For r = 0 To rowCount - 1
            For i = 0 To keepCols.Count - 1
                res(r, i) = arr.GetValue(rowLower + r, colLower + keepCols(i) - 1)
            Next
        Next
        Return res
    End Function


End Class
End Namespace
