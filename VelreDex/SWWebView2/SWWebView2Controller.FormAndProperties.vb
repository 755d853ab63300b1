' Provides the controller's settings, form and page operations, each running inside a lambda that
' SafeInvoke or SafeInvokeSub calls with the SWWebView2Core instance. Most lambdas report success
' text through _lastResult and failure text through _lastError, and catch exceptions instead of
' letting them reach the COM caller. SetProperty and GetProperty match the same trimmed,
' lowercased names and aliases, so the two tables must be kept in step. The form methods look for
' _form first and fall back to _defaultForm. The selector methods turn caller arguments into CSS
' selector strings and wrap them in SWWebElementJSWrapper objects that carry the page lookups.
Imports System.IO
Imports System.Windows.Forms
Imports VelreDex.RegexCOM
Imports VelreDex.JsonCOM
Imports VelreDex.ListCOM
Imports VelreDex.DictionaryCOM
Imports Microsoft.Web.WebView2.Core

Namespace SWWebView2
    Partial Public Class SWWebView2Controller

        ''' <summary>
        ''' Chooses how the page handles PDFs: 0 restores default download handling, 1 forces
        ''' downloads into a folder, and 2 injects a click interceptor. The Boolean from SafeInvoke
        ''' is discarded, so callers learn the outcome only by reading _lastResult or _lastError.
        ''' </summary>
        Private Sub PDFBehavior(ByVal bhv As Integer)
            SafeInvoke(Of Boolean)(Function(core As SWWebView2Core)
                                         Try
                                             ' 获取下载目录
                                             Dim downloadPath As String = core.Core.Profile.DefaultDownloadFolderPath
                                             ' The profile may report no download folder, so the
                                             ' path falls back to the user profile plus
                                             ' "\Downloads\". For example, C:\Users\x gives
                                             ' C:\Users\x\Downloads\.
                                             If String.IsNullOrEmpty(downloadPath) Then
                                                 downloadPath = System.Environment.GetFolderPath(Environment.SpecialFolder.UserProfile) & "\Downloads\"
                                             End If

                                             Select Case bhv
                                                 ' Mode 0 sends the CDP "default" behavior, which
                                                 ' undoes an earlier mode 1 "allow" setting.
                                                 Case 0
                                                     ' 将PDF设置为正常文件模式（内置查看器）
                                                     core.CallCdp("Browser.setDownloadBehavior", "{""behavior"":""default""}")
                                                     _lastResult = "PDF 设置为内置查看器模式"

                                                 Case 1
                                                     ' 将PDF设置为强制下载文件
                                                     System.IO.Directory.CreateDirectory(downloadPath)
                                                     ' The JSON parameter string is built by hand, so
                                                     ' each backslash is doubled to keep the path a valid
                                                     ' JSON string. For example, C:\Users\x\Downloads\ is
                                                     ' sent as C:\\Users\\x\\Downloads\\.
                                                     Dim setDownload As String = "{""behavior"":""allow"",""downloadPath"":""" & downloadPath.Replace("\", "\\") & """}"
                                                     core.CallCdp("Browser.setDownloadBehavior", setDownload)
                                                     _lastResult = "PDF 设置为强制下载模式，目录: " & downloadPath

                                                 Case 2
                                                     ' 将PDF作为消息对象传给VBA（拦截下载链接点击，发送消息到VBA）
                                                     ' 1. 注入JS拦截PDF链接点击
                                                     Dim jsIntercept As String = "if(!window.__pdfInterceptorInstalled){ window.__pdfInterceptorInstalled=true; document.addEventListener('click',function(e){ var t=e.target.closest('a'); if(t&&t.href&&/\.pdf($|\?)/i.test(t.href)){ e.preventDefault(); if(window.chrome&&window.chrome.webview){ window.chrome.webview.postMessage({type:'PDF_LINK',url:t.href,filename:t.getAttribute('download')||t.href.split('/').pop()}); } } },true); }"
                                                     core.ExecuteJS(jsIntercept)
                                                     _lastResult = "PDF 设置为 VBA 拦截模式"

                                                 ' Any other integer leaves the download behavior
                                                 ' unchanged and records only an error.
                                                 Case Else
                                                     _lastError = "无效的 PDF 模式: " & bhv
                                                     Return False
                                             End Select

                                             Return True
                                         Catch ex As Exception
                                             ' Failures from CreateDirectory, CallCdp or ExecuteJS
                                             ' end up here, so mode 1 may have created the folder
                                             ' before the CDP call fails.
                                             _lastError = "设置 PDF 行为失败: " & ex.Message
                                             Return False
                                         End Try
                                     End Function)
        End Sub

        ''' <summary>
        ''' 设置WebView2控件属性的通用方法
        ''' <para>根据属性名设置不同的配置，配置在所有WebView2上立即生效</para>
        ''' <para>支持的属性名（及缩写）：</para>
        ''' <para>- contextmenu / aredefaultcontextmenusenabled : 是否启用默认上下文菜单（值: True/False）</para>
        ''' <para>- script / isscriptenabled : 是否启用JavaScript（值: True/False）</para>
        ''' <para>- devtools / aredevtoolsenabled : 是否启用开发者工具（值: True/False）</para>
        ''' <para>- errorpage / builtinerrorpage / isbuiltinerrorenabled : 是否启用内置错误页面（值: True/False）</para>
        ''' <para>- zoom / iszoomcontrolenabled : 是否启用缩放控制（值: True/False）</para>
        ''' <para>- statusbar / isstatusbarenabled : 是否启用状态栏（值: True/False）</para>
        ''' <para>- autofill / isgeneralautofillenabled : 是否启用自动填充（值: True/False）</para>
        ''' <para>- passwordsave / ispasswordautosaveenabled : 是否启用密码自动保存（值: True/False）</para>
        ''' <para>- webmessage / iswebmessageenabled : 是否启用WebMessage功能（值: True/False）</para>
        ''' <para>- useragent / ua : User Agent字符串（值: String）</para>
        ''' <para>- downloadpath / defaultdownloadfolderpath : 默认下载文件夹路径（字符串）</para>
        ''' <para>- colorscheme / preferredcolorscheme : 首选颜色方案（0=Auto, 1=Light, 2=Dark）</para>
        ''' </summary>
        ''' <param name="propName">属性名（不区分大小写）</param>
        ''' <param name="value">属性值</param>
        ''' <returns>是否成功设置</returns>
        Public Function SetProperty(ByVal propName As String, ByVal value As Object) As Boolean Implements ISWWebView2Controller.SetProperty
            ' Applies one setting to the core that SafeInvoke supplies. On success _lastResult is
            ' set, and on a bad name, bad value or exception _lastError is set and False is
            ' returned.
            Return SafeInvoke(Of Boolean)(Function(core)
                                                Try
                                                    ' Only Nothing or "" is rejected here. A
                                                    ' whitespace-only name passes this check, becomes ""
                                                    ' after trimming, and is refused by Case Else.
                                                    If String.IsNullOrEmpty(propName) Then
                                                        _lastError = "属性名不能为空"
                                                        Return False
                                                    End If

                                                    ' The name is normalised once, so " Script " and
                                                    ' "SCRIPT" both hit the "script" case.
                                                    Dim name As String = propName.Trim().ToLower()

                                                    Select Case name
                                                        Case "contextmenu", "aredefaultcontextmenusenabled"
                                                            ' The Boolean settings all go through CBool. The
                                                            ' strings "True"/"False" and any number work
                                                            ' (nonzero means True), while text such as "yes"
                                                            ' throws InvalidCastException and is reported by the
                                                            ' Catch block.
                                                            core.Core.Settings.AreDefaultContextMenusEnabled = CBool(value)

                                                        Case "script", "isscriptenabled"
                                                            core.Core.Settings.IsScriptEnabled = CBool(value)

                                                        Case "devtools", "aredevtoolsenabled"
                                                            core.Core.Settings.AreDevToolsEnabled = CBool(value)

                                                        Case "errorpage", "builtinerrorpage", "isbuiltinerrorenabled"
                                                            core.Core.Settings.IsBuiltInErrorPageEnabled = CBool(value)

                                                        Case "zoom", "iszoomcontrolenabled"
                                                            core.Core.Settings.IsZoomControlEnabled = CBool(value)

                                                        Case "statusbar", "isstatusbarenabled"
                                                            core.Core.Settings.IsStatusBarEnabled = CBool(value)

                                                        Case "autofill", "isgeneralautofillenabled"
                                                            core.Core.Settings.IsGeneralAutofillEnabled = CBool(value)

                                                        Case "passwordsave", "ispasswordautosaveenabled"
                                                            core.Core.Settings.IsPasswordAutosaveEnabled = CBool(value)

                                                        Case "webmessage", "iswebmessageenabled"
                                                            core.Core.Settings.IsWebMessageEnabled = CBool(value)

                                                        Case "ua", "useragent"
                                                            ' CStr passes the value through as text with no
                                                            ' checks, and the new agent string is assigned
                                                            ' directly to the core's settings.
                                                            core.Core.Settings.UserAgent = CStr(value)

                                                        Case "downloadpath", "defaultdownloadfolderpath"
                                                            Dim path As String = CStr(value)
                                                            ' 确保目录存在
                                                            System.IO.Directory.CreateDirectory(path)
                                                            core.Core.Profile.DefaultDownloadFolderPath = path

                                                        Case "colorscheme", "preferredcolorscheme"
                                                            ' CInt rounds before the enum cast, so 1.6 becomes 2
                                                            ' (Dark) and 0.5 becomes 0 (Auto) through banker's
                                                            ' rounding. CType does not check that the number
                                                            ' names a defined member.
                                                            core.Core.Profile.PreferredColorScheme = CType(CInt(value), CoreWebView2PreferredColorScheme)

                                                        Case Else
                                                            ' The message quotes the caller's original spelling,
                                                            ' not the trimmed, lowercased one.
                                                            _lastError = "不支持的属性名: " & propName
                                                            Return False
                                                    End Select

                                                    ' The value is echoed through CStr, so a Boolean
                                                    ' True shows as "True" in the result text.
                                                    _lastResult = "属性 [" & propName & "] 已设置为: " & CStr(value)
                                                    Return True
                                                Catch ex As Exception
                                                    _lastError = "设置属性失败: " & ex.Message
                                                    Return False
                                                End Try
                                            End Function)
        End Function

        ''' <summary>
        ''' 获取WebView2控件属性的通用方法
        ''' <para>返回第一个可用WebView2的当前属性值</para>
        ''' <para>支持的属性名（及缩写）返回值：</para>
        ''' <para>- contextmenu / aredefaultcontextmenusenabled : Boolean</para>
        ''' <para>- script / isscriptenabled : Boolean</para>
        ''' <para>- devtools / aredevtoolsenabled : Boolean</para>
        ''' <para>- errorpage / builtinerrorpage / isbuiltinerrorenabled : Boolean</para>
        ''' <para>- zoom / iszoomcontrolenabled : Boolean</para>
        ''' <para>- statusbar / isstatusbarenabled : Boolean</para>
        ''' <para>- autofill / isgeneralautofillenabled : Boolean</para>
        ''' <para>- passwordsave / ispasswordautosaveenabled : Boolean</para>
        ''' <para>- webmessage / iswebmessageenabled : Boolean</para>
        ''' <para>- useragent / ua : String</para>
        ''' <para>- downloadpath / defaultdownloadfolderpath : String</para>
        ''' <para>- colorscheme / preferredcolorscheme : Integer (0=Auto, 1=Light, 2=Dark)</para>
        ''' </summary>
        ''' <param name="propName">属性名（不区分大小写）</param>
        ''' <returns>属性值，失败返回Nothing</returns>
        Public Function GetProperty(ByVal propName As String) As Object Implements ISWWebView2Controller.GetProperty
            ' Reads one setting from the core that SafeInvoke supplies. It returns Nothing on an
            ' empty name, an unknown name or an exception. Only the last two set _lastError, so an
            ' empty name fails without any message.
            Return SafeInvoke(Of Object)(Function(core)
                                               Try
                                                   If String.IsNullOrEmpty(propName) Then
                                                       Return Nothing
                                                   End If

                                                   Dim name As String = propName.Trim().ToLower()
                                                   ' Result is filled by exactly one Select case. Every
                                                   ' unmatched name returns early, so this variable is
                                                   ' never returned as Nothing for a known name unless
                                                   ' the setting itself is Nothing.
                                                   Dim result As Object = Nothing

                                                   Select Case name
                                                       Case "contextmenu", "aredefaultcontextmenusenabled"
                                                           ' Boolean settings come back boxed as Boolean, so
                                                           ' COM callers receive a real True/False rather than
                                                           ' text.
                                                           result = core.Core.Settings.AreDefaultContextMenusEnabled

                                                       Case "script", "isscriptenabled"
                                                           result = core.Core.Settings.IsScriptEnabled

                                                       Case "devtools", "aredevtoolsenabled"
                                                           result = core.Core.Settings.AreDevToolsEnabled

                                                       Case "errorpage", "builtinerrorpage", "isbuiltinerrorenabled"
                                                           result = core.Core.Settings.IsBuiltInErrorPageEnabled

                                                       Case "zoom", "iszoomcontrolenabled"
                                                           result = core.Core.Settings.IsZoomControlEnabled

                                                       Case "statusbar", "isstatusbarenabled"
                                                           result = core.Core.Settings.IsStatusBarEnabled

                                                       Case "autofill", "isgeneralautofillenabled"
                                                           result = core.Core.Settings.IsGeneralAutofillEnabled

                                                       Case "passwordsave", "ispasswordautosaveenabled"
                                                           result = core.Core.Settings.IsPasswordAutosaveEnabled

                                                       Case "webmessage", "iswebmessageenabled"
                                                           result = core.Core.Settings.IsWebMessageEnabled

                                                       Case "ua", "useragent"
                                                           result = core.Core.Settings.UserAgent

                                                       Case "downloadpath", "defaultdownloadfolderpath"
                                                           result = core.Core.Profile.DefaultDownloadFolderPath

                                                       Case "colorscheme", "preferredcolorscheme"
                                                           ' The enum is converted to Integer so callers get
                                                           ' the same 0/1/2 numbers that SetProperty accepts.
                                                           result = CInt(core.Core.Profile.PreferredColorScheme)

                                                       Case Else
                                                           _lastError = "不支持的属性名: " & propName
                                                           Return Nothing
                                                   End Select

                                                   Return result
                                               Catch ex As Exception
                                                   _lastError = "获取属性失败: " & ex.Message
                                                   Return Nothing
                                               End Try
                                           End Function)
        End Function

        ''' <summary>
        ''' 获取窗体上所有控件的信息（控件树结构）
        ''' <para>返回控件信息列表（ListCOM，每项为DictionaryCOM），包含窗体和所有子控件的属性</para>
        ''' <para>每个控件包含：Name, Type, Text, TabIndex, Width, Height, Left, Top, Enabled, Visible等基础属性</para>
        ''' <para>特定控件类型还包含类型专属属性（如TextBox的Multiline、ComboBox的ItemsCount等）</para>
        ''' </summary>
        ''' <param name="includeAll">是否包含WebView2控件及其子控件，默认True</param>
        ''' <returns>控件信息列表，窗体不存在返回Nothing</returns>
        Public Function GetFormControlsInfo(Optional ByVal includeAll As Boolean = True) As Object Implements ISWWebView2Controller.GetFormControlsInfo
            ' Walks the form's control tree breadth-first and returns a ListCOM of DictionaryCOM
            ' entries. Every dictionary value is a string, including numbers and Booleans. Unlike
            ' the property methods, there is no Try block, so an exception here is not turned into
            ' _lastError.
            Return SafeInvoke(Of Object)(Function(core)
                                               Dim info As New ListCOM.ListCOM()
                                               ' _form is preferred over _defaultForm. When neither
                                               ' exists, the method returns Nothing without setting
                                               ' _lastError or _lastResult.
                                               Dim f As SWWebView2Form = If(_form, _defaultForm)
                                               If f Is Nothing Then Return Nothing

                                               ' 遍历控件树（BFS）
                                               Dim queue As New Queue(Of Control)()
                                               ' The form itself is the first entry in the list.
                                               queue.Enqueue(f)

                                               ' Queue order makes the list level by level. For a
                                               ' form with a Panel and a Button, where the Panel
                                               ' holds a TextBox, the order is form, Panel, Button,
                                               ' TextBox, following each Controls collection's own
                                               ' order.
                                               While queue.Count > 0
                                                   Dim ctrl As Control = queue.Dequeue()

                                                   ' 不包含所有控件时，跳过WebView2控件及其子控件
                                                   If Not includeAll AndAlso TypeOf ctrl Is Microsoft.Web.WebView2.WinForms.WebView2 Then
                                                       ' Continue skips both the dictionary and the child
                                                       ' enqueueing below, so with includeAll False the
                                                       ' WebView2 control and all its descendants are left
                                                       ' out.
                                                       Continue While
                                                   End If

                                                   Dim dict As New DictionaryCOM.DictionaryCOM()

                                                   ' 基础属性
                                                   dict("Name") = ctrl.Name
                                                   ' FullName gives the namespace-qualified type, such
                                                   ' as System.Windows.Forms.Button, so callers can
                                                   ' tell apart same-named types.
                                                   dict("Type") = ctrl.GetType().FullName
                                                   dict("Text") = ctrl.Text
                                                   ' Numbers are stored with ToString, so callers get
                                                   ' text such as "120". Booleans become "True" or
                                                   ' "False".
                                                   dict("TabIndex") = ctrl.TabIndex.ToString()
                                                   dict("Width") = ctrl.Width.ToString()
                                                   dict("Height") = ctrl.Height.ToString()
                                                   dict("Left") = ctrl.Left.ToString()
                                                   dict("Top") = ctrl.Top.ToString()
                                                   dict("Enabled") = ctrl.Enabled.ToString()
                                                   dict("Visible") = ctrl.Visible.ToString()

                                                   ' 字体信息
                                                   If ctrl.Font IsNot Nothing Then
                                                       ' When Font is Nothing, the three font keys are
                                                       ' still written as empty strings so every entry has
                                                       ' the same keys.
                                                       dict("FontName") = ctrl.Font.Name
                                                       dict("FontSize") = ctrl.Font.Size.ToString()
                                                       dict("FontBold") = ctrl.Font.Bold.ToString()
                                                   Else
                                                       dict("FontName") = ""
                                                       dict("FontSize") = ""
                                                       dict("FontBold") = ""
                                                   End If

                                                   ' 控件类型专属属性
                                                   If TypeOf ctrl Is TextBoxBase Then
                                                       ' The TypeOf check above makes this narrowing
                                                       ' assignment succeed. The branches are exclusive, so
                                                       ' a control gets at most one group of type-specific
                                                       ' keys.
                                                       Dim txtBase As TextBoxBase = ctrl
                                                       dict("Multiline") = txtBase.Multiline.ToString()
                                                       dict("ReadOnly") = txtBase.ReadOnly.ToString()
                                                   ElseIf TypeOf ctrl Is ComboBox Then
                                                       Dim cmb As ComboBox = ctrl
                                                       dict("DropDownStyle") = cmb.DropDownStyle.ToString()
                                                       dict("ItemsCount") = cmb.Items.Count.ToString()
                                                   ElseIf TypeOf ctrl Is ButtonBase Then
                                                       ' ButtonBase covers Button, CheckBox and
                                                       ' RadioButton, so all three report FlatStyle.
                                                       Dim btn As ButtonBase = ctrl
                                                       dict("FlatStyle") = btn.FlatStyle.ToString()
                                                   ElseIf TypeOf ctrl Is WebBrowser Then
                                                       ' 兼容旧的WebBrowser
                                                       Dim wb As WebBrowser = ctrl
                                                       ' A WebBrowser that has not loaded anything has a
                                                       ' Nothing Url, which is stored as "".
                                                       dict("Url") = If(wb.Url Is Nothing, "", wb.Url.ToString())
                                                   End If

                                                   ' The entry is added before its children are queued,
                                                   ' which keeps parents ahead of their descendants in
                                                   ' the list.
                                                   info.Add(dict)

                                                   ' 子控件入队
                                                   For Each child As Control In ctrl.Controls
                                                       queue.Enqueue(child)
                                                   Next
                                               End While

                                               ' The count includes the form entry itself.
                                               _lastResult = "GetFormControlsInfo: 获取 " & info.Count & " 个控件"
                                               Return info
                                           End Function)
        End Function

        ''' <summary>
        ''' 显示窗体
        ''' </summary>
        Public Sub ShowForm() Implements ISWWebView2Controller.ShowForm
            ' The form is resolved on the calling thread before marshaling. RevealWindow also lifts
            ' the hide-on-first-show of a form opened hidden, which a plain Show leaves hidden. Any
            ' exception inside it is swallowed, so the caller gets no signal.
            Dim f As SWWebView2Form = If(_form, _defaultForm)
            SafeInvokeSub(Sub(core)
                           Try
                               f.RevealWindow()
                           Catch
                           End Try
                       End Sub)
        End Sub

        ''' <summary>
        ''' 隐藏窗体
        ''' <para>使用Hide()隐藏窗体但不销毁；可用 ShowForm 重新显示</para>
        ''' </summary>
        Public Sub HideForm() Implements ISWWebView2Controller.HideForm
            ' The form is resolved inside the lambda here, unlike ShowForm. A missing or disposed
            ' form makes the call a silent no-op.
            SafeInvokeSub(Sub(core)
                           Try
                               Dim f As SWWebView2Form = If(_form, _defaultForm)
                               If f Is Nothing OrElse f.IsDisposed Then Return
                               ' Hide keeps the form and its WebView2 alive, so ShowForm can
                               ' reveal the same page state again.
                               f.Hide()
                           Catch
                           End Try
                       End Sub)
        End Sub

        ''' <summary>
        ''' 关闭窗体
        ''' </summary>
        Public Sub CloseForm() Implements ISWWebView2Controller.CloseForm
            SafeInvokeSub(Sub(core)
                           Try
                               ' Unlike CloseFormAsync, the form is looked up inside the lambda. A
                               ' missing form throws NullReferenceException, which the empty Catch
                               ' swallows.
                               Dim f As SWWebView2Form = If(_form, _defaultForm)
                               f.CloseForm()
                           Catch
                           End Try
                       End Sub)
        End Sub

        ''' <summary>
        ''' All the work is delegated to BringToFront, so changes to how the window is raised belong
        ''' there.
        ''' </summary>
        Public Sub SetForegroundWindow() Implements ISWWebView2Controller.SetForegroundWindow
            ' BringToFront reveals the window and raises it above the others on the form's thread.
            BringToFront()
        End Sub

        ''' <summary>
        ''' 关闭窗体
        ''' </summary>
        Public Sub CloseFormAsync() Implements ISWWebView2Controller.CloseFormAsync
            ' The form is resolved on the calling thread before SafeInvokeSub, as in ShowForm. The
            ' close itself is the same CloseForm call that CloseForm makes.
            Dim f As SWWebView2Form = If(_form, _defaultForm)
            SafeInvokeSub(Sub(core)
                           Try
                               f.CloseForm()
                           Catch
                           End Try
                       End Sub)
        End Sub

        ''' <summary>
        ''' 导航到指定URL并返回页面控制权
        ''' <para>路径必须包含协议前缀，如果页面/窗体处于隐藏状态则立刻返回</para>
        ''' <para>URL为空则返回</para>
        ''' <para>控件/窗体已关闭则返回False</para>
        ''' </summary>
        ''' <param name="url">要导航到的URL地址</param>
        ''' <param name="delayMS">追加的延时毫秒数，为额外附加到自动估算的延时之上</param>
        ''' <param name="ResourceTimeoutMS">等待文件资源加载超时毫秒数，为计算总超时的因子</param>
        ''' <returns>传入的URL为空字符串返回False，是完整的URL格式返回True，其他默认返回False</returns>
        Public Function NavigateAsync(ByVal url As String, ByVal delayMS As Single, ByVal ResourceTimeoutMS As Integer) As Boolean Implements ISWWebView2Controller.NavigateAsync
            ' Passes the URL and both timing values straight to core.Navigate, with "" as the
            ' fourth argument, and returns its Boolean unchanged.
            Return SafeInvoke(Of Boolean)(Function(core) core.Navigate(url, delayMS, ResourceTimeoutMS, ""))
        End Function

        ''' <summary>
        ''' 重新加载
        ''' <para> 重新加载，如果Cookie已更改则调用 New 标志，并处理视为重新导航，而不是刷新
        ''' </para>
        ''' </summary>
        ''' <param name="New">设置导航的加载方式状态</param>
        ''' <returns>重置失败返回 False，包括控件关闭，发生错误，未知错误返回 True</returns>
        Public Function ReloadAsync(ByVal [New] As Boolean) As Boolean Implements ISWWebView2Controller.ReloadAsync
            ' The flag is passed straight to core.Reload, and its result is returned as is.
            Return SafeInvoke(Of Boolean)(Function(core) core.Reload([New]))
        End Function

        ''' <summary>
        ''' 获取完整页面的html并保存到文件
        ''' </summary>
        ''' <param name="path">保存路径，为空则保存到临时目录</param>
        ''' <param name="mode">保存模式</param>
        ''' <returns>保存的文件路径</returns>
        Public Function GetHtmlAsync(ByVal path As String, ByVal mode As String) As String Implements ISWWebView2Controller.GetHtmlAsync
            ' The generic type is inferred as String from the returned path. There is no Try
            ' block, so errors from GetHtml or the file write are not caught here.
            Return SafeInvoke(Function(core)
                                    Dim html As String = core.GetHtml()
                                    ' With no path given, a file named SWPage_ plus a
                                    ' yyyyMMdd_HHmmss timestamp is created in the temp folder. Two
                                    ' calls in the same second produce the same name, and
                                    ' WriteAllText overwrites the earlier file.
                                    If String.IsNullOrEmpty(path) Then
                                        path = System.IO.Path.Combine(
                                            System.IO.Path.GetTempPath(),
                                            "SWPage_" & DateTime.Now.ToString("yyyyMMdd_HHmmss") & ".html"
                                        )
                                    End If
                                    If mode = "mhtml" Then
                                        File.WriteAllText(path, html, System.Text.Encoding.UTF8)
                                    Else
                                        File.WriteAllText(path, html, System.Text.Encoding.UTF8)
                                    End If
                                    ' Returns the path that was written, whether the caller
                                    ' supplied it or it was generated above.
                                    Return path
                                End Function)
        End Function

        ''' <summary>
        ''' The eight arguments are passed unchanged to core.GetDefaultSelector, which builds one
        ''' selector string. A wrapper around that selector then supplies the element collection
        ''' through FindAll.
        ''' </summary>
        Public Function GetDefaultSelectorAll(ByVal wildcard As String, ByVal tagname As String, ByVal pos As Integer, ByVal using_find As Integer, ByVal using_nv As Integer, ByVal selvalue As String, ByVal ispattern As Integer, ByVal filter As String) As IJSWebElementCollection Implements ISWWebView2Controller.GetDefaultSelectorAll
            Return SafeInvoke(Of IJSWebElementCollection)(Function(core)
                                                                Dim selector As String = core.GetDefaultSelector(
                                    wildcard, tagname, pos, using_find, using_nv, selvalue, ispattern, filter)
                                                                Dim webElement As New SWWebElementJSWrapper(Me, selector)
                                                                Return webElement.FindAll("")
                                                            End Function
            )
        End Function

        Public Function GetDefaultSelectorByName(ByVal nametext As String) As IJSWebElement Implements ISWWebView2Controller.GetDefaultSelectorByName
            Return SafeInvoke(Of IJSWebElement)(Function(core)
                                                      ' The name is passed through EscapeJS because it
                                                      ' sits inside single quotes in the attribute
                                                      ' selector. For example, "q" gives [name='q'].
                                                      Dim colon As String = "[name='" & EscapeJS(nametext) & "']"
                                                      Return New SWWebElementJSWrapper(Me, colon)
                                                  End Function)
        End Function

    End Class

End Namespace
