' Diagnoses whether a workbook's macro environment can run the program, and locates worksheets and
' workbooks in an Excel or WPS host. CheckMacroEnv resolves the host application and finds the
' workbook by name or takes the active one. It reads each property in its own guard, so one failed
' read leaves a -1 "unknown" instead of ending the check. It then combines the results into a
' DictionaryCOM with a readable summary and an ok/warn/fail verdict. The sheet and workbook
' lookups share one three-way dispatch (cascade by cellRule, lookup by name, or the anchor's own
' sheet), and the name getters wrap them and return "" when nothing resolves.
Option Strict Off
Option Explicit On
Imports System.Text
Imports System.Runtime.InteropServices


Namespace ExcelHelper
    Partial Public Class ExcelHelper
        Implements IExcelHelper

        ''' <summary>
        ''' 内嵌工作簿防卸载体检：检查当前工作簿的宏环境能否支撑通关程序运行
        ''' </summary>
        ''' <param name="anchorRange">宿主锚点 Range（Excel/WPS），或宿主类型字符串（兜底）</param>
        ''' <param name="wbName">目标工作簿名（空=ActiveWorkbook）</param>
        ''' <returns>DictionaryCOM</returns>
        Public Function CheckMacroEnv(anchorRange As Object, wbName As String) As VelreDex.DictionaryCOM.DictionaryCOM Implements IExcelHelper.CheckMacroEnv
            ' Every early return carries "err"=1 plus a "summary"; a completed run has no "err"
            ' key and adds host, workbook facts, the probe codes, verdict and summary instead.
            Dim dCOM As New VelreDex.DictionaryCOM.DictionaryCOM()
            Try
                Dim app As Object = GetApplication(anchorRange)
                If app Is Nothing Then
                    dCOM.Add("err", 1, False)
                    dCOM.Add("summary", "未找到宿主程序：Excel/WPS 可能未打开，请先打开目标工作簿再执行检查。", False)
                    Return dCOM
                End If
                Dim hostApp As String = "excel"
                ' A string anchor beginning with "wps" in any case, such as "WPS", forces the wps
                ' host without querying the application; any other anchor goes to DetectAppHost,
                ' and if that throws the default "excel" is kept.
                If TypeOf anchorRange Is String AndAlso CStr(anchorRange).ToLower.StartsWith("wps") Then
                    hostApp = "wps"
                Else
                    Try
                        hostApp = DetectAppHost(app, "excel")
                    Catch
                    End Try
                End If
                ' Host is recorded before the workbook is located, so a later not-found return
                ' still includes it.
                dCOM.Add("host", hostApp, False)

                '定位目标工作簿对象
                Dim wb As Object = Nothing
                ' An empty name targets the active workbook; if reading it throws, wb stays
                ' Nothing and the not-found branch below reports it.
                If String.IsNullOrEmpty(wbName) Then
                    Try
                        wb = app.ActiveWorkbook
                    Catch
                    End Try
                Else
                    Try
                        Dim wbs As Object = app.Workbooks
                        ' Matching ignores case, so "Book1.xlsm" matches "book1.XLSM"; the first
                        ' match wins, and a workbook whose Name cannot be read is compared as "",
                        ' which never equals the non-empty wbName.
                        For Each w In wbs
                            Dim n As String = ""
                            Try
                                n = CStr(w.Name)
                            Catch
                            End Try
                            If String.Equals(n, wbName, StringComparison.OrdinalIgnoreCase) Then
                                wb = w
                                Exit For
                            End If
                        Next
                    Catch
                    End Try
                End If
                If wb Is Nothing Then
                    dCOM.Add("err", 1, False)
                    ' With an empty wbName this message shows empty brackets, since the active
                    ' workbook was the target.
                    dCOM.Add("summary", "未找到工作簿【" & wbName & "】：可能刚被关闭，或在另一个程序实例中打开。", False)
                    Return dCOM
                End If

                '基本信息
                Dim wbTitle As String = ""
                Dim wbFullName As String = ""
                Try
                    wbTitle = CStr(wb.Name)
                Catch
                End Try
                Try
                    wbFullName = CStr(wb.FullName)
                Catch
                End Try
                ' Name and path are stored as "" when unreadable; an empty path later drives both
                ' extOk = -1 and the "not yet saved" summary line.
                dCOM.Add("name", wbTitle, False)
                dCOM.Add("path", wbFullName, False)

                '1) 文件格式能否存储宏代码
                Dim ext As String = ""
                Try
                    ' An unsaved workbook's FullName has no extension, so GetExtension yields ""
                    ' and extOk stays -1.
                    ext = System.IO.Path.GetExtension(wbFullName).ToLower()
                Catch
                End Try
                Dim extOk As Integer = -1 '-1=无法判断（未保存）, 0=不能存宏, 1=能存宏
                ' extOk becomes 1 for .xls, .xlsm, .xlsb, .xla, .xlam, .xltm or .xlt; any other
                ' non-empty extension, e.g. ".xlsx", gives 0; an empty one leaves -1.
                If Not (ext <> ".xls" AndAlso ext <> ".xlsm" AndAlso ext <> ".xlsb" AndAlso ext <> ".xla" AndAlso
                   ext <> ".xlam" AndAlso ext <> ".xltm") OrElse ext = ".xlt" Then
                    extOk = 1
                ElseIf ext <> "" Then
                    extOk = 0
                End If
                dCOM.Add("extOk", extOk, False)

                '2) 只读
                Dim ro As Integer = -1
                Try
                    ' Each probe from here on has its own Try, so a host lacking a property leaves
                    ' only that field at -1.
                    ro = If(CBool(wb.ReadOnly), 1, 0)
                Catch
                End Try
                dCOM.Add("readOnly", ro, False)

                '3) 工程是否存在（是否含宏代码）
                Dim hasVb As Integer = -1
                Try
                    hasVb = If(CBool(wb.HasVBProject), 1, 0)
                Catch
                End Try
                dCOM.Add("hasVb", hasVb, False)

                '4) 能否访问 VBProject（信任对 VBA 工程对象模型的访问）
                Dim trusted As Integer = -1  '-1=不适用/未知, 0=不信任, 1=信任
                Dim vbp As Object = Nothing
                ' Reading VBProject is itself the test: success counts as trusted, any exception
                ' as untrusted, so after this block trusted is 1 or 0.
                Try
                    vbp = wb.VBProject
                    trusted = 1
                Catch
                    trusted = 0
                End Try
                dCOM.Add("trusted", trusted, False)

                '5) 工程是否加密（查看受密码保护）
                Dim vbProt As Integer = -1
                If vbp IsNot Nothing Then
                    Try
                        ' A Protection value of 1 is reported as protected and any other readable
                        ' value as 0; if vbp is Nothing or the read fails, vbProtected stays -1.
                        vbProt = If(CInt(vbp.Protection) = 1, 1, 0)
                    Catch
                    End Try
                End If
                dCOM.Add("vbProtected", vbProt, False)

                '6) 模块/组件列表（已信任且未加密才列）
                Dim modCount As Integer = -1
                Dim modNames As String = ""
                ' Components are listed only when the project object was obtained and reads as
                ' unprotected, because a protected project's component details are not listed.
                If vbp IsNot Nothing AndAlso vbProt = 0 Then
                    Try
                        Dim sb As New System.Text.StringBuilder()
                        Dim modc As Integer = 0
                        For Each c In vbp.VBComponents
                            modc += 1
                            ' Only the first 30 names are joined with "、", but modc counts every
                            ' component; with 35 components moduleCount is 35 and the list ends in
                            ' "等" after 30 names. If enumeration throws midway, moduleCount stays
                            ' -1 and moduleNames "".
                            If modc <= 30 Then
                                If sb.Length > 0 Then sb.Append("、")
                                Try
                                    sb.Append(CStr(c.Name))
                                Catch
                                End Try
                            End If
                        Next
                        If modc > 30 Then sb.Append("等")
                        modCount = modc
                        modNames = sb.ToString()
                    Catch
                    End Try
                End If
                dCOM.Add("moduleCount", modCount, False)
                dCOM.Add("moduleNames", modNames, False)

                '7) 宏安全级别（应用级）
                Dim secLevel As Integer = -1
                Try
                    ' AutomationSecurity follows the Office MsoAutomationSecurity values 1 low, 2
                    ' by UI and 3 force disable, which the Select below maps to summary lines.
                    secLevel = CInt(app.AutomationSecurity)
                Catch
                End Try
                dCOM.Add("secLevel", secLevel, False)

                '组装人读报告 summary
                Dim sb2 As New System.Text.StringBuilder()
                ' The summary is built line by line in a fixed order: identity, format, macro
                ' code, security level, project access, protection, read-only, component detail,
                ' WPS hint, verdict.
                sb2.AppendLine("宿主：" & If(hostApp = "wps", "WPS", "Excel") & "　文件：" & wbTitle)
                sb2.AppendLine("路径：" & If(wbFullName <> "", wbFullName, "（尚未保存到磁盘）"))
                ' The verdict only moves toward worse: "fail" is assigned outright, while each
                ' "warn" is guarded by If verdict = "ok", so a later warning never masks an
                ' earlier failure.
                Dim verdict As String = "ok"

                '格式
                If extOk = 0 Then
                    verdict = "fail"
                    sb2.AppendLine("【格式】该文件保存格式本身不存储宏代码——若曾保存过宏，多半已被另存为通用格式后丢失。")
                ElseIf extOk = -1 Then
                    If verdict = "ok" Then verdict = "warn"
                    sb2.AppendLine("【格式】文件尚未保存，无法从格式判断宏能否持久存在。")
                Else
                    sb2.AppendLine("【格式】支持宏（" & ext & "）。")
                End If

                '工程/宏代码
                If hasVb = 1 Then
                    sb2.AppendLine("【宏代码】真实存在（VBA 工程非空）。")
                ElseIf hasVb = 0 Then
                    ' An empty project counts as a failure only when the format can hold macros;
                    ' with extOk 0 or -1 nothing is added here, because the format line already
                    ' covers it.
                    If extOk = 1 Then
                        verdict = "fail"
                        sb2.AppendLine("【宏代码】不存在——格式支持宏但工程为空，宏代码已被清除（常见：安全软件清洗、网络下载被拦）。")
                        sb2.AppendLine("【恢复建议】若这是通关程序工作簿，可到【环境配置】页签【下载项目】列表重新下载新版本工作簿。")
                    End If
                Else
                    If verdict = "ok" Then verdict = "warn"
                    sb2.AppendLine("【宏代码】存在性读取失败，请人工按 Alt+F11 查看工程树确认。")
                End If

                '宏安全级别（自动禁用 → 文件宏不运行，通关程序无法执行）
                Select Case secLevel
                    Case 1
                        sb2.AppendLine("【宏安全级别】全部启用（宏无提示直接运行）。")
                    Case 2
                        sb2.AppendLine("【宏安全级别】按提示启用（打开工作簿时出现启用提示，点【启用内容】即运行）。")
                    Case 3
                        If verdict = "ok" Then verdict = "warn"
                        sb2.AppendLine("【宏安全级别】自动禁用——程序打开的文件宏一律不运行，需调整宏安全设置。")
                    Case Else
                        sb2.AppendLine("【宏安全级别】读取失败（不影响人工判断）。")
                End Select

                '信任对 VBA 工程对象模型的访问（小助理读写工作簿代码用，非宏运行必需）
                If trusted = 1 Then
                    sb2.AppendLine("【VBA 工程访问】已信任（程序读写工作簿代码不受阻）。")
                ElseIf trusted = 0 Then
                    If verdict = "ok" Then verdict = "warn"
                    sb2.AppendLine("【VBA 工程访问】未信任——运行宏本身不受影响；若需小助理读写工作簿代码，请开启【信任对 VBA 工程对象模型的访问】。")
                End If

                '加密（仅加密时报加密；解密后模块数才有意义）
                If vbProt = 1 Then
                    sb2.AppendLine("【工程保护】已加密（查看受密码保护，不影响宏运行，组件明细不列出）。")
                End If
                If ro = 1 Then
                    sb2.AppendLine("【打开状态】只读（不影响宏运行，但无法保存修改）。")
                End If

                '6) VBA 组件明细（宏代码所含各模块/工作表代码/类 名）
                If trusted = 1 AndAlso vbProt = 0 AndAlso modCount >= 0 Then
                    sb2.AppendLine("【工程明细】共 " & modCount.ToString() & " 个组件" &
                                   If(modNames <> "", "：" & modNames, ""))
                End If

                '信息缺失（权限不够时最易误盘，给明确指引）
                If hostApp = "wps" AndAlso (hasVb = -1 OrElse trusted = -1) Then
                    sb2.AppendLine("【提示】WPS 未能读取工程信息——若尚未安装宏插件，请先执行配置项目【安装wps宏插件】。")
                End If

                Dim verdictLine As String = ""
                If verdict = "ok" Then
                    verdictLine = "结论：✔ 该工作簿含宏且满足通关程序运行条件。"
                ElseIf verdict = "warn" Then
                    verdictLine = "结论：⚠ 基本可用，存在需要注意的事项（见上）。"
                Else
                    verdictLine = "结论：✘ 不满足运行条件（原因见上）。"
                End If
                ' Append rather than AppendLine keeps the verdict as the final line with no
                ' trailing newline.
                sb2.Append(verdictLine)
                dCOM.Add("verdict", verdict, False)
                dCOM.Add("summary", sb2.ToString(), False)
            Catch ex As Exception
                ' A fresh dictionary is returned, so keys already added to dCOM before the
                ' exception are dropped and the caller sees only err and summary.
                Dim dErr As New VelreDex.DictionaryCOM.DictionaryCOM()
                dErr.Add("err", 1, False)
                dErr.Add("summary", "检查异常：" & ex.Message, False)
                Return dErr
            End Try
            Return dCOM
        End Function

        ''' <summary>
        ''' 获取指定名称工作簿的工作表名框中包含的数据：
        ''' </summary>
        ''' <param name="anchorRange"></param>
        ''' <param name="wb"></param>
        ''' <returns></returns>
        Public Function GetWorksheetNames(Optional anchorRange As Object = "excel", Optional wb As String = "", Optional sh As String = "") As VelreDex.ListCOM.ListCOM Implements IExcelHelper.GetWorksheetNames
            ' Never throws to the caller: an empty or partial list is returned, and names gathered
            ' before an exception are kept.
            Dim DicCOM As New VelreDex.ListCOM.ListCOM
            Dim excelWorksheets As Object = Nothing

            Try
                excelWorksheets = GetWorksheets(anchorRange, wb, sh)
                If excelWorksheets Is Nothing Then Return DicCOM

                ' The COM collection is enumerated through IEnumerable; if the object does not
                ' support it, the list stays empty.
                Dim worksheets As IEnumerable = TryCast(excelWorksheets, IEnumerable)
                If worksheets Is Nothing Then Return DicCOM

                For Each worksheet As Object In worksheets
                    If worksheet IsNot Nothing Then
                        Try
                            DicCOM.Add(CStr(worksheet.Name))
                        Catch ex As Exception
                        Finally
                            ' Each worksheet wrapper is released right after its name is read,
                            ' whether or not the read succeeded.
                            ReleaseComObject(worksheet)
                        End Try
                    End If
                Next
                Return DicCOM
            Catch ex As Exception
                Return DicCOM
            Finally
                ' This Finally runs after every Return above, and releases the collection only
                ' when it really is a COM object.
                If excelWorksheets IsNot Nothing AndAlso Marshal.IsComObject(excelWorksheets) Then
                    ReleaseComObject(excelWorksheets)
                End If
            End Try
        End Function

        ''' <summary>
        ''' 定位工作表 Worksheet 对象（Excel/WPS 通用）
        ''' </summary>
        ''' <param name="anchorRange">决定宿主 Application：Range/Worksheet 对象=按其宿主过滤辅助表；字符串「excel」/「wps」=强制该宿主实例。可为 Nothing（按 wb 名反查活动实例）。</param>
        ''' <param name="wb">工作簿名称；为空时定位激活工作簿</param>
        ''' <param name="sht">工作表名；为空时返回工作簿第一张表</param>
        ''' <returns>Worksheet COM 对象，失败返回 Nothing</returns>
        Public Function GetWorkSheet(Optional anchorRange As Object = "excel", Optional wb As String = "", Optional sht As String = "",
                                     Optional cellRule As String = "") As Object Implements IExcelHelper.GetWorkSheet
            ' A non-empty cellRule takes precedence and passes wb and sht to ResolveSheetCascade;
            ' without it, empty wb and sht mean the sheet holding the resolved anchor, and
            ' otherwise a lookup by name.
            If String.IsNullOrEmpty(cellRule) Then
                If String.IsNullOrEmpty(wb) AndAlso String.IsNullOrEmpty(sht) Then
                    Dim anchor As Object = ResolveAnchorRange(anchorRange)
                    If anchor Is Nothing Then Return Nothing
                    Try
                        ' Any exception from GetParentSheet becomes Nothing, matching the
                        ' documented failure result.
                        Return GetParentSheet(anchor)
                    Catch ex As Exception
                        Return Nothing
                    End Try
                End If
                Return ResolveSheetByName(anchorRange, wb, sht)
            Else
                Return ResolveSheetCascade(anchorRange, wb, sht, cellRule)
            End If

        End Function

        ''' <summary>
        ''' 获取工作表名称
        ''' </summary>
        ''' <param name="anchorRange"></param>
        ''' <param name="wb"></param>
        ''' <param name="sht"></param>
        ''' <param name="cellRule"></param>
        ''' <returns></returns>
        Public Function GetWorkSheetName(Optional anchorRange As Object = "excel", Optional wb As String = "", Optional sht As String = "", Optional cellRule As String = "") As String _
            Implements IExcelHelper.GetWorkSheetName
            ' Uses exactly the same resolution rules as GetWorkSheet; a missing sheet or an
            ' unreadable Name yields "".
            Dim ws As Object = GetWorkSheet(anchorRange, wb, sht, cellRule)
            If ws Is Nothing Then Return ""
            Try
                Return ws.Name
            Catch ex As Exception
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' 定位工作簿 Workbook 对象（Excel/WPS 通用）
        ''' </summary>
        ''' <param name="anchorRange">决定宿主 Application：Range/Worksheet 对象=按其宿主过滤辅助表；字符串「excel」/「wps」=强制该宿主实例。可为 Nothing（按 wb 名反查活动实例）。</param>
        ''' <param name="wb">工作簿名称；为空时定位激活工作簿/所在工作簿</param>
        ''' <param name="sht">工作表名；为空时按工作簿名或激活工作簿定位</param>
        ''' <returns>Workbook COM 对象，失败返回 Nothing</returns>
        Public Function GetWorkbook(Optional anchorRange As Object = "excel", Optional wb As String = "", Optional sht As String = "",
                                    Optional cellRule As String = "") As Object Implements IExcelHelper.GetWorkbook
            If String.IsNullOrEmpty(cellRule) Then
                If String.IsNullOrEmpty(wb) AndAlso String.IsNullOrEmpty(sht) Then
                    Dim anchor As Object = ResolveAnchorRange(anchorRange)
                    If anchor Is Nothing Then Return Nothing
                    Try
                        ' The workbook is the Parent of the anchor's sheet; the intermediate sheet
                        ' is released once its Parent has been read, and only the workbook is
                        ' returned.
                        Dim parentWs As Object = GetParentSheet(anchor)
                        If parentWs Is Nothing Then Return Nothing
                        Dim wbObj As Object = parentWs.Parent
                        ReleaseComObject(parentWs)
                        If wbObj Is Nothing Then Return Nothing
                        Return wbObj
                    Catch ex As Exception
                        Return Nothing
                    End Try
                End If
                ' Unlike the anchor branch, reading ws.Parent here and in the cascade branch is
                ' outside any Try, so a failure propagates to the caller.
                Dim ws As Object = ResolveSheetByName(anchorRange, wb, sht)
                If ws Is Nothing Then Return Nothing
                Return ws.Parent
            Else
                Dim ws As Object = ResolveSheetCascade(anchorRange, wb, sht, cellRule)
                If ws Is Nothing Then Return Nothing
                Return ws.Parent
            End If
        End Function

        ''' <summary>
        ''' 获取工作簿名称
        ''' </summary>
        ''' <param name="anchorRange"></param>
        ''' <param name="wb"></param>
        ''' <param name="sht"></param>
        ''' <param name="cellRule"></param>
        ''' <returns></returns>
        Public Function GetWorkbookName(Optional anchorRange As Object = "excel", Optional wb As String = "", Optional sht As String = "",
                                   Optional cellRule As String = "") As String Implements IExcelHelper.GetWorkbookName
            ' Returns "" when no workbook resolves or its Name cannot be read, but exceptions
            ' raised inside GetWorkbook's name and cascade branches are not caught by this call.
            Dim wbObj As Object = GetWorkbook(anchorRange, wb, sht, cellRule)
            If wbObj Is Nothing Then Return ""
            Try
                Return wbObj.Name
            Catch ex As Exception
                Return ""
            End Try
        End Function

    End Class


End Namespace
