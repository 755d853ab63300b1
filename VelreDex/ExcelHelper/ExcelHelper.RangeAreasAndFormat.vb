' Implements the range-level part of the Excel helper interface: counting columns and areas,
' listing areas, building a sheet-qualified address, merging and unmerging cells, testing merge
' state, passing format setting and conversion to a range wrapper, and switching application
' refresh settings. Most public methods share one flow. When wb or sht is non-empty, the anchor is
' used only to find a worksheet, and that sheet's UsedRange becomes the target. Otherwise the
' anchor goes through ExtractRange and then ResolveAnchorRange. Each range-based method then works
' on the resolved object inside Try, and its Finally passes the object, together with the caller's
' original anchorRange, to ReleaseResolvedAnchor.
Imports System.Runtime.InteropServices
Imports System.Text

Imports VelreDex.ListCOM
Imports VelreDex.RangeCOM


Namespace ExcelHelper

#Region "Class ExcelHelper — 功能入口类，实现 IExcelHelper 全部方法"

    ''' <summary>
    ''' Excel 辅助类：实现 IExcelHelper 接口全部方法。
    ''' 任何函数的 anchorRange 参数既可以是已提取的 COM 对象（不再执行取锚点动作），也可以是原始收到的值（函数内部自动执行取锚点动作）。
    ''' </summary>
    Partial Public Class ExcelHelper
        Implements Global.VelreDex.ExcelHelper.IExcelHelper

