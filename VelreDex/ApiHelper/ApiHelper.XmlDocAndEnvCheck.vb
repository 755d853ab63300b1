' Builds an in-memory index of this assembly's XML documentation and produces a plain-text
' diagnostic report about the Excel/WPS host, Chrome, the licence and the machine. LoadXmlDoc
' reads the .xml file that sits beside the DLL into _xmlDocCache (lower-cased class key, then
' member key, then XmlMemberInfo). It uses MergeMemberInfo to combine overloads and to fold
' interface docs into the matching implementation class. EnvCheck drives the report by calling the
' Env* helpers in a fixed order, adding lines to the report and collecting problem texts, then
' optionally copying the joined text to the clipboard. EnvGetOsBrief stores its answer in the
' shared _envOsBriefCache, so its WMI query runs at most once per process unless two calls race
' before the first finishes.
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports System.Reflection
Imports System.Security.Cryptography
Imports VelreDex.ExcelHelper
Imports VelreDex.ChromePreferences
Imports VelreDex.DictionaryCOM
Imports WebSocket4Net
Imports Newtonsoft.Json
Imports VelreDex.CHCore.SimpleJsonStringCOM
Imports System.Diagnostics
Imports System.IO
Imports System.IO.Compression
Imports System.Management
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports VelreDex.OAuth
Imports VelreDex.SimpleLoggerCOM
Imports VelreDex.ApiHelper.Interfaces

Imports iTextSharp.text
Imports iTextSharp.text.pdf

