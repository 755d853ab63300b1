' Moves data between list-box controls, reached late-bound through CallByName and property access,
' and 2D arrays, and runs a worksheet filter whose result fills a list box. ListBoxListToArray
' picks rows using the first box's Selected flags and reads the List property of each box into one
' column, with an optional header row or a 1D result. ListBoxArrayToList goes the other way: it
' pairs column references with boxes, copies each column into an n×1 string array and assigns it
' to List, and falls back to Clear plus AddItem when that fails. ListBoxFilter reads its settings
' from a DictionaryCOM, pulls sheet data through ExcelHelper.RngDataArray, filters it with
' Filter2DAdvanced, merges the columns and drops the header with Pick, then hands the rows to
' ListBoxArrayToList. WriteLog records each step in a desktop file.
Imports System.IO
Imports System.Text

Namespace ArrayCOM
Partial Public Class ArrayCOM
    Implements IArrayCOM


    ''' <summary>
    ''' 列表框列表 → 2D Array
    ''' 多列拆分 / 选中筛选 / 表头支持 / 1D 退化
    ''' 返回: 成功 = 2D/1D Array / 失败或无数据 = Nothing
    ''' </summary>
    Public Function ListBoxListToArray(listBoxes As Object, _
                                       Optional formName As String = "", _
                                       Optional selectedOnly As Boolean = False, _
                                       Optional returnMode As String = "", _
                                       Optional return1D As Boolean = False, _
                                       Optional headers As Object = Nothing) As Object _
        Implements IArrayCOM.ListBoxListToArray

        ' Any exception anywhere below returns Nothing, so a caller cannot tell a failure from an
        ' empty selection.
        Try
            ' ---------- 解析列表框清单 ----------
            Dim lbList As New List(Of Object)()
            ' When ResolveListBoxList reports failure or yields no boxes, the result is Nothing
            ' before any control is touched.
            If Not ResolveListBoxList(listBoxes, lbList, formName) OrElse lbList.Count = 0 Then
                Return Nothing
            End If

            ' The mode is trimmed and lowercased, so " Selected " becomes "selected". A blank mode
            ' falls back to selectedOnly, giving "selected" or "all". An unrecognised mode adds no
            ' rows below and so ends in Nothing.
            Dim mode As String = If(returnMode?.Trim().ToLower(), "")
            If mode = "" Then mode = If(selectedOnly, "selected", "all")

            ' ---------- 单 ListBox 处理 ----------
            Dim lb As Object = lbList(0)

            ' 检测行数
            Dim nRows As Integer = 0
            ' The row count comes only from the first box. ListCount is tried first; if that read
            ' throws, the first dimension of a 2D List array is used instead.
            Try
                nRows = CallByName(lb, "ListCount", CallType.Get)
            Catch
                Dim prop As Object = Nothing
                Try
                    prop = CallByName(lb, "List", CallType.Get)
                Catch
                    prop = Nothing
                End Try
                ' If List cannot be read either, or is not a 2D array, there is no way to size the
                ' rows, so the result is Nothing.
                If prop Is Nothing Then Return Nothing
                Dim arr2 As Array = TryCast(prop, Array)
                If arr2 IsNot Nothing AndAlso arr2.Rank = 2 Then
                    nRows = arr2.GetLength(0)
                Else
                    Return Nothing
                End If
            End Try

            If nRows = 0 Then Return Nothing

            ' ---------- 批量读取 Selected ----------
            Dim sel(nRows - 1) As Boolean
            ' Each Selected flag is read by index. A read that throws counts as unselected, so one
            ' bad index does not abort the whole read.
            For i As Integer = 0 To nRows - 1
                Try
                    sel(i) = CallByName(lb, "Selected", CallType.Get, i)
                Catch
                    sel(i) = False
                End Try
            Next

            ' ---------- selectedindex / unselectedindex ----------
            If mode = "selectedindex" OrElse mode = "unselectedindex" Then
                ' The index modes return a zero-based Integer() rather than a 2D array. For
                ' example, flags False,True,True under "selectedindex" give {1,2}. If no index
                ' matches, the result is Nothing.
                Dim wantSel As Boolean = (mode = "selectedindex")
                Dim idxOut As New List(Of Integer)()
                For i As Integer = 0 To nRows - 1
                    If sel(i) = wantSel Then idxOut.Add(i)
                Next
                If idxOut.Count = 0 Then Return Nothing
                Return idxOut.ToArray()
            End If

            ' ---------- 构建行筛选索引 ----------
            Dim selectedIdx As New List(Of Integer)()
            ' This list holds source row indices in ascending order. "all" takes every row, and
            ' "selected" and "unselected" use the flags of the first box.
            For i As Integer = 0 To nRows - 1
                If mode = "all" Then
                    selectedIdx.Add(i)
                ElseIf mode = "selected" Then
                    If sel(i) Then selectedIdx.Add(i)
                ElseIf mode = "unselected" Then
                    If Not sel(i) Then selectedIdx.Add(i)
                End If
            Next

            If selectedIdx.Count = 0 Then Return Nothing

            ' There is one output column per box. The row selection from the first box is applied
            ' to every box.
            Dim colCount As Integer = lbList.Count  ' 1（单框标量）或 N（多框）

            ' ---------- 预分配为 行×列 ----------
            Dim result(selectedIdx.Count - 1, colCount - 1) As Object

            ' ---------- 逐列收集数据并填入 result[行, 列] ----------
            For c As Integer = 0 To colCount - 1

                ' 读整列 .List
                Dim colData As Object = Nothing
                ' A box whose List cannot be read, or whose List is not 2D, is skipped, and its
                ' column stays Nothing in every row.
                Try
                    colData = CallByName(lbList(c), "List", CallType.Get)
                Catch
                    colData = Nothing
                End Try
                If colData Is Nothing Then Continue For

                Dim colArr As Array = TryCast(colData, Array)
                If colArr Is Nothing OrElse colArr.Rank <> 2 Then Continue For

                ' col0 is the row lower bound and cc is the column lower bound. Only the first
                ' column of each box's List is copied, so extra columns in a multi-column box are
                ' ignored.
                Dim col0 As Integer = colArr.GetLowerBound(0)
                Dim cc As Integer = colArr.GetLowerBound(1)

                ' 从行方向填入 result 的对应列
                For r As Integer = 0 To selectedIdx.Count - 1
                    Dim srcRow As Integer = selectedIdx(r)
                    ' When a box has fewer rows than the first box, the rows it lacks stay Nothing
                    ' in its column.
                    If srcRow < colArr.GetLength(0) Then
                        result(r, c) = colArr.GetValue(col0 + srcRow, cc)
                    End If
                Next
            Next

            ' ---------- 1D 退化：仅单框场景 ----------
            If return1D AndAlso colCount = 1 Then
                ' Flattening happens only with a single box. With several boxes, return1D is
                ' ignored and the 2D array is returned.
                Dim oneD(selectedIdx.Count - 1) As Object
                For r As Integer = 0 To selectedIdx.Count - 1
                    oneD(r) = result(r, 0)
                Next
                Return (oneD)
            End If

            ' ---------- 表头处理 ----------
            If headers IsNot Nothing Then
                Dim hs As New List(Of Object)()
                ' Headers can take several forms. A 1D array is read in order. A 2D array with one
                ' row supplies that row, and any other 2D array supplies its first column. A
                ' ListCOM supplies its items, and any other value becomes a single header.
                Dim harr As Array = TryCast(headers, Array)

                If harr IsNot Nothing Then
                    If harr.Rank = 1 Then
                        For i As Integer = 0 To harr.Length - 1
                            hs.Add(harr.GetValue(harr.GetLowerBound(0) + i))
                        Next
                    ElseIf harr.Rank = 2 Then
                        If harr.GetLength(0) = 1 Then
                            For j As Integer = 0 To harr.GetLength(1) - 1
                                hs.Add(harr.GetValue(harr.GetLowerBound(0), harr.GetLowerBound(1) + j))
                            Next
                        Else
                            For i As Integer = 0 To harr.GetLength(0) - 1
                                hs.Add(harr.GetValue(harr.GetLowerBound(0) + i, harr.GetLowerBound(1)))
                            Next
                        End If
                    End If
                ElseIf TypeOf headers Is ListCOM.ListCOM Then
                    Dim headerList As ListCOM.ListCOM = CType(headers, ListCOM.ListCOM)
                    For i As Integer = 0 To headerList.Count - 1
                        hs.Add(headerList(i))
                    Next
                Else
                    hs.Add(headers)
                End If

                ' 两维表头配齐
                Dim nCol As Integer = colCount
                ' The header list is fitted to the column count. Short lists are padded with "",
                ' so two boxes with headers {"A"} give {"A",""]. Extra headers are dropped.
                Dim padH(nCol - 1) As Object
                For i As Integer = 0 To nCol - 1
                    If i < hs.Count Then
                        padH(i) = hs(i)
                    Else
                        padH(i) = ""
                    End If
                Next

                Dim nRowsOut As Integer = result.GetLength(0)
                ' The upper bound nRowsOut gives one more row than the data. Row 0 holds the
                ' headers, and data row r moves to r+1.
                Dim withHdr(nRowsOut, nCol - 1) As Object
                For c As Integer = 0 To nCol - 1
                    withHdr(0, c) = padH(c)
                Next
                For r As Integer = 0 To nRowsOut - 1
                    For c As Integer = 0 To nCol - 1
                        withHdr(r + 1, c) = result(r, c)
                    Next
                Next

                Return (withHdr)
            End If

            Return (result)

        Catch ex As Exception
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' 把2D/1D回写按列写回列表框（List 整体赋值法）
    ''' </summary>
    Public Function ListBoxArrayToList(arr As Object, _
                                       columns As Object, _
                                       listBoxes As Object, _
                                       Optional formName As String = "", _
                                       Optional includeHeader As Boolean = False) As Boolean _
        Implements IArrayCOM.ListBoxArrayToList

        ' Any exception returns False. Boxes already rewritten earlier in the loop keep their new
        ' contents.
        Try
            '  校验并解析数组 
            Dim arr2 As Array = TryCast(arr, Array)
            ' Only rank-2 arrays pass; anything else returns False.
            If arr2 Is Nothing OrElse arr2.Rank <> 2 Then Return False

            '  解析 listBoxes 列表
            Dim lbList As New List(Of Object)()
            If Not ResolveListBoxList(listBoxes, lbList, formName) OrElse lbList.Count = 0 Then
                Return False
            End If

            '  解析 columns 列名数组 
            Dim colNames As String() = Nothing
            ' A non-empty string is split on commas with empty pieces removed, so "1,3" gives
            ' {"1","3"}. Any other non-null value, an empty string included, becomes a single
            ' reference through ToString.
            If TypeOf columns Is String AndAlso Not String.IsNullOrEmpty(CStr(columns)) Then
                colNames = CStr(columns).Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)
            ElseIf columns IsNot Nothing Then
                ReDim colNames(0)
                colNames(0) = columns.ToString()
            Else
                Return False
            End If

            ' 列名与列表框一一对应，取两者较小数量
            Dim nMap As Integer = Math.Min(colNames.Length, lbList.Count)
            ' References and boxes pair by position up to the shorter count; 3 references and 2
            ' boxes give 2 pairs. A string of only commas gives zero pairs and returns False.
            If nMap = 0 Then Return False

            ' 锁定行范围
            Dim v1 As Integer = arr2.GetLowerBound(0)
            Dim v2 As Integer = arr2.GetUpperBound(0)
            ' The row count is taken from the actual bounds, so arrays that start at 1 work as
            ' well as those that start at 0.
            Dim rows As Integer = v2 - v1 + 1

            If rows = 0 Then Return False

            Dim rStart As Integer = 0
            ' The first row is skipped as a header only when at least two rows exist. A one-row
            ' array is written as data even when includeHeader is set.
            If includeHeader AndAlso rows > 1 Then
                rows -= 1
                rStart = 1
            End If

            '  按列批量写回 
            For ci As Integer = 0 To nMap - 1

                ' 解析列名引用
                Dim colRef As String = colNames(ci).Trim()
                ' The value from ResolveColumnRef is used as a 1-based position inside the array's
                ' column range. With a column lower bound of 1 and cc = 2, the code reads column
                ' index 2. An invalid reference returns False, and earlier boxes stay written.
                Dim cc As Integer = ResolveColumnRef(arr2, colRef)
                If cc < 1 Then Return False

                Dim c3 As Integer = arr2.GetLowerBound(1)
                Dim c4 As Integer = arr2.GetLength(1)
                If cc > c4 Then Return False

                ' 整列读出为 n×1 二维数组
                Dim colData(rows - 1, 0) As Object
                For ri As Integer = 0 To rows - 1
                    Dim v As Object = arr2.GetValue(v1 + rStart + ri, c3 + cc - 1)
                    colData(ri, 0) = If(v Is Nothing, "", v.ToString())
                Next

                ' 整列赋值，失效则逐行兜底（只管行，列已按名选定）
                Dim okAssign As Boolean = False
                Try
                    ' This late-bound whole-list assignment is then checked through ListCount. An
                    ' assignment that does not throw but leaves a different row count is also
                    ' treated as a failure.
                    lbList(ci).List = colData
                    Dim cntBack As Integer = CallByName(lbList(ci), "ListCount", CallType.Get)
                    If cntBack = rows Then
                        okAssign = True
                    Else
                        WriteLog(String.Format("[LBATL] ListBox[{0}].List 静默失效 ListCount={1}≠{2} → 退化 AddItem 逐行", ci, cntBack, rows))
                    End If
                Catch ex As Exception
                    WriteLog(String.Format("[LBATL] ListBox[{0}].List 赋值异常({1}) → 退化 AddItem 逐行", ci, ex.Message))
                End Try

                If Not okAssign Then
                    Try
                        Dim lbi As Object = lbList(ci)
                        ' In the fallback, Clear runs first so that rows added one by one do not
                        ' pile up on top of old items.
                        CallByName(lbi, "Clear", CallType.Method)
                        For ri As Integer = 0 To rows - 1
                            CallByName(lbi, "AddItem", CallType.Method, colData(ri, 0))
                        Next
                        WriteLog(String.Format("[LBATL] ListBox[{0}] AddItem 逐行返填完成 {1} 行", ci, rows))
                    Catch emItem As Exception
                        WriteLog(String.Format("[LBATL] ListBox[{0}] AddItem 退化也失败: {1}", ci, emItem.Message))
                        ' If the fallback also fails, the whole call returns False at once, and
                        ' later boxes are not written.
                        Return False
                    End Try
                End If
            Next

            Return True

        Catch ex As Exception
            Return False
        End Try
    End Function


    ''' <summary>
    ''' 按字典条件从工作表筛选数据 → 合并为字符串 → 返填结果列表框
    ''' </summary>
    Public Function ListBoxFilter(oDic As Object, Optional wb As String = "this", Optional sh As String = "合并导出数据") As Boolean Implements IArrayCOM.ListBoxFilter
        ' listBox is declared outside the Try so that the Catch block can still clear it.
        Dim listBox As Object = Nothing
        Try
            WriteLog(String.Format("[LBF] 入口 oDic={0} wb='{1}' sh='{2}'", If(oDic Is Nothing, "Nothing", oDic.GetType().Name), wb, sh))

            ' None of the early returns up to the data fetch touch the list box, so it keeps its
            ' previous contents.
            If oDic Is Nothing Then
                WriteLog("[LBF] 早期返回：oDic=Nothing（列表框保持原内容不动）")
                Return False
            End If

            ' ---------- 解析字典 ----------
            Dim dic As DictionaryCOM.DictionaryCOM = Nothing
            If TypeOf oDic Is DictionaryCOM.DictionaryCOM Then
                dic = CType(oDic, DictionaryCOM.DictionaryCOM)
            Else
                WriteLog(String.Format("[LBF] 早期返回：oDic 类型不符实际={0}（列表框保持原内容不动）", oDic.GetType().Name))
                Return False
            End If

            ' ---------- 获取筛选模式 ----------
            Dim filterMode As String = "="
            ' The filter mode is the text before the first space. For example, "<> not equal"
            ' gives "<>". A value without a space after its first character is trimmed whole, and
            ' a blank result falls back to "=".
            If dic.ContainsKey("筛选模式") AndAlso dic("筛选模式") IsNot Nothing Then
                Dim modeStr As String = dic("筛选模式").ToString()
                Dim spaceIdx As Integer = modeStr.IndexOf(" "c)
                If spaceIdx > 0 Then
                    filterMode = modeStr.Substring(0, spaceIdx).Trim()
                Else
                    filterMode = modeStr.Trim()
                End If
                If String.IsNullOrEmpty(filterMode) Then
                    filterMode = "="
                End If
            End If

            ' ---------- 获取"从后取项"参数 ----------
            Dim startRow As Object = 1
            ' The start row defaults to 1. A positive integer n is passed on to RngDataArray as
            ' -n, while zero, negative or non-numeric values keep 1.
            If dic.ContainsKey("从后取项") AndAlso dic("从后取项") IsNot Nothing Then
                Dim fromEndStr As String = dic("从后取项").ToString().Trim()
                Dim fromEndInt As Integer
                If Integer.TryParse(fromEndStr, fromEndInt) AndAlso fromEndInt > 0 Then
                    startRow = -fromEndInt
                End If
            End If

            ' ---------- 提取结果列表框字段名称 ----------
            Dim resultColNames As Object = Nothing
            Dim cnValues As Object = Nothing

            If dic.ContainsKey("结果列表框字段名称") Then
                resultColNames = dic("结果列表框字段名称")
            End If
            If dic.ContainsKey("条件框值数组") Then
                cnValues = dic("条件框值数组")
            End If

            ' Field names are required. Condition values are optional and are handled below.
            If resultColNames Is Nothing Then
                WriteLog("[LBF] 早期返回：结果列表框字段名称缺失（列表框保持原内容不动）")
                Return False
            End If

            ' 获取列名数组
            Dim colNames As Array = Nothing
            ' Field names are accepted as an Array or a ListCOM, and a ListCOM is copied into a
            ' zero-based Object array.
            If TypeOf resultColNames Is Array Then
                colNames = CType(resultColNames, Array)
            ElseIf TypeOf resultColNames Is ListCOM.ListCOM Then
                Dim nameList As ListCOM.ListCOM = CType(resultColNames, ListCOM.ListCOM)
                Dim tempArr(nameList.Count - 1) As Object
                For i As Integer = 0 To tempArr.Length - 1
                    tempArr(i) = nameList(i)
                Next
                colNames = tempArr
            Else
                WriteLog(String.Format("[LBF] 早期返回：字段数组形态不符实际={0}（列表框保持原内容不动）", If(resultColNames Is Nothing, "Nothing", resultColNames.GetType().Name)))
                Return False
            End If

            ' 获取条件值数组(可能为空)
            Dim cnValuesArr As Array = Nothing
            ' Condition values in any form other than an Array or a ListCOM are ignored and
            ' treated as missing.
            If cnValues IsNot Nothing Then
                If TypeOf cnValues Is Array Then
                    cnValuesArr = CType(cnValues, Array)
                ElseIf TypeOf cnValues Is ListCOM.ListCOM Then
                    Dim nameList As ListCOM.ListCOM = CType(cnValues, ListCOM.ListCOM)
                    Dim tempArr(nameList.Count - 1) As Object
                    For i As Integer = 0 To tempArr.Length - 1
                        tempArr(i) = nameList(i)
                    Next
                    cnValuesArr = tempArr
                End If
            End If

            ' 如果条件值数组为空,创建空数组
            If cnValuesArr Is Nothing Then
                ' When conditions are missing, an array of Nothing the same length as the field
                ' names is created, so every condition reads as "" below.
                cnValuesArr = New Object(colNames.Length - 1) {}
            End If

            ' ---------- 获取分隔字符 ----------
            Dim Separator As String = vbTab
            If dic.ContainsKey("分隔字符") AndAlso dic("分隔字符") IsNot Nothing Then
                Dim sepStr As String = dic("分隔字符").ToString()
                ' Keywords are replaced as substrings: "为空" is removed, "空格" becomes a space,
                ' "tab" becomes a tab and "换行" becomes a line feed. On its own, "为空" therefore
                ' gives an empty separator. Without the key, the separator stays a tab.
                sepStr = sepStr.Replace("为空", "").Replace("空格", " ").Replace("tab", vbTab).Replace("换行", vbLf)
                Separator = sepStr
            End If

            ' ---------- 获取返填列表序数 ----------
            Dim backColNums As String = "1,2,3,4,5,6"
            ' This string becomes the columns argument of ListBoxArrayToList. It pairs by position
            ' with the boxes in the result list box, so extra numbers are unused.
            If dic.ContainsKey("返填列表序数") AndAlso dic("返填列表序数") IsNot Nothing Then
                backColNums = dic("返填列表序数").ToString()
            End If

            ' ---------- 获取结果列表框 ----------
            If dic.ContainsKey("结果列表框") Then
                listBox = dic("结果列表框")
            End If

            If listBox Is Nothing Then
                WriteLog("[LBF] 早期返回：结果列表框缺失/为空（列表框保持原内容不动）")
                Return False
            End If

            '  核心流程 
            Dim excelHelper As New ExcelHelper.ExcelHelper()
            WriteLog(String.Format("[LBF] 取数 wb='{0}' sh='{1}' op='{2}' startRow={3} 字段=[{4}]", wb, sh, filterMode, If(startRow Is Nothing, "Nothing", startRow.ToString()), JoinArray(colNames, ",")))

            ' The field names are joined with commas, so an entry that holds several
            ' comma-separated names contributes several columns to the fetch.
            Dim dataS As Object = excelHelper.RngDataArray(wb, sh, JoinArray(colNames, ","), startRow, True, "excel")

            ' From here on, every failure clears the result boxes before returning False, unlike
            ' the earlier returns.
            If dataS Is Nothing Then
                WriteLog("[LBF] dataS=Nothing（解析/边界/列名失败）→ 清空列表框返回 False")
                ClearListBoxes(listBox)
                Return False
            End If

            ' ===== 诊断 dataS 真实状态 =====
            Try
                ' This diagnostic logs the dimensions and up to 8 header cells. If it fails, the
                ' failure is only logged and the filtering continues.
                Dim dSFull As Array = CType(dataS, Array)
                Dim hdrCols As New System.Text.StringBuilder()
                For c0 As Integer = dSFull.GetLowerBound(1) To Math.Min(dSFull.GetUpperBound(1), dSFull.GetLowerBound(1) + 7)
                    If c0 > dSFull.GetLowerBound(1) Then hdrCols.Append(",")
                    hdrCols.Append((If(dSFull.GetValue(dSFull.GetLowerBound(0), c0), "∅")).ToString())
                Next
                WriteLog(String.Format("[LBF] dataS 维度={0}×{1} 表头行=[{2}]", dSFull.GetLength(0), dSFull.GetLength(1), hdrCols.ToString()))
            Catch exH As Exception
                WriteLog(String.Format("[LBF] dataS 诊断失败: {0}", exH.Message))
            End Try

            ' ---------- 构建 Filter2DAdvanced 的列1和列2 ----------
            Dim filterColNames As New List(Of String)()
            Dim filterOpValues As New List(Of String)()

            ' Each field entry can name several columns separated by commas, with their conditions
            ' separated by "|". For field "A,B", a value of "" becomes "|" and splits to {"",""}.
            ' A value of "x" becomes "x|" and gives {"x",""]. A value of "x|y" is used as it is.
            For i As Integer = 0 To colNames.Length - 1
                Dim colPart As String = If(colNames.GetValue(i), "").ToString()
                Dim opPart As String = ""
                If i < cnValuesArr.Length Then
                    opPart = If(cnValuesArr.GetValue(i), "").ToString()
                End If

                ' 如果字段名包含逗号,说明是多列,需要补齐对应数量的|
                If colPart.Contains(",") Then
                    ' 统计逗号数量,条件值应该有相同数量的|
                    Dim commaCount As Integer = colPart.Split(New Char() {","c}).Length - 1
                    If opPart = "" Then
                        ' 条件值为空,补齐相同数量的|
                        opPart = New String("|"c, commaCount)
                    ElseIf Not opPart.Contains("|") Then
                        ' 条件值没有|,按逗号数量补齐
                        opPart = opPart & New String("|"c, commaCount)
                    End If
                    ' 如果条件值已有|,直接使用
                End If

                ' 拆分为列1的各列和列2的各值
                Dim colArr() As String = colPart.Split(New Char() {","c})
                Dim valArr() As String = opPart.Split(New Char() {"|"c})

                For j As Integer = 0 To colArr.Length - 1
                    filterColNames.Add(colArr(j).Trim())
                    ' A column with no matching condition piece gets "". For a single-column
                    ' field, pieces after the first "|" are never used.
                    filterOpValues.Add(If(j < valArr.Length, valArr(j).Trim(), ""))
                Next
            Next

            ' ---------- 创建 Filter2DAdvanced 所需的字典 ----------
            Dim edFilter As New ListCOM.ListCOM()
            ' One dictionary is built per column, holding column, op and value. Every column
            ' shares the same filterMode.
            Dim filterCount As Integer = filterColNames.Count
            edFilter.CreateDictionaries(filterCount)

            For i As Integer = 0 To filterCount - 1
                Dim dctLoop As DictionaryCOM.DictionaryCOM = CType(edFilter(i), DictionaryCOM.DictionaryCOM)
                dctLoop.AddRange1D(New Object() {"column", "op", "value"}, New Object() {filterColNames(i), filterMode, filterOpValues(i)}, False)
            Next

            ' This pause blocks the calling thread for 200 ms on every call.
            Threading.Thread.Sleep(200)

            ' ---------- 使用 Filter2DAdvanced 进行筛选 ----------
            Dim data1 As Object = Filter2DAdvanced(dataS, edFilter, "=", Nothing, False, True, True, True)

            ' Filter2DAdvanced 返回 Nothing = 筛选后无数据 → 清空列表框 + 返回 False

            If data1 Is Nothing Then
                ' A Nothing result from the filter is treated as no match, so the boxes are
                ' emptied and the call reports False.
                ClearListBoxes(listBox)
                WriteLog("[LBF] Filter2DAdvanced 返回 Nothing → 清空列表框返回 False")
                Return False
            End If

            ' ===== 诊断：Filter 后的数据 =====
            Try
                ' Only the filtered size is logged, and any error here is swallowed.
                Dim d1Full As Array = CType(data1, Array)
                WriteLog(String.Format("[LBF] Filter后 data1={0}×{1}（dataS 行数含表头见上条）", d1Full.GetLength(0), d1Full.GetLength(1)))
            Catch
            End Try

            ' ---------- 合并所有筛选列为一列 ----------
            data1 = MergeColumnsBatch2D(data1, colNames, Separator, True)

            ' MergeColumnsBatch2D must return an array. Any other result clears the boxes.
            If TryCast(data1, Array) Is Nothing Then
                ClearListBoxes(listBox)
                Return False
            End If

            ' ---------- 用 Pick 取数据（行2:）----------
            Dim dataPicked As Object = Pick(data1, "行2:", Nothing, False, False, False, Nothing, "same", "")

            ' A Nothing result from Pick is handled like an empty filter result.
            If dataPicked Is Nothing Then
                ClearListBoxes(listBox)
                WriteLog("[LBF] Pick(行2:) 返回 Nothing → 清空列表框返回 False")
                Return False
            End If

            ' ===== 诊断：返填前数组真实状态 =====
            Try
                ' This diagnostic logs the size, the first row with up to 6 cells, and up to 10
                ' values that are not String, Double or Integer. It then logs the first and last
                ' columns of up to 12 rows. Every error in it is swallowed.
                Dim dpArr As Array = CType(dataPicked, Array)
                If dpArr.GetLength(0) >= 1 Then
                    Dim hdRow As New System.Text.StringBuilder()
                    For c0 As Integer = dpArr.GetLowerBound(1) To Math.Min(dpArr.GetUpperBound(1), dpArr.GetLowerBound(1) + 5)
                        If c0 > dpArr.GetLowerBound(1) Then hdRow.Append(",")
                        hdRow.Append((If(dpArr.GetValue(dpArr.GetLowerBound(0), c0), "∅")).ToString())
                    Next
                    WriteLog(String.Format("[LBF] 返填 dataPicked={0}×{1} 首行=[{2}]", dpArr.GetLength(0), dpArr.GetLength(1), hdRow.ToString()))
                Else
                    WriteLog(String.Format("[LBF] 返填 dataPicked={0}×{1}（空）", dpArr.GetLength(0), dpArr.GetLength(1)))
                End If
                ' 扫描所有元素类型，找出非 string/double/int 的
                Dim nonNormal As Integer = 0
                For rr As Integer = dpArr.GetLowerBound(0) To dpArr.GetUpperBound(0)
                    For cc As Integer = dpArr.GetLowerBound(1) To dpArr.GetUpperBound(1)
                        Dim ev As Object = dpArr.GetValue(rr, cc)
                        If ev IsNot Nothing AndAlso Not (TypeOf ev Is String) AndAlso Not (TypeOf ev Is Double) AndAlso Not (TypeOf ev Is Integer) Then
                            nonNormal += 1
                            If nonNormal <= 10 Then
                                WriteLog(String.Format("[LBF] ★非常规类型 数组r={0} c={1} 类型={2} 值='{3}'", rr, cc, ev.GetType().Name, ev.ToString()))
                            End If
                        End If
                    Next
                Next
                If nonNormal = 0 Then WriteLog("[LBF] 返填数组无 DateTime/非常规类型（纯字符串/数字）")
                ' 前 12 行的首末列
                For rr As Integer = 0 To Math.Min(dpArr.GetLength(0), 12) - 1
                    Dim first As Object = dpArr.GetValue(dpArr.GetLowerBound(0) + rr, dpArr.GetLowerBound(1))
                    ' With a single column, the last column is logged as "∅" rather than repeating
                    ' the first.
                    Dim lastC As Object = If(dpArr.GetLength(1) >= 2, dpArr.GetValue(dpArr.GetLowerBound(0) + rr, dpArr.GetLowerBound(1) + dpArr.GetLength(1) - 1), "∅")
                    WriteLog(String.Format("[LBF] 行{0} 首列={1} 末列(行号)={2}", rr + 1, If(first Is Nothing, "∅", first.ToString()), If(lastC Is Nothing, "∅", lastC.ToString())))
                Next
            Catch
            End Try
            ' ===== 诊断结束 =====

            ' ---------- 返填到列表框 ----------
            Dim ls As Boolean = ListBoxArrayToList(dataPicked, backColNums, listBox, "", False)

            ' Pick already removed the header, so ListBoxArrayToList is called with includeHeader
            ' False, and its result becomes the result of the filter.
            Return ls

        Catch ex As Exception
            ' The full exception text, including the stack trace, goes to the log.
            WriteLog("ListBoxFilter 异常: " & ex.ToString())
            ' 异常路径也清空，避免列表框残留上轮数据
            Try
                ' Count is read late-bound on the stored list box. If listBox is Nothing or has no
                ' Count, the inner Catch swallows the error.
                If listBox.Count > 0 Then
                    ClearListBoxes(listBox)
                End If
            Catch
            End Try
            Return False
        End Try

    End Function


    ' 写调试日志（桌面 LBF_debug.log）
    Private Shared Sub WriteLog(msg As String)
        Try
            ' Each message is appended to LBF_debug.log on the desktop with a millisecond
            ' timestamp. Any I/O error is swallowed, so logging never interrupts the caller.
            Dim lp As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Desktop), "LBF_debug.log")
            File.AppendAllText(lp, Format(Now(), "yyyy-MM-dd HH:mm:ss.fff") & " " & msg & vbCrLf)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' The elements are read with a single index from 0 to Length-1, and Nothing elements become
    ''' "". A Nothing or empty array gives "".
    ''' </summary>
    Private Function JoinArray(arr As Array, separator As String) As String
        If arr Is Nothing OrElse arr.Length = 0 Then Return ""
        Dim sb As New System.Text.StringBuilder()
        For i As Integer = 0 To arr.Length - 1
            If i > 0 Then sb.Append(separator)
            sb.Append(If(arr.GetValue(i), "").ToString())
        Next
        Return sb.ToString()
    End Function


End Class
End Namespace