#Region "表格处理函数（接口实现）"

        ''' <summary>
        ''' 获取 Excel 指定位置的 Range 对象内的列数。
        ''' 检测Range或Range的Worksheet.UsedRange所包含的列数，并将内含的列数返回。
        ''' 永不会报错，输入非法名称时返回0。
        ''' 入参 anchorRange，首先按照"取锚点动作"提取范围，该函数必须基于非空范围才能执行列数计算；
        ''' 如果anchorRange为原始收到的值，其内容可以是Range的WorksheeID、全地址、Name；
        ''' 通过 wb 或 sht 将对应的Range替换为其父表的UsedRange；
        ''' 计算列数后不会将表格窗口切换到对应表。
        ''' </summary>
        ''' <param name="anchorRange">"取锚点动作"使用的锚点，既可以是Excel COM Range，也可以是Range的WorksheeID、全地址、Name</param>
        ''' <param name="wb">工作簿名称</param>
        ''' <param name="sht">工作表名称</param>
        ''' <returns>列数；range为空或操作异常时返回0</returns>
        Public Function GetColCount(Optional ByVal anchorRange As Object = "excel", Optional ByVal wb As String = "", Optional ByVal sht As String = "") As Integer Implements IExcelHelper.GetColCount

            ' targetRange is declared before the branch so that either branch can fill it and the
            ' single Finally below can release it.
            Dim targetRange As Object = Nothing

            ' Naming a workbook or sheet changes the target to the whole used range of that sheet,
            ' so sht="Sheet2" counts the columns of Sheet2's UsedRange rather than the anchor's
            ' own columns.
            If Not String.IsNullOrEmpty(wb) OrElse Not String.IsNullOrEmpty(sht) Then
                Dim ws = ResolveSheetByName(anchorRange, wb, sht)
                If ws Is Nothing Then Return 0
                Try
                    ' Only the range is kept past this point; the sheet object is released as soon
                    ' as UsedRange has been read.
                    targetRange = ws.UsedRange
                Finally
                    ReleaseComObject(ws)
                End Try

            Else
                ' Without wb/sht, the raw anchor first goes through ExtractRange, and that result
                ' is then resolved to a Range COM object.
                Dim regionInput = ExtractRange(anchorRange)
                targetRange = ResolveAnchorRange(regionInput)
            End If

            ' A range that cannot be resolved gives 0, the same value as an empty or failing
            ' range, so callers cannot tell the two cases apart.
            If targetRange Is Nothing Then Return 0
            Try
                ' Columns.Count gives the width of the range; for A1:C10 it gives 3. For a
                ' multi-area range, Excel reports the columns of the first area only.
                Dim columns = targetRange.Columns
                If columns Is Nothing Then Return 0
                Dim count As Integer = columns.Count
                ReleaseComObject(columns)
                Return count
            Catch ex As Exception
                Return 0
            Finally
                ReleaseResolvedAnchor(targetRange, anchorRange)
            End Try

        End Function

        ''' <summary>
        ''' 获取 Excel 区域范围(RangeCOM)包含的多个子区域的数量。
        ''' 入参 anchorRange 首先按照 取锚点动作 提取范围。
        ''' </summary>
        ''' <param name="anchorRange">"取锚点动作"使用的锚点，既可以是Excel COM Range，也可以是Range的WorksheeID、全地址、Name</param>
        ''' <returns>子区域个数；0 表示范围失效。单个区域返回 1</returns>
        Public Function GetRangeAreaCount(Optional ByVal anchorRange As Object = "excel") As Integer Implements IExcelHelper.GetRangeAreaCount

            ' The anchor is normalised by ExtractRange before resolution, the same as in the
            ' non-wb/sht branch of the other methods.
            Dim regionInput = ExtractRange(anchorRange)

            Dim targetRange = ResolveAnchorRange(regionInput)
            If targetRange Is Nothing Then Return 0

            Try
                ' Areas holds the separate contiguous blocks of a selection; for "A1:B2,D4" the
                ' count is 2.
                Dim areas = targetRange.Areas
                ' A missing Areas collection or an exception both give 1, so 0 comes only from a
                ' failed resolution.
                If areas Is Nothing Then Return 1
                Dim cnt = areas.Count
                ReleaseComObject(areas)
                Return cnt
            Catch ex As Exception
                Return 1
            Finally
                ReleaseResolvedAnchor(targetRange, anchorRange)
            End Try

        End Function


        ''' <summary>
        ''' 获取 Excel 区域范围(RangeCOM)包含的多个子区域的COM对象列表。
        ''' 入参 anchorRange 首先按照 取锚点动作 提取范围。
        ''' </summary>
        ''' <param name="anchorRange">"取锚点动作"使用的锚点，既可以是Excel COM Range，也可以是Range的WorksheeID、全地址、Name</param>
        ''' <returns>ListCOM; 单个RangeCOM的列表</returns>
        Public Function GetRangeAreas(Optional ByVal anchorRange As Object = "excel") As Global.VelreDex.ListCOM.ListCOM Implements IExcelHelper.GetRangeAreas
            ' The list is created first, so a failed resolution returns an empty list rather than
            ' Nothing.
            Dim lst As New Global.VelreDex.ListCOM.ListCOM()

            Dim regionInput = ExtractRange(anchorRange)

            Dim targetRange = ResolveAnchorRange(regionInput)
            If targetRange Is Nothing Then Return lst

            Try
                Dim areas = targetRange.Areas

                If areas Is Nothing Then
                    lst.Add(New Global.VelreDex.RangeCOM.RangeCOM(targetRange))
                    ' Clearing targetRange hands the object to the RangeCOM wrapper; the Finally
                    ' call then receives Nothing instead of the object the wrapper now holds.
                    targetRange = Nothing
                    Return lst
                End If

                Dim cnt As Integer = areas.Count

                ' For a single area, the resolved range itself is wrapped instead of
                ' areas.Item(1), so no second COM reference is taken.
                If cnt <= 1 Then
                    ReleaseComObject(areas)
                    lst.Add(New Global.VelreDex.RangeCOM.RangeCOM(targetRange))
                    targetRange = Nothing
                    Return lst
                End If

                ' COM collections are 1-based, so 1 To cnt covers every area; for "A1:B2,D4" the
                ' list gets two RangeCOM items.
                For i = 1 To cnt
                    ' A failure on one item is swallowed, so the list can hold fewer than cnt
                    ' entries without the whole call failing.
                    Try
                        Dim area As Object = areas.Item(i)

                        If area IsNot Nothing Then lst.Add(New Global.VelreDex.RangeCOM.RangeCOM(area))
                    Catch ex As Exception
                    End Try
                Next

                ReleaseComObject(areas)
                ' In the multi-area path the resolved range is not wrapped, so it is released
                ' here. Setting it to Nothing afterwards keeps the Finally from passing the same
                ' object again.
                ReleaseResolvedAnchor(targetRange, anchorRange)
                targetRange = Nothing

                Return lst
            Catch ex As Exception
                ' If anything fails after resolution, the whole range is returned as one item, so
                ' callers still receive one entry instead of an empty list.
                lst.Add(New Global.VelreDex.RangeCOM.RangeCOM(targetRange))
                targetRange = Nothing
                Return lst
            Finally
                ReleaseResolvedAnchor(targetRange, anchorRange)
            End Try

        End Function

        ''' <summary>
        ''' 获取 Excel 区域范围(Range)的绝对路径。
        ''' 入参 anchorRange 既可以是已提取的 COM 对象，也可以是原始值。
        ''' </summary>
        ''' <param name="anchorRange"></param>
        ''' <returns></returns>
        Public Function GetRangePath(Optional ByVal anchorRange As Object = "excel") As String Implements IExcelHelper.GetRangePath

            ' Unlike the other methods, the anchor goes straight to ResolveAnchorRange here,
            ' without ExtractRange.
            Dim targetRange = ResolveAnchorRange(anchorRange)
            If targetRange Is Nothing Then Return ""

            Dim ws As Object = Nothing
            Try
                ' The parent sheet supplies the sheet name, and the sheet's own parent supplies
                ' the workbook name.
                ws = GetParentSheet(targetRange)
                If ws Is Nothing Then Return ""

                Dim sheetName As String = ""
                ' Each name part is read in its own Try with an empty fallback, so a failure on
                ' one property does not lose the other parts.
                Try
                    sheetName = CStr(ws.Name)
                Catch
                End Try

                Dim wbName As String = ""
                ' Despite its name, app here holds the sheet's parent object, and its Name is used
                ' as the workbook part of the path.
                Dim app = ws.Parent
                If app IsNot Nothing Then
                    Try
                        wbName = CStr(app.Name)
                    Catch
                    End Try
                    ReleaseComObject(app)
                End If

                Dim rangeAddr As String = ""
                Try
                    ' Address(True, True) asks for an absolute row and absolute column, for
                    ' example "$A$1:$C$3".
                    rangeAddr = CStr(targetRange.Address(True, True))
                Catch
                End Try

                ' The sheet is released early and set to Nothing, so the Finally does not release
                ' it a second time.
                ReleaseComObject(ws)
                ws = Nothing

                Dim result As New System.Text.StringBuilder
                ' For workbook "Book1.xlsx", sheet "Data" and address "$A$1:$C$3", the result is
                ' "[Book1.xlsx]Data!$A$1:$C$3". An empty workbook name drops the brackets, and an
                ' empty address drops the "!" part, which leaves only the sheet name.
                If wbName <> "" Then result.Append("[").Append(wbName).Append("]")
                result.Append(sheetName)
                If rangeAddr <> "" Then result.Append("!").Append(rangeAddr)
                Return result.ToString()
            Catch ex As Exception
                Return ""
            Finally
                ' This covers exits that happen before the early release, such as an exception
                ' while reading names.
                If ws IsNot Nothing Then ReleaseComObject(ws)
                ReleaseResolvedAnchor(targetRange, anchorRange)
            End Try

        End Function

        ''' <summary>
        ''' 按当前"取锚点动作"结论合并此Range.MergeCells。尽量先使用Range.MergeCells属性，若该属性已被拒绝则改为 Range.Merge(True) 逐行合并。
        ''' 入参 anchorRange 既可以是已提取的 COM 对象，也可以是原始值。
        ''' </summary>
        ''' <returns>bool, 操作是否成功。</returns>
        Public Function MergeCells(Optional ByVal anchorRange As Object = "excel", Optional ByVal wb As String = "", Optional ByVal sht As String = "") As Boolean Implements IExcelHelper.MergeCells

            Dim targetRange As Object = Nothing

            ' In wb/sht mode the whole used range of the located sheet is merged, not just the
            ' anchor.
            If Not String.IsNullOrEmpty(wb) OrElse Not String.IsNullOrEmpty(sht) Then
                Dim ws = ResolveSheetByName(anchorRange, wb, sht)
                If ws Is Nothing Then Return False
                Try
                    targetRange = ws.UsedRange
                Finally
                    ReleaseComObject(ws)
                End Try
            Else
                Dim regionInput = ExtractRange(anchorRange)
                targetRange = ResolveAnchorRange(regionInput)
            End If

            If targetRange Is Nothing Then Return False

            Try
                ' Setting MergeCells to True merges the entire range into one cell.
                targetRange.MergeCells = True
                Return True
            Catch ex As Exception
                Try
                    ' Merge(True) merges each row on its own, so a three-row range becomes three
                    ' merged rows rather than one block.
                    targetRange.Merge(True)
                    Return True
                Catch ex2 As Exception
                    Return False
                End Try
            Finally
                ReleaseResolvedAnchor(targetRange, anchorRange)
            End Try

        End Function

        ''' <summary>
        ''' 按当前"取锚点动作"结论拆分合并此Range（解除单元格合并）。先调用 Range.UnMerge 整体解除合并，失败时改为设置 Range.MergeCells = False。
        ''' 入参 anchorRange 既可以是已提取的 COM 对象，也可以是原始值。
        ''' </summary>
        ''' <returns>bool, 操作是否成功。</returns>
        Public Function UnmergeCells(Optional ByVal anchorRange As Object = "excel", Optional ByVal wb As String = "", Optional ByVal sht As String = "") As Boolean Implements IExcelHelper.UnmergeCells

            Dim targetRange As Object = Nothing

            If Not String.IsNullOrEmpty(wb) OrElse Not String.IsNullOrEmpty(sht) Then
                Dim ws = ResolveSheetByName(anchorRange, wb, sht)
                If ws Is Nothing Then Return False
                Try
                    targetRange = ws.UsedRange
                Finally
                    ReleaseComObject(ws)
                End Try
            Else
                Dim regionInput = ExtractRange(anchorRange)
                targetRange = ResolveAnchorRange(regionInput)
            End If

            If targetRange Is Nothing Then Return False

            Try
                ' True means one of the two calls completed without error; the method does not
                ' check afterwards that no merged cells remain.
                targetRange.UnMerge()
                Return True
            Catch ex As Exception
                Try
                    targetRange.MergeCells = False
                    Return True
                Catch ex2 As Exception
                    Return False
                End Try
            Finally
                ReleaseResolvedAnchor(targetRange, anchorRange)
            End Try

        End Function

        ''' <summary>
        ''' 检查 Excel 指定范围是否已合并单元格。
        ''' 入参 anchorRange 既可以是已提取的 COM 对象，也可以是原始值。
        ''' </summary>
        ''' <returns>bool, 是否已合并；范围无效或操作异常时返回 False。</returns>
        Public Function IsMerged(Optional ByVal anchorRange As Object = "excel", Optional ByVal wb As String = "", Optional ByVal sht As String = "") As Boolean Implements IExcelHelper.IsMerged

            Dim targetRange As Object = Nothing

            If Not String.IsNullOrEmpty(wb) OrElse Not String.IsNullOrEmpty(sht) Then
                Dim ws = ResolveSheetByName(anchorRange, wb, sht)
                If ws Is Nothing Then Return False
                Try
                    targetRange = ws.UsedRange
                Finally
                    ReleaseComObject(ws)
                End Try
            Else
                Dim regionInput = ExtractRange(anchorRange)
                targetRange = ResolveAnchorRange(regionInput)
            End If

            If targetRange Is Nothing Then Return False

            Try
                ' For a range that mixes merged and unmerged cells, Excel reports a null variant.
                ' CBool then throws, and the catch returns False, so a mixed range counts as not
                ' merged.
                Dim mergeObj = targetRange.MergeCells

                If mergeObj Is Nothing Then Return False

                Return CBool(mergeObj)
            Catch ex As Exception
                Return False
            Finally
                ReleaseResolvedAnchor(targetRange, anchorRange)
            End Try


        End Function

        ''' <summary>
        ''' 分档格式化指定范围: NumberFormatLocal, Orientation, MergeCells, HorizontalAlignment, VerticalAlignment, AddIndent, WrapText, ShrinkToFit
        ''' 翻译信息有: "[general|text|percent|currency|accounting|number|date|time|datetime|fraction|scientific|index]"
        ''' 入参 anchorRange 既可以是已提取的 COM 对象，也可以是原始值。
        ''' </summary>
        ''' <param name="mode">模式名称；见注释</param>
        ''' <param name="refill">是否强制重复填充；为false时，如果已有与当前非空的数据格式非NFL＝"@"（Text，文本），则不执行任何操作；为true时，将覆盖格式但相同或冲突设置不改变。
        ''' </param>
        ''' <param name="text">设置或返回格式中的文本占位符，  text 置入 mode 中的 [text] 占位符所替代的文本 。先用Set设置格式（若格式中没有[text]可忽略Set），然后重复Get格式设置获取text，一边用单元格内容填充覆盖，一边用Set新格式设定，可以实现对齐小数点效果。
        ''' </param>
        ''' <returns></returns>
        Public Function SetRangeFormat(mode As String, Optional refill As Boolean = False, Optional ByVal text As String = "",
                                       Optional ByVal anchorRange As Object = "excel", Optional ByVal wb As String = "", Optional ByVal sht As String = "") As Boolean _
                                 Implements IExcelHelper.SetRangeFormat

            Dim targetRange As Object = Nothing

            If Not String.IsNullOrEmpty(wb) OrElse Not String.IsNullOrEmpty(sht) Then
                Dim ws = ResolveSheetByName(anchorRange, wb, sht)
                If ws Is Nothing Then Return False
                Try
                    targetRange = ws.UsedRange
                Finally
                    ReleaseComObject(ws)
                End Try

            Else
                Dim regionInput = ExtractRange(anchorRange)
                targetRange = ResolveAnchorRange(regionInput)
            End If

            If targetRange Is Nothing Then Return False
            Try
                ' The work is done by the RangeCOM wrapper. True only means no exception reached
                ' this level, whatever the wrapper decided to do with mode and refill.
                Dim colCOM As New Global.VelreDex.RangeCOM.RangeCOM(targetRange)
                colCOM.SetRangeFormat(mode, refill, text)
                Return True
            Catch ex As Exception
                Return False
            Finally
                ReleaseResolvedAnchor(targetRange, anchorRange)
            End Try

        End Function

        ''' <summary>
        ''' 单元格内容格式类型、日期格式的批量转换；该函数把一个范围内的单元格中用户拼写的字符串统一通过分析格式判断为各类数据，然后与标准格式类型相比对，凡是不匹配的批量转换。
        ''' </summary>
        ''' <param name="mode">未实现； "" 默认模式； ... </param>
        ''' <param name="dateMode">未实现； "date" 仅转换日期格式，不匹配的转换为默认日期格式； "date" + "num_to_YMD"： 日期+纯8位数 转换为默认日期格式；   "date" + "num_to_md"：  日期 + 纯数字 转换为默认日期格式（重要：不保留月日间空格）   </param>
        ''' <param name="customMode">未实现； "" 仅转换内容已识别的类型“日期、文本、百分比、货币、会计、数字”，不匹配的统一转换为默认格式；</param>
        ''' <returns></returns>
        Public Function ConvertRangeFormat(mode As String, Optional dateMode As String = "date", Optional customMode As String = "num_to_cn_upper",
                                       Optional ByVal anchorRange As Object = "excel", Optional ByVal wb As String = "", Optional ByVal sht As String = "") As Boolean _
                                 Implements IExcelHelper.ConvertRangeFormat

            Dim targetRange As Object = Nothing

            If Not String.IsNullOrEmpty(wb) OrElse Not String.IsNullOrEmpty(sht) Then
                Dim ws = ResolveSheetByName(anchorRange, wb, sht)
                If ws Is Nothing Then Return False
                Try
                    targetRange = ws.UsedRange
                Finally
                    ReleaseComObject(ws)
                End Try

            Else
                Dim regionInput = ExtractRange(anchorRange)
                targetRange = ResolveAnchorRange(regionInput)
            End If

            If targetRange Is Nothing Then Return False
            Try
                Dim colCOM As New Global.VelreDex.RangeCOM.RangeCOM(targetRange)
                ' mode, dateMode and customMode are passed through unchanged, and any exception
                ' from the wrapper becomes False.
                colCOM.ConvertRangeFormat(mode, dateMode, customMode)
                Return True
            Catch ex As Exception
                Return False
            Finally
                ReleaseResolvedAnchor(targetRange, anchorRange)
            End Try

        End Function

        ''' <summary>
        ''' 报表制作期间开始、暂停、恢复宏功能使用。此函数会分析“活动状态的工作簿名中是否含有通用宏工作簿名”，并使得通用宏能了解防止互斥。
        ''' 在是转关六联单开始、暂停、恢复宏功能使用前，要保证使用到的功能使得不会因弹窗、卷滚、格式计算、粘贴事件、筛选事件、自动跳转相应事件见严重用时。
        ''' 该函数会分析活动工作簿的名字，并了解是否要互斥。
        ''' </summary>
        ''' <param name="mode">  off  = 开始转换表格状态；  on  = 表格显示设置状态为可视，恢复宏功能设置；</param>
        ''' <param name="anchorRange">else : 默认值为 "excel" , 插入被取锚点动作前作为锚点的句柄</param>
        ''' <returns></returns>
        Public Function SetRefreshMode(mode As String, Optional ByVal anchorRange As Object = "excel") As Boolean Implements IExcelHelper.SetRefreshMode

            ' The outer Try turns failures from GetApplication, or from any property setter, into
            ' False.
            Try
                Dim app = GetApplication(anchorRange)
                If app Is Nothing Then Return False

                ' The inner Finally releases app on every exit path, including the early True
                ' returns inside the branches.
                Try

                    ' mode is compared case-insensitively. Any value other than "off" or "on"
                    ' falls through to False without changing any setting.
                    If String.Equals(mode, "off", StringComparison.OrdinalIgnoreCase) Then
                        app.ScreenUpdating = False
                        ' Calculation is set to a fixed numeric value here, and the "on" branch
                        ' later writes a different value.
                        app.Calculation = -4135
                        app.DisplayAlerts = False
                        Return True
                    End If

                    If String.Equals(mode, "on", StringComparison.OrdinalIgnoreCase) Then
                        Dim appWbName As String = ""
                        Try
                            ' If the active workbook cannot be read, appWbName stays empty. The
                            ' name check below is then False, and the settings are restored.
                            Dim awb = app.ActiveWorkbook
                            If awb IsNot Nothing Then
                                appWbName = CStr(awb.Name)
                                ReleaseComObject(awb)
                            End If
                        Catch
                        End Try

                        ' When the active workbook name contains this fixed fragment and
                        ' DetectAppHost reports "excel", "on" returns True and leaves the settings
                        ' as "off" left them.
                        Dim wbMacroRunning As Boolean = appWbName.IndexOf("转关数据录入", StringComparison.OrdinalIgnoreCase) >= 0
                        Dim asyncRunning As Boolean = False
                        Try
                            ' An error from DetectAppHost counts as not running, which lets the
                            ' restore go ahead.
                            asyncRunning = (DetectAppHost(app, "") = "excel")
                        Catch
                        End Try

                        If wbMacroRunning AndAlso asyncRunning Then
                            Return True
                        End If

                        ' Alerts, screen updating and calculation are restored only after both
                        ' checks above have failed to return.
                        app.DisplayAlerts = True
                        app.ScreenUpdating = True
                        app.Calculation = -4105

                        Return True
                    End If

                    Return False
                Finally
                    ReleaseComObject(app)
                End Try

            Catch ex As Exception
                Return False
            End Try

        End Function