Namespace ApiHelper
    Partial Public Class ApiHelper
        Implements IApiHelper


        ''' <summary>
        ''' Shared across all instances; Nothing means not yet computed. Once set, it is never
        ''' cleared, so even the fallback text produced after a failed WMI query is kept for the
        ''' life of the process.
        ''' </summary>
        Private Shared _envOsBriefCache As String

        ''' <summary>
        ''' 将多个类名以 "/" 拼接成显示字符串
        ''' </summary>
        Private Function FormatDocClassList(classKeys As List(Of String), viewMode As Integer) As String
            ' Each key is mapped through DisplayClassNameForView with the same viewMode, keeping
            ' list order. A two-key list gives "A/B", one key gives just its display name, and an
            ' empty list gives an empty string.
            Dim parts As New List(Of String)
            For Each clsKey As String In classKeys
                parts.Add(DisplayClassNameForView(clsKey, viewMode))
            Next
            Return String.Join("/", parts)
        End Function


        Private Sub LoadXmlDoc()
            ' All three maps are recreated with case-insensitive keys on every call. If the XML
            ' file is absent, they stay empty but non-null; on a parse failure only _xmlDocCache
            ' becomes Nothing (see the Catch), while the other two may hold partial data.
            _xmlDocCache = New Dictionary(Of String, Dictionary(Of String, XmlMemberInfo))(StringComparer.OrdinalIgnoreCase)
            _xmlClassNameMap = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            _xmlInterfaceKeys = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

            ' Location is empty for assemblies loaded from a byte array. In that case the CodeBase
            ' URI, when present, is converted to a local file path instead.
            Dim dllPath As String = Assembly.GetExecutingAssembly().Location
            If String.IsNullOrEmpty(dllPath) Then
                Dim codeBase As String = Assembly.GetExecutingAssembly().CodeBase
                If Not String.IsNullOrEmpty(codeBase) Then
                    dllPath = New Uri(codeBase).LocalPath
                End If
            End If

            Dim xmlPath As String = ""
            If Not String.IsNullOrEmpty(dllPath) Then
                ' The documentation file is expected next to the DLL with the same base name, e.g.
                ' Foo.dll → Foo.xml.
                xmlPath = Path.ChangeExtension(dllPath, ".xml")
            End If

            If String.IsNullOrEmpty(xmlPath) OrElse Not File.Exists(xmlPath) Then
                Return
            End If

            Try
                Dim doc As New System.Xml.XmlDocument()
                doc.Load(xmlPath)
                Dim membersNode As System.Xml.XmlNode = doc.SelectSingleNode("doc/members")
                If membersNode Is Nothing Then Return

                ' Only <member> elements are indexed. Comment, whitespace and text nodes are
                ' skipped by the NodeType test.
                For Each memberNode As System.Xml.XmlNode In membersNode.ChildNodes
                    If memberNode.NodeType <> System.Xml.XmlNodeType.Element Then Continue For
                    If Not String.Equals(memberNode.Name, "member", StringComparison.OrdinalIgnoreCase) Then Continue For

                    Dim nameAttr As String = ""
                    Dim nameAttrNode As System.Xml.XmlAttribute = memberNode.Attributes("name")
                    If nameAttrNode IsNot Nothing Then nameAttr = nameAttrNode.Value
                    If String.IsNullOrEmpty(nameAttr) Then Continue For

                    Dim memberType As Char = nameAttr(0)
                    ' Only methods (M:) and properties (P:) are kept. Types (T:), fields (F:) and
                    ' events (E:) are ignored, so lookups never find them.
                    If memberType <> "M"c AndAlso memberType <> "P"c Then Continue For

                    ' Substring(2) removes the "M:" or "P:" prefix. For example,
                    ' "M:VelreDex.ApiHelper.ApiHelper.EnvCheck(System.String)" becomes
                    ' "VelreDex.ApiHelper.ApiHelper.EnvCheck" before the cut.
                    Dim fullPath As String = nameAttr.Substring(2)
                    ' The parameter list is cut off, so all overloads of one method collapse to
                    ' the same member key and are merged below rather than stored separately.
                    Dim parenIdx As Integer = fullPath.IndexOf("("c)
                    If parenIdx > 0 Then fullPath = fullPath.Substring(0, parenIdx)

                    ' The last dotted segment is the member name and the one before it is the
                    ' owning class. For "VelreDex.ApiHelper.ApiHelper.EnvCheck" that gives class
                    ' "ApiHelper" and member "EnvCheck"; the namespace is discarded, so same-named
                    ' classes in different namespaces share one entry.
                    Dim parts() As String = fullPath.Split("."c)
                    If parts.Length < 2 Then Continue For

                    Dim memberName As String = parts(parts.Length - 1)
                    Dim ownerClass As String = parts(parts.Length - 2)
                    Dim ownerClassKey As String = ownerClass.ToLowerInvariant()
                    Dim memberKey As String = memberName.ToLowerInvariant()

                    Dim info As New XmlMemberInfo()
                    info.MemberName = memberName
                    info.Params = New List(Of Tuple(Of String, String))()

                    For Each child As System.Xml.XmlNode In memberNode.ChildNodes
                        If child.NodeType <> System.Xml.XmlNodeType.Element Then Continue For
                        ' Tag names are matched case-insensitively. A repeated <summary>,
                        ' <returns>, <remarks> or <example> overwrites the earlier one, while
                        ' every <param> is appended in document order, with an empty name if the
                        ' attribute is missing.
                        Select Case child.Name.ToLowerInvariant()
                            Case "summary"
                                info.Summary = child.InnerText
                            Case "param"
                                Dim pName As String = ""
                                If child.Attributes("name") IsNot Nothing Then pName = child.Attributes("name").Value
                                info.Params.Add(Tuple.Create(pName, child.InnerText))
                            Case "returns"
                                info.Returns = child.InnerText
                            Case "remarks"
                                info.Remarks = child.InnerText
                            Case "example"
                                info.Example = child.InnerText
                        End Select
                    Next

                    If Not _xmlDocCache.ContainsKey(ownerClassKey) Then
                        _xmlDocCache(ownerClassKey) = New Dictionary(Of String, XmlMemberInfo)(StringComparer.OrdinalIgnoreCase)
                        ' _xmlClassNameMap keeps the original casing of the class name, because
                        ' the cache key itself is lower-cased. The interface test below depends on
                        ' that casing.
                        _xmlClassNameMap(ownerClassKey) = ownerClass
                    End If

                    If Not _xmlDocCache(ownerClassKey).ContainsKey(memberKey) Then
                        _xmlDocCache(ownerClassKey)(memberKey) = info
                    Else
                        ' A second overload of the same member is merged into the first entry, not
                        ' stored alongside it.
                        MergeMemberInfo(_xmlDocCache(ownerClassKey)(memberKey), info)
                    End If
                Next

                ' An interface class is recognised by its original name: "I" followed by an
                ' uppercase letter, so "IApiHelper" qualifies but "Item" does not. ToList takes a
                ' snapshot because the loop below removes and adds dictionary keys, which would
                ' break a live enumeration.
                Dim interfaceClassKeys As List(Of String) = _xmlDocCache.Keys.Where(Function(k) k.Length > 1 AndAlso _xmlClassNameMap.ContainsKey(k) AndAlso _xmlClassNameMap(k).Length > 1 AndAlso _xmlClassNameMap(k)(0) = "I"c AndAlso Char.IsUpper(_xmlClassNameMap(k)(1))).ToList()
                For Each ifaceKey As String In interfaceClassKeys
                    ' Dropping the leading "i" from the lower-cased key gives the implementation
                    ' key, e.g. "iapihelper" → "apihelper".
                    Dim implKey As String = ifaceKey.Substring(1)
                    If _xmlDocCache.ContainsKey(implKey) Then
                        ' When both classes exist, the interface entry is kept and recorded in
                        ' _xmlInterfaceKeys. Each of its members is merged into, or added to, the
                        ' implementation entry, so the implementation ends up with the fuller
                        ' documentation.
                        _xmlInterfaceKeys.Add(ifaceKey)
                        For Each kvp As KeyValuePair(Of String, XmlMemberInfo) In _xmlDocCache(ifaceKey)
                            If _xmlDocCache(implKey).ContainsKey(kvp.Key) Then
                                MergeMemberInfo(_xmlDocCache(implKey)(kvp.Key), kvp.Value)
                            Else
                                _xmlDocCache(implKey)(kvp.Key) = kvp.Value
                            End If
                        Next
                    Else
                        If _xmlClassNameMap.ContainsKey(ifaceKey) Then
                            ' With no implementation class documented, the interface entry is
                            ' renamed in place: its display name loses the "I" and its member
                            ' dictionary moves to the implementation key. Lookups by the
                            ' implementation name then still find it.
                            _xmlClassNameMap(implKey) = _xmlClassNameMap(ifaceKey).Substring(1)
                            _xmlClassNameMap.Remove(ifaceKey)
                        End If
                        _xmlDocCache(implKey) = _xmlDocCache(ifaceKey)
                        _xmlDocCache.Remove(ifaceKey)
                    End If
                Next
            Catch ex As Exception
                _xmlDocCache = Nothing
            End Try
        End Sub

        ''' <summary>
        ''' 将源成员信息合并到目标（用于 interface+implementation partial 类的 XML 合并）
        ''' 摘要：若目标为引用说明（详见接口/详见实现/参见接口）则替换；否则在源不是引用说明时保留较长者
        ''' </summary>
        Private Sub MergeMemberInfo(target As XmlMemberInfo, source As XmlMemberInfo)
            ' This merge mutates target in place. Both arguments come from LoadXmlDoc, which
            ' always sets Params, so the Count comparison at the end assumes Params is never
            ' Nothing.
            If target Is Nothing OrElse source Is Nothing Then Return

            If String.IsNullOrEmpty(target.Summary) Then
                target.Summary = source.Summary
            ElseIf Not String.IsNullOrEmpty(source.Summary) Then
                ' A target summary that is only a cross-reference note (one of the listed "see
                ' interface/implementation" phrases) is always replaced by the source text.
                ' Otherwise the source wins only if it is not itself such a note and is longer,
                ' e.g. a 10-character target loses to a 25-character plain source but survives a
                ' longer reference note.
                If (target.Summary.Contains("详见接口") OrElse target.Summary.Contains("详见实现") OrElse target.Summary.Contains("详见 IApiHelper")) OrElse target.Summary.Contains("参见接口") Then
                    target.Summary = source.Summary
                Else
                    If Not source.Summary.Contains("详见接口") AndAlso Not source.Summary.Contains("详见实现") AndAlso Not source.Summary.Contains("详见 IApiHelper") AndAlso Not source.Summary.Contains("参见接口") Then
                        If source.Summary.Length > target.Summary.Length Then
                            target.Summary = source.Summary
                        End If
                    End If
                End If
            End If

            ' Returns, Remarks and Example follow one rule: fill an empty target, otherwise keep
            ' whichever text is longer. No reference-note check is applied to them.
            If String.IsNullOrEmpty(target.Returns) Then
                target.Returns = source.Returns
            ElseIf Not String.IsNullOrEmpty(source.Returns) AndAlso source.Returns.Length > target.Returns.Length Then
                target.Returns = source.Returns
            End If

            If String.IsNullOrEmpty(target.Remarks) Then
                target.Remarks = source.Remarks
            ElseIf Not String.IsNullOrEmpty(source.Remarks) AndAlso source.Remarks.Length > target.Remarks.Length Then
                target.Remarks = source.Remarks
            End If

            If String.IsNullOrEmpty(target.Example) Then
                target.Example = source.Example
            ElseIf Not String.IsNullOrEmpty(source.Example) AndAlso source.Example.Length > target.Example.Length Then
                target.Example = source.Example
            End If

            ' The parameter list is taken wholesale, never merged item by item, whenever the
            ' source documents more parameters. The copy is a new list, so later changes to
            ' source.Params do not reach target.
            If source.Params.Count > target.Params.Count Then
                target.Params = New List(Of Tuple(Of String, String))(source.Params)
            End If
        End Sub


        ' ════════════════════════════════════════════════════════════════
        '  环境检测
        ' ════════════════════════════════════════════════════════════════

        ''' <summary>
        ''' 环境检测：检查浏览器控制、办公软件与系统环境、许可证验证结果
        ''' </summary>
        ''' <remarks>
        ''' 检测昕熙助理运行环境，各项信息是否正确，返回检测结果和问题汇总
        ''' </remarks>
        ''' <returns>返回文本结果</returns>
        Public Function EnvCheck(Optional tag_ As String = "", Optional wb As Object = Nothing, Optional testModeNo As Integer = 0, Optional toClipboard As Boolean = True) As String Implements IApiHelper.EnvCheck
            ' sb holds report lines in output order and is joined with vbLf at the end. problems
            ' collects issue texts that are printed together under section 4.
            Dim sb As New List(Of String)
            Dim problems As New List(Of String)
            Try
                ' 1. 解析宿主 Excel/WPS 应用
                Dim wbName As String = ""
                ' wbName is filled as a side effect. EnvResolveTag uses it to find the active
                ' form, and the host-program line reuses it.
                Dim app As Object = EnvResolveApp(wb, wbName)

                ' 2. 解析 tag_（从激活窗体 Tag 获取产品类型标识）
                Dim appNameText As String = ""
                Dim formValidated As Boolean = False
                If String.IsNullOrEmpty(tag_) Then
                    ' formValidated later decides whether an "outside the available program range"
                    ' licence message is shown as is or replaced by a hint to open the program's
                    ' form.
                    tag_ = EnvResolveTag(wbName, appNameText, formValidated)
                Else
                    ' 调用方已传入 tag_ → 视为正在校验该程序的窗体，跳过"不在可用程序范围"检查
                    formValidated = True
                End If

                ' 3. 官方网站信息（放在报告最上方）
                sb.Add("官方网站 - https://www.vendor-site.example" & vbLf & "   （更多软件及高清操作视频下载，更多常用功能的使用帮助）")
                sb.Add("")

                ' 初始化（避免条件分支中赋值导致 BC42104 警告）
                Dim chromeVersion As String = "无"
                Dim browserAvailable As Boolean = False
                Dim wpsVersionCompatibilityWarned As Boolean = False

                ' 浏览器状态（Chrome未安装时跳过所有浏览器相关检测）
                Dim launcher As New ChromeLauncher
                Dim chromePath As String = launcher.FindChromePath()
                If chromePath = "" Then
                    sb.Add("1、浏览器控制：False")
                    problems.Add("Chrome浏览器未安装！")
                Else
                    Try
                        ' Any exception from the browser probe is swallowed, leaving
                        ' browserAvailable False. The problem texts near the end then explain why
                        ' control is missing.
                        browserAvailable = IsBrowserAvailableCached(True)
                    Catch
                    End Try
                    sb.Add("1、浏览器控制：" & CStr(browserAvailable))
                    chromeVersion = EnvChromeMajorVersion(chromePath)
                End If

                ' 4. 验证许可证
                ClearValidationCache()
                ' Missing "code" or "msg" keys, or a Nothing result, leave both texts empty, so
                ' the validation line prints as blank spaces rather than failing.
                Dim licResult As DictionaryCOM.DictionaryCOM = CheckLicenseStatus(tag_, True, True, True, "")
                Dim licCode As String = ""
                Dim licMsg As String = ""
                If licResult IsNot Nothing Then
                    If licResult.Exists("code") Then licCode = CStr(licResult("code"))
                    If licResult.Exists("msg") Then licMsg = CStr(licResult("msg"))
                End If

                ' 7. 构建报告正文
                sb.Add("2、环境信息：")

                ' 7.2 获取办公软件信息和版本
                Dim hostAppName As String = ""
                Dim hostAppVersion As String = ""
                If app IsNot Nothing Then
                    EnvOfficeInfo(app, hostAppName, hostAppVersion)
                End If
                ' A resolved host with an empty version is reported as a detection failure. That
                ' is distinct from no host at all, which is reported as not affecting this check.
                If hostAppVersion <> "" Then
                    sb.Add($"     电脑：{EnvGetOsBrief()}      {hostAppName}版本号：{hostAppVersion}")
                ElseIf app Is Nothing Then
                    sb.Add($"     电脑：{EnvGetOsBrief()}      Excel/WPS：未打开（不影响本次检测）")
                Else
                    sb.Add($"     电脑：{EnvGetOsBrief()}      Excel/WPS：版本探测失败")
                End If
                ' 7.2.1 计算机名称
                Try
                    sb.Add($"     计算机名：{Environment.MachineName}")
                Catch
                End Try

                ' 浏览器版本 + Dll版本（合并一行）
                Dim dllVer As String = EnvDllVersion()
                If dllVer <> "" Then
                    sb.Add($"     浏览器版本：{chromeVersion}         Dll版本：{dllVer}")
                Else
                    sb.Add($"     浏览器版本：{chromeVersion}")
                End If

                ' 7.2.2 installer安装时间（从安装包信息.txt读取）
                Try
                    ' The same install-info file is read by EnvDllVersion. Here the loop does not
                    ' stop at a match, so the last line starting with the install-date label wins,
                    ' whereas EnvDllVersion uses the first build-date line.
                    Dim installInfoFile As String = "C:\.torvevel\xxfile\VelreDex\安装包信息.txt"
                    If File.Exists(installInfoFile) Then
                        Dim installDate As String = ""
                        For Each line As String In File.ReadAllLines(installInfoFile)
                            If line.StartsWith("安装日期:") Then
                                installDate = line.Substring("安装日期:".Length).Trim()
                            End If
                        Next
                        If installDate <> "" Then
                            sb.Add($"     Dll安装时间：{installDate}")
                        End If
                    End If
                Catch
                End Try

                ' 7.2.3 Dll位置信息
                Try
                    Dim execAssembly As Assembly = Assembly.GetExecutingAssembly()
                    Dim dllLocation As String = execAssembly.Location
                    If dllLocation <> "" Then sb.Add($"     Dll位置：{dllLocation}")
                Catch
                End Try

                ' 7.2.4 宿主程序信息
                Try
                    Dim hostAssembly As String = ""
                    Try
                        hostAssembly = Process.GetCurrentProcess().MainModule.ModuleName
                    Catch
                    End Try
                    ' A host process matching the fixed executable name (compared in lower case)
                    ' is printed with fixed casing. Otherwise the workbook name is preferred over
                    ' the process module name, and nothing is printed if both are empty.
                    If hostAssembly.ToLower() = "quabenor.exe" Then
                        sb.Add("     宿主程序：quabeNor.exe")
                    ElseIf wbName <> "" Then
                        sb.Add($"     宿主程序：{wbName}")
                    ElseIf hostAssembly <> "" Then
                        sb.Add($"     宿主程序：{hostAssembly}")
                    End If
                Catch
                End Try

                ' 7.2.5 基础数据表最新版本
                Dim latestBaseSheet As String = EnvLatestBaseDataSheet()
                If latestBaseSheet <> "" Then
                    sb.Add($"     基础数据表：{latestBaseSheet}")
                End If

                ' 7.2.6 检测昕熙助理主目录
                Dim mainDirPath As String = ""
                ' When the helper reports failure, whatever it wrote into mainDirPath is used
                ' directly as the problem text.
                If Not EnvEnsureMainDirs(mainDirPath) Then
                    problems.Add(mainDirPath)
                End If

                ' 7.3 验证许可证
                sb.Add("3、验证结果：")
                Dim validateText As String = $"     {licCode} {licMsg}"
                ' Only the text before the first full-width colon "：" is kept, then a fixed hint
                ' is appended. For a message "A：B" the line becomes "A：" plus that hint. This
                ' applies only when no program form was identified; a caller-supplied tag_ always
                ' counts as validated.
                If Not formValidated AndAlso InStr(licMsg, "不在可用程序范围") > 0 Then
                    validateText = $"     {licMsg.Split(New String() {"："}, StringSplitOptions.RemoveEmptyEntries)(0)}：未验证程序有效性，若需验证请打开程序工作簿窗体进行！"
                End If
                sb.Add(validateText)

                ' 若提示需升级程序工作簿，或测试模式号为13，则提示更新
                If InStr(licMsg, "请升级程序工作簿") > 0 OrElse testModeNo = 13 Then
                    problems.Add("程序工作簿需更新！请至昕熙小助理选择最新版本，执行【下载项目】操作！")
                End If

                ' 8. Chrome 进程检测
                Dim chromeRunning As Boolean = False
                Try
                    ' Detection is by the process name "chrome". If the process list cannot be
                    ' read, Chrome is treated as not running.
                    chromeRunning = Process.GetProcessesByName("chrome").Length > 0
                Catch
                End Try

                ' 9. 检查WPS软件未安装宏插件的问题
                If app IsNot Nothing Then
                    If EnvIsWpsHost(app) Then
                        If EnvDetectWpsVbaState() = 2 Then
                            problems.Add("WPS软件未安装宏插件！")
                        End If
                        ' WPS版本兼容性：Chrome浏览器已运行但控制未就绪
                        If hostAppName = "WPS" AndAlso Not browserAvailable AndAlso chromePath <> "" Then
                            ' 非15374版视为可能不兼容
                            If chromeRunning AndAlso hostAppVersion.IndexOf("15374", StringComparison.Ordinal) < 0 Then
                                wpsVersionCompatibilityWarned = True ' 标记：已给出兼容性提示，后面不再重复
                                problems.Add($"Chrome浏览器已在运行但控制状态为False——您的WPS版本（{hostAppVersion}）可能存在新版兼容性问题，建议重装【15374版WPS】后再试（昕熙小助理【环境配置】页有【安装wps15374版】项）")
                            End If
                        End If
                    End If

                    ' 10. 关闭工作表的模板副本
                    EnvCloseTemplateWorkbooks(app)
                End If

                ' 12. 检查未控制Chrome的原因
                If chromePath <> "" AndAlso Not browserAvailable AndAlso Not wpsVersionCompatibilityWarned Then
                    If chromeRunning Then
                        problems.Add("浏览器已打开，但控制状态为False：请完全退出浏览器，重新打开配置好的Chrome浏览器，再执行验证检测")
                    Else
                        problems.Add("浏览器未打开，控制状态为False：请打开配置好的Chrome浏览器，再执行验证检测")
                    End If
                End If

                ' 14. 问题汇总
                sb.Add("4、问题汇总：")
                If problems.Count > 0 Then
                    sb.Add("     " & String.Join(vbLf & "     ", problems))
                Else
                    sb.Add("     检测通过，未发现运行环境问题")
                End If

                sb.Add("5、是否前往官方网站，查看更多软件更新、操作帮助信息？")

                Dim result As String = String.Join(vbLf, sb.ToArray())

                ' 11. 拷贝到剪贴板
                If toClipboard Then
                    Try
                        Dim clipErr As String = ""
                        Dim ok As Boolean = EnvSetClipboardText(result, clipErr)
                        If Not ok Then
                            DebugLog("[EnvCheck] 剪贴板写入失败: " & clipErr)
                            Console.WriteLine("[EnvCheck] 剪贴板写入失败: " & clipErr)
                        End If
                    Catch ex As Exception
                        DebugLog("[EnvCheck] 剪贴板异常: " & ex.GetType().Name & " - " & ex.Message)
                        Console.WriteLine("[EnvCheck] 剪贴板异常: " & ex.GetType().Name & " - " & ex.Message)
                    End Try
                End If

                Return result
            Catch ex As Exception
                DebugLog("[EnvCheck] " & ex.GetType().Name & ": " & ex.Message)
                Return "环境检测异常：" & ex.Message
            End Try
        End Function


        ''' <summary>
        ''' 解析宿主 Excel/WPS 应用：优先使用传入的wb路径，失败则回退到GetApplication再读ActiveWorkbook
        ''' </summary>
        Private Function EnvResolveApp(wb As Object, ByRef wbName As String) As Object
            wbName = ""
            ' 1) 优先检查 wb（路径字符串/Workbook对象），调用 GetApplication("excel") 获取 Application
            ' Application.Name 返回的是 "Microsoft Excel"，不能反映 WPS，改为取 wb.Name（工作簿名称）
            If wb IsNot Nothing AndAlso Not TypeOf wb Is System.Reflection.Missing Then
                If TypeOf wb Is String Then
                    ' wb 是路径字符串
                    Try
                        Dim xlHelper As New Global.VelreDex.ExcelHelper.ExcelHelper()
                        Dim app As Object = xlHelper.GetApplication("excel")
                        If app IsNot Nothing Then
                            ' 通过 Application 找到 Workbook 对象，取其 Name
                            Try
                                ' The string is used as a key into the host's Workbooks
                                ' collection. If the lookup fails, the raw string itself becomes
                                ' wbName, and the application is still returned.
                                wbName = CStr(app.Workbooks(CStr(wb)).Name)
                            Catch
                                wbName = CStr(wb)  ' 路径解析失败则用路径本身
                            End Try
                            Return app
                        End If
                    Catch
                    End Try
                    ' When a string was given but no application could be obtained, the function
                    ' returns Nothing here. It does not fall through to the active-workbook
                    ' fallback below.
                    Return Nothing
                Else
                    ' wb 是 Workbook 对象，直接取其 Name
                    Try
                        wbName = CStr(wb.Name)
                        ' Late-bound access: any object exposing Name and Application works. An
                        ' object lacking either makes the function return Nothing.
                        Return wb.Application
                    Catch
                        Return Nothing
                    End Try
                End If
            End If

            ' 2) wb 未传入或不可用，回退到 GetApplication 获取 ActiveWorkbook
            Try
                Dim xlHelper As New Global.VelreDex.ExcelHelper.ExcelHelper()
                Dim app As Object = xlHelper.GetApplication("excel")
                If app IsNot Nothing Then
                    Try
                        ' No open workbook, or an error reading it, leaves wbName empty while the
                        ' application is still returned.
                        wbName = CStr(app.ActiveWorkbook.Name)
                    Catch
                        wbName = ""
                    End Try
                End If
                Return app
            Catch
            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' 从激活窗体 Tag 解析产品标识 tag_；支持环境配置窗体特殊处理
        ''' formValidated：找到激活窗体时置为 True
        ''' </summary>
        Private Function EnvResolveTag(wbName As String, ByRef appNameText As String, ByRef formValidated As Boolean) As String
            appNameText = ""
            formValidated = False
            Try
                Dim xlHelper As New Global.VelreDex.ExcelHelper.ExcelHelper()
                Dim activeForm As Object = xlHelper.GetUserForm("", "GetUserForm", wbName, "excel")
                ' With no active form, the tag is empty and formValidated stays False. EnvCheck
                ' then treats an "outside the available program range" message as not yet checked.
                If activeForm Is Nothing OrElse TypeOf activeForm Is System.Reflection.Missing Then Return ""

                Dim formName As String = ""
                Try
                    formName = CStr(activeForm.Name)
                Catch
                End Try

                ' 环境配置窗体用默认tag
                If formName = "环境配置" Then
                    formValidated = True
                    Try
                        appNameText = CStr(activeForm.Controls("appName").Caption)
                    Catch
                    End Try
                    Return "昕熙小助理"
                End If

                ' 用户正在验证某个程序窗体（非环境配置）
                formValidated = True
                Dim wbTag As String = ""
                Try
                    wbTag = CStr(activeForm.Tag)
                Catch
                End Try
                Return wbTag
            Catch
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' 读取Chrome浏览器可执行文件的文件版本号主版本号（如"146"）
        ''' </summary>
        Private Function EnvChromeMajorVersion(chromePath As String) As String
            Try
                If chromePath = "" OrElse Not File.Exists(chromePath) Then Return "未知"
                Dim vi As FileVersionInfo = FileVersionInfo.GetVersionInfo(chromePath)
                ' Only the major part of the file version is reported, e.g. 146.0.x.y gives "146".
                ' A missing file, a zero major part or a read error all give "未知".
                If vi.FileMajorPart > 0 Then
                    Return CStr(vi.FileMajorPart)
                End If
                Return "未知"
            Catch
                Return "未知"
            End Try
        End Function

        ''' <summary>
        ''' 获取DLL编译更新日期（1.yyyy.MMdd.HHmm格式）
        ''' 优先从 C:\.torvevel\xxfile\VelreDex\安装包信息.txt 的"安装包编译日期:"读取；
        ''' 读取失败则从 Assembly.GetExecutingAssembly().Location 读取文件最后修改时间
        ''' </summary>
        Private Function EnvDllVersion() As String
            Try
                ' 1. 从安装包信息.txt读取编译日期
                Dim installInfoFile As String = "C:\.torvevel\xxfile\VelreDex\安装包信息.txt"
                If File.Exists(installInfoFile) Then
                    For Each line As String In File.ReadAllLines(installInfoFile)
                        ' Only the first build-date line is considered; Exit For stops the search
                        ' even if that line fails to parse. Parsing tries the exact "yyyy-MM-dd
                        ' HH:mm:ss" form first, then a current-culture parse.
                        If line.StartsWith("安装包编译日期:") Then
                            Dim buildDateStr As String = line.Substring("安装包编译日期:".Length).Trim()
                            Dim d As DateTime
                            If DateTime.TryParseExact(buildDateStr, "yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.None, d) OrElse DateTime.TryParse(buildDateStr, d) Then
                                ' The date is packed as "1." + year + "." + MMdd + "." + HHmm. For
                                ' example, month 3, day 5 at 14:07 yields the segments "0305" and
                                ' "1407" after the year.
                                Return "1." & d.ToString("yyyy") & "." & d.ToString("MMdd") & "." & d.ToString("HHmm")
                            End If
                            Exit For
                        End If
                    Next
                End If
                ' 2. 从DLL文件最后修改时间读取
                Dim dllPath As String = Assembly.GetExecutingAssembly().Location
                If dllPath <> "" AndAlso File.Exists(dllPath) Then
                    ' The fallback uses the DLL file's local last-write time in the same format.
                    ' That time changes whenever the file is copied or replaced, not only when it
                    ' is built.
                    Dim LastWriteDate As DateTime = File.GetLastWriteTime(dllPath)
                    Return "1." & LastWriteDate.ToString("yyyy") & "." & LastWriteDate.ToString("MMdd") & "." & LastWriteDate.ToString("HHmm")
                End If
                Return ""
            Catch
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' 获取操作系统简要描述（WIN7/WIN8/WIN8.1/WIN10/WIN11）和64/32位信息
        ''' </summary>
        Private Function EnvGetOsBrief() As String
            If _envOsBriefCache IsNot Nothing Then Return _envOsBriefCache

            Dim osName As String = ""
            Dim osArch As String = ""

            Try
                ' Only the first row returned by Win32_OperatingSystem is read. Any WMI failure
                ' leaves both texts empty.
                Using searcher As New ManagementObjectSearcher("SELECT Caption, OSArchitecture FROM Win32_OperatingSystem")
                    Using results As ManagementObjectCollection = searcher.Get()
                    For Each obj As ManagementObject In results
                        If obj("Caption") IsNot Nothing Then osName = obj("Caption").ToString().Trim()
                        If obj("OSArchitecture") IsNot Nothing Then osArch = obj("OSArchitecture").ToString().Trim()
                        obj.Dispose()
                        Exit For
                    Next
                    End Using
                End Using
            Catch
            End Try

            ' 简化操作系统名称
            If osName.Contains("Windows 11") Then
                osName = "WIN11"
            ElseIf osName.Contains("Windows 10") Then
                osName = "WIN10"
            ElseIf osName.Contains("Windows 8.1") Then
                osName = "WIN8.1"
            ElseIf osName.Contains("Windows 8") Then
                osName = "WIN8"
            ElseIf osName.Contains("Windows 7") Then
                osName = "WIN7"
            End If

            ' 简化位数信息（从OSArchitecture字段：如"64-bit"或"32-bit"）
            If osArch.Contains("64") Then
                osArch = "64"
            ElseIf osArch.Contains("32") Then
                osArch = "32"
            Else
                osArch = ""
            End If

            Dim osBrief As String = osName
            If osArch <> "" Then osBrief &= " " & osArch & "位"

            ' Both texts empty, typically after a WMI failure, yields the fixed unknown-system
            ' text. That text is then cached like any other result.
            If osBrief = "" Then osBrief = "未知系统"

            _envOsBriefCache = osBrief
            Return osBrief
        End Function

    End Class
End Namespace
