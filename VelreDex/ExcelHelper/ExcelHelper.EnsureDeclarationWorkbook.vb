' Locates or creates the archive workbook for customs declaration or checklist data across running
' spreadsheet instances, and also provides a data-to-2D-array normaliser and a host busy check.
' The lookup runs in a fixed order: instances registered under four ProgIDs, then the instance
' behind anchorRange, then a window-enumeration fallback, returning the first workbook that passes
' WorkbookHasAllSheets. Only if all three miss, and creation is allowed, does stage 2 pick an
' application and reuse or add the dated workbook. That stage then builds its sheets and saves it
' if new. firstApp carries the first application seen in stage 1 or 1b into stage 2. Every COM
' reference not returned or handed to firstApp goes through ReleaseComObject.
Imports System.Runtime.InteropServices
Imports System.IO

Namespace ExcelHelper
    Partial Public Class ExcelHelper
        Implements IExcelHelper

        ' 存档簿必有的 sheet 名

        ''' <summary>查找或创建「报关单数据存档簿/核注清单数据存档簿」</summary>
        ''' <returns>存档簿（Workbook 对象）；找不到（onlyFindOpened=True）或失败时返回 Nothing，失败原因写入日志</returns>
        ''' <param name="anchorRange">锚定参照（Range/Worksheet/Workbook/Application 等），用于定位目标 Excel 实例</param>
        ''' <param name="mode">"报关单" / "核注清单"，决定存档簿名与 sheet 骨架（默认"报关单"）</param>
        ''' <param name="onlyFindOpened">True：只找已开合规簿，不存在则不新建，返回 Nothing。默认 False＝可新建</param>
        ''' <remarks>优先复用已打开的合规簿（含全部必需 sheet，不论文件名）；
        ''' 均未找到且 onlyFindOpened=False 时，复用或新建「报关单数据存档_YYYYMMDD」/「核注清单数据存档_YYYYMMDD」，新建的簿保存到当前目录。</remarks>
        Public Function EnsureDeclarationWorkbook(Optional anchorRange As Object = "excel", Optional mode As String = "报关单", Optional onlyFindOpened As Boolean = False) As Object Implements IExcelHelper.EnsureDeclarationWorkbook
            ' modeKey is later compared with "核注清单" to pick the file-name prefix, so any other
            ' normalised value yields the 报关单 name.
            Dim modeKey As String = SD_NormalizeMode(mode)

            ' Ordinal comparison means sheet names must match exactly, including case and
            ' full/half-width characters.
            Dim required As New HashSet(Of String)(StringComparer.Ordinal)
            For Each s As String In SD_RequiredSheets
                required.Add(s)
            Next

            SD_Log("查找已打开合规簿：mode=" & modeKey)

            ' ---- 阶段1：在所有已打开的 Excel/WPS 实例里找已开的合规簿，找到即复用 ----
            '   1）ROT：通过 GetActiveObject 取到的实例
            '   1b）anchorRange 所在的实例
            '   1c）窗口枚举兜底：ROT 未必包含所有实例
            Dim firstApp As Object = Nothing

            ' ---- 1：遍历 Excel/WPS 已开实例（ROT 上注册的对象）----
            Dim excelProgIds As String() = {"Excel.Application", "ET.Application", "Ket.Application", "KWPS.Application"}
            For Each pid As String In excelProgIds
                Dim app1 As Object = Nothing
                Try
                    ' GetActiveObject throws when no instance is registered for the ProgID, which
                    ' the Catch treats as "not running".
                    app1 = GetActiveObject(pid)
                Catch
                    Continue For ' 此实例没开，换下个
                End Try

                Dim wbs1 As Object = Nothing
                Try
                    wbs1 = app1.Workbooks
                    Dim total As Integer = CInt(wbs1.Count)
                    SD_Log("阶段1 " & pid & " 取到实例，检 " & total & " 簿")

                    ' COM Workbooks collections are 1-based, so the loop runs 1 To Count.
                    For i As Integer = 1 To total
                        Dim wb As Object = wbs1.Item(i)
                        Dim keep As Boolean = False
                        ' The Finally releases the workbook even when WorkbookHasAllSheets throws,
                        ' but keeps the reference when it is the hit being returned.
                        Try
                            If WorkbookHasAllSheets(wb, required, modeKey) Then
                                keep = True
                            End If
                        Finally
                            If Not keep Then ReleaseComObject(wb)
                        End Try

                        If keep Then
                            Try
                                SD_Log("阶段1 ROT 命中合规簿 [" & wb.Name & "]")
                            Catch
                            End Try

                            ' The outer Finally still runs on Return, so both locals are cleared
                            ' here to keep it from releasing them again; the matched workbook
                            ' itself stays unreleased because the caller owns it.
                            ReleaseComObject(wbs1)
                            wbs1 = Nothing
                            app1 = Nothing

                            Return wb
                        End If
                    Next

                    ' The first instance that enumerated without a hit is kept for stage 2;
                    ' clearing app1 stops the Finally from releasing the reference now owned by
                    ' firstApp.
                    If firstApp Is Nothing Then
                        firstApp = app1
                        app1 = Nothing
                    End If

                Catch ex As Exception
                    ' A failure on one ProgID is only logged, and the loop moves on to the next
                    ' ProgID.
                    SD_Log("阶段1 " & pid & " 枚举异常: " & ex.Message)
                Finally
                    ReleaseComObject(wbs1)
                    ReleaseComObject(app1)
                End Try
            Next

            ' ---- 1b：anchorRange 所在实例上已开的合规簿 ----
            Dim anchorApp As Object = Nothing
            Try
                ' Errors from GetApplication are swallowed, leaving anchorApp Nothing so stage 1b
                ' is skipped.
                anchorApp = GetApplication(anchorRange)
            Catch
            End Try
            If anchorApp IsNot Nothing Then
                Dim wbs2 As Object = Nothing
                Try
                    wbs2 = anchorApp.Workbooks
                    Dim total As Integer = CInt(wbs2.Count)
                    For i As Integer = 1 To total
                        Dim wb As Object = wbs2.Item(i)
                        Dim keep As Boolean = False
                        Try
                            If WorkbookHasAllSheets(wb, required, modeKey) Then keep = True
                        Finally
                            If Not keep Then ReleaseComObject(wb)
                        End Try
                        If keep Then
                            Try
                                SD_Log("阶段1b 锚定链命中合规簿 [" & wb.Name & "]")
                            Catch
                            End Try
                            ReleaseComObject(wbs2)
                            wbs2 = Nothing
                            Return wb
                        End If
                    Next
                    ' The anchor instance becomes firstApp only if stage 1 produced none;
                    ' otherwise the Finally releases it.
                    If firstApp Is Nothing Then
                        firstApp = anchorApp
                        anchorApp = Nothing
                    End If
                Catch ex As Exception
                Finally
                    ReleaseComObject(wbs2)
                    ReleaseComObject(anchorApp)
                End Try
            End If

            ' ---- 1c：窗口枚举兜底 ----
            ' ROT 未必包含所有已开实例，此处枚举顶层窗口查找合规簿；仅在 1/1b 未命中时执行。
            Dim wbsByHwnd As Integer = 0
            Dim wbByWindows As Object = Nothing
            Try
                ' wbsByHwnd comes back ByRef with the number of spreadsheet instances the window
                ' scan probed, and it is used only in log text.
                wbByWindows = SD_FindWbViaWindows(required, modeKey, wbsByHwnd)
            Catch ex As Exception
                SD_Log("阶段1c 窗口枚举异常: " & ex.Message)
            End Try
            If wbByWindows IsNot Nothing Then
                SD_Log("阶段1c 窗口枚举命中合规簿（探到 " & wbsByHwnd & " 个表格实例）")
                Return wbByWindows
            End If

            ' ---- 阶段2：均未命中时，复用同名存档簿或新建一本 ----
            If onlyFindOpened Then
                ' In find-only mode the function stops before any application is started or any
                ' workbook is added.
                SD_Log("阶段1/1b/1c 均未命中已打开合规簿（窗口枚举探到 " & wbsByHwnd & " 个表格实例）——onlyFindOpened 只查不建，返 Nothing")
                Return Nothing
            End If
            SD_Log("阶段1/1b/1c 均未命中已打开合规簿（窗口枚举探到 " & wbsByHwnd & " 个表格实例）——将新建存档簿")

            ' 优先复用阶段1 取到的实例，其次 anchorRange 的实例，都没有才启动新实例
            If firstApp Is Nothing Then
                ' The fallback order is: stage-1 instance, then anchorRange's instance (asked
                ' again here), then a freshly started one.
                firstApp = GetApplication(anchorRange)
                If firstApp Is Nothing Then firstApp = SD_StartNewApp()
            End If
            ' The name is the prefix plus today's local date in yyyyMMdd form, so a workbook
            ' stamped with any other day never matches and a new one is made.
            Dim archName As String = (If(modeKey = "核注清单", "核注清单数据存档_", "报关单数据存档_")) & DateTime.Now.ToString("yyyyMMdd")

            Dim existing As Object = Nothing
            ' Defaults to True if reading DisplayAlerts fails, and that value is what the Finally
            ' restores.
            Dim savedDisp As Boolean = True
            Try
                savedDisp = firstApp.DisplayAlerts
            Catch
            End Try

            Try
                ' Host prompts are suppressed while the workbook is added and saved.
                ' ScreenUpdating is turned back on in the Finally unconditionally rather than
                ' restored to its earlier value.
                firstApp.DisplayAlerts = False
                firstApp.ScreenUpdating = False
                Try
                    ' Some hosts reject setting Visible, which is ignored so the rest of stage 2
                    ' still runs.
                    firstApp.Visible = True
                Catch
                End Try

                ' ---- 查所有已打开的簿，找同名存档簿 ----
                Dim allWbs As Object = firstApp.Workbooks
                Dim cnt As Integer = CInt(allWbs.Count)
                For i As Integer = 1 To cnt
                    Dim wb As Object = allWbs.Item(i)
                    Try
                        ' Case-insensitive match on the date-stamped name, with or without the .xlsx extension.
                        If String.Equals(CStr(wb.Name), archName, StringComparison.OrdinalIgnoreCase) OrElse String.Equals(CStr(wb.Name), archName & ".xlsx", StringComparison.OrdinalIgnoreCase) Then
                            existing = wb
                            Exit For
                        End If
                    Finally
                        ' Non-matching workbooks are released; the matched one is kept because
                        ' existing is no longer Nothing.
                        If existing Is Nothing Then ReleaseComObject(wb)
                    End Try
                Next
                ReleaseComObject(allWbs)

                Dim created As Boolean = False
                Dim archWb As Object = existing
                If archWb Is Nothing Then
                    Dim wbsObj As Object = firstApp.Workbooks
                    ' Workbooks.Add is invoked late-bound through reflection with an empty
                    ' argument list, giving a blank new workbook.
                    archWb = wbsObj.GetType().InvokeMember("Add", System.Reflection.BindingFlags.InvokeMethod, Nothing, wbsObj, New Object() {})
                    ReleaseComObject(wbsObj)
                    created = True
                End If

                ' ---- 在存档簿里确保 sheet 骨架 ----
                SD_BuildDeclarationSheets(archWb, modeKey)

                ' ---- 新建的存档簿保存一次到当前目录（51 = .xlsx），目录不存在时用临时目录 ----
                If created Then
                    ' Only a newly added workbook is saved; a reused one is left as it is. The
                    ' process's current directory is used, with the temp folder as a fallback if
                    ' that directory no longer exists.
                    Dim sdDir As String = System.IO.Directory.GetCurrentDirectory()
                    If Not System.IO.Directory.Exists(sdDir) Then sdDir = System.IO.Path.GetTempPath()
                    Dim sdPath As String = System.IO.Path.Combine(sdDir, archName & ".xlsx")
                    SaveWorkbook(archWb, sdPath, 51)
                End If

                Return archWb

            Catch ex As Exception
                ' Any failure in stage 2 is logged with its exception type and message, and the
                ' caller receives Nothing.
                SD_Log("阶段2 新建/复用存档簿失败: " & ex.GetType().Name & ": " & ex.Message)
                Return Nothing
            Finally
                Try
                    ' This runs after both Return paths, restoring the saved alert setting; errors
                    ' here are ignored because firstApp may already be unusable.
                    firstApp.DisplayAlerts = savedDisp
                    firstApp.ScreenUpdating = True
                Catch
                End Try
            End Try
        End Function

        ''' <summary>把数据规整为下标从 1 开始的二维数组；标量返回 Nothing 并置 isScalar=True</summary>
        Private Function EHC_NormalizeTo2D(data As Object, ByRef isScalar As Boolean) As Array
            isScalar = False
            ' Absent values (Nothing, Missing, DBNull) count as scalars, so the caller gets
            ' isScalar=True and no array.
            If data Is Nothing OrElse TypeOf data Is System.Reflection.Missing OrElse IsDBNull(data) Then
                isScalar = True
                Return Nothing
            End If
            ' Primitive .NET values are single-cell data, not arrays.
            If TypeOf data Is String OrElse TypeOf data Is Boolean OrElse TypeOf data Is DateTime OrElse TypeOf data Is Byte OrElse TypeOf data Is Short OrElse TypeOf data Is Integer OrElse TypeOf data Is Long OrElse TypeOf data Is Single OrElse TypeOf data Is Double OrElse TypeOf data Is Decimal Then
                isScalar = True
                Return Nothing
            End If

            If TypeOf data Is Global.VelreDex.ListCOM.ListCOM Then
                Dim lst As Global.VelreDex.ListCOM.ListCOM = DirectCast(data, Global.VelreDex.ListCOM.ListCOM)
                Dim itemCount As Integer = lst.Count
                ' An empty list returns Nothing with isScalar still False, which separates "empty"
                ' from "scalar".
                If itemCount = 0 Then Return Nothing
                Dim firstItem As Object = lst(0)
                Dim firstArr As Array = TryCast(firstItem, Array)
                ' The first item decides the layout: if it is a 1D array, every item becomes a
                ' row, and any non-array item becomes a one-cell row.
                If firstArr IsNot Nothing AndAlso firstArr.Rank = 1 Then
                    ' 每个元素为一维数组：按行展开
                    Dim maxLen As Integer = 0
                    Dim rows As New List(Of Array)(itemCount)
                    For r As Integer = 0 To itemCount - 1
                        Dim rowArr As Array = TryCast(lst(r), Array)
                        If rowArr IsNot Nothing AndAlso rowArr.Rank = 1 Then
                            If rowArr.Length > maxLen Then maxLen = rowArr.Length
                            rows.Add(rowArr)
                        Else
                            Dim singleCell(0) As Object
                            singleCell(0) = lst(r)
                            If maxLen < 1 Then maxLen = 1
                            rows.Add(singleCell)
                        End If
                    Next
                    ' maxLen stays 0 only when every row is a zero-length array.
                    If maxLen = 0 Then Return Nothing
                    ' Builds a 1-based object grid sized rows × longest row. For example, rows
                    ' {a,b,c} and {d} give a 2×3 grid where (2,2) and (2,3) stay Nothing.
                    Dim arrResult As Array = Array.CreateInstance(GetType(Object), New Integer() {rows.Count, maxLen}, New Integer() {1, 1})
                    For ri As Integer = 0 To rows.Count - 1
                        Dim srcRow As Array = rows(ri)
                        Dim srcLb As Integer = srcRow.GetLowerBound(0)
                        Dim copyLen As Integer = Math.Min(srcRow.Length, maxLen)
                        For ci As Integer = 0 To copyLen - 1
                            arrResult.SetValue(srcRow.GetValue(srcLb + ci), ri + 1, ci + 1)
                        Next
                    Next
                    Return arrResult
                Else
                    ' Otherwise, each item becomes one row: nested lists and 1D arrays supply
                    ' their elements, and anything else becomes a single cell.
                    Dim rowList As New List(Of Object())()
                    Dim maxCols As Integer = 0
                    For ri As Integer = 0 To itemCount - 1
                        Dim item As Object = lst(ri)
                        Dim cells As Object() = Nothing
                        If TypeOf item Is Global.VelreDex.ListCOM.ListCOM Then
                            Dim innerList As Global.VelreDex.ListCOM.ListCOM = DirectCast(item, Global.VelreDex.ListCOM.ListCOM)
                            Dim innerCount As Integer = innerList.Count
                            cells = New Object(innerCount - 1) {}
                            For k As Integer = 0 To innerCount - 1
                                cells(k) = innerList(k)
                            Next
                        ElseIf TypeOf item Is Array Then
                            Dim itemArr As Array = DirectCast(item, Array)
                            If itemArr.Rank = 1 Then
                                Dim itemLen As Integer = itemArr.Length
                                cells = New Object(itemLen - 1) {}
                                Dim itemLb As Integer = itemArr.GetLowerBound(0)
                                For k As Integer = 0 To itemLen - 1
                                    cells(k) = itemArr.GetValue(itemLb + k)
                                Next
                            ElseIf itemArr.Rank = 2 Then
                                ' For a 2D item only its first row is taken; the remaining rows
                                ' are dropped.
                                Dim colLb As Integer = itemArr.GetLowerBound(1)
                                Dim colCount As Integer = itemArr.GetLength(1)
                                cells = New Object(colCount - 1) {}
                                For k As Integer = 0 To colCount - 1
                                    cells(k) = itemArr.GetValue(itemArr.GetLowerBound(0), colLb + k)
                                Next
                            End If
                        End If
                        ' Scalars and arrays of rank 3 or more fall through with cells Nothing and
                        ' become one cell holding the item itself. An empty inner list gives a
                        ' zero-length row instead.
                        If cells Is Nothing Then cells = New Object() {item}
                        If cells.Length > maxCols Then maxCols = cells.Length
                        rowList.Add(cells)
                    Next
                    ' maxCols is 0 only when every row came out empty.
                    If maxCols = 0 OrElse rowList.Count = 0 Then Return Nothing
                    Dim listResult As Array = Array.CreateInstance(GetType(Object), New Integer() {rowList.Count, maxCols}, New Integer() {1, 1})
                    For ri As Integer = 0 To rowList.Count - 1
                        For ci As Integer = 0 To rowList(ri).Length - 1
                            listResult.SetValue(rowList(ri)(ci), ri + 1, ci + 1)
                        Next
                    Next
                    Return listResult
                End If
            End If

            Dim a As Array = TryCast(data, Array)
            ' Non-array objects other than ListCOM are reported as scalars.
            If a Is Nothing Then
                isScalar = True
                Return Nothing
            End If

            If a.Rank = 1 Then
                If a.Length > 0 Then
                    Dim firstVal As Object = a.GetValue(a.GetLowerBound(0))
                    ' Only the first element is inspected; if it is an array or list, the whole
                    ' array is wrapped in a ListCOM and sent through the list branch above.
                    If TypeOf firstVal Is Array OrElse TypeOf firstVal Is Global.VelreDex.ListCOM.ListCOM Then
                        ' 锯齿数组：转成列表按行处理
                        Dim wrapped As New Global.VelreDex.ListCOM.ListCOM()
                        For idx As Integer = a.GetLowerBound(0) To a.GetUpperBound(0)
                            wrapped.Add(a.GetValue(idx))
                        Next
                        Return EHC_NormalizeTo2D(wrapped, isScalar)
                    End If
                End If
                ' A flat 1D array becomes one column; for example, {x,y,z} with any lower bound
                ' becomes a 3×1 grid indexed (1..3, 1).
                Dim flatLen As Integer = a.Length
                If flatLen = 0 Then Return Nothing
                Dim flatLb As Integer = a.GetLowerBound(0)
                Dim colResult As Array = Array.CreateInstance(GetType(Object), New Integer() {flatLen, 1}, New Integer() {1, 1})
                For idx As Integer = 0 To flatLen - 1
                    colResult.SetValue(a.GetValue(flatLb + idx), idx + 1, 1)
                Next
                Return colResult
            ElseIf a.Rank = 2 Then
                ' A non-empty 2D array is returned as-is, keeping whatever lower bounds it already
                ' has.
                If a.GetLength(0) = 0 OrElse a.GetLength(1) = 0 Then Return Nothing
                Return a
            Else
                ' Arrays of rank 3 or more cannot be laid out on a sheet and are reported as
                ' scalars.
                isScalar = True
                Return Nothing
            End If
        End Function

        ''' <summary>宿主程序是否忙或处于单元格编辑状态</summary>
        Friend Function EHC_HostBusyOrEditing(appObj As Object) As Boolean
            ' With no application object there is nothing to block on, so the answer is "not
            ' busy".
            If appObj Is Nothing Then Return False
            Try
                Try
                    ' A False Ready means busy; if reading Ready throws, that error is ignored and
                    ' the ReferenceStyle probe decides.
                    If Not CBool(appObj.Ready) Then
                        Return True
                    End If
                Catch
                End Try
                ' 编辑状态下写入应用属性会抛异常
                Dim refStyle As Object = appObj.ReferenceStyle
                ' The same value is written back, so the setting is unchanged. Any exception from
                ' the read or the write reaches the outer Catch and reports busy.
                appObj.ReferenceStyle = refStyle
                Return False
            Catch
                Return True
            End Try
        End Function
    End Class
End Namespace