#End Region

#Region "私有辅助函数"

        ''' <summary> 根据 Sht 等参数定位目标表格（Worksheet COM 对象） </summary>
        ''' <param name="wb">工作簿名称；string；为空时从 anchorRange 推断</param>
        ''' <param name="sht">工作表名称；string；为空时从 anchorRange 推断</param>
        ''' <param name="anchorRange"> 首先按"取锚点动作"转换为单元格区域范围；这个参数可以是 Range、Worksheet、文件全地址、文件相对路径、已注册的宏函数名、常见的定位指定单元格表达式</param>
        ''' <returns>Sht对象；Worksheet COM；调用方负责 Release</returns>
        Private Function ResolveTargetSheet(ByVal wb As String, ByVal sht As String, ByVal anchorRange As Object) As Object
            ' When neither name is given, the sheet is taken from the anchor's resolved range.
            If String.IsNullOrEmpty(wb) AndAlso String.IsNullOrEmpty(sht) Then
                Dim rg = ResolveAnchorRange(ExtractRange(anchorRange))
                Try
                    ' The Return inside Try evaluates GetParentSheet first, then the Finally
                    ' releases the range, so the returned sheet is still held after the range used
                    ' to find it has been released.
                    If rg IsNot Nothing Then Return GetParentSheet(rg)
                Finally
                    ReleaseResolvedAnchor(rg, anchorRange)
                End Try
                ' This is reached only when the anchor did not resolve to a range.
                Return Nothing
            Else
                ' When either name is given, the lookup by name decides the sheet, and the
                ' anchor's own range is not resolved here.
                Return ResolveSheetByName(anchorRange, wb, sht)
            End If
        End Function

#End Region

    End Class

#End Region

End Namespace
