' Opens workbooks and edits cell ranges in an Excel-compatible COM application, with every call
' made late-bound on Object. OpenWorkbookCore first looks for a workbook already open at the same
' full path and reuses it. Otherwise it tries FindBestAppViaWindows, then GetApplication on the
' anchor, then creates an instance from a list of ProgIDs, and only then calls Workbooks.Open. The
' range methods share one pattern: they get a target either by workbook and sheet name through
' ResolveSheetByName, or through ExtractRange followed by ResolveAnchorRange. They act on that
' target and release it in Finally through ReleaseResolvedAnchor. Failures are caught and returned
' as Nothing, False, 0 or "" rather than thrown.
Imports System.IO
Imports System.Reflection
Imports VelreDex.ListCOM
Imports VelreDex.RangeCOM

Namespace ExcelHelper
    ''' <summary>
    ''' Excel操作助手类 - 强类型版本，所有锚点参数均为Object，返回RangeCOM
    ''' </summary>
    Partial Public Class ExcelHelper
        Implements IExcelHelper

        ''' <summary>
        ''' 把打开工作簿的过程写入临时目录下的日志文件
        ''' </summary>
        Private Shared Sub OWB_Log(msg As String)
            ' Every logging error is swallowed so that diagnostics can never break the open path.
            ' If TEMP is unset, Path.Combine throws on the Nothing argument, and that exception is
            ' caught here too.
            Try
                Dim logPath As String = Path.Combine(Environment.GetEnvironmentVariable("TEMP"), "VelreDex_OpenWorkbook.log")
                File.AppendAllText(logPath, DateTime.Now.ToString("HH:mm:ss.fff") & " " & msg & vbCrLf, System.Text.Encoding.UTF8)
            Catch
            End Try
        End Sub

        ''' <summary>
        ''' 打开工作簿核心：先按路径查是否已开（复用），否则依次用 FindBestAppViaWindows、GetApplication 取 Excel 实例，
        ''' 都没有才按 ProgID 新建一个，再用 Workbooks.Open 打开文件。
        ''' </summary>
        Private Function OpenWorkbookCore(filePath As String, anchorRange As Object) As Object

            ' 默认锚点"excel"
            If anchorRange Is Nothing OrElse TypeOf anchorRange Is Missing Then
                ' Nothing and Type.Missing (what COM or late-bound callers pass for an omitted
                ' optional argument) both become the string anchor "excel". That string is later
                ' handed to GetApplication.
                anchorRange = "excel"
            End If

            ' 【先查已开】已开直接用
            Try
                ' FindOpenWorkbookByPath fills openedIndex by reference; here it is only written
                ' to the log.
                Dim openedIndex As Integer = 0                   ' 找到已开的实例索引（传址返回）
                ' The path is normalised to a full path before the lookup, so a relative path and
                ' an absolute one can both match. If GetFullPath throws on a bad path, the empty
                ' Catch below skips reuse, and the code goes on to acquire an instance and try
                ' Workbooks.Open.
                Dim existing = FindOpenWorkbookByPath(Path.GetFullPath(filePath), openedIndex)
                OWB_Log("先查已开：探到实例=" & openedIndex & " 命中=" & (existing IsNot Nothing))
                If existing IsNot Nothing Then
                    ' 已开直接复用：让实例可见 + 激活目标工作簿
                    Try
                        ' On the reuse path the method returns straight away, so the Visible,
                        ' WindowState, ScreenUpdating and DisplayAlerts settings further down are
                        ' not applied to that instance.
                        Dim ea As Object = existing.Application
                        If ea IsNot Nothing Then
                            Try : ea.Visible = True : Catch : End Try   ' 先让已开实例可见
                        End If
                    Catch : End Try
                    Try : existing.Activate() : Catch : End Try     ' 激活目标工作簿
                    Return existing
                End If
            Catch
            End Try

            ' isNewInstance records whether this call created the application, so that only an
            ' instance started here is quit if the open fails.
            Dim app As Object = Nothing
            Dim isNewInstance As Boolean = False

            Dim wbs As Object = Nothing

            Try
                ' ========== 先找现有可用实例；没有才新建 ==========
                app = FindBestAppViaWindows()  ' 先找现役可用实例
                OWB_Log("三档梯：" & If(app IsNot Nothing, "命中可用实例", "未命中"))

                ' 没找到再按锚点取
                If app Is Nothing Then
                    app = GetApplication(anchorRange)
                End If
                ' This entry reflects app after both lookup steps, so an instance found by
                ' FindBestAppViaWindows is also logged as a hit here.
                OWB_Log("GetApplication：" & If(app IsNot Nothing, "命中现役", "未命中"))
                If app Is Nothing Then
                    ' 仍没有，按 ProgID Excel→ET→Ket→KWPS 依次尝试，用第一个能创建出来的
                    Dim progIds As New List(Of String)
                    progIds.AddRange(New String() {
                        "Excel.Application",
                        "ET.Application",
                        "Ket.Application",
                        "KWPS.Application"
                    })

                    ' GetTypeFromProgID returns Nothing for an unregistered ProgID, and that entry
                    ' is skipped. A CreateInstance exception is swallowed and the next ProgID is
                    ' tried, so the first one that yields an object wins.
                    For Each progId As String In progIds
                        Try
                            Dim t As Type = Type.GetTypeFromProgID(progId)
                            If t IsNot Nothing Then
                                app = Activator.CreateInstance(t)
                                isNewInstance = True
                                If app IsNot Nothing Then Exit For
                            End If
                        Catch exTry As Exception

                        End Try
                    Next
                End If

                ' Reached only when all three acquisition steps failed; nothing was created, so
                ' there is nothing to clean up.
                If app Is Nothing Then
                    OWB_Log("失败出口：三段全空无法取实例，返 Nothing")
                    Return Nothing
                End If

                OWB_Log("已取实例，isNewInstance=" & isNewInstance)

                ' 【核心】把拿到的实例从最小化窗口层(-4140)抬到正常层(-4143)
                Try : app.Visible = True : Catch : End Try
                Try : app.WindowState = -4143 : Catch : End Try      ' 强制正常(非最大化非最小化)层
                Try : app.ScreenUpdating = True : Catch : End Try
                ' 关闭提示弹窗，按默认值进行
                Try : app.DisplayAlerts = False : Catch : End Try

                ' ========== 通过 Workbooks 获取工作簿 ==========
                wbs = app.Workbooks
                If wbs Is Nothing Then Return Nothing

                ' 用 Open 代替 FileDialog（不会弹窗，二次运行可靠）
                Dim openedWb As Object = Nothing
                Try
                    ' Open is tried twice with the same path. The first exception is only logged,
                    ' and a second exception leaves openedWb as Nothing, which the cleanup below
                    ' relies on.
                    openedWb = wbs.Open(filePath)

                Catch ex As Exception
                    ' Only the exception type, message and first stack line are logged; the stack
                    ' trace is split on line feeds and trimmed.
                    OWB_Log("Open 第一次异常：" & ex.GetType().Name & " " & ex.Message & " | 堆栈首行=" & If(ex.StackTrace IsNot Nothing, ex.StackTrace.Split(ControlChars.Lf)(0).Trim(), "无"))
                    Try
                        openedWb = wbs.Open(filePath)

                    Catch ex2 As Exception
                        OWB_Log("Open 第二次异常：" & ex2.GetType().Name & " " & ex2.Message & " | 堆栈首行=" & If(ex2.StackTrace IsNot Nothing, ex2.StackTrace.Split(ControlChars.Lf)(0).Trim(), "无"))
                        openedWb = Nothing
                    End Try
                End Try

                ' 打开成功后：让当前窗口可见，再激活目标工作簿
                If openedWb IsNot Nothing Then
                    Try
                        ' ActiveWindow is the window of the workbook just opened. It is made
                        ' visible and its reference released right away, before the workbook is
                        ' activated.
                        Dim activeWin As Object = app.ActiveWindow
                        If activeWin IsNot Nothing Then
                            activeWin.Visible = True
                            ReleaseComObject(activeWin)
                        End If
                    Catch
                    End Try
                    Try : openedWb.Activate() : Catch : End Try
                End If

                ' 新建的实例没能打开文件时，退出并释放，不留空进程
                If openedWb Is Nothing AndAlso isNewInstance Then
                    Try : app.Quit() : Catch : End Try
                    ReleaseComObject(app)
                    app = Nothing
                End If

                OWB_Log("出口：openedWb=" & If(openedWb IsNot Nothing, "已取得工作簿", "Nothing"))
                Return openedWb

            Catch ex As Exception
                OWB_Log("OpenWorkbookCore 外层异常：" & ex.GetType().Name & " " & ex.Message)
                Return Nothing
            Finally
                ' The Workbooks collection is released on every exit, including the early returns
                ' and the exception path. A successfully opened workbook is returned unreleased to
                ' the caller.
                If wbs IsNot Nothing Then ReleaseComObject(wbs)
            End Try
        End Function


        ''' <summary>
        ''' 包装Range对象为RangeCOM（供用户持久调属性/调其他返回Range/ListRow/ListColumn的方法）
        ''' </summary>
        Public Function WrapRange(rangeObj As Object) As RangeCOM.RangeCOM Implements IExcelHelper.WrapRange
            ' No check is made on rangeObj; whatever is passed, Nothing included, goes straight to
            ' the RangeCOM constructor.
            Return New RangeCOM.RangeCOM(rangeObj)
        End Function

        ''' <summary>
        ''' 执行VBA宏 - 使用强类型参数，内部拼接宏名+参数调用Application.Run()
        ''' </summary>
        Public Function RunVBA(macroName As String, Optional args As Object = Nothing, Optional anchorRange As Object = "excel") As Object Implements IExcelHelper.RunVBA
            ' An empty or Nothing macro name returns Nothing without acquiring an Excel instance.
            If String.IsNullOrEmpty(macroName) Then
                Return Nothing
            End If

            Dim app As Object = Nothing
            Try
                app = GetApplication(anchorRange)
                If app Is Nothing Then
                    Return Nothing
                End If

                Dim argsList As New List(Of Object)
                ' Arguments are flattened into a single positional list. An Object() or another
                ' Array contributes each element, a ListCOM contributes its converted items, and
                ' any other value counts as one argument. For example, args = {5, "x"} becomes
                ' Run(macroName, 5, "x").
                If args IsNot Nothing Then
                    If TypeOf args Is Object() Then
                        argsList.AddRange(CType(args, Object()))
                    ElseIf TypeOf args Is ListCOM.ListCOM Then
                        argsList.AddRange(ConvertListComToArray(CType(args, ListCOM.ListCOM)))
                    ElseIf TypeOf args Is Array Then
                        For Each item As Object In CType(args, Array)
                            argsList.Add(item)
                        Next
                    Else
                        argsList.Add(args)
                    End If
                End If

                ' Application.Run takes the macro name as its first argument, followed by the
                ' macro's own arguments in order.
                Dim runArgs As New List(Of Object)
                runArgs.Add(macroName)
                runArgs.AddRange(argsList)

                ' The call is bound at run time through reflection, so any number of arguments can
                ' be passed. A missing macro or an error inside the macro lands in the Catch and
                ' returns Nothing, the same result as a macro that returns nothing.
                Dim result As Object = app.GetType().InvokeMember(
                "Run",
                System.Reflection.BindingFlags.InvokeMethod,
                Nothing,
                app,
                runArgs.ToArray()
            )
                Return result

            Catch ex As Exception
                Return Nothing
            Finally
                ' The application reference obtained for this call is released on every path.
                If app IsNot Nothing Then ReleaseComObject(app)
            End Try
        End Function

        ''' <summary>
        ''' 将 ListCom 类型转换为一维数组
        ''' </summary>
        Private Function ConvertListComToArray(listCom As ListCom.ListCOM) As Object()
            Dim resultList As New List(Of Object)

            Try
                ' 尝试使用 IEnumerable 迭代器
                Dim enumerable As IEnumerable = TryCast(listCom, IEnumerable)
                If enumerable IsNot Nothing Then
                    For Each item As Object In enumerable
                        resultList.Add(item)
                    Next
                    Return resultList.ToArray()
                End If

                ' 尝试使用 Count 和索引
                Dim countProp As Object = listCom.Count
                If countProp IsNot Nothing Then
                    Dim count As Integer = CInt(countProp)
                    For i As Integer = 1 To count
                        Try
                            resultList.Add(listCom.Item(i))
                        Catch
                            resultList.Add(listCom(i - 1))
                        End Try
                    Next
                End If

            Catch ex As Exception
            End Try

            ' If Count or an index lookup throws outside the inner Try, the items gathered so far
            ' are returned, which may be an empty array.
            Return resultList.ToArray()
        End Function

        ''' <summary>
        ''' 设置指定单元格的值 - 参数为锚点 Object
        ''' </summary>
        Public Function SetValue(anchorRange As Object, value As Object) As Boolean Implements IExcelHelper.SetValue
            ' The anchor is first reduced to a range with ExtractRange, then resolved to a live
            ' Range object. ReleaseResolvedAnchor later receives both the resolved range and the
            ' caller's original anchor.
            Dim targetRange As Object = ResolveAnchorRange(ExtractRange(anchorRange))
            ' Nothing was resolved, so there is nothing to release on this early return.
            If targetRange Is Nothing Then Return False
            Try
                targetRange.Value = value
                Return True
            Catch ex As Exception
                Return False
            Finally
                ReleaseResolvedAnchor(targetRange, anchorRange)
            End Try
        End Function

        ''' <summary>
        ''' 获取单个单元格的公式。wb/sht非空时，按wb名（文件名）在锚点Excel上定位工作簿再定位工作表，即使光标在其他工作簿的其他工作表上也能精准取到。
        ''' 不传wb/sht时沿用旧逻辑(ExtractRange 按锚点上下文的 ActiveCell/ActiveSheet)
        ''' </summary>
        Public Function GetFormula(Optional anchorRange As Object = "excel", Optional wb As String = "", Optional sht As String = "") As String Implements IExcelHelper.GetFormula
            Dim targetRange As Object = Nothing

            ' Supplying either name is enough to switch to lookup by name; the other one is passed
            ' to ResolveSheetByName as an empty string.
            If Not String.IsNullOrEmpty(wb) OrElse Not String.IsNullOrEmpty(sht) Then

                ' 显式按名解析：不靠锚点的 ExtractRange 猜测"当前"，直接在锚点Excel上定位工作簿/工作表

                Dim sheet As Object = ResolveSheetByName(anchorRange, wb, sht)

                If sheet Is Nothing Then Return ""

                Try
                    ' On the by-name path the formula is always read from A1 of the named sheet,
                    ' whatever cell the anchor points to. The sheet object is released once the
                    ' range is obtained.
                    targetRange = sheet.Range("A1")

                Finally
                    ReleaseComObject(sheet)

                End Try

            Else

                ' 兼容旧调用：无wb/sht仍按锚点上下文推断

                targetRange = ResolveAnchorRange(ExtractRange(anchorRange))

            End If

            If targetRange Is Nothing Then Return ""

            Try
                Dim value = targetRange.Formula
                ' A blank cell, a Nothing formula and a failed read all come back as "", so
                ' callers cannot tell them apart.
                If value Is Nothing Then Return ""
                Dim strValue As String = CStr(value)
                If String.IsNullOrEmpty(strValue) Then Return ""
                Return strValue

            Catch ex As Exception
                Debug.Print($"获取单元格公式失败: {ex.Message}")
                Return ""

            Finally
                ReleaseResolvedAnchor(targetRange, anchorRange)

            End Try

        End Function

        ''' <summary>
        ''' 清除单元格内容（支持显式指定 wb 工作簿文件名 + sht 工作表名从 anchorRange 所在工作簿里准确定位；不传wb/sht时沿用锚点上下文）
        ''' </summary>
        Public Function ClearContents(Optional anchorRange As Object = "excel", Optional wb As String = "", Optional sht As String = "") As Boolean Implements IExcelHelper.ClearContents
            Dim targetRange As Object = Nothing

            If Not String.IsNullOrEmpty(wb) OrElse Not String.IsNullOrEmpty(sht) Then
                ' 显式按名解析：不靠锚点的 ExtractRange 猜测"当前"，直接在锚点Excel上定位工作簿/工作表
                Dim sheet As Object = ResolveSheetByName(anchorRange, wb, sht)
                If sheet Is Nothing Then Return False
                Try
                    ' On the by-name path the target is the sheet's whole UsedRange, so every used
                    ' cell on that sheet is cleared, not a single cell.
                    targetRange = sheet.UsedRange
                Finally
                    ReleaseComObject(sheet)
                End Try
            Else
                ' 兼容旧调用：无wb/sht仍按锚点上下文推断
                targetRange = ResolveAnchorRange(ExtractRange(anchorRange))
            End If

            If targetRange Is Nothing Then Return False
            Try
                targetRange.ClearContents()
                Return True
            Catch ex As Exception
                Return False
            Finally
                ReleaseResolvedAnchor(targetRange, anchorRange)
            End Try
        End Function

        ''' <summary>
        ''' 清除单元格格式（支持显式指定 wb + sht 从 anchorRange 所在工作簿里准确定位；不传wb/sht时沿用锚点上下文）
        ''' </summary>
        Public Function ClearFormats(Optional anchorRange As Object = "excel", Optional wb As String = "", Optional sht As String = "") As Boolean Implements IExcelHelper.ClearFormats
            Dim targetRange As Object = Nothing

            If Not String.IsNullOrEmpty(wb) OrElse Not String.IsNullOrEmpty(sht) Then
                ' 显式按名解析：不靠锚点的 ExtractRange 猜测"当前"，直接在锚点Excel上定位工作簿/工作表
                Dim sheet As Object = ResolveSheetByName(anchorRange, wb, sht)
                If sheet Is Nothing Then Return False
                Try
                    ' As in ClearContents, naming a workbook or sheet clears formats across the
                    ' entire used area of that sheet.
                    targetRange = sheet.UsedRange
                Finally
                    ReleaseComObject(sheet)
                End Try
            Else
                ' 兼容旧调用：无wb/sht仍按锚点上下文推断
                targetRange = ResolveAnchorRange(ExtractRange(anchorRange))
            End If

            If targetRange Is Nothing Then Return False

            Try
                targetRange.ClearFormats()
                Return True

            Catch ex As Exception
                Debug.Print($"清除格式失败: {ex.Message}")
                Return False

            Finally
                ReleaseResolvedAnchor(targetRange, anchorRange)

            End Try

        End Function

        ''' <summary>
        ''' 清除所有内容和格式（支持显式指定 wb+sht 从 anchorRange 所在工作簿里准确定位；不传wb/sht时沿用锚点上下文）
        ''' </summary>
        Public Function ClearAll(Optional anchorRange As Object = "excel", Optional wb As String = "", Optional sht As String = "") As Boolean Implements IExcelHelper.ClearAll
            Dim targetRange As Object = Nothing

            If Not String.IsNullOrEmpty(wb) OrElse Not String.IsNullOrEmpty(sht) Then

                ' 显式按名解析：不靠锚点的 ExtractRange 猜测"当前"，直接在锚点Excel上定位工作簿/工作表

                Dim sheet As Object = ResolveSheetByName(anchorRange, wb, sht)

                If sheet Is Nothing Then Return False

                Try
                    ' The by-name path clears both values and formats across the sheet's whole
                    ' UsedRange.
                    targetRange = sheet.UsedRange

                Finally
                    ReleaseComObject(sheet)

                End Try

            Else

                ' 兼容旧调用：无wb/sht仍按锚点上下文推断

                targetRange = ResolveAnchorRange(ExtractRange(anchorRange))

            End If

            If targetRange Is Nothing Then Return False

            Try
                targetRange.Clear()
                Return True

            Catch ex As Exception
                Debug.Print($"清除内容和格式失败: {ex.Message}")
                Return False

            Finally
                ReleaseResolvedAnchor(targetRange, anchorRange)

            End Try

        End Function

        ''' <summary>
        ''' 关闭工作簿 - 参数为 Object
        ''' </summary>
        Public Function CloseWorkbook(workbook As Object, Optional saveChanges As Boolean = False) As Boolean Implements IExcelHelper.CloseWorkbook
            ' Nothing yields False without a call into COM.
            If workbook Is Nothing Then
                Return False
            End If

            Try
                ' saveChanges is passed as Close's first positional argument. The workbook
                ' reference is not released here and stays with the caller.
                workbook.Close(saveChanges)
                Return True

            Catch ex As Exception
                Return False

            End Try

        End Function

        ''' <summary>
        ''' 获取指定单元格区域（或指定工作表已用区域）的总行数
        ''' </summary>
        ''' <param name="anchorRange">锚点，传"wb4#sht0#A1" 或 Range 对象，用于定位区域</param>
        ''' <returns>总行数；发生错误时返回 0</returns>
        Public Function GetRowCount(Optional anchorRange As Object = "excel", Optional wb As String = "", Optional sht As String = "") As Integer Implements IExcelHelper.GetRowCount
            Dim targetRange As Object = Nothing

            If Not String.IsNullOrEmpty(wb) OrElse Not String.IsNullOrEmpty(sht) Then
                ' 显式按名解析：不靠锚点的 ExtractRange 猜测"当前"，直接在锚点Excel上定位工作簿/工作表
                Dim sheet As Object = ResolveSheetByName(anchorRange, wb, sht)
                If sheet Is Nothing Then Return 0
                Try
                    ' With names supplied, the result is the row count of the sheet's UsedRange.
                    ' For example, a used area of B3:D10 gives 8.
                    targetRange = sheet.UsedRange
                Finally
                    ReleaseComObject(sheet)
                End Try
            Else
                ' 兼容旧调用：无wb/sht仍按锚点上下文推断
                targetRange = ResolveAnchorRange(ExtractRange(anchorRange))
            End If
            If targetRange Is Nothing Then Return 0

            Try
                ' 获取行对象
                Dim rows As Object = targetRange.Rows
                If rows Is Nothing Then Return 0

                ' 获取总行数
                Dim rowCount As Integer = rows.Count
                ' The Rows object is released before returning. On the error path the result is 0,
                ' the same as an empty result.
                ReleaseComObject(rows)

                Return rowCount

            Catch ex As Exception
                Debug.Print($"获取行数失败: {ex.Message}")
                Return 0

            Finally
                ReleaseResolvedAnchor(targetRange, anchorRange)

            End Try

        End Function

    End Class
End Namespace
