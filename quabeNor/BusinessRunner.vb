' Acts as the background layer between the host form and the VelreDex DLLs: Excel/WPS reads and
' writes, an embedded WebView2 browser, and CDP-driven page work, all kept off the form thread.
' Excel calls build a fresh ExcelHelper or RangeCOM each time and use late-bound COM for the
' active cell and for value-based selection. The embedded browser is one module-level controller
' that GetSWController creates lazily and that every embed path calls first; it also starts a
' polling thread that forwards host button events to the Embed callbacks. Exports run through that
' controller or a standalone CDPWebSocket, fill an archive workbook, and park tickets that fail to
' fill in a cache that FillCacheFill flushes later.
Imports VelreDex.ApiHelper
Imports VelreDex.ArrayCOM
Imports VelreDex.CDPWebSocket
Imports VelreDex.DictionaryCOM
Imports VelreDex.ExcelHelper
Imports VelreDex.FieldMapping
Imports VelreDex.ListCOM
Imports VelreDex.RangeCOM
Imports VelreDex.SWWebView2

Imports System.IO
Imports System.Net
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Security.Principal

Module BusinessRunner
    '后台执行层：不碰 Form/ListBox/通知，Run 函数自己建需要的 DLL 对象。
    '窗口主线程上的 COM 回调会和 WinForms 消息泵冲突卡死，所以这类调用集中在本模块。

    Public ChromeTipSilentOnce As Boolean = False

    '------ Excel 后台调用一行式入口 ------
    Public Function NewExcelHelper() As ExcelHelper
        ' Each caller gets its own helper and none is kept at module level, so an anchor set
        ' through AppContextSet applies only to the helper it was set on.
        Return New ExcelHelper()
    End Function
    Public Function NewRangeCom() As RangeCOM
        Return New RangeCOM()
    End Function

    '把已触达的表格窗体钉进新建的 ExcelHelper，后续写入打在该表格上。
    Public Function NewExcelHelperAnchored(anchor As Object) As ExcelHelper
        ' The anchor object is handed to the helper before it is returned, so the caller's first
        ' write already targets that workbook window.
        Dim eh As New ExcelHelper()
        eh.AppContextSet(anchor)
        Return eh
    End Function

    Public Function SerializeForm() As String
        Dim cdp As New CDPWebSocket()
        ' Switch into the first named iframe that is not hidden by an inline display style, so the
        ' serialiser searches inside that frame rather than the top document.
        cdp.SwitchToFrame(False, "iframe[name]:not([style*=""display: none;""])", Nothing)
        ' Serialises the first form carrying an id; every other argument is a fixed default, and
        ' the string comes straight back from the DLL.
        Return cdp.SerializeForm("form[id]", "", "", True, True, 0.0F, "")
    End Function

    Public Function SerializeTable() As String
        Dim cdp As New CDPWebSocket()
        cdp.SwitchToFrame(False, "iframe[name]:not([style*=""display: none;""])", Nothing)
        ' Same frame switch, then serialises tables having both an id and a style attribute under
        ' body, in the all-data mode with the remaining arguments fixed.
        Return cdp.SerializeTable("table[id][style]", "", "body", "", False, "alldata", 1, 0.0F, "", "", "", "")
    End Function

    '------ 开发者辅助 ------
    '列举工作簿（后台 DLL 调用，不碰窗体线程）
    Public Function ListWorkbooks() As List(Of String)
        Dim results As New List(Of String)
        ' 'excel' is the host key passed to every ExcelHelper call in this module; a Nothing list
        ' (no spreadsheet reachable) yields an empty list, never Nothing, so callers can iterate
        ' without a check.
        Dim lc = NewExcelHelper().GetWorkbookNames("excel", "")
        If lc Is Nothing Then Return results
        For i As Integer = 0 To lc.Count - 1
            ' ListCOM is indexed from 0 here, and each item is converted with CStr.
            results.Add(CStr(lc(i)))
        Next
        Return results
    End Function
    '列举某工作簿下的工作表（后台 DLL 调用，不碰窗体线程）
    Public Function ListWorksheetNames(wb As String) As List(Of String)
        Dim results As New List(Of String)
        ' wb names the workbook whose sheets are listed; as with ListWorkbooks, a Nothing result
        ' becomes an empty list.
        Dim lc = NewExcelHelper().GetWorksheetNames("excel", wb, "")
        If lc Is Nothing Then Return results
        For i As Integer = 0 To lc.Count - 1
            results.Add(CStr(lc(i)))
        Next
        Return results
    End Function

    '取选中单元格：返回 2D object 数组（GetSelection2DArray）。
    Public Function ReadSelectionArray() As Object
        ' Callers get Nothing, whatever Array the helper returned with its own bounds, or a 1x1
        ' Object(,) wrapping a single scalar value.
        Dim v = NewExcelHelper().GetSelection2DArray("excel", Nothing)
        ' One cell comes back as its plain value (as Excel gives it); it counts as a 1x1 area.
        Return If(v Is Nothing OrElse TypeOf v Is Array, v, New Object(,) {{v}})
    End Function

    '取多选区选中单元格并压成一整张 2D：逐选区 To2DArray 收齐再按行拼接。
    '单选区时等价于 ReadSelectionArray；逐区取数加 Try 护，单区失败不拖垮合并。
    Public Function ReadSelectionAreas2D() As Object
        Dim helper = NewExcelHelper()
        ' The outer Try makes an unexpected failure fall back to a plain selection read on a new
        ' helper instead of passing the exception up.
        Try
            Dim lcA As ListCOM = Nothing
            Try
                lcA = helper.GetSelectionAreas("excel")
            Catch
                lcA = Nothing
            End Try
            ' A missing area list, or a selection with one area, takes the simpler single-area
            ' path; only two or more areas are stitched together.
            If lcA Is Nothing OrElse lcA.Count <= 1 Then
                Return ReadSelectionArray()
            End If
            '多区：逐区取 2D，找最大列数
            Dim arrs As New List(Of Object(,))
            Dim maxCols As Integer = 0
            Dim areaEnum As IEnumerable = lcA
            If areaEnum Is Nothing Then Return helper.GetSelection2DArray("excel", Nothing)
            ' Each item must be a non-empty RangeCOM; anything else is skipped, and a failing
            ' To2DArray drops only that one area.
            For Each item In areaEnum
                If item Is Nothing Then Continue For
                Dim ra = TryCast(item, RangeCOM)
                If ra Is Nothing OrElse ra.IsEmptyRange() Then Continue For  '空区跳过
                Try
                    Dim aa = ra.To2DArray(Nothing)
                    If Not TypeOf aa Is Array Then aa = New Object(,) {{aa}}  '单格区：To2DArray 给原值，算 1x1
                    ' Only Object(,) arrays join the merge; any other array type returned for an
                    ' area is left out.
                    If TypeOf aa Is Object(,) Then
                        Dim a2 = CType(aa, Object(,))
                        arrs.Add(a2)
                        ' Width comes from the actual bounds, so arrays based at 1 and at 0 both
                        ' measure correctly; maxCols ends as the widest area.
                        Dim c2 = a2.GetUpperBound(1) - a2.GetLowerBound(1) + 1
                        If c2 > maxCols Then maxCols = c2
                    End If
                Catch
                End Try
            Next
            ' Nothing when every area was skipped or failed.
            If arrs.Count = 0 OrElse maxCols = 0 Then Return Nothing
            '压平：每区逐行展开，列不足补 Nothing
            Dim rowsList As New List(Of String())
            For Each a In arrs
                Dim i1 = a.GetLowerBound(0), i2 = a.GetUpperBound(0)
                For r = i1 To i2
                    ' Fresh row buffer per source row; k restarts at 0 so each row is left-aligned
                    ' whatever the area's column lower bound is.
                    Dim row(maxCols - 1) As String
                    Dim c1 = a.GetLowerBound(1), c2e = a.GetUpperBound(1)
                    Dim k = 0
                    For c = c1 To c2e
                        Dim vv = a.GetValue(r, c)
                        row(k) = If(vv Is Nothing, "", vv.ToString())
                        k += 1
                    Next
                    rowsList.Add(row)
                Next
            Next
            ' Copy into a 0-based rectangular Object(,) so the result has rank 2 like the
            ' single-area path, though its bounds start at 0 instead of the helper's.
            Dim flat(rowsList.Count - 1, maxCols - 1) As Object
            For r = 0 To rowsList.Count - 1
                For c = 0 To maxCols - 1
                    flat(r, c) = rowsList(r)(c)
                Next
            Next
            Return flat
        Catch
            Return NewExcelHelper().GetSelection2DArray("excel", Nothing)
        End Try
    End Function

    '数据输出区取数：调 ExcelHelper.RngDataArray 取起始行起的整块，列顺序按 columns，
    'includeHeader 控首行是否带表头。
    Public Function ReadDataArray(wb As String, sht As String, Optional columns As Object = Nothing,
                                  Optional startRow As Object = 1, Optional includeHeader As Boolean = False) As Object
        ' The argument order differs from this signature: the host key 'excel' goes last and
        ' includeHeader decides whether the first row carries the header.
        Return NewExcelHelper().RngDataArray(wb, sht, columns, startRow, includeHeader, "excel")
    End Function

    '按列取数据区域 Range（不读值）。
    Public Function GetDataRangeCom(wb As String, sht As String, Optional columns As Object = Nothing,
                                    Optional startRow As Object = 1) As RangeCOM
        ' Same column and start-row selection as ReadDataArray, but returns the range itself; the
        ' header flag is fixed False.
        Return NewExcelHelper().RngData(wb, sht, columns, startRow, False, "excel", True)
    End Function

    Public Function Pick2D(spec As String, Optional arg As Object = Nothing,
                           Optional wb As String = "", Optional sht As String = "",
                           Optional includeHeader As Boolean = False, Optional addRowIndex As Boolean = False) As Object
        ' spec and arg reach RangeCOM.Pick unchanged; the trailing mode arguments are fixed.
        Return NewRangeCom().Pick(spec, arg, wb, sht, includeHeader, addRowIndex, False, Nothing, "same", "", Nothing)
    End Function

    Public Function WriteRangeArray(wb As String, sht As String, startCell As String, values As Object) As Boolean
        ' The address is sheet-qualified; startCell may already be a full range such as
        ' '$C$3:$C$5', as WriteListColumn and WriteRowsArray pass, in which case the target size
        ' comes from that address.
        Dim rng = NewRangeCom().FromAddress(sht & "!" & startCell, "excel", wb, sht)
        ' False when the address does not resolve to a usable range; nothing is written then.
        If rng Is Nothing OrElse rng.IsEmptyRange() Then Return False
        rng.SetValues(values)
        ' The range is created here and not returned, so it is disposed straight after the write.
        rng.Dispose()
        Return True
    End Function

    '列表值写入单列，返回写入区域地址 "$列$起行:$列$止行"，失败返回空串。
    Public Function WriteListColumn(sht As String, startCell As String, texts As List(Of String)) As String
        If texts Is Nothing OrElse texts.Count = 0 Then Return ""
        If String.IsNullOrEmpty(sht) OrElse String.IsNullOrEmpty(startCell) Then Return ""
        Dim parts As New Text.StringBuilder(), regsN As New Text.StringBuilder()
        ' Split the cell reference into letters and digits, dropping anything else such as '$'.
        ' Example: '$C$3' gives column 'C' and row 3.
        For Each chN In startCell.Trim()
            If Char.IsLetter(chN) Then parts.Append(chN) Else If Char.IsNumber(chN) Then regsN.Append(chN)
        Next
        Dim regS As Integer
        ' No letters, or no parsable row number (e.g. 'C' alone), returns the empty-string
        ' failure.
        If parts.Length = 0 OrElse Not Integer.TryParse(regsN.ToString(), regS) Then Return ""
        Dim fromA = "$" & parts.ToString() & "$" & regS.ToString()  '例 "$C$3"
        Dim toA = "$" & parts.ToString() & "$" & (regS + texts.Count - 1).ToString()  '例 "$C$23"
        ' One-column array with rows 0..Count-1; three texts starting at C3 produce the address
        ' $C$3:$C$5.
        Dim arr(texts.Count - 1, 0) As Object
        For i As Integer = 0 To texts.Count - 1
            arr(i, 0) = texts(i)
        Next
        ' wb is passed empty, so the target workbook is whichever FromAddress resolves for that
        ' sheet name.
        If Not WriteRangeArray("", sht, fromA & ":" & toA, arr) Then Return ""
        Return fromA & ":" & toA
    End Function

    '批量写入：把二维列表（每行一个 String 数组）写到 startCell 起的连续格，
    '成功返回写入区域地址 "$起列$起行:$止列$止行"，失败返回空串。
    Public Function WriteRowsArray(sht As String, startCell As String, rows As List(Of String())) As String
        If rows Is Nothing OrElse rows.Count = 0 Then Return ""
        If String.IsNullOrEmpty(sht) OrElse String.IsNullOrEmpty(startCell) Then Return ""
        '从 startCell 解析起点列字母与行号
        Dim parts As New Text.StringBuilder(), regsN As New Text.StringBuilder()
        For Each chN In startCell.Trim()
            If Char.IsLetter(chN) Then parts.Append(chN) Else If Char.IsNumber(chN) Then regsN.Append(chN)
        Next
        Dim regS As Integer
        If parts.Length = 0 OrElse Not Integer.TryParse(regsN.ToString(), regS) Then Return ""
        '最大列数决定二维数组的列宽（短行尾补 ""）
        Dim maxC As Integer = 0
        ' Ragged rows are allowed: the width is the longest row, and a Nothing row counts as width
        ' 0.
        For Each r0 In rows
            If r0 IsNot Nothing AndAlso r0.Length > maxC Then maxC = r0.Length
        Next
        ' All rows Nothing or empty gives width 0 and the empty-string failure.
        If maxC = 0 Then Return ""
        Dim arr(rows.Count - 1, maxC - 1) As Object
        For i As Integer = 0 To rows.Count - 1
            For j As Integer = 0 To maxC - 1
                ' Cells past a short row's end, and every cell of a Nothing row, become an empty
                ' string. Example: rows {a,b,c} and {d} give a 2x3 array whose second row is d,
                ' '', ''.
                arr(i, j) = If(rows(i) IsNot Nothing AndAlso j < rows(i).Length, rows(i)(j), "")
            Next
        Next
        '止列 = 起列 + (maxC-1)，止行 = 起行 + rows.Count-1
        Dim startColN As Integer = ColLetterToNum(parts.ToString())
        Dim stopColN As Integer = startColN + maxC - 1
        Dim fromA = "$" & parts.ToString() & "$" & regS.ToString()
        Dim toA = "$" & NumToColLetter(stopColN) & "$" & (regS + rows.Count - 1).ToString()
        If Not WriteRangeArray("", sht, fromA & ":" & toA, arr) Then Return ""
        Return fromA & ":" & toA
    End Function
    '列字母转数字（A=1..Z=26、AA=27）
    Private Function ColLetterToNum(col As String) As Integer
        ' Base 26 with no zero digit: 'AB' = 1×26 + 2 = 28. Letters are upper-cased first;
        ' WriteRowsArray passes only the letters it collected.
        Dim n As Integer = 0
        Dim c = col.ToUpper()
        For Each ch In c
            n = n * 26 + (AscW(ch) - AscW("A"c) + 1)
        Next
        Return n
    End Function
    '列数字转字母（1..26=A..Z、27=AA…）
    Private Function NumToColLetter(n As Integer) As String
        Dim s As New System.Text.StringBuilder()
        ' Inverse of ColLetterToNum: 28 → n=27, 27 Mod 26 = 1 gives 'B', n = 27\26 = 1; then n=0
        ' gives 'A', n becomes 0 → 'AB'. Zero or negative input returns an empty string.
        Do While n > 0
            n -= 1  '1-based 转 0-based
            s.Insert(0, ChrW(AscW("A"c) + n Mod 26))
            n \= 26
        Loop
        Return s.ToString()
    End Function

    '当前活动单元格：ExcelHelper 的取法（锚定实例，否则按 ProgId 取运行实例）→ (地址, 值, 工作表名) 元组；未检测到返 Nothing
    Public Function GetActiveCell() As Tuple(Of String, Object, String)
        ' Every property below is read late-bound through InvokeMember on the raw application
        ' object, so no interop types are referenced.
        Dim excelApp As Object = NewExcelHelper().GetApplication("excel")
        If excelApp Is Nothing Then Return Nothing
        Try
            Dim excelType As Type = excelApp.GetType()
            ' Despite its name, this variable holds ActiveCell, not the Selection.
            Dim selection = excelType.InvokeMember("ActiveCell", BindingFlags.GetProperty, Nothing, excelApp, Nothing)
            If selection Is Nothing Then Return Nothing
            Dim selectionType As Type = selection.GetType()
            ' Range.Address with no arguments returns the absolute form, e.g. '$B$4'.
            Dim address As String = CStr(selectionType.InvokeMember("Address", BindingFlags.GetProperty, Nothing, selection, Nothing))
            Dim value As Object = selectionType.InvokeMember("Value", BindingFlags.GetProperty, Nothing, selection, Nothing)
            Dim activeSheet = excelType.InvokeMember("ActiveSheet", BindingFlags.GetProperty, Nothing, excelApp, Nothing)
            Dim sheetName As String = CStr(activeSheet.GetType().InvokeMember("Name", BindingFlags.GetProperty, Nothing, activeSheet, Nothing))
            Return Tuple.Create(address, value, sheetName)
        Catch
            Return Nothing
        Finally
            Try
                ' The application reference is released on both the success and failure paths.
                Marshal.ReleaseComObject(excelApp)
            Catch
            End Try
        End Try
    End Function

    '------ 是否有活 Excel/WPS 的探测 ------
    '窗口法：枚举 XLMAIN 顶层窗口，AccessibleObjectFromWindow(OBJID_NATIVEOM) 取原生 IDispatch；
    'Marshal.GetActiveObject 保留为兜底（窗口法未命中时）。
    Private Const OBJID_NATIVEOM As UInt32 = &HFFFFFFF0UI
    ''' <summary>
    ''' With a zero parent it walks top-level windows; passing the previous handle as hwndChildAfter
    ''' continues that walk, which GetExcelAppViaWindowEx relies on.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="FindWindowEx", SetLastError:=True)>
    Private Function FindWindowEx(hwndParent As IntPtr, hwndChildAfter As IntPtr,
                                  lpszClass As String, lpszWindow As String) As IntPtr
    End Function
    ''' <summary>
    ''' riid is ByRef because the native signature takes a pointer to the GUID; the object arrives
    ''' as IUnknown marshalled to Object.
    ''' </summary>
    <DllImport("Oleacc.dll", EntryPoint:="AccessibleObjectFromWindow")>
    Private Function AccessibleObjectFromWindow(hwnd As IntPtr, dwId As UInt32,
                                                ByRef riid As Guid,
                                                <MarshalAs(UnmanagedType.IUnknown)> ByRef ppvObject As Object) As Integer
    End Function

    '窗口法取活 Excel 进程：返原生 Application IDispatch，否则 Nothing（reason 给出原因）。
    Public Function GetExcelAppViaWindowEx(ByRef reason As String) As Object
        reason = ""
        ' This is the IDispatch interface ID. The native object comes from the workbook child
        ' window, and its Application is what is returned.
        Dim iid As Guid = New Guid("{00020400-0000-0000-C000-000000000046}")
        ' Start at the first top-level XLMAIN window; the last line of the loop moves to the next
        ' one, so each running main window is tried in turn.
        Dim hwnd As IntPtr = FindWindowEx(IntPtr.Zero, IntPtr.Zero, "XLMAIN", Nothing)
        If hwnd = IntPtr.Zero Then
            reason = "未找到 XLMAIN 窗口（表格软件未运行或窗口类异常）"
            Return Nothing
        End If
        ' Holds the most recent failure code, so the final reason reports the last window tried,
        ' not the first.
        Dim lastHr As Integer = 0
        Do While hwnd <> IntPtr.Zero
            Dim idispObj As Object = Nothing
            Dim hDesk = FindWindowEx(hwnd, IntPtr.Zero, "XLDESK", Nothing)
            ' The chain is main window → XLDESK → EXCEL7. A missing XLDESK makes hBook zero, the
            ' call below then fails, and the loop just moves to the next XLMAIN.
            Dim hBook = If(hDesk = IntPtr.Zero, IntPtr.Zero, FindWindowEx(hDesk, IntPtr.Zero, "EXCEL7", Nothing))
            Dim hr = AccessibleObjectFromWindow(hBook, OBJID_NATIVEOM, iid, idispObj)
            ' hr 0 is S_OK.
            If hr = 0 AndAlso idispObj IsNot Nothing Then
                Try
                    ' Returns on the first window that yields an Application; the Finally still
                    ' runs first and releases the window-level object but not the returned
                    ' Application, which the caller owns.
                    Return idispObj.GetType().InvokeMember("Application", BindingFlags.GetProperty, Nothing, idispObj, Nothing)
                Catch exApp As Exception
                    lastHr = Marshal.GetHRForException(exApp)
                Finally
                    Try : Marshal.ReleaseComObject(idispObj) : Catch : End Try
                End Try
            Else
                lastHr = hr
            End If
            hwnd = FindWindowEx(IntPtr.Zero, hwnd, "XLMAIN", Nothing)
        Loop
        ' Reached only when XLMAIN windows exist but none produced an Application; X8 prints the
        ' HRESULT as eight hex digits, e.g. -2147467259 becomes '80004005'.
        reason = "发现 XLMAIN 窗口但 OBJID_NATIVEOM 取对象失败，HRESULT=0x" & lastHr.ToString("X8")
        Return Nothing
    End Function

    Public Function GetExcelAppViaWindow() As Object
        ' Wrapper that drops the reason text.
        Dim reason As String = Nothing
        Return GetExcelAppViaWindowEx(reason)
    End Function

    '按列表值选中单元格：对当前选区每格值逐一比对，符合条件的格合并成新选区并选中。
    'cellUnique=True 选不在列表中的格；False 选命中列表值的格。只设选区，不写用户数据。
    Public Function SelectCellsByValues(values As List(Of String), cellUnique As Boolean) As String
        ' Every branch returns a readable status string instead of throwing; only the message text
        ' tells the caller which case occurred.
        If values Is Nothing OrElse values.Count = 0 Then Return "列表值为空，未比对"
        Dim excelApp As Object = NewExcelHelper().GetApplication("excel")
        If excelApp Is Nothing Then Return "未检测到 Excel/WPS（请确认 Excel/WPS 已打开且表内有选区）"
        ' Declared outside the Try so the Finally block can release them on whatever path is
        ' taken.
        Dim selection As Object = Nothing, toSelect As Object = Nothing
        Dim matched As Integer = 0
        Try
            Dim ty As Type = excelApp.GetType()
            selection = ty.InvokeMember("Selection", BindingFlags.GetProperty, Nothing, excelApp, Nothing)
            If selection Is Nothing Then Return "未读到选区（Selection 为空）"
            Dim selType = selection.GetType()
            Dim areas = selType.InvokeMember("Areas", BindingFlags.GetProperty, Nothing, selection, Nothing)
            If areas Is Nothing Then Return "选区不是单元格区域（当前选中对象: " & selType.Name & "）"
            Dim areaCount As Integer = CInt(areas.GetType().InvokeMember("Count", BindingFlags.GetProperty, Nothing, areas, Nothing))
            If areaCount = 0 Then Return "选区为空（0 个区域）"
            ' Matching is exact and case-sensitive against each cell's ToString text; a blank cell
            ' reads as '', so an empty string in values matches blank cells, and duplicate values
            ' collapse in the set.
            Dim vset As New HashSet(Of String)(values)
            ' Areas and their Item index are 1-based, as in the spreadsheet object model.
            For ai As Integer = 1 To areaCount  '多区逐一比对
                Dim area = areas.GetType().InvokeMember("Item", BindingFlags.GetProperty, Nothing, areas, New Object() {ai})
                Dim areaType = area.GetType()
                Dim rowsObj = areaType.InvokeMember("Rows", BindingFlags.GetProperty, Nothing, area, Nothing)
                Dim rowCount = CInt(rowsObj.GetType().InvokeMember("Count", BindingFlags.GetProperty, Nothing, rowsObj, Nothing))
                Dim colsObj = areaType.InvokeMember("Columns", BindingFlags.GetProperty, Nothing, area, Nothing)
                Dim colCount = CInt(colsObj.GetType().InvokeMember("Count", BindingFlags.GetProperty, Nothing, colsObj, Nothing))
                ' Value is read once per area as a block; for a single cell it comes back as a
                ' plain value rather than an array, which the 1x1 branch below handles.
                Dim vals = areaType.InvokeMember("Value", BindingFlags.GetProperty, Nothing, area, Nothing)
                ' Keep the array's own lower bounds so rr and cc, counted from 1, map onto it
                ' whatever base it uses.
                Dim vLo1 As Integer = 0, vLo2 As Integer = 0
                If TypeOf vals Is Array AndAlso CType(vals, Array).Rank = 2 Then
                    vLo1 = CType(vals, Array).GetLowerBound(0)
                    vLo2 = CType(vals, Array).GetLowerBound(1)
                End If
                For rr As Integer = 1 To rowCount
                    For cc As Integer = 1 To colCount
                        Dim cv As Object = Nothing
                        ' A 1x1 area: vals is the scalar itself.
                        If rowCount = 1 AndAlso colCount = 1 Then
                            cv = vals
                        ElseIf TypeOf vals Is Array Then
                            Dim a2 = CType(vals, Array)
                            Dim ix1 = vLo1 + rr - 1, ix2 = vLo2 + cc - 1
                            ' Out-of-range indexes leave cv Nothing, which then compares as an
                            ' empty string.
                            If ix1 >= a2.GetLowerBound(0) AndAlso ix1 <= a2.GetUpperBound(0) AndAlso
                               ix2 >= a2.GetLowerBound(1) AndAlso ix2 <= a2.GetUpperBound(1) Then cv = a2.GetValue(ix1, ix2)
                        End If
                        Dim cellText = If(cv Is Nothing, "", cv.ToString())
                        Dim hit = vset.Contains(cellText)
                        ' Keep hits when cellUnique is False and non-hits when it is True, in
                        ' effect hit Xor cellUnique.
                        If (hit AndAlso Not cellUnique) OrElse (Not hit AndAlso cellUnique) Then
                            Dim ce = areaType.InvokeMember("Item", BindingFlags.GetProperty, Nothing, area, New Object() {rr, cc})
                            ' The first qualifying cell starts the union; each later cell is
                            ' merged through Application.Union, and the previous union and the
                            ' cell are released because Union returns a new range object.
                            If toSelect Is Nothing Then
                                toSelect = ce
                            Else
                                Dim prevSel = toSelect
                                toSelect = ty.InvokeMember("Union", BindingFlags.InvokeMethod, Nothing, excelApp, New Object() {toSelect, ce})
                                Try : Marshal.ReleaseComObject(prevSel) : Catch : End Try
                                Try : Marshal.ReleaseComObject(ce) : Catch : End Try
                            End If
                            ' matched counts cells, not areas.
                            matched += 1
                        End If
                    Next
                Next
            Next
            If matched = 0 Then
                ' Build a short sample of the list for the message, stopping once the text passes
                ' 80 characters; an empty entry is shown with a placeholder.
                Dim vsum As Integer = 0, vb As New Text.StringBuilder()
                For Each v In values
                    If vb.Length > 0 Then vb.Append(",")
                    vb.Append("【" & If(v = "", "(空)", v) & "】")
                    If vb.Length > 80 Then Exit For
                Next
                Try
                    Dim selN = ty.InvokeMember("Selection", BindingFlags.GetProperty, Nothing, excelApp, Nothing)
                    ' Selection.Count is the total cell count of the unchanged selection; any
                    ' failure leaves vsum at 0.
                    vsum = CInt(selN.GetType().InvokeMember("Count", BindingFlags.GetProperty, Nothing, selN, Nothing))
                    Marshal.ReleaseComObject(selN)
                Catch
                End Try
                Return "无符合条件的单元格（选区共 " & vsum.ToString() & " 格；列表值样本: " & vb.ToString() & "；模式=" & If(cellUnique, "区域独有", "列表值命中") & "）"
            End If
            ' Select replaces the user's selection with the union; no cell values change.
            toSelect.GetType().InvokeMember("Select", BindingFlags.InvokeMethod, Nothing, toSelect, Nothing)
            Dim selAddr As String = ""
            Try
                ' Read back the new selection's address for the message; a failure here leaves it
                ' empty but keeps the success result.
                Dim sel2 = ty.InvokeMember("Selection", BindingFlags.GetProperty, Nothing, excelApp, Nothing)
                selAddr = CStr(sel2.GetType().InvokeMember("Address", BindingFlags.GetProperty, Nothing, sel2, Nothing))
                Marshal.ReleaseComObject(sel2)
            Catch
            End Try
            Return "已在 Excel/WPS 选中 " & matched.ToString() & " 格（选中地址: " & selAddr & "）"
        Catch ex As Exception
            ' InvokeMember wraps COM errors in TargetInvocationException, so GetInner digs down to
            ' the original message.
            Return "选中单元格失败：" & GetInner(ex).Message
        Finally
            Try
                If selection IsNot Nothing Then Marshal.ReleaseComObject(selection)
            Catch
            End Try
            Try
                If toSelect IsNot Nothing Then Marshal.ReleaseComObject(toSelect)
            Catch
            End Try
            Try
                Marshal.ReleaseComObject(excelApp)
            Catch
            End Try
        End Try
    End Function

    ''' <summary>
    ''' Builds diagnostic lines: one for the window method, one per ProgID, and one about elevation;
    ''' nothing found here is kept.
    ''' </summary>
    Public Function ProbeRunningApps() As List(Of String)
        Dim results As New List(Of String)

        '先窗口法取活 Excel 进程，未命中再看 Marshal.GetActiveObject 兜底结果。
        Dim reasonWin As String = Nothing
        Dim fromWin As Object = GetExcelAppViaWindowEx(reasonWin)
        results.Add(If(fromWin IsNot Nothing,
                       "XLMAIN窗口法 → ✔ 已附着表格软件（Excel/WPS）",
                       "XLMAIN窗口法 → ✘ " & reasonWin))
        If fromWin IsNot Nothing Then
            ' The probe only reports; the Application found is released immediately.
            Try : Marshal.ReleaseComObject(fromWin) : Catch : End Try
        End If

        '兜底：Marshal.GetActiveObject，兼容非 XLMAIN 壳
        Dim progIds = New String() {"Excel.Application", "ET.Application", "Ket.Application", "KWPS.Application"}
        ' Elevation is recorded because, as the message below states, an elevated process and a
        ' normal one do not see each other's running-object-table entries.
        Dim hasAdmin As Boolean = New WindowsPrincipal(WindowsIdentity.GetCurrent()).IsInRole(WindowsBuiltInRole.Administrator)

        For Each progId In progIds
            Dim found As Boolean = False
            Dim excelObj As Object = Nothing
            Try
                ' GetActiveObject throws when the ProgID is unregistered or nothing is running
                ' under it; the empty Catch leaves found False.
                excelObj = Marshal.GetActiveObject(progId)
                If excelObj IsNot Nothing Then found = True
                Marshal.ReleaseComObject(excelObj)
            Catch
            End Try
            results.Add(progId & " → " & If(found, "✔ 已附着", "✘ 未发现"))
        Next
        '诊断辅助：本程序是否以管理员提权运行（权限不同则 ROT 互不可见）
        If hasAdmin Then
            results.Add("⚠ 本程序以管理员运行——普通权限的 Excel/WPS 实例探测不到（ROT 表隔离）")
        Else
            results.Add("本程序为普通权限运行")
        End If

        Return results
    End Function

    '剥尽嵌套的内层异常，读到 DLL 内层的原始异常与 HRESULT。
    Public Function GetInner(ex As Exception) As Exception
        ' Follows InnerException to the last one; with no inner exception the same exception comes
        ' back. ex must not be Nothing.
        Do While ex.InnerException IsNot Nothing
            ex = ex.InnerException
        Loop
        Return ex
    End Function

    '枚举 DLL 公开类型（开发辅助）。
    Public Function ListDllTypes(Optional keyword As String = "") As List(Of String)
        Dim results As New List(Of String)
        Try
            ' Scans the assembly that defines ExcelHelper and keeps public top-level types
            ' (IsPublic is False for nested types) whose full name contains keyword
            ' case-insensitively; an empty keyword keeps all.
            For Each t In GetType(ExcelHelper).Assembly.GetTypes()
                If t.FullName Is Nothing OrElse Not t.IsPublic Then Continue For
                If keyword = "" OrElse t.FullName.ToLower().Contains(keyword.ToLower()) Then
                    results.Add(t.FullName)
                End If
            Next
        Catch ex As ReflectionTypeLoadException
            ' When some types fail to load, the loadable ones carried by the exception are listed
            ' instead.
            For Each t In ex.Types
                If t IsNot Nothing AndAlso t.IsPublic AndAlso t.FullName IsNot Nothing Then
                    results.Add(t.FullName)
                End If
            Next
        End Try
        Return results
    End Function

    '列某类型的公开方法（开发辅助）。
    Public Function ListTypeMembers(typeName As String) As List(Of String)
        Dim results As New List(Of String)
        Dim asm = GetType(ExcelHelper).Assembly
        Dim targetType As Type = Nothing
        For Each t In asm.GetTypes()
            ' Matches on the last dotted segment, case-insensitively, and takes the first such
            ' type; nested types, whose full names use '+', do not match this rule.
            If t.FullName IsNot Nothing AndAlso t.FullName.ToLower().EndsWith("." & typeName.ToLower()) Then
                targetType = t : Exit For
            End If
        Next
        If targetType Is Nothing Then
            results.Add("（未找到类型: " & typeName & "）")
            Return results
        End If
        results.Add("类型: " & targetType.FullName)
        For Each m In targetType.GetMethods(BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.Public)
            ' IsSpecialName drops property accessors and operators, leaving ordinary methods;
            ' inherited public methods such as ToString are listed too, and optional parameters
            ' get a suffix marker.
            If m.IsSpecialName Then Continue For
            Dim args = String.Join(", ", m.GetParameters().Select(Function(p) p.ParameterType.Name & " " & p.Name & If(p.IsOptional, "=可选", "")))
            results.Add(m.ReturnType.Name & " " & m.Name & "(" & args & ")")
        Next
        Return results
    End Function

    '------ 内嵌浏览器 ------
    Private _swCtrl As SWWebView2Controller  '内嵌浏览器控制器，初始化一次后复用
    ''' <summary>
    ''' Controller the polling thread was started for; EnsureEmbedLogicCheckButton compares it with
    ''' _swCtrl to decide whether a new thread is needed, and the thread exits once they differ.
    ''' </summary>
    Private _swLastCtrl As Object = Nothing
    ''' <summary>
    ''' Cached log directory; Nothing until the first LogFilePath call probes for write access.
    ''' </summary>
    Private _logDirPath As String = Nothing
    Private _embedUiPollOn As Boolean = False  '内嵌窗体事件轮询线程是否已启动
    Public EmbedLogicCheckRequested As Action  '宿主回调：内嵌窗体点【逻辑检查】钮
    Public EmbedDownloadDocRequested As Action  '宿主回调：内嵌窗体点【下载报关单】钮
    Public EmbedExportDecRequested As Action  '宿主回调：内嵌窗体点【导出报关单】钮
    Public EmbedWinVisibilityChanged As Action  '宿主回调：内嵌窗体可见性变化
    Public Const EMBED_DEBUG_PORT As Integer = 9444  '内嵌浏览器独立 CDP 端口
    Public Property EmbedCdpLastError As String = ""  '内嵌浏览器最近一次失败的详细原因
    Public Const SW_APP_NAME As String = "昕熙小助理"
    Public Const SW_APP_NAME_DEC As String = "昕熙报关助手"  '报关版块授权名
    Public Const SW_APP_NAME_DOC As String = "综合处理软件"  '综合处理版块授权名
    Public Const SW_APP_NAME_INVT As String = "加工贸易软件"  '核注清单版块授权名
    Public Const SW_VOTES_TAG_DEC As String = "小助理助手"  '报关票数登记名
    Public Const SW_VOTES_TAG_DOC As String = "小助理综合"  '综合处理票数登记名
    Public Const SW_VOTES_TAG_INVT As String = "小助理加贸"  '加工贸易票数登记名
    Public Const SW_APP_NAME_TRANSIT As String = "转关录入软件"  '转关版块授权名
    Public Const SW_VOTES_TAG_TRANSIT As String = "小助理转关"  '转关票数登记名
    ''' <summary>
    ''' Set by SwLoginChrome after each attempt: empty on success, the DLL's trimmed reason on
    ''' failure.
    ''' </summary>
    Public SwLoginLastFailReason As String = ""
    ''' <summary>
    ''' Tickets whose data was extracted but not written to the archive workbook, across all
    ''' business kinds; FillCacheClear empties it after a declaration batch's workbook check passes,
    ''' and FillCacheFill removes one kind after a successful write.
    ''' </summary>
    Private _fillCacheTickets As New List(Of SwCachedFillTicket)

    Public Property SwLogAction As Action(Of String)  '内嵌浏览器日志回调，由主窗体赋值

    '日志目录：程序目录可写则用程序目录，否则用桌面；结果缓存。
    Public Function LogFilePath(fileName As String) As String
        ' The probe writes and deletes a temporary file once; any failure, such as a read-only
        ' program folder, switches to the desktop. The choice then holds for the life of the
        ' process.
        If _logDirPath Is Nothing Then
            Try
                Dim baseDir = AppDomain.CurrentDomain.BaseDirectory
                Dim probe = IO.Path.Combine(baseDir, "logdir_probe.tmp")
                IO.File.WriteAllText(probe, "t") : IO.File.Delete(probe)
                _logDirPath = baseDir
            Catch
                _logDirPath = Environment.GetFolderPath(Environment.SpecialFolder.Desktop)
            End Try
        End If
        Return IO.Path.Combine(_logDirPath, fileName)
    End Function

    Public Sub SwLog(msg As String)
        Try
            ' The host callback gets a '[SW] ' prefix; the file copy below does not.
            If SwLogAction IsNot Nothing Then SwLogAction.Invoke("[SW] " & msg)
        Catch
        End Try
        '另写一份独立日志文件，供排错
        Try
            ' One line per message with a time-of-day stamp; both outputs swallow their own
            ' errors, so logging never throws to callers.
            IO.File.AppendAllText(LogFilePath("quabeNor_SW日志.txt"), DateTime.Now.ToString("HH:mm:ss.fff") & " " & msg & vbCrLf)
        Catch
        End Try
    End Sub

    Public Function CloseEmbedBrowser() As Boolean
        Try
            ' Returns False when no controller was ever created. The field is not cleared here;
            ' GetSWController sees the 'disposed' status and builds a new controller.
            If _swCtrl Is Nothing Then Return False
            SwLog("内嵌浏览器：正常释放（关闭窗口/回收线程）")
            _swCtrl.Dispose()
            Return True
        Catch ex As Exception
            SwLog("内嵌浏览器：释放异常 " & GetInner(ex).Message & "（残余进程可用维护项【结束内嵌浏览器】清理）")
            Return False
        End Try
    End Function

    Public Function GetSWController() As SWWebView2Controller
        ' Filled by SwRuntimeAvailable with the detected runtime version for the log line.
        Dim swRtimeVer = ""
        'Core 层日志外接到本日志
        If SWWebView2Core.CoreLogSink Is Nothing Then
            Try
                SWWebView2Core.CoreLogSink = Sub(msg As String) SwLog("[Core] " & msg)
                SwLog("Core 层日志已外接到本日志（[Core] 前缀）")
            Catch
            End Try
        End If
        ' Runtime presence is checked on every call, before any controller is created or reused.
        If Not SwRuntimeAvailable(swRtimeVer) Then
            SwLog("未检测到 WebView2 Runtime，无法初始化内嵌浏览器")
            Return Nothing
        Else
            SwLog("WebView2 Runtime: " & swRtimeVer)
        End If
        ' Lazily create the single controller, and replace it rather than reuse it when
        ' CloseEmbedBrowser has disposed it.
        If _swCtrl Is Nothing Then _swCtrl = New SWWebView2Controller()
        If _swCtrl.GetStatus() = "disposed" Then _swCtrl = New SWWebView2Controller()  '已释放则重建
        ' Initialisation runs only when the controller is not ready and blocks until
        ' InitializeAndWait returns; a ready controller is returned as it is, keeping its page and
        ' login state.
        If Not _swCtrl.IsReady() Then
            Dim ok As Boolean = False
            Try
                ok = _swCtrl.InitializeAndWait("https://swapp.singlewindow.cn/deskserver/sw/deskIndex?menu_id=dec001",
                                               "quabeNor", "body", True, 20000, True,
                                               "内嵌浏览器（昕熙软件）",
                                               False)
            Catch ex As Exception
                Dim inner = GetInner(ex)
                ' A MissingMethodException at the innermost level means the installed DLL lacks a
                ' signature used here, so it gets its own log text; other errors log their
                ' message. Both return Nothing.
                If inner.GetType().Name = "MissingMethodException" Then
                    SwLog("内嵌浏览器DLL版本过旧（缺少新功能签名），其他功能不受影响。请到【组件更新】页点击【更新组件】更新DLL后再试")
                Else
                    SwLog("内嵌浏览器初始化异常: " & inner.Message)
                End If
                Return Nothing
            End Try
            If Not ok Then
                ' GetLastError from the controller explains a False result.
                SwLog("内嵌浏览器初始化失败: " & _swCtrl.GetLastError())
                Return Nothing
            End If
        End If
        ' Runs on every successful call; the polling thread itself starts once per controller.
        EnsureEmbedLogicCheckButton()  '引擎就绪即幂等挂载宿主按钮事件轮询
        Return _swCtrl
    End Function

    '为内嵌浏览器窗体的宿主按钮启动事件轮询线程（幂等）。
    Public Sub EnsureEmbedLogicCheckButton()
        ' Fast path: a poll thread is already running for the current controller.
        If _embedUiPollOn AndAlso _swLastCtrl Is _swCtrl Then Return
        Try
            ' The thread captures this controller and ends once _swCtrl is replaced by a new
            ' controller.
            Dim c = _swCtrl
            ' No thread is started without a ready controller exposing UI; the flag stays False,
            ' so a later call retries.
            If c Is Nothing OrElse Not c.IsReady() OrElse c.UI Is Nothing Then Return
            ' Set before the thread starts, so a second caller for the same controller returns at
            ' once. Nothing in this module clears it; a new controller gets its own thread.
            _embedUiPollOn = True
            _swLastCtrl = c
            SwLog("内嵌窗体：宿主快捷按钮已就绪（统排第三钮逻辑检查+第四钮下载报关单+第五钮导出报关单，2026-11-12）")
            Dim th As New Threading.Thread(
                Sub()
                    ' The loop condition is checked once per poll, so after the controller is
                    ' replaced this thread ends when its current wait returns.
                    Do While _embedUiPollOn AndAlso _swLastCtrl Is c
                        Try
                            Dim ev = c.UI.PollEventWait(2000)
                            ' An empty string means no event arrived during the wait; only four
                            ' event names are dispatched, and anything else is logged and dropped.
                            If ev <> "" AndAlso ev <> "btnLogicCheck_Click" AndAlso ev <> "swWin_VisibilityChanged" AndAlso ev <> "btnDownloadDoc_Click" AndAlso ev <> "btnExportDec_Click" Then SwLog("内嵌窗体事件：收到未知事件 [" & ev & "]，已忽略")
                            ' Handlers run on this background thread, not on the form's thread, so
                            ' a host that touches controls must marshal to its UI thread; a
                            ' callback exception is logged and the loop continues.
                            If ev = "btnLogicCheck_Click" Then
                                If EmbedLogicCheckRequested IsNot Nothing Then
                                    Try
                                        EmbedLogicCheckRequested.Invoke()
                                    Catch ex As Exception
                                        SwLog("内嵌窗体：逻辑检查回调异常 " & GetInner(ex).Message)
                                    End Try
                                Else
                                    SwLog("内嵌窗体：逻辑检查按钮已点击，但宿主回调未挂接（EmbedLogicCheckRequested=空）")
                                End If
                            End If
                            If ev = "btnDownloadDoc_Click" Then
                                If EmbedDownloadDocRequested IsNot Nothing Then
                                    Try
                                        EmbedDownloadDocRequested.Invoke()
                                    Catch ex As Exception
                                        SwLog("内嵌窗体：下载报关单回调异常 " & GetInner(ex).Message)
                                    End Try
                                Else
                                    SwLog("内嵌窗体：下载报关单按钮已点击，但宿主回调未挂接（EmbedDownloadDocRequested=空）")
                                End If
                            End If
                            If ev = "btnExportDec_Click" Then
                                If EmbedExportDecRequested IsNot Nothing Then
                                    Try
                                        EmbedExportDecRequested.Invoke()
                                    Catch ex As Exception
                                        SwLog("内嵌窗体：导出报关单回调异常 " & GetInner(ex).Message)
                                    End Try
                                Else
                                    SwLog("内嵌窗体：导出报关单按钮已点击，但宿主回调未挂接（EmbedExportDecRequested=空）")
                                End If
                            End If
                            If ev = "swWin_VisibilityChanged" Then
                                If EmbedWinVisibilityChanged IsNot Nothing Then
                                    Try
                                        EmbedWinVisibilityChanged.Invoke()
                                    Catch ex As Exception
                                        SwLog("内嵌窗体：可见性回调异常 " & GetInner(ex).Message)
                                    End Try
                                Else
                                    SwLog("内嵌窗体：窗体可见性变化，但宿主回调未挂接（EmbedWinVisibilityChanged=空）")
                                End If
                            End If
                        Catch ex As Exception
                            ' Any polling error backs off 2 seconds before the next poll, so a
                            ' broken UI channel does not spin.
                            SwLog("内嵌窗体事件轮询异常：" & GetInner(ex).Message & "（2 秒后重试）")
                            Threading.Thread.Sleep(2000)
                        End Try
                    Loop
                End Sub)
            ' Background thread, so it does not keep the process alive at exit.
            th.IsBackground = True
            th.Start()
        Catch ex As Exception
            SwLog("内嵌窗体：逻辑检查按钮注入异常 " & GetInner(ex).Message)
        End Try
    End Sub

    '显示内嵌浏览器窗口（不抢焦点）。
    Public Function SwShowWindow() As Boolean
        ' Goes through GetSWController, so this call may initialise the browser;
        ' ShowWindowNoActivate leaves focus on the host window.
        Dim c = GetSWController()
        If c Is Nothing Then Return False
        If c.IsWindowVisible() Then Return True
        c.ShowWindowNoActivate()
        Return True
    End Function

    Public Function SwToggleWindow() As String
        ' The timing covers a possible first-time initialisation inside GetSWController.
        Dim t0 As Integer = Environment.TickCount
        Dim c = GetSWController()
        If c Is Nothing Then Return "内嵌浏览器不可用：请检查 WebView2 Runtime 安装"
        SwLog("GetSWController 完成，耗时" & (Environment.TickCount - t0) & "ms")
        Dim vis As Boolean = c.IsWindowVisible()
        SwLog("开关分支：IsWindowVisible=" & vis.ToString())
        ' Hides rather than disposes, so the page and login state survive until the next toggle.
        If vis Then
            c.HideWindow()
            SwLog("已执行 HideWindow")
            Return "内嵌浏览器已隐藏（登录态保持，再点本开关唤回）"
        Else
            c.ShowWindow()
            c.BringToFront()
            SwLog("已执行 ShowWindow+BringToFront")
            Return "内嵌浏览器窗口已唤起"
        End If
    End Function

    '轻量查询：不触发初始化
    Public Function SwWindowLightVisible() As Boolean
        ' These light queries read only the existing field and never create or initialise a
        ' controller; any exception becomes False or an empty string.
        If _swCtrl Is Nothing Then Return False
        Try
            Return _swCtrl.IsWindowVisible()
        Catch
            Return False
        End Try
    End Function

    Public Function SwLightReady() As Boolean
        ' A local copy, so SwDispose setting the field to Nothing between the check and the call
        ' cannot cause a null reference.
        Dim c = _swCtrl
        If c Is Nothing Then Return False
        Try
            Return c.IsReady()
        Catch
            Return False
        End Try
    End Function

    Public Function SwLightUrl() As String
        Dim c = _swCtrl
        If c Is Nothing Then Return ""
        Try
            Return c.Url()
        Catch
            Return ""
        End Try
    End Function

    Public Function SwSerializeTable() As String
        Dim c = GetSWController()
        If c Is Nothing Then Return ""
        ' The substring 'display: none' without the semicolon also excludes frames whose style
        ' omits the trailing semicolon, which the CDPWebSocket version's selector does not.
        c.SwitchToFrame(False, "iframe[name]:not([style*=""display: none""])", Nothing)
        Return c.SerializeTable("table[id][style]", "", "body", "", False, "alldata", 1, 0.0F, "", "", "", "")
    End Function

    Public Function SwSerializeForm() As String
        Dim c = GetSWController()
        If c Is Nothing Then Return ""
        c.SwitchToFrame(False, "iframe[name]:not([style*=""display: none""])", Nothing)
        Return c.SerializeForm("form[id]", "", "", True, True, 0.0F, "")
    End Function

    ''' <summary>
    ''' Warm-up: builds and initialises the controller ahead of use; True means it is ready.
    ''' </summary>
    Public Function SwPreheat() As Boolean
        Dim c = GetSWController()
        Return c IsNot Nothing
    End Function

    ''' <summary>
    ''' Unlike CloseEmbedBrowser, this clears the field, so the next GetSWController builds a new
    ''' controller from scratch.
    ''' </summary>
    Public Sub SwDispose()  '程序结束时释放内嵌浏览器
        If _swCtrl IsNot Nothing Then
            Try : _swCtrl.Dispose() : Catch : End Try
            _swCtrl = Nothing
        End If
    End Sub

    '探 WebView2 Runtime 是否安装（两处注册键；pv 非空且非全零）
    Public Function SwRuntimeAvailable(Optional ByRef version As String = "") As Boolean
        ' Checks LocalMachine then CurrentUser, each under the WOW6432Node path then the native
        ' path, and returns the first 'pv' value that is non-empty and not all zeros.
        version = ""
        Dim subKeys = {
             "SOFTWARE\WOW6432Node\Microsoft\EdgeUpdate\Clients\{F3017226-FE2A-4295-8BDF-00C3A9A7E4C5}",
             "SOFTWARE\Microsoft\EdgeUpdate\Clients\{F3017226-FE2A-4295-8BDF-00C3A9A7E4C5}"}
        For Each root In {Microsoft.Win32.Registry.LocalMachine, Microsoft.Win32.Registry.CurrentUser}
            For Each sub1 In subKeys
                ' Using disposes each opened key, including when Continue For leaves the block.
                Using k = root.OpenSubKey(sub1)
                    If k Is Nothing Then Continue For
                    Dim v = TryCast(k.GetValue("pv"), String)
                    If Not String.IsNullOrEmpty(v) AndAlso v <> "0.0.0.0" Then version = v : Return True
                End Using
            Next
        Next
        ' Non-Windows fallback: a chromium binary at this path counts as available, with a
        ' descriptive label in place of a version.
        If Environment.OSVersion.Platform = PlatformID.Unix AndAlso IO.File.Exists("/usr/bin/chromium") Then version = "chromium（Linux 替身）" : Return True
        Return False
    End Function

    '内嵌 CDP 端口 HTTP 层探测，用于握手失败时的诊断信息。
    Private Function EmbedProbeHttp() As String
        Try
            Using wc As New Net.WebClient()
                wc.Encoding = System.Text.Encoding.UTF8
                Dim ver = wc.DownloadString("http://127.0.0.1:" & EMBED_DEBUG_PORT.ToString() & "/json/version")
                Dim verShort = ver.Replace(vbCr, "").Replace(vbLf, "")
                ' The version JSON is flattened to one line and cut to 120 characters plus an
                ' ellipsis to keep the log line short.
                If verShort.Length > 120 Then verShort = verShort.Substring(0, 120) & "…"
                Dim listProbe As String = ""
                Dim listWs As String = ""
                Try
                    Dim lst = wc.DownloadString("http://127.0.0.1:" & EMBED_DEBUG_PORT.ToString() & "/json/list")
                    Dim tg As Integer = 0
                    ' Counts occurrences of the key text, one per debuggable target, without
                    ' parsing the JSON.
                    For Each m As System.Text.RegularExpressions.Match In System.Text.RegularExpressions.Regex.Matches(lst, "webSocketDebuggerUrl")
                        tg += 1
                    Next
                    Dim msWs = System.Text.RegularExpressions.Regex.Match(lst, "ws://[^""]+")
                    If msWs.Success Then listWs = msWs.Value
                    listProbe = "；/json/list 目标 " & tg & " 个，首个 ws 地址: " & If(listWs = "", "(无)", listWs)
                Catch exL As Exception
                    listProbe = "；/json/list 获取失败: " & exL.Message
                End Try
                Dim wsTry As String = "WS未测（无地址）"
                If listWs <> "" Then
                    Try
                        Using cws As New Net.WebSockets.ClientWebSocket()
                            Dim cts As New Threading.CancellationTokenSource(3000)
                            ' Wait(3000) bounds the connect; a connect that has not finished by
                            ' then leaves the socket in a non-Open state, which is reported as it
                            ' is.
                            cws.ConnectAsync(New Uri(listWs), cts.Token).Wait(3000)
                            wsTry = If(cws.State = Net.WebSockets.WebSocketState.Open, "WS可连（断点在DLL连接层之外）", "WS状态:" & cws.State.ToString())
                        End Using
                    Catch exW As Exception
                        ' A failed ConnectAsync surfaces through Wait inside an
                        ' AggregateException, so the inner message is preferred.
                        Dim ie As String = If(exW.InnerException IsNot Nothing, exW.InnerException.Message, exW.Message)
                        wsTry = "WS连接失败:" & ie
                    End Try
                End If
                Return "CDP服务在:" & verShort & listProbe & "；" & wsTry
            End Using
        Catch exWeb As Net.WebException
            Dim httpStatus As String = ""
            Try : httpStatus = CStr(CInt(CType(exWeb.Response, HttpWebResponse).StatusCode)) : Catch : End Try
            Return "非CDP服务（HTTP " & If(httpStatus <> "", httpStatus, exWeb.Message) & "）"
        Catch ex As Exception
            Return "非CDP服务（" & ex.Message & "）"
        End Try
    End Function

    Private Function GetEmbedCdp() As CDPWebSocket
        ' Cleared first, so a caller reading EmbedCdpLastError after a Nothing result sees only
        ' this attempt's reason.
        EmbedCdpLastError = ""
        Dim ctrl = GetSWController()
        If ctrl Is Nothing Then EmbedCdpLastError = "内嵌浏览器初始化失败（详见日志；未装 WebView2 Runtime 或 DLL 过旧）" : SwLog(EmbedCdpLastError) : Return Nothing
        Try
            ' The window is shown before connecting; a failure to show does not stop the
            ' connection attempt.
            SwShowWindow()
        Catch
        End Try
        Dim cdp As New CDPWebSocket()
        ' Two attempts, the second after 800 ms and differing only in its first argument; the
        ' success log below reads a second-attempt success as a leftover socket clearing.
        If Not cdp.Connect(False, EMBED_DEBUG_PORT, 500) Then
            '残留 WS 自愈：等 800ms 后重连一次
            System.Threading.Thread.Sleep(800)
            If Not cdp.Connect(True, EMBED_DEBUG_PORT, 500) Then
                Dim probe = EmbedProbeHttp()
                Dim tail As String = "" : Try : tail = cdp.LastDebugTail : Catch : End Try
                ' The full message joins the HTTP probe and the DLL's debug tail, so one line can
                ' locate the failing layer.
                EmbedCdpLastError = "端口 " & EMBED_DEBUG_PORT.ToString() & " 握手失败；HTTP 探测：" & probe & "；DLL诊断尾巴：" & If(tail = "", "（无）", tail) & "。（请把本条完整信息发回定位）"
                SwLog(EmbedCdpLastError)
                Return Nothing
            End If
            SwLog("内嵌 CDP 连接：首次失败，重试成功（800ms 后二连——残留 WS 占坑自愈）")
        End If
        Return cdp
    End Function

    '后台 Chrome 登录单一窗口。
    Public Function SwLoginChrome(Optional moduleSel As String = "", Optional cardPwd As String = "") As Boolean
        Dim cdp = New CDPWebSocket()
        ' A blank module selection defaults to '1' and a blank card password to a fixed default;
        ' both are trimmed.
        Dim msel = If(String.IsNullOrWhiteSpace(moduleSel), "1", moduleSel.Trim())
        Dim pwd = If(String.IsNullOrWhiteSpace(cardPwd), "88888888", cardPwd.Trim())
        Dim ok = cdp.SwLogin(msel, True, "", pwd, "", 2, False, 1, 0)
        ' If(..., "") guards a Nothing reason before Trim.
        SwLoginLastFailReason = If(ok, "", If(cdp.SwLoginFailReason, "").Trim())
        Return ok
    End Function

    '内嵌浏览器登录单一窗口。
    Public Function SwLoginEmbed(Optional moduleSel As String = "", Optional cardPwd As String = "") As Boolean
        Dim ctrl = GetSWController()
        If ctrl Is Nothing Then Return False
        Dim msel = If(String.IsNullOrWhiteSpace(moduleSel), "1", moduleSel.Trim())
        Dim pwd = If(String.IsNullOrWhiteSpace(cardPwd), "88888888", cardPwd.Trim())
        SwShowWindow()
        ' Same defaults as SwLoginChrome, but the window is shown first and no failure reason is
        ' stored.
        Return ctrl.SwLogin(msel, True, "", pwd, "", 2, False, 1)
    End Function

    '只读查询清单编号（内嵌——读引擎内存，不点 UI）
    Public Function SwEmbedReadDecNos() As DictionaryCOM
        ' An unavailable browser returns a dictionary with an 'error:' status rather than Nothing,
        ' so the caller can still read 'status'.
        Dim ctrl = GetSWController()
        If ctrl Is Nothing Then
            EmbedCdpLastError = "内嵌浏览器初始化失败（详见日志；未装 WebView2 Runtime 或 DLL 过旧）"
            SwLog(EmbedCdpLastError)
            Dim ef1 = New DictionaryCOM()
            ef1("status") = "error:" & If(EmbedCdpLastError <> "", EmbedCdpLastError, "内嵌浏览器未就绪")
            Return ef1
        End If
        Return ctrl.swEmbedReadEntryNos()
    End Function

    '下载报关单文档：useEmbed=True 走内嵌浏览器 CDP，否则走后台 Chrome。
    Public Function SwDownloadDecDocs(noStr As String, Optional types As String = "", Optional useEmbed As Boolean = False, Optional rename As String = "", Optional watermarkPath As String = "", Optional onProgress As Action(Of String) = Nothing, Optional savePath As String = "") As DictionaryCOM
        ' Blank types default to the declaration document type.
        Dim t As String = If(String.IsNullOrWhiteSpace(types), "报关单", types.Trim())
        Dim c As CDPWebSocket
        If useEmbed Then
            ' Embed mode drives the embedded browser over its debug port; on failure the same
            ' error text is stored under 'status' and under a Chinese error key.
            c = GetEmbedCdp()
            If c Is Nothing Then
                Dim ef = New DictionaryCOM()
                ef("status") = "error: " & If(String.IsNullOrEmpty(EmbedCdpLastError), "内嵌浏览器未就绪（详见日志）", EmbedCdpLastError)
                ef("错误") = ef("status")
                Return ef
            End If
        Else
            c = New CDPWebSocket()
        End If
        ' Progress goes through a SwProgressSink wrapper around the Action; without onProgress no
        ' callback is set on the socket.
        If onProgress IsNot Nothing Then c.DownloadProgressCallback = New SwProgressSink(onProgress)
        Dim singleRes = c.SwDownloadDocs(noStr, t, savePath, rename, "I", False, watermarkPath, True, 3500, 2, "88888888", SW_APP_NAME_DOC, False)
        '记录 DLL 诊断尾巴，便于排查下载链问题
        Try
            Dim dbg = c.LastDebugTail
            If dbg <> "" Then
                ' Only the last 400 characters of the debug tail are logged.
                If dbg.Length > 400 Then dbg = dbg.Substring(dbg.Length - 400)
                SwLog("[下载链] DLL 返回，诊断尾巴：" & dbg)
            End If
        Catch
        End Try
        Return singleRes
    End Function

    '查询清单：useEmbed=True 走内嵌浏览器，否则走后台 CDP。
    Public Function SwGetQueryList(Optional useEmbed As Boolean = False, Optional full As Boolean = False) As DictionaryCOM
        If useEmbed Then
            Dim ctrl = GetSWController()
            ' EmbedCdpErr builds the error dictionary from the message set just before it.
            If ctrl Is Nothing Then EmbedCdpLastError = "内嵌浏览器初始化失败（详见日志；未装 WebView2 Runtime 或 DLL 过旧）" : Return EmbedCdpErr()
            Try : SwShowWindow() : Catch : End Try
            ' Not being ready is only logged; the query still runs.
            If Not ctrl.SwEmbedWaitReady(90000, 2000) Then SwLog("内嵌查询列表：外置轮询 90s 未就绪（慢网络或非查询页面），仍继续尝试")
            Dim sw = Stopwatch.StartNew()
            SwLog("内嵌查询列表：开始（Core 分段计时将逐段落日志）")
            Dim r As DictionaryCOM = ctrl.swGetQueryList(SW_APP_NAME_DEC, "", 1, full)
            Dim st As String = ""
            ' A Nothing result makes the indexer throw, which this Try absorbs, leaving st empty.
            Try : st = CStr(r("status")) : Catch : End Try
            ' A Nothing result is returned as Nothing, after the controller's last error is
            ' recorded in EmbedCdpLastError.
            If r Is Nothing Then
                Try
                    EmbedCdpLastError = "内嵌通道无响应（" & ctrl.GetLastError() & "）"
                Catch
                End Try
                SwLog("内嵌查询列表：Core 无返回——" & EmbedCdpLastError)
            End If
            SwLog("内嵌查询列表：结束 " & st & "，总耗时" & sw.ElapsedMilliseconds & "ms")
            Return r
        Else
            ' Chrome path: a fresh socket per call, with no readiness wait or timing log.
            Dim c As New CDPWebSocket()
            Return c.swGetQueryList(SW_APP_NAME_DEC, "", 1, full)
        End If
    End Function

    '核注清单查询（加工贸易）
    Public Function SwGetInvtQueryList(Optional full As Boolean = False) As DictionaryCOM
        ' The processing-trade query runs only over a standalone socket; there is no embedded
        ' option.
        Dim c As New CDPWebSocket()
        Return c.swGetInvtQueryList(SW_APP_NAME_INVT, "", 1, full)
    End Function

    ''' <summary>
    ''' Shared error shape: 'status' starts with 'error: ' and is mirrored under a Chinese status
    ''' key, with a default text when EmbedCdpLastError is empty.
    ''' </summary>
    Private Function EmbedCdpErr() As DictionaryCOM
        Dim d = New DictionaryCOM()
        d("status") = "error: " & If(EmbedCdpLastError = "", "内嵌浏览器未就绪", EmbedCdpLastError)
        d("状态") = d("status")
        Return d
    End Function

    '导出单票报关单。closeDetailTab=True 时成功后关闭详情顶标签。
    Public Function SwExportSingleDeclaration(Optional cusCiqNo As String = "", Optional useEmbed As Boolean = False, Optional closeDetailTab As Boolean = False) As DictionaryCOM
        If useEmbed Then
            Dim c = GetSWController()
            If c Is Nothing Then EmbedCdpLastError = "内嵌浏览器初始化失败（详见日志；未装 WebView2 Runtime 或 DLL 过旧）" : Return EmbedCdpErr()
            ' Only a given number triggers navigation to that declaration's detail page; an empty
            ' number exports whatever detail page is already open.
            If cusCiqNo <> "" Then
                If Not c.SwEmbedWaitReady(90000, 2000) Then SwLog("内嵌导出：外置轮询 90s 未就绪（慢网络或非查询页面），仍继续尝试")
                If Not c.swEmbedEnterDetail(cusCiqNo, 40) Then
                    Dim ef = New DictionaryCOM() : ef("status") = "error:进入报关单详情页失败（" & cusCiqNo & "，请确认编号正确且已在查询页面）" : ef("状态") = ef("status") : Return ef
                End If
            End If
            Try : SwShowWindow() : Catch : End Try
            Dim exR = c.swEmbedExportSingleDeclaration(SW_APP_NAME_DEC, 0)
            '成功才关详情顶标签，失败保留现场
            If closeDetailTab Then
                Dim exSt As String = ""
                Try : exSt = CStr(exR("status")) : Catch : End Try
                If exSt.StartsWith("ok") Then
                    Try
                        Dim cn = c.swEmbedTopbarCleanup("查询")
                        SwLog("内嵌小批量扫尾：已关闭详情顶标签（" & cn & "）")
                    Catch ex As Exception
                        SwLog("内嵌小批量扫尾：关详情顶标签失败（不影响数据）：" & GetInner(ex).Message)
                    End Try
                End If
            End If
            Return exR
        Else
            Dim c As New CDPWebSocket()
            ' Chrome path: navigation failure returns an error dictionary before any export is
            ' attempted.
            If cusCiqNo <> "" AndAlso Not c.swExportEnterDetail(cusCiqNo, "", 0, 40) Then
                Dim e2 = New DictionaryCOM() : e2("status") = "error:进入报关单详情页失败（" & cusCiqNo & "，请确认编号正确且已在查询页面）" : e2("状态") = e2("status") : Return e2
            End If
            Dim singleRes As DictionaryCOM = c.swExportSingleDeclaration(SW_APP_NAME_DEC, 0, False)
            If closeDetailTab Then
                Dim exSt2 As String = ""
                Try : exSt2 = CStr(singleRes("status")) : Catch : End Try
                If exSt2.StartsWith("ok") Then
                    Try
                        ' Here the current top tab is closed with swTopbarTabClose, while the
                        ' embedded path cleans up back to the query tab.
                        Dim cn2 = c.swTopbarTabClose("当前", "", True, "")
                        SwLog("小批量扫尾：已关闭本票详情顶标签（" & cn2 & "）")
                    Catch ex As Exception
                        SwLog("小批量扫尾：关详情顶标签失败（不影响数据）：" & GetInner(ex).Message)
                    End Try
                End If
            End If
            Return singleRes
        End If
    End Function

    Public Sub RenumberTicketDic(dic As DictionaryCOM, headerStart As Integer, detailStart As Integer)
        Try
            ' Renumbering errors are swallowed.
            CDPWebSocket.SwRenumberDecResult(dic, headerStart, detailStart)
        Catch
        End Try
    End Sub

    Public Function SwExportSingleDeclarationRenumbered(Optional cusCiqNo As String = "", Optional headerLastRow As Integer = 0, Optional detailLastRow As Integer = -1, Optional useEmbed As Boolean = False, Optional closeDetailTab As Boolean = False) As DictionaryCOM
        Dim res As DictionaryCOM = SwExportSingleDeclaration(cusCiqNo, useEmbed, closeDetailTab)
        ' -1 means 'same as the header'. Example: headerLastRow 10 and detailLastRow -1 renumber
        ' both sheets from row 11.
        If detailLastRow < 0 Then detailLastRow = headerLastRow
        Try
            ' If renumbering throws, the export result is returned without renumbering.
            Return CDPWebSocket.SwRenumberDecResult(res, headerLastRow + 1, detailLastRow + 1)
        Catch
            Return res
        End Try
    End Function

    Public Function SwParseDecNoList(noStr As String, Optional ByRef failReason As String = "") As List(Of String)
        failReason = ""
        Try
            Dim cdp As New CDPWebSocket()
            ' Parsing is delegated to the DLL; any exception yields an empty list and clears
            ' failReason.
            Return cdp.SwParseDecNoListFlat(noStr, failReason)
        Catch
            failReason = ""
            Return New List(Of String)
        End Try
    End Function

    '批量导出报关单：先预检存档工作簿，再逐票取数，按模式逐票或批量填表。
    Public Function SwBatchExportDec(noStr As String, Optional useEmbed As Boolean = False, Optional batchFill As Boolean = False, Optional batchFillEveryN As Integer = 0, Optional onFilledNos As Action(Of String) = Nothing, Optional onProgress As Action(Of String) = Nothing, Optional jsonDir As String = "", Optional noFill As Boolean = False) As DictionaryCOM
        'jsonDir 模式与输出区模式不需要存档工作簿，不做预检
        If jsonDir.Trim() = "" AndAlso Not noFill Then
            ' This first block only logs: it lists the open workbook names and releases each COM
            ' object, ignoring every failure.
            Try
                Dim eh = NewExcelHelper()
                If eh IsNot Nothing Then
                    Dim xa As Object = Nothing
                    Try : xa = eh.GetApplication("excel") : Catch : End Try
                    If xa IsNot Nothing Then
                        ' xa is a late-bound Object, so Workbooks, Count, Item and Name are
                        ' resolved at run time.
                        Dim wbs = xa.Workbooks
                        Try
                            Dim wbCnt = CInt(wbs.Count)
                            Dim wbNames = New System.Text.StringBuilder()
                            For i As Integer = 1 To wbCnt
                                Dim w = wbs.Item(i)
                                Try
                                    If i > 1 Then wbNames.Append("、")
                                    wbNames.Append(CStr(w.Name))
                                Catch
                                Finally
                                    Marshal.ReleaseComObject(w)
                                End Try
                            Next
                            SwLog("批量导出：保簿前可见工作簿 " & wbCnt.ToString() & " 个：" & wbNames.ToString())
                        Catch
                        Finally
                            Marshal.ReleaseComObject(wbs)
                        End Try
                        Marshal.ReleaseComObject(xa)
                    Else
                        SwLog("批量导出：保簿前未发现运行中的 Excel/WPS 实例（将新建存档簿）")
                    End If
                End If
            Catch
            End Try
            '存档工作簿预检：无可用存档簿则整批不执行
            Try
                Dim eh = NewExcelHelper()
                If eh IsNot Nothing Then
                    ' The first call is logged as looking for an already-open archive workbook and
                    ' the second, made only if that fails, as creating one; with neither, the
                    ' batch stops before touching any page.
                    Dim acc As Object = eh.EnsureDeclarationWorkbook("excel", "报关单", True)
                    Dim accNew As Object = Nothing
                    If acc Is Nothing Then
                        SwLog("批量导出：无已打开合规存档簿——尝试新建存档簿…")
                        Try : accNew = eh.EnsureDeclarationWorkbook("excel", "报关单", False) : Catch : End Try
                    End If
                    Dim wbObj As Object = If(acc, accNew)
                    If wbObj Is Nothing Then
                        ' Early-stop dictionaries carry zero success and failure counts, so
                        ' callers can read the same keys as after a finished batch.
                        Dim ew = New DictionaryCOM()
                        ew("status") = "error:存档工作簿不可用（无已打开合规簿且自动新建失败）——批量导出已终止。请手动打开存档工作簿（含 表头数据/表体数据/合并导出数据 三表）后重试"
                        ew("成功票数") = "0"
                        ew("失败票数") = "0"
                        SwLog("批量导出熔断：新建存档簿也失败——整批不执行（2026-11-19 立规，防白导）")
                        Return ew
                    End If
                    Dim wbName As String = ""
                    Try : wbName = CStr(wbObj.Name) : Catch : End Try
                    SwLog("批量导出：接收工作簿已就绪（" & If(wbName <> "", wbName, If(acc IsNot Nothing, "已打开", "已新建")) & "）")
                    ' The cache is cleared only after the workbook is confirmed, so unfilled
                    ' tickets from earlier survive a failed precheck.
                    FillCacheClear()
                Else
                    Dim en = New DictionaryCOM()
                    en("status") = "error:未能连接 Excel/WPS——批量导出已终止。请先打开存档工作簿后重试"
                    en("成功票数") = "0"
                    en("失败票数") = "0"
                    SwLog("批量导出熔断：ExcelHelper 不可用——整批不执行")
                    Return en
                End If
            Catch ex As Exception
                Dim ex2 = New DictionaryCOM()
                ex2("status") = "error:存档工作簿预检异常（" & GetInner(ex).Message & "）——批量导出已终止，请确认存档工作簿已打开后重试"
                ex2("成功票数") = "0"
                ex2("失败票数") = "0"
                SwLog("批量导出熔断：预检异常 " & GetInner(ex).Message & "——整批不执行")
                Return ex2
            End Try
        End If
        If batchFill Then SwLog("批量导出：批量填表模式（导出期间不占表格" & If(batchFillEveryN > 0, "，每 " & batchFillEveryN.ToString() & " 票写入存档簿并保存一次", "，结束后一次写入") & "）")
        ' lastWrite indexes okList: tickets before it are already written or moved to the cache,
        ' so each segment starts where the previous one ended.
        Dim lastWrite As Integer = 0  '已写入存档簿（或已转缓存）的成功票数
        If useEmbed Then
            ' JSON-folder mode exists only on the Chrome path; embedded mode refuses it before any
            ' page work.
            If jsonDir.Trim() <> "" Then
                Dim ej = New DictionaryCOM() : ej("status") = "error:JSON 文件模式暂仅支持 Chrome 通道（请把 通道： 参数设为 Chrome 后重试）" : ej("成功票数") = "0" : ej("失败票数") = "0"
                SwLog("内嵌批量导出：JSON 文件模式不支持，整批终止") : Return ej
            End If
            Try
                Dim aHelper = New ApiHelper()
                ' A failed licence check stops the batch before navigating; an exception inside
                ' the check is swallowed and the batch goes on.
                If Not aHelper.CheckLicenseFast(SW_APP_NAME_DEC, 0, 0, False, True) Then
                    Dim ef = New DictionaryCOM() : ef("status") = "error:授权验证未通过（appName=昕熙报关助手，整批已终止，未操作页面；本功能需授权使用，请联系软件提供方获取授权）" : ef("成功票数") = "0" : ef("失败票数") = "0"
                    SwLog("内嵌批量导出：授权预检未通过（昕熙报关助手），整批终止")
                    Return ef
                End If
                SwLog("内嵌批量导出：授权预检通过（昕熙报关助手）")
            Catch
            End Try
            SwLog("内嵌批量导出：取控制器开始")
            Dim c = GetSWController()
            If c Is Nothing Then
                EmbedCdpLastError = "内嵌浏览器初始化失败（详见日志；未装 WebView2 Runtime 或 DLL 过旧）"
                Return EmbedCdpErr()
            End If
            SwLog("内嵌批量导出：控制器就绪，唤起窗口")
            Try : SwShowWindow() : Catch : End Try
            SwLog("内嵌批量导出：开始")
            Dim seqList As New List(Of String)
            ' Numbers may be separated by ASCII or full-width commas and semicolons, '|', or line
            ' breaks; blank parts are dropped and duplicates kept. Example: 'A，B;;C' gives A, B,
            ' C.
            Dim noParts() As String = noStr.Split(New Char() {","c, "，"c, ";"c, "；"c, "|"c, ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
            For Each np In noParts
                If np.Trim() <> "" Then seqList.Add(np.Trim())
            Next
            SwLog("内嵌批量导出：解析出 " & seqList.Count.ToString() & " 票")
            Dim okList As New List(Of DictionaryCOM)
            Dim okNos As New List(Of String)
            Dim filledNosOut As New List(Of String)  '已写入存档簿的编号
            Dim fillEh As ExcelHelper = Nothing
            Dim fillN As Integer = 0                 '已写入存档簿的票数
            Dim failList As New List(Of String)
            Dim okCount As Integer = 0               '提取成功票数
            Dim limitedAbort As String = ""          '限收发货人验证熔断信息
            Dim ii As Integer = 0
            For Each ci In seqList
                ii += 1
                Dim tickSw = Stopwatch.StartNew()
                SwLog("内嵌批量导出：第 " & ii.ToString() & " 票进详情开始 " & ci)
                ' A navigation failure counts the ticket as failed, reports progress, cleans tabs
                ' back to the query tab, and moves on to the next number.
                If Not c.swEmbedEnterDetail(ci, 40) Then
                    failList.Add(ci)
                    SwLog("内嵌批量导出：进详情失败 " & ci)
                    If onProgress IsNot Nothing Then
                        Try : onProgress.Invoke("批量导出进行中：已提取 " & okList.Count.ToString() & "/" & seqList.Count.ToString() & " 票，失败 " & failList.Count.ToString() & " 票（最新失败 " & ci & "）") : Catch : End Try
                    End If
                    Try
                        Dim iw = c.swEmbedTopbarCleanup("查询")
                        If iw > 0 Then SwLog("内嵌批量导出：进详情失败票扫尾已关其他标签 " & iw.ToString() & " 个")
                    Catch
                    End Try
                    Continue For
                End If
                SwLog("内嵌批量导出：提取开始 " & ci)
                Threading.Thread.Sleep(200)  '等导出可点
                Dim sr As DictionaryCOM = c.swEmbedExportSingleDeclaration(SW_APP_NAME_DEC, 0)
                Dim st As String = ""
                Try : st = CStr(sr("status")) : Catch : End Try
                ' A ticket fails when the export returns Nothing or a status not starting with
                ' 'ok'.
                If sr Is Nothing OrElse Not st.StartsWith("ok") Then
                    failList.Add(ci)
                    If onProgress IsNot Nothing Then
                        Try : onProgress.Invoke("批量导出进行中：已提取 " & okList.Count.ToString() & "/" & seqList.Count.ToString() & " 票，失败 " & failList.Count.ToString() & " 票（最新失败 " & ci & "）") : Catch : End Try
                    End If
                    Dim diag = st
                    If sr Is Nothing Then
                        Try : diag = "Core 无响应（" & c.GetLastError() & "）" : Catch : End Try
                    End If
                    SwLog("内嵌批量导出：提取失败 " & ci & " " & diag)
                    Try
                        Dim iw = c.swEmbedTopbarCleanup("查询")
                        If iw > 0 Then SwLog("内嵌批量导出：失败票扫尾已关其他标签 " & iw.ToString() & " 个")
                    Catch
                    End Try
                    '限收发货人验证：整批熔断
                    If st.Contains("限报关收发货人") Then
                        limitedAbort = st
                        SwLog("内嵌批量导出：限收发货人验证熔断，整批终止（" & ci & "）")
                        Exit For
                    End If
                Else
                    okList.Add(sr)
                    okNos.Add(ci)
                    If onProgress IsNot Nothing Then
                        Try : onProgress.Invoke("批量导出进行中：已提取 " & okList.Count.ToString() & "/" & seqList.Count.ToString() & " 票（最新完成 " & ci & "）") : Catch : End Try
                    End If
                    ' Each successful ticket's raw header and body JSON is appended to a side log
                    ' file, whatever the fill mode.
                    Try : IO.File.AppendAllText(LogFilePath("quabeNor_内嵌JSON.txt"), "===== " & ci & " =====" & vbCrLf & "headerJson: " & CStr(sr("headerJson")) & vbCrLf & "bodyJson: " & CStr(sr("bodyJson")) & vbCrLf & vbCrLf) : Catch : End Try
                    '分段存档：每满 batchFillEveryN 票写入一次
                    If batchFill AndAlso Not noFill AndAlso batchFillEveryN > 0 AndAlso (okList.Count - lastWrite) >= batchFillEveryN Then
                        Dim segList As New List(Of DictionaryCOM), segNos As New List(Of String)
                        For i As Integer = lastWrite To okList.Count - 1
                            segList.Add(okList(i)) : segNos.Add(okNos(i))
                        Next
                        If fillEh Is Nothing Then
                            Try
                                fillEh = NewExcelHelper()
                            Catch
                            End Try
                        End If
                        If fillEh IsNot Nothing Then
                            Try
                                Dim acc As Object = fillEh.EnsureDeclarationWorkbook("excel", "报关单", False)
                                If acc IsNot Nothing Then SwLog("内嵌批量导出：定票存档前目标工作簿已就绪")
                            Catch
                            End Try
                            Dim wr As String = ""
                            Try
                                wr = New CDPWebSocket().SwFillSheetBatchForEmbed(fillEh, segList, New String() {"header2D", "body2D", "merge2D"}, New String() {"表头数据!a@down+1", "表体数据!a@down+1", "合并导出数据!a@down+1"}, "报关单", "dec")
                            Catch ex As Exception
                                wr = "定票存档异常: " & GetInner(ex).Message
                            End Try
                            ' An empty string from the fill call means success; any other text is
                            ' the error.
                            If wr = "" Then
                                fillN += segList.Count : lastWrite = okList.Count
                                SwLog("内嵌批量导出：定票存档 " & segList.Count.ToString() & " 票已写入保存（累计 " & lastWrite.ToString() & " 票）")
                                filledNosOut.AddRange(segNos)
                                If onFilledNos IsNot Nothing Then
                                    Try : onFilledNos.Invoke(String.Join(",", segNos.ToArray())) : Catch : End Try
                                End If
                            Else
                                ' lastWrite advances even on failure, so the segment is cached
                                ' once and is not retried by the next segment or the final flush.
                                lastWrite = okList.Count  '本段转入缓存，不再重复写
                                SwLog("内嵌批量导出：定票存档失败——" & wr & "（本段 " & segList.Count.ToString() & " 票未写入存档簿；不判票失败，可清输出区后改逐票模式重导）")
                                For j As Integer = 0 To segList.Count - 1
                                    FillCacheAdd("dec", segNos(j), segList(j))
                                Next
                            End If
                        Else
                            lastWrite = okList.Count  '同上，本段转入缓存
                            SwLog("内嵌批量导出：定票存档失败——Excel/WPS 附着失败（本段 " & segList.Count.ToString() & " 票未写入存档簿）")
                            For j As Integer = 0 To segList.Count - 1
                                FillCacheAdd("dec", segNos(j), segList(j))
                            Next
                        End If
                    End If
                    '逐票填表模式
                    If Not batchFill AndAlso Not noFill Then
                        ' The helper is created once per batch and reused; host detection serves
                        ' only the application name in the log.
                        If fillEh Is Nothing Then
                            fillEh = NewExcelHelper()
                            Dim appName As String = "表格软件"
                            Try
                                Dim xa = fillEh.GetApplication("excel")
                                If xa IsNot Nothing Then
                                    Dim hostK As String = ExcelHelper.DetectAppHost(xa, "")
                                    If hostK = "wps" Then
                                        appName = "WPS"
                                    ElseIf hostK = "excel" Then
                                        appName = "Excel"
                                    End If
                                End If
                            Catch
                            End Try
                            SwLog("内嵌批量导出：" & appName & " 附着=" & If(fillEh IsNot Nothing, "成功", "失败"))
                        End If
                        If fillEh IsNot Nothing Then
                            Dim wr As String = ""
                            Try
                                wr = New CDPWebSocket().SwFillSheetForEmbed(fillEh, sr, New String() {"header2D", "body2D", "merge2D"}, New String() {"表头数据!a@down+1", "表体数据!a@down+1", "合并导出数据!a@down+1"}, "报关单", "dec")
                            Catch ex As Exception
                                wr = "填表异常: " & GetInner(ex).Message
                            End Try
                            If wr = "" Then
                                fillN += 1
                                SwLog("内嵌批量导出：三表填表成功（表头/表体/合并导出）" & ci)
                                filledNosOut.Add(ci)
                                If onFilledNos IsNot Nothing Then
                                    Try : onFilledNos.Invoke(ci) : Catch : End Try
                                End If
                            Else
                                SwLog("内嵌批量导出：填表失败 " & ci & " " & wr)
                                FillCacheAdd("dec", ci, sr)
                            End If
                        End If
                    End If
                    ' okCount counts successful extractions whether or not filling succeeded;
                    ' fillN counts tickets actually written.
                    okCount += 1
                    SwLog("内嵌批量导出：第 " & okCount.ToString() & " 票提取成功" & If(noFill, "（输出区档，不落簿）", If(batchFill, "（批量缓冲）", "并已填表")) & " " & ci)
                    ' Runs on successful tickets whose position ii, counting failed ones too, is a
                    ' multiple of 3, closing tabs back to the query tab.
                    If ii Mod 3 = 0 Then
                        Try
                            Dim closedTabs = c.swEmbedTopbarCleanup("查询")
                            If closedTabs > 0 Then SwLog("内嵌批量导出：扫尾已关其他标签 " & closedTabs.ToString() & " 个")
                        Catch ex As Exception
                            SwLog("内嵌批量导出：扫尾异常 " & GetInner(ex).Message)
                        End Try
                    End If
                    '节奏控制：每票合计约 8 秒
                    Dim sleepMs As Integer = 8000 - CInt(tickSw.ElapsedMilliseconds)
                    If sleepMs > 300 Then
                        Try
                            System.Threading.Thread.Sleep(sleepMs)
                        Catch
                        End Try
                        SwLog("内嵌批量导出：节奏补足 " & sleepMs.ToString() & "ms（本票合计 ~8s）")
                    End If
                End If
            Next
            ' The final flush writes whatever lastWrite has not covered, and GetRange copies that
            ' tail; when periodic writes already covered every ticket, this branch is skipped.
            If batchFill AndAlso Not noFill AndAlso okList.Count > lastWrite Then
                Dim segList As List(Of DictionaryCOM) = okList.GetRange(lastWrite, okList.Count - lastWrite)
                Dim segNos As List(Of String) = okNos.GetRange(lastWrite, okNos.Count - lastWrite)
                If fillEh Is Nothing Then
                    Try
                        fillEh = NewExcelHelper()
                    Catch
                    End Try
                End If
                If fillEh IsNot Nothing Then
                    SwLog("内嵌批量导出：批量合并填表开始（" & segList.Count.ToString() & " 票，一次写入" & If(lastWrite > 0, "；定票存档已写入 " & lastWrite.ToString() & " 票", "") & "）")
                    Try
                        Dim acc As Object = fillEh.EnsureDeclarationWorkbook("excel", "报关单", False)
                        If acc IsNot Nothing Then SwLog("内嵌批量导出：填表目标工作簿已就绪")
                    Catch
                    End Try
                    Dim wr As String = ""
                    Try
                        wr = New CDPWebSocket().SwFillSheetBatchForEmbed(fillEh, segList, New String() {"header2D", "body2D", "merge2D"}, New String() {"表头数据!a@down+1", "表体数据!a@down+1", "合并导出数据!a@down+1"}, "报关单", "dec")
                    Catch ex As Exception
                        wr = "批量填表异常: " & GetInner(ex).Message
                    End Try
                    If wr = "" Then
                        fillN += segList.Count
                        SwLog("内嵌批量导出：批量填表成功（表头/表体/合并导出，共 " & fillN.ToString() & " 票）")
                        filledNosOut.AddRange(segNos)
                        If onFilledNos IsNot Nothing Then
                            Try : onFilledNos.Invoke(String.Join(",", segNos.ToArray())) : Catch : End Try
                        End If
                    Else
                        SwLog("内嵌批量导出：批量填表失败——" & wr & "（数据未丢：可清输出区后改逐票模式重导）")
                        For j As Integer = 0 To segList.Count - 1
                            FillCacheAdd("dec", segNos(j), segList(j))
                        Next
                    End If
                Else
                    SwLog("内嵌批量导出：批量填表失败——Excel/WPS 附着失败")
                    For j As Integer = 0 To segList.Count - 1
                        FillCacheAdd("dec", segNos(j), segList(j))
                    Next
                End If
            ElseIf batchFill AndAlso Not noFill AndAlso lastWrite = 0 Then
                SwLog("内嵌批量导出：无成功票可填（批量填表跳过）")
            End If
            Dim br As New DictionaryCOM()
            ' Status precedence: the restriction abort text, else 'ok' with no failures, else the
            ' partial 'ok:' form, which also applies when every ticket failed.
            br("status") = If(limitedAbort <> "", limitedAbort, If(failList.Count = 0, "ok", "ok:部分失败"))
            br("totalCount") = seqList.Count
            br("successCount") = okCount
            br("failCount") = failList.Count
            br("fillWrittenCount") = fillN
            ' Numbers actually written to the workbook, comma-joined; cached and output-area
            ' tickets are not included.
            br("成功编号") = String.Join(",", filledNosOut.ToArray())
            Dim fl As New ListCOM()
            For Each fn In failList
                ' Failed numbers go into a ListCOM, and ticketResults holds each successful export
                ' dictionary in extraction order.
                fl.AddString(fn, ",", True, True, False)
            Next
            br("failList") = fl
            Dim tl As New ListCOM()
            For Each tk In okList
                tl.Add(tk)
            Next
            br("ticketResults") = tl
            Return br
        Else
            Dim c As New CDPWebSocket()
            ' The Chrome path hands the whole loop to swTraverseBatch, with progress routed
            ' through SwProgressSink.
            If onProgress IsNot Nothing Then c.TraverseProgressCallback = New SwProgressSink(onProgress)
            If noFill Then
                SwLog("批量导出报关单：输出区模式（不填表不落簿，数据整批进数据输出区）")
                Return c.swTraverseBatch(noStr, "dec", SW_APP_NAME_DEC, Nothing, Nothing, 40, 3, 0, 10, Nothing, "", 0, "")
            ElseIf jsonDir.Trim() <> "" Then
                Return c.swTraverseBatch(noStr, "dec", SW_APP_NAME_DEC, Nothing, Nothing, 40, 3, 0, 10, Nothing, "", 0, jsonDir.Trim())
            Else
                ' Fill mode string: 'on' per ticket, 'batch' for one write at the end, 'batchN'
                ' every N tickets; e.g. batchFillEveryN 5 gives 'batch5'.
                Return c.swTraverseBatch(noStr, "dec", SW_APP_NAME_DEC, Nothing, Nothing, 40, 3, 0, 10, Nothing, If(batchFill, If(batchFillEveryN > 0, "batch" & batchFillEveryN.ToString(), "batch"), "on"), 0, "")
            End If
        End If
    End Function

    Public Function SwExportCurrentInvt(Optional appName As String = "") As DictionaryCOM
        Dim c As New CDPWebSocket()
        ' A blank appName falls back to the processing-trade licence name.
        Return c.swExportSingleInvt(If(appName <> "", appName, SW_APP_NAME_INVT), 1, 0)
    End Function

    '当前页导出并写入存档簿
    Public Function SwExportCurrentDecToSheet(Optional useEmbed As Boolean = False) As DictionaryCOM
        Dim stx As New DictionaryCOM()
        ' Exports the page currently open (no number, no tab closing), then writes it to the
        ' archive workbook as a single ticket.
        Dim sr As DictionaryCOM = SwExportSingleDeclaration("", useEmbed, False)
        Dim sts As String = ""
        Try : sts = CStr(sr("status")) : Catch : End Try
        If sr Is Nothing OrElse Not sts.StartsWith("ok") Then
            stx("status") = "导出失败：" & If(sts <> "", sts, "无返回") & "（数据输出区也没有可导出的编号；请在报关单详情页面执行，或先获取报关查询列表）"
            Return stx
        End If
        Dim ehD As ExcelHelper = Nothing
        Try : ehD = NewExcelHelper() : Catch : End Try
        If ehD IsNot Nothing Then
            Try
                Dim acc As Object = ehD.EnsureDeclarationWorkbook("excel", "报关单", False)
                If acc IsNot Nothing Then SwLog("当前页导出：接收工作簿已就绪")
            Catch
            End Try
        End If
        Dim fillWriteRes As String = ""
        If ehD Is Nothing Then
            fillWriteRes = "Excel/WPS 附着失败"
        Else
            Try
                fillWriteRes = New CDPWebSocket().SwFillSheetForEmbed(ehD, sr, New String() {"header2D", "body2D", "merge2D"}, New String() {"表头数据!a@down+1", "表体数据!a@down+1", "合并导出数据!a@down+1"}, "报关单", "dec")
            Catch ex As Exception
                fillWriteRes = "填表异常: " & GetInner(ex).Message
            End Try
        End If
        ' An export that succeeds but fails to fill returns a status not starting with 'ok', and
        ' the ticket is not cached here.
        If fillWriteRes <> "" Then
            stx("status") = "导出成功但填表失败——" & fillWriteRes & "（数据未丢：可执行【获取报关单数据】把当前页数据取到输出区）"
            Return stx
        End If
        stx("status") = "ok"
        ' fillWrittenCount is set only on full success.
        stx("fillWrittenCount") = 1
        Return stx
    End Function

    '核注清单批量导出
    Public Function SwBatchExportInvt(noStr As String, Optional batchFill As Boolean = False, Optional batchFillEveryN As Integer = 0, Optional onProgress As Action(Of String) = Nothing, Optional noFill As Boolean = False) As DictionaryCOM
        Try
            ' The same logging-only workbook listing as for declarations, skipped in output-area
            ' mode.
            If Not noFill Then
                Dim eh = NewExcelHelper()
                If eh IsNot Nothing Then
                    Dim xa As Object = Nothing
                    Try : xa = eh.GetApplication("excel") : Catch : End Try
                    If xa IsNot Nothing Then
                        Dim wbs = xa.Workbooks
                        Try
                            Dim wbCnt = CInt(wbs.Count)
                            Dim wbNames = New System.Text.StringBuilder()
                            For i As Integer = 1 To wbCnt
                                Dim w = wbs.Item(i)
                                Try
                                    If i > 1 Then wbNames.Append("、")
                                    wbNames.Append(CStr(w.Name))
                                Catch
                                Finally
                                    Marshal.ReleaseComObject(w)
                                End Try
                            Next
                            SwLog("批量导出核注清单：保簿前可见工作簿 " & wbCnt.ToString() & " 个：" & wbNames.ToString())
                        Catch
                        Finally
                            Marshal.ReleaseComObject(wbs)
                        End Try
                        Marshal.ReleaseComObject(xa)
                    Else
                        SwLog("批量导出核注清单：保簿前未发现运行中的 Excel/WPS 实例（将新建存档簿）")
                    End If
                End If
            End If
        Catch
        End Try
        '接收工作簿预检（失败不中止，只记日志）
        Try
            ' Unlike the declaration batch, a missing workbook here is only logged and the export
            ' still runs.
            If Not noFill Then
                Dim eh = NewExcelHelper()
                If eh IsNot Nothing Then
                    Dim acc As Object = eh.EnsureDeclarationWorkbook("excel", "核注清单", False)
                    Dim wbName As String = ""
                    If acc IsNot Nothing Then
                        Try : wbName = CStr(acc.Name) : Catch : End Try
                    End If
                    SwLog("批量导出核注清单：接收工作簿已就绪（" & If(wbName <> "", wbName, If(acc IsNot Nothing, "已打开/已创建", "未找到（填表时将报错）")) & "）")
                End If
            End If
        Catch ex As Exception
            SwLog("批量导出核注清单：接收工作簿预检异常 " & GetInner(ex).Message & "（继续导出，填表缺失将报错）")
        End Try
        Dim c As New CDPWebSocket()
        If onProgress IsNot Nothing Then c.TraverseProgressCallback = New SwProgressSink(onProgress)
        If batchFill Then SwLog("批量导出核注清单：批量填表模式（导出期间不占表格，结束后一次写入）")
        If noFill Then SwLog("批量导出核注清单：输出区模式（不填表不落簿，数据整批进数据输出区）")
        ' Mode string: empty for output-area mode, otherwise 'on', 'batch' or 'batchN' as in the
        ' declaration path.
        Return c.swTraverseBatch(noStr, "invt", SW_APP_NAME_INVT, Nothing, Nothing, 40, 3, 0, 10, Nothing, If(noFill, "", If(batchFill, If(batchFillEveryN > 0, "batch" & batchFillEveryN.ToString(), "batch"), "on")), 0, "")
    End Function

    Private Sub EmbedCloseDetailTab(c As SWWebView2Controller)
        Try
            ' Tab texts arrive comma-separated; the first tab containing the detail marker but not
            ' the query marker is closed, and the loop stops there.
            Dim texts = c.GetTabPageTexts()
            If String.IsNullOrEmpty(texts) Then Return
            For Each tp In texts.Split(","c)
                Dim tn = tp.Trim()
                If tn.Contains("详情") AndAlso Not tn.Contains("查询") Then
                    c.RemoveTabPageByText(tn)
                    SwLog("内嵌批量导出：已关详情标签 " & tn)
                    Return
                End If
            Next
        Catch ex As Exception
            SwLog("内嵌批量导出：关详情标签异常 " & GetInner(ex).Message)
        End Try
    End Sub

    Private Sub EmbedCleanupDetailTabs(c As SWWebView2Controller)
        Try
            ' Closes every non-empty tab whose text lacks the query marker, counting only removals
            ' the controller confirms.
            Dim texts = c.GetTabPageTexts()
            If String.IsNullOrEmpty(texts) Then Return
            Dim closed As Integer = 0
            For Each tp In texts.Split(","c)
                Dim tn = tp.Trim()
                If tn <> "" AndAlso Not tn.Contains("查询") Then
                    If c.RemoveTabPageByText(tn) Then closed += 1
                End If
            Next
            If closed > 0 Then SwLog("内嵌批量导出：扫尾关闭 " & closed.ToString() & " 个标签")
        Catch ex As Exception
            SwLog("内嵌批量导出：扫尾异常 " & GetInner(ex).Message)
        End Try
    End Sub

    '报关单逻辑检查：取单票数据后返回其中的逻辑校验结果。
    Public Function SwLogicCheckDeclaration(Optional cusCiqNo As String = "", Optional useEmbed As Boolean = False) As Object
        If useEmbed Then
            Dim c = GetSWController()
            ' Nothing when the browser, the detail page or the export result is unavailable.
            If c Is Nothing Then Return Nothing
            If cusCiqNo <> "" AndAlso Not c.swEmbedEnterDetail(cusCiqNo, 40) Then Return Nothing
            Try : SwShowWindow() : Catch : End Try
            Dim exR As DictionaryCOM = c.swEmbedExportSingleDeclaration(SW_APP_NAME_DEC, 0)
            If exR Is Nothing Then Return Nothing
            Dim st As String = ""
            Try : st = CStr(exR("status")) : Catch : End Try
            If Not st.StartsWith("ok") Then
                ' An export failure returns a 1-based array of 7 elements whose slot 7 holds the
                ' failure text and slots 1–6 stay Nothing.
                Dim failArr As Object = Array.CreateInstance(GetType(Object), New Integer() {7}, New Integer() {1})
                failArr(7) = "* 逻辑校验取数失败：" & st
                Return failArr
            End If
            Dim logic As Object = Nothing
            ' The 'logic' entry is returned as stored; if reading it throws, Nothing is returned.
            Try : logic = exR("logic") : Catch : End Try
            Return logic
        Else
            Dim cdp As New CDPWebSocket()
            If cusCiqNo <> "" AndAlso Not cdp.swExportEnterDetail(cusCiqNo, "", 0, 40) Then Return Nothing
            Return cdp.swLogicCheckDeclaration(Nothing, Nothing, Nothing, Nothing, SW_APP_NAME_DEC)
        End If
    End Function

    '把数据输出区的表头/表体数据导入报关单录入页面。
    Public Function SwDecImportFromOut(headData As Object, bodyData As Object, bodyAppend As Boolean, Optional useEmbed As Boolean = False) As String
        Dim api As New ApiHelper()
        ' The licence check runs before any connection; a failure returns an 'error:' string.
        If Not api.CheckLicenseFast(SW_APP_NAME_DEC, 0, 0, False, True) Then Return "error:授权验证未通过（appName=昕熙报关助手；本功能需授权使用，请联系软件提供方获取授权）"
        Try
            Dim cdp As CDPWebSocket
            If useEmbed Then
                cdp = GetEmbedCdp()
                If cdp Is Nothing Then Return "error:" & If(EmbedCdpLastError <> "", EmbedCdpLastError, "内嵌浏览器未初始化（请先点【打开内嵌浏览器】并登录单一窗口）")
            Else
                cdp = New CDPWebSocket()
            End If
            ' The import/export direction is read from the page once and passed to both the head
            ' and the body import.
            Dim isImport As Boolean = cdp.IsImp()
            Dim sb As New Text.StringBuilder()
            If headData IsNot Nothing Then
                '进出口日期列转为 yyyymmdd 日期串
                Dim dateCol As Integer = 0
                Try
                    Dim ha = CType(headData, Array)
                    If ha.Rank = 2 Then
                        For j As Integer = ha.GetLowerBound(1) To ha.GetUpperBound(1)
                            If System.Convert.ToString(ha.GetValue(ha.GetLowerBound(0), j)).Trim() = "进_出口日期" Then
                                dateCol = j - ha.GetLowerBound(1) + 1
                                Exit For
                            End If
                        Next
                    End If
                Catch
                End Try
                ' Converts that column's values to yyyymmdd date strings through ArrayCOM.
                If dateCol > 0 Then headData = New ArrayCOM().ConvertArrayType(headData, "datestring", dateCol, "yyyymmdd", True, True)
                '币制代码表头改为页面字段名
                Try
                    ' Header cells in headData's first row are renamed in place to the names the
                    ' page form uses.
                    Dim ha2 = CType(headData, Array)
                    If ha2 IsNot Nothing AndAlso ha2.Rank = 2 Then
                        For j As Integer = ha2.GetLowerBound(1) To ha2.GetUpperBound(1)
                            Dim hn = System.Convert.ToString(ha2.GetValue(ha2.GetLowerBound(0), j)).Trim()
                            If hn = "运费币制代码" Then
                                ha2.SetValue("运费币制", ha2.GetLowerBound(0), j)
                            ElseIf hn = "保费币制代码" Then
                                ha2.SetValue("保费币制", ha2.GetLowerBound(0), j)
                            ElseIf hn = "杂费币制代码" Then
                                ha2.SetValue("杂费币制", ha2.GetLowerBound(0), j)
                            End If
                        Next
                    End If
                Catch
                End Try
                ' The field order string is passed unchanged to ImportToForm2DArray.
                Dim fieldOrder As String = "transModeName|feeMarkName,insurMarkName,otherMarkName|feeCurrName,insurCurrName,otherCurrName"
                Dim headRes As Object = cdp.ImportToForm2DArray(headData, "form[id]:eq(0)", DataSection.Head, Nothing, Nothing, isImport, True, fieldOrder)
                Dim total As Integer = 0
                Dim okFields As Integer = 0
                Try
                    ' The head result is read as a Dictionary with Total and Success counts; any
                    ' other shape or a missing key leaves both at 0.
                    Dim rd = TryCast(headRes, Dictionary(Of String, Object))
                    If rd IsNot Nothing Then
                        total = CInt(rd("Total"))
                        okFields = CInt(rd("Success"))
                    End If
                Catch
                End Try
                If sb.Length > 0 Then sb.Append("；")
                sb.Append("表头已录入（成功字段 " & okFields & "/" & total & "）")
            End If
            If bodyData IsNot Nothing Then
                ' Body rows go to the first table having an id and a style; rowsIn ≤ 0 is reported
                ' as nothing imported rather than as an error.
                Dim rowsIn As Integer = cdp.ImportToTable2DArray(bodyData, "table[id][style]:eq(0)", DataSection.Goods, Nothing, Nothing, isImport, True, bodyAppend, Nothing)
                If sb.Length > 0 Then sb.Append("；")
                If rowsIn <= 0 Then
                    sb.Append("表体未导入任何行（当前页面可能不是报关单详情/录入页面）")
                Else
                    sb.Append(If(bodyAppend, "表体已追加 ", "表体已重载 ") & rowsIn & " 行")
                End If
            End If
            ' Both inputs Nothing is an error.
            If sb.Length = 0 Then Return "error:没有可导入的数据（表头和表体均未组包）"
            Return "ok:" & sb.ToString()
        Catch ex As Exception
            Return "error:导入异常（" & GetInner(ex).Message & "）"
        End Try
    End Function

    '把数据输出区的表体数据导入核注清单页面。
    Public Function SwInvtImportFromOut(bodyData As Object, bodyAppend As Boolean, mtnoPrefix As String, mtnoStart As String, entryGdsSeqnoOn As Boolean, clyMark As String, ieFlag As String, Optional useEmbed As Boolean = False) As String
        Dim api As New ApiHelper()
        If Not api.CheckLicenseFast(SW_APP_NAME_INVT, 0, 0, False, True) Then Return "error:授权验证未通过（appName=加工贸易软件；本功能需授权使用，请联系软件提供方获取授权）"
        Try
            Dim cdp As CDPWebSocket
            If useEmbed Then
                cdp = GetEmbedCdp()
                If cdp Is Nothing Then Return "error:" & If(EmbedCdpLastError <> "", EmbedCdpLastError, "内嵌浏览器未初始化（请先点【打开内嵌浏览器】并登录单一窗口）")
            Else
                cdp = New CDPWebSocket()
            End If
            Dim res As Object = cdp.swImportInvtBody(bodyData, bodyAppend, SW_APP_NAME_INVT, mtnoPrefix, mtnoStart, entryGdsSeqnoOn, clyMark, ieFlag)
            Dim rd = TryCast(res, DictionaryCOM)
            If rd Is Nothing Then Return "error:导入返回异常（结果非字典对象）"
            Dim st As String = System.Convert.ToString(rd("status"))
            ' Statuses not starting with 'ok' (case-insensitive) are returned with one 'error:'
            ' prefix, added only when missing.
            If Not st.StartsWith("ok", StringComparison.OrdinalIgnoreCase) Then
                Return If(st.StartsWith("error:", StringComparison.OrdinalIgnoreCase), st, "error:" & st)
            End If
            Dim imported As Integer = 0
            ' A missing or non-numeric count shows as 0 rows.
            Integer.TryParse(System.Convert.ToString(rd("imported")), imported)
            Return "ok:核注表体已" & If(bodyAppend, "追加 ", "重载 ") & imported & " 行"
        Catch ex As Exception
            Return "error:导入异常（" & GetInner(ex).Message & "）"
        End Try
    End Function

    '转关导入：按参数组装转关单数据并写入导入模板。
    Public Function SwTransitImportFromOut(data As Object, p As DictionaryCOM) As DictionaryCOM
        Dim res As New DictionaryCOM()
        Try
            ' A failed licence check returns; an exception inside the check is ignored.
            Try
                Dim api As New ApiHelper()
                If Not api.CheckLicenseFast(SW_APP_NAME_TRANSIT, 0, 0, False, True) Then
                    res("status") = "error:授权验证未通过（本功能需【转关录入软件】授权使用，请联系软件提供方获取授权）"
                    SwLog("转关导入：授权预检未通过（转关录入软件），终止")
                    Return res
                End If
                SwLog("转关导入：授权预检通过（转关录入软件）")
            Catch
            End Try
            ' Fixed template location; a missing file stops before anything is built.
            Dim tplPath As String = IO.Path.Combine("C:\.torvevel\", "单一窗口平台转关单数据导入模板（2007版）.xlsx")
            If Not IO.File.Exists(tplPath) Then
                res("status") = "error:转关导入模版文件不存在（" & tplPath & "）——请在【环境配置】页重新配置环境后重试"
                SwLog("转关导入：模版缺件（" & tplPath & "）")
                Return res
            End If
            ' Output target: the path key first, then the folder key. Empty, or equal to the
            ' template, writes into the template itself; a name ending in .xlsx or .xls is used as
            ' the file; anything else is a folder, created if needed, that receives a timestamped
            ' .xlsx.
            Dim saveTo As String = Pfs(p, "保存路径", "")
            If saveTo = "" Then saveTo = Pfs(p, "保存目录", "")
            Dim outPath As String
            If saveTo = "" OrElse String.Compare(saveTo, tplPath, StringComparison.OrdinalIgnoreCase) = 0 Then
                outPath = tplPath
            ElseIf saveTo.ToLower().EndsWith(".xlsx") OrElse saveTo.ToLower().EndsWith(".xls") Then
                outPath = saveTo
            Else
                Try
                    If Not IO.Directory.Exists(saveTo) Then IO.Directory.CreateDirectory(saveTo)
                Catch
                End Try
                outPath = IO.Path.Combine(saveTo, "转关导入模版_" & DateTime.Now.ToString("yyyyMMddHHmmss") & ".xlsx")
            End If
            ' Any non-'ok' status from the template check is returned as it is.
            Dim ens As DictionaryCOM = CDPWebSocket.SwTransitEnsureTemplate(tplPath, outPath)
            If Not System.Convert.ToString(ens("status")).StartsWith("ok") Then
                res("status") = ens("status")
                Return res
            End If
            SwLog("转关导入：" & System.Convert.ToString(ens("说明")))
            SwLog("转关导入：开始组装")
            Dim cdp As New CDPWebSocket()
            ' Every parameter comes from p through Pfs, Pfi and Pfb with defaults; a special-mode
            ' value equal to the 'empty' marker text is sent as an empty string.
            Dim built = CType(cdp.SwTransitBuildTemplate(data, TransitRegion(p), Pfs(p, "转关方式", ""), Pfs(p, "预计抵运指运地日期", ""), If(Pfs(p, "特殊模式", "") = "空", "", Pfs(p, "特殊模式", "")), Pfi(p, "箱号模式", 1), Pfb(p, "所有商品完整录入", False), Pfb(p, "成交数量", False), Pfb(p, "品名加等", True), Pfs(p, "境内运输方式名称", ""), Pfs(p, "境内运输工具编号", ""), Pfs(p, "车次号/航次", ""), Pfs(p, "运输工具英文名", ""), Pfs(p, "英文航次", ""), Pfs(p, "关锁号", ""), Pfs(p, "承运单位名称", ""), Pfs(p, "备注", "")), DictionaryCOM)
            If Not System.Convert.ToString(built("status")).StartsWith("ok", StringComparison.OrdinalIgnoreCase) Then
                res("status") = built("status")
                Return res
            End If
            ' Writes the five built arrays into outPath; counts and warnings come from the build
            ' step and the status from the write.
            Dim written = CType(cdp.SwTransitWriteTemplate(built("表头槽位"), built("提运单数组"), built("集装箱数组"), built("商品数组"), built("关联数组"), tplPath, outPath), DictionaryCOM)
            res("status") = written("status")
            res("票数") = built("票数")
            res("提运单数") = built("提运单数")
            res("警告") = built("校验提示")
            res("模版路径") = tplPath
            ' Compares full paths, so relative and absolute forms of the template path count as
            ' the same file.
            res("直写标准模版") = If(String.Compare(IO.Path.GetFullPath(outPath), IO.Path.GetFullPath(tplPath), StringComparison.OrdinalIgnoreCase) = 0, "是", "否")
            If System.Convert.ToString(written("status")).StartsWith("ok", StringComparison.OrdinalIgnoreCase) Then
                res("outputPath") = written("outputPath")
                SwLog("转关导入：完成（票 " & System.Convert.ToString(built("票数")) & "，文件 " & written("outputPath") & "）")
            Else
                SwLog("转关导入：写入失败（" & System.Convert.ToString(written("status")) & "）")
            End If
            Return res
        Catch ex As Exception
            res("status") = "error:转关导入异常（" & GetInner(ex).Message & "）"
            Return res
        End Try
    End Function

    '转关模版上传：先登录进入转关单页面，再上传模板。
    Public Function SwTransitUploadRun(moduleSel As String, tplPath As String, Optional useEmbed As Boolean = False) As DictionaryCOM
        Dim res As New DictionaryCOM()
        Try
            ' A blank module selection defaults to '2' here, unlike the login helpers' '1'.
            If moduleSel Is Nothing OrElse moduleSel.Trim() = "" Then moduleSel = "2"
            Dim api As New ApiHelper()
            If Not api.CheckLicenseFast(SW_APP_NAME_TRANSIT, 0, 0, False, True) Then
                res("status") = "error:授权验证未通过（appName=转关录入软件；本功能需授权使用，请联系软件提供方获取授权）"
                Return res
            End If
            ' Login runs with an empty card password, so the login helpers substitute their
            ' default.
            Dim loggedIn As Boolean = If(useEmbed, SwLoginEmbed(moduleSel, ""), SwLoginChrome(moduleSel, ""))
            If Not loggedIn Then
                res("status") = "error:进入转关单页面失败（版块=" & moduleSel & "）——请先确认单一窗口登录态后重试"
                Return res
            End If
            Dim cdp As New CDPWebSocket()
            ' Embed mode replaces the fresh socket with the embedded CDP connection before
            ' uploading.
            If useEmbed Then
                cdp = GetEmbedCdp()
                If cdp Is Nothing Then
                    res("status") = "error:" & If(EmbedCdpLastError <> "", EmbedCdpLastError, "内嵌浏览器未初始化（请先点【打开内嵌浏览器】并登录单一窗口）")
                    Return res
                End If
            End If
            Return CType(cdp.SwTransitUploadTemplate(tplPath, 30.0F), DictionaryCOM)
        Catch ex As Exception
            res("status") = "error:转关模版上传异常（" & GetInner(ex).Message & "）"
            Return res
        End Try
    End Function

    Private Function TransitRegion(p As DictionaryCOM) As String
        ' The region defaults to a fixed name, and the test-mode value maps to that same default.
        Dim region As String = Pfs(p, "关区模式", "重庆关区")
        If region = "测试模式" Then Return "重庆关区"
        Return region
    End Function

    '参数字典取字符串值（空或缺省返回 def）
    Private Function Pfs(p As DictionaryCOM, key As String, Optional def As String = "") As String
        ' A missing dictionary, missing key, blank value or any access error all return def; found
        ' values are trimmed.
        Try
            If p Is Nothing Then Return def
            If Not p.Exists(key) Then Return def
            Dim v As String = System.Convert.ToString(p(key))
            If v Is Nothing OrElse v.Trim() = "" Then Return def
            Return v.Trim()
        Catch
            Return def
        End Try
    End Function

    Private Function Pfi(p As DictionaryCOM, key As String, def As Integer) As Integer
        Dim s As String = Pfs(p, key, "")
        Dim n As Integer
        ' Example: ' 3 ' is trimmed by Pfs to '3' and gives 3; 'abc' gives def.
        If s <> "" AndAlso Integer.TryParse(s, n) Then Return n
        Return def
    End Function

    Private Function Pfb(p As DictionaryCOM, key As String, def As Boolean) As Boolean
        Dim s As String = Pfs(p, key, "")
        If s = "" Then Return def
        ' Substring tests with the true markers checked first: text containing a yes/on marker,
        ' '1' or 'true' is True, so '10' is True and '0' is False.
        If s.Contains("是") OrElse s.Contains("1") OrElse s.Contains("开") OrElse s.ToLower().Contains("true") Then Return True
        If s.Contains("否") OrElse s.Contains("0") OrElse s.Contains("关") OrElse s.ToLower().Contains("false") Then Return False
        Return def
    End Function

    Public Function SwDecQueryExecute(declType As String, ieFlag As String, closedFlag As String, etpsCategory As String, dateStart As String, dateEnd As String, Optional useEmbed As Boolean = False, Optional keepUnset As Boolean = False) As String
        If useEmbed Then
            Dim c = GetSWController()
            ' The embed path skips the licence check; the Chrome path checks before querying.
            If c Is Nothing Then Return "error:内嵌浏览器未初始化（请先点【打开内嵌浏览器】并登录单一窗口）"
            Try : SwShowWindow() : Catch : End Try
            Dim r As String = c.swEmbedDecQueryExecute(declType, ieFlag, closedFlag, etpsCategory, dateStart, dateEnd, SW_APP_NAME_DEC, keepUnset)
            SwLog("内嵌报关数据查询：" & r)
            Return r
        Else
            Dim api As New ApiHelper()
            If Not api.CheckLicenseFast(SW_APP_NAME_DEC, 0, 0, False, True) Then Return "error:授权验证未通过（appName=昕熙报关助手；本功能需授权使用，请联系软件提供方获取授权）"
            Dim cdp As New CDPWebSocket()
            Dim r As String = cdp.swDecQueryExecute(declType, ieFlag, closedFlag, etpsCategory, dateStart, dateEnd, SW_APP_NAME_DEC, keepUnset)
            SwLog("报关数据查询：" & r)
            Return r
        End If
    End Function

    Public Function SwInvtQueryExecute(Optional dataStatus As String = "全部", Optional tradeCode As String = "", Optional ieMark As String = "I-进口", Optional bondInvtNo As String = "", Optional seqNo As String = "", Optional dateStart As String = "", Optional dateEnd As String = "", Optional entType As String = "", Optional dateMode As Integer = 2) As String
        Dim api As New ApiHelper()
        ' Licence check first; this query runs only over a standalone socket.
        If Not api.CheckLicenseFast(SW_APP_NAME_INVT, 0, 0, False, True) Then Return "error:授权验证未通过（appName=加工贸易软件；本功能需授权使用，请联系软件提供方获取授权）"
        Dim cdp As New CDPWebSocket()
        Dim r As String = cdp.swInvtQueryExecute(dataStatus, tradeCode, ieMark, bondInvtNo, seqNo, dateStart, dateEnd, entType, dateMode, SW_APP_NAME_INVT)
        SwLog("核注清单查询：" & r)
        Return r
    End Function

    Public Function SwInvtQueryReadPageDates(Optional dateMode As Integer = 1) As String
        Dim cdp As New CDPWebSocket()
        ' Pass-through to a standalone socket; there is no embed option.
        Dim r As String = cdp.swInvtQueryReadPageDates(dateMode)
        SwLog("核注查询读页日期：" & r)
        Return r
    End Function

    '读报关数据查询页上的日期区间，返回 "ok|起|止" 或 "error:..."
    Public Function SwDecQueryReadPageDates(Optional useEmbed As Boolean = False) As String
        Dim dFrom As String = ""
        Dim dTo As String = ""
        If useEmbed Then
            Dim c = GetSWController()
            If c Is Nothing Then Return "error:内嵌浏览器未初始化（请先点【打开内嵌浏览器】并登录单一窗口）"
            ' The page script searches the top document and each visible named iframe for the
            ' query form, then reads the first visible updateTime and updateTimeEnd inputs,
            ' returning '1|from|to', '0|reason' or '-1|message'.
            Dim js As String = "(function(){ try{ var frs=document.querySelectorAll('iframe[name]:not([style*=""display: none;""])'); var docs=[document]; for(var i=0;i<frs.length;i++){ try{ if(frs[i].contentDocument) docs.push(frs[i].contentDocument); }catch(e){} } for(var d=0;d<docs.length;d++){ var doc=docs[d]; if(!doc.querySelector('#cusBasicQuery,#cusAdvancedQuery')) continue; function vis(sel){ var es=doc.querySelectorAll(sel); for(var q=0;q<es.length;q++){ if(es[q].offsetParent!==null) return es[q]; } return null; } function df(n){ return vis('input[name=' + n + ']')||vis('#' + n); } var fA=df('updateTime'); var fB=df('updateTimeEnd'); if(fA&&fB){ return '1|'+(fA.value||'').trim()+'|'+(fB.value||'').trim(); } } return '0|活动表单未命中日期框'; }catch(e){ return '-1|'+e.message; } })()"
            Try
                dFrom = If(c.ExecuteJS(js), "")
            Catch ex As Exception
                Return "error:读值异常 " & GetInner(ex).Message
            End Try
            ' Anything not starting with '1|' is an error; otherwise the two date texts are split
            ' out.
            If Not dFrom.StartsWith("1|") Then Return "error:页面日期不可读（" & If(dFrom = "", "空返回", dFrom) & "）——请先在报关数据查询页设置过日期区间"
            Dim parts = dFrom.Split("|"c)
            dFrom = parts(1)
            dTo = parts(2)
        Else
            Dim cdp As New CDPWebSocket()
            Try
                ' Chrome path: the two values are read by their form field names.
                dFrom = cdp.swFormValue("最近操作时间", "")
                dTo = cdp.swFormValue("最近操作时间至", "")
            Catch ex As Exception
                Return "error:读值异常 " & ex.Message
            End Try
        End If
        Dim d1, d2 As DateTime
        ' Both sides must parse with DateTime.TryParse under the current culture, and the output
        ' is normalised, e.g. a 'yyyy/M/d' text becomes 'yyyy-MM-dd'.
        If Not DateTime.TryParse(dFrom.Trim(), d1) OrElse Not DateTime.TryParse(dTo.Trim(), d2) Then
            Return "error:页面日期不可解析（起=" & dFrom.Trim() & " 止=" & dTo.Trim() & "）——请先在报关数据查询页设置过日期区间"
        End If
        Return "ok|" & d1.ToString("yyyy-MM-dd") & "|" & d2.ToString("yyyy-MM-dd")
    End Function

    Public Function ListComToStrings(lc As ListCOM) As String()
        If lc Is Nothing Then Return New String() {}
        ' An empty ListCOM gives arr(-1), a zero-length array.
        Dim arr(lc.Count - 1) As String
        For i As Integer = 0 To lc.Count - 1
            arr(i) = CStr(lc(i))
        Next
        Return arr
    End Function

    Public Function SwExeFileName() As String
        Try
            ' The process main-module name comes first; if that throws or is empty, the assembly
            ' name plus '.exe' is used.
            Dim fn As String = IO.Path.GetFileName(Process.GetCurrentProcess().MainModule.FileName)
            If fn <> "" Then Return fn
        Catch
        End Try
        Try
            Return Assembly.GetExecutingAssembly().GetName().Name & ".exe"
        Catch
            Return ""
        End Try
    End Function

    '从文件名中取 8 位日期（2020–2035 年之间）
    Public Function SwExeDate8(fileName As String) As String
        If String.IsNullOrEmpty(fileName) Then Return ""
        ' Scans each 8-digit run and returns the first that is a valid yyyyMMdd date in range;
        ' '12345678' fails (month 56), so the next run is tried.
        For Each m As System.Text.RegularExpressions.Match In System.Text.RegularExpressions.Regex.Matches(fileName, "\d{8}")
            Dim dt As DateTime
            If DateTime.TryParseExact(m.Value, "yyyyMMdd", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, dt) Then
                If dt.Year >= 2020 AndAlso dt.Year <= 2035 Then Return m.Value
            End If
        Next
        Return ""
    End Function

    '登记业务票数（失败不阻断业务）
    Public Sub RecordBizVotes(groupApp As String, votesTag As String, votes As Integer)
        ' Zero or negative counts are not recorded.
        If votes <= 0 Then Return
        Try
            Dim exeName As String = SwExeFileName()
            Dim exeDate As String = SwExeDate8(exeName)
            Dim api As New ApiHelper()
            Dim lc As ListCOM = api.RecordBoth(votes, True, exeDate, exeName, SW_APP_NAME, votesTag, groupApp)
            Dim total As Integer = -1
            ' The first ListCOM item is taken as the running total; anything unreadable leaves -1,
            ' which is logged as not recorded together with the helper's last error.
            Try : total = CInt(lc(0)) : Catch : End Try
            If total >= 0 Then
                SwLog("票数登记完成：" & votesTag & votes.ToString() & " 票（累计 " & total.ToString() & "，归口 " & groupApp & "）")
            Else
                SwLog("票数登记未成功（不阻断业务）：" & votesTag & votes.ToString() & " 票，" & api.GetLastError())
            End If
        Catch ex As Exception
            SwLog("票数登记异常（不阻断业务）：" & GetInner(ex).Message)
        End Try
    End Sub

    '------ 填表缓存：提取成功但填表失败的票暂存，稍后补填 ------
    Public Sub FillCacheClear()
        ' Clears tickets of every business kind.
        _fillCacheTickets.Clear()
    End Sub

    Public Sub FillCacheAdd(bizKind As String, seqNo As String, dataDic As DictionaryCOM)
        ' Nothing data is ignored, and a Nothing number is stored as empty.
        If dataDic Is Nothing Then Return
        Dim ticket As New SwCachedFillTicket()
        ticket.BizKind = bizKind
        ticket.SeqNo = If(seqNo, "")
        ticket.Data = dataDic
        ticket.CachedAt = DateTime.Now
        _fillCacheTickets.Add(ticket)
        SwLog("填表缓存：已存 " & bizKind & " " & ticket.SeqNo & "（当前缓存 " & _fillCacheTickets.Count.ToString() & " 票）")
    End Sub

    Public Sub FillCacheAddFromTicketDic(bizKind As String, ticketDic As DictionaryCOM)
        If ticketDic Is Nothing Then Return
        Dim detail As DictionaryCOM = Nothing
        Try
            ' Only tickets with a detail dictionary and a fill status not starting with 'ok' are
            ' cached; a missing key or a read error skips the ticket silently.
            If Not ticketDic.Exists("detailResult") Then Return
            detail = TryCast(ticketDic("detailResult"), DictionaryCOM)
        Catch
            Return
        End Try
        If detail Is Nothing Then Return
        Try
            If Not ticketDic.Exists("fillStatus") Then Return
            If CStr(ticketDic("fillStatus")).StartsWith("ok") Then Return
        Catch
            Return
        End Try
        Dim seq As String = ""
        Try
            ' The ticket number is taken from the key: the entry-id group (9–18 digits) if
            ' present, else the letter-prefixed number; with no match it stays empty but the data
            ' is still cached.
            Dim m = System.Text.RegularExpressions.Regex.Match(CStr(ticketDic("key")), "cusCiqEntryId=([0-9]{9,18})|cusCiqNo=([IWEHZ][0-9]{15,17})")
            If m.Success Then seq = If(m.Groups(1).Value <> "", m.Groups(1).Value, m.Groups(2).Value)
        Catch
        End Try
        FillCacheAdd(bizKind, seq, detail)
    End Sub

    '把缓存中某业务类型的票一次性填入存档簿；返回填入票数，-1 为失败。
    Public Function FillCacheFill(bizKind As String, ByRef err As String, ByRef filledNosOut As String) As Integer
        err = ""
        filledNosOut = ""
        ' Picks by exact business kind; tickets of other kinds stay cached.
        Dim picked As New List(Of SwCachedFillTicket)
        For Each tk In _fillCacheTickets
            If tk.BizKind = bizKind Then picked.Add(tk)
        Next
        If picked.Count = 0 Then
            err = "无 " & If(bizKind = "invt", "核注清单", "报关单") & " 缓存票（批量导出中提取成功但填表失败的票会自动入缓存）"
            ' 0 means nothing to fill; -1 means failure, with err set.
            Return 0
        End If
        Dim eh As ExcelHelper = Nothing
        Try : eh = NewExcelHelper() : Catch : End Try
        If eh Is Nothing Then
            err = "表格软件附着失败（请先打开 Excel/WPS）"
            Return -1
        End If
        Try
            Dim acc As Object = eh.EnsureDeclarationWorkbook("excel", If(bizKind = "invt", "核注清单", "报关单"), False)
            If acc IsNot Nothing Then SwLog("缓存填表：目标工作簿已就绪")
        Catch
        End Try
        Dim dataList As New List(Of DictionaryCOM)
        For Each tk In picked
            dataList.Add(tk.Data)
        Next
        Dim wr As String = ""
        Try
            ' All picked tickets go in one batch write; on any error none is removed, so a later
            ' call retries the same set.
            wr = New CDPWebSocket().SwFillSheetBatchForEmbed(eh, dataList, New String() {"header2D", "body2D", "merge2D"}, New String() {"表头数据!a@down+1", "表体数据!a@down+1", "合并导出数据!a@down+1"}, If(bizKind = "invt", "核注清单", "报关单"), bizKind)
        Catch ex As Exception
            wr = "缓存填表异常: " & GetInner(ex).Message
        End Try
        If wr <> "" Then
            err = wr
            Return -1
        End If
        Dim n As Integer = picked.Count
        Dim sb As New Text.StringBuilder()
        For i As Integer = 0 To n - 1
            ' Tickets with an empty number are left out of the number list but still counted in
            ' the returned n.
            If picked(i).SeqNo <> "" Then
                If sb.Length > 0 Then sb.Append(",")
                sb.Append(picked(i).SeqNo)
            End If
        Next
        filledNosOut = sb.ToString()
        ' Tickets are removed only after a successful write.
        _fillCacheTickets.RemoveAll(Function(t) t.BizKind = bizKind)
        Return n
    End Function

    ''' <summary>
    ''' One cached ticket: business kind ('dec' or 'invt' as used above), its number (possibly
    ''' empty), the export dictionary as given, and the time it was cached.
    ''' </summary>
    Public Class SwCachedFillTicket
        Public BizKind As String
        Public SeqNo As String
        Public Data As DictionaryCOM
        Public CachedAt As DateTime
    End Class

End Module
