' Drives business-form pages over a browser connection and exposes form operations as COM methods.
' Each public swForm* method first confirms the connection and switches into the visible named
' iframe. It then takes an IFormQuery from a lock-guarded cache keyed by target, frame and
' resolved form selector. The caller's field name is turned into a real field name through the
' user table, then the built-in table, then the learned DOM cache, then a label probe. The call
' then goes to the autocompleter, hidden, radio or generic FormQuery path according to the element
' kind. Status text for callers is left in _pubInfo.
Imports VelreDex.DictionaryCOM
Imports Newtonsoft.Json
Imports System.Runtime.InteropServices

Imports System.Net.Http
Imports Newtonsoft.Json.Linq
Imports System.Net.Sockets
Imports WebSocket4Net
Imports System.Drawing
Imports System.Drawing.Imaging
Imports SD = System.Drawing
Imports System.Threading
Imports System.Collections.Concurrent

Namespace CDPWebSocket
    Partial Public Class CDPWebSocket

        ' ══════════════════════════════════════════════════════════════
        ' swFormXxx：业务表单操作的 ActiveX 门面
        '
        '   - 元件级 COM API 包装：
        '       swFormUse(mode, timeout)         基本/高级查询界面切换
        '       swForm(formSel)                  取（缓存）IFormQuery，供通用能力复用
        '       swFormField(field, value)        填写字段（标准 / autocompleter / hidden）
        '       swFormPick(field, optionText)    下拉 / 自动完成 / 单选按钮
        '       swFormValue(field)               取值
        '       swFormClear(field)               清空
        '       swFormContext                    返回字典：menuId/bizKey/frameUrl/formId/formMode/fieldCount
        '
        ' ── 字段名解析 ────────────────────────
        '   ① 用户覆盖（_swFormAliasUser）
        '   ② 内置别名（_swFormAliasBuiltIn）
        '   ④ 自学习 DOM 缓存（_swFormAliasDomCache），未命中时按标签探测并回填
        '   都没有 → 原样交 FormQuery 定位
        ' ══════════════════════════════════════════════════════════════

        ' ②内置别名表
        ' 格式："业务键关键词|用户传的别名" → 该类界面的数据库字段名

        ' ①用户覆盖表（进程内）

        ' ④ 自学习回填缓存（进程内）："业务键|别名" → 字段名（DOM 探测命中后回填）


#Region "swFormXxx：radio 单选择（operateDate 等）"
        ''' <summary>
        ''' 界面 radio 单选择：按 name + 可见文本点选一个，等效人工点击。
        ''' operateDate：当天/本周/本月/三个月/六个月/十二个月 ← value 1..6。
        ''' </summary>
        Private Function SwFormPickRadio(formSel As String, ByVal [field] As String, ByVal optionText As String) As Boolean
            ' Returns True only when the in-page script reports 'ok'. Every other outcome,
            ' including exceptions on this side, logs and returns False.
            Try
                '  operateDate 锁死 value（坑 12）：当天/本周/本月/三个月/六个月/十二个月 → 1..6
                '  也允许用户直接传数字 1..6
                Dim valueMap As String = ""
                ' Only a field named operateDate (any letter case) gets a value mapping, from the
                ' trimmed optionText. For example, '三个月' or '4' gives valueMap '4'. Any other
                ' field or text leaves valueMap as '', which turns off the script's value pass.
                If [field].Equals("operateDate", StringComparison.OrdinalIgnoreCase) Then
                    Select Case optionText.Trim()
                        Case "当天", "今日", "1" : valueMap = "1"
                        Case "本周", "本周内", "2" : valueMap = "2"
                        Case "本月", "3" : valueMap = "3"
                        Case "三个月", "4" : valueMap = "4"
                        Case "六个月", "5" : valueMap = "5"
                        Case "十二个月", "6" : valueMap = "6"
                    End Select
                End If
                ' 按 name 取 radio 组、按可见文本匹配选（文本为主；取不到时才按 value 查 map）
                Dim script As String =
                    "(function(){try{" &
                    "var base=document.querySelector(" & JsonConvert.ToString(formSel) & ");if(!base)return 'notfound';" &
                    "var f=" & JsonConvert.ToString([field]) & ";var t=" & JsonConvert.ToString(optionText.Trim().ToLower()) & ";var vm=" & JsonConvert.ToString(valueMap) & ";" &
                    "var radios=base.querySelectorAll('input[type=""radio""][name=""'+f+'""]');if(radios.length===0)return 'notfound';" &
                    "function txtOf(el){" &
                    "  var parts=[];" &
                    "  var sib=el.nextElementSibling;" &
                    "  while(sib){var tg=(sib.tagName||'').toLowerCase();" &
                    "    if(tg==='i'||tg==='label'||tg==='span')parts.push((sib.textContent||'').trim());" &
                    "    else if(sib.tagName && sib.tagName.toLowerCase()==='input' && sib.type==='radio')break;" &
                    "    sib=sib.nextElementSibling;}" &
                    "  var lbl=document.querySelector('label[for=""'+el.id+'""]');" &
                    "  if(lbl)parts.push((lbl.textContent||'').trim());" &
                    "  var p=el.parentElement;" &
                    "  if(p&&(p.tagName||'').toLowerCase()==='span')parts.push((p.textContent||'').trim());" &
                    "  return parts.join(' ').toLowerCase();}" &
                    "var hit=null;" &
                    "for(var i=0;i<radios.length;i++){" &
                    "  if(radios[i].offsetParent===null)continue;" &
                    "  var tx=txtOf(radios[i]);" &
                    "  if(tx===t||(' ' +tx+' ').indexOf(' '+t+' ')>-1){hit=radios[i];break;}" &
                    "}" &
                    "if(!hit){for(var j=0;j<radios.length;j++){" &
                    "  if(radios[j].offsetParent===null)continue;" &
                    "  if(txtOf(radios[j]).indexOf(t)>-1){hit=radios[j];break;}}}" &
                    "if(!hit&&vm!==''){for(var k=0;k<radios.length;k++){" &
                    "  if(radios[k].value===vm){hit=radios[k];break;}}}" &
                    "if(!hit)return 'nomatch';" &
                    "if(!hit.checked)hit.click();return hit.checked?'ok':'fail';}catch(e){return 'err:'+e.message;}})()"
                ' The script looks for radios named field inside formSel only. txtOf joins the
                ' text of the following i/label/span siblings up to the next radio, a
                ' label[for=id] and a parent span, then lowercases it. The first pass looks for
                ' exact or whole-word matches, using space padding so that 'a' matches 'a b' but
                ' not 'ab'. The second pass accepts any substring. Both passes skip radios with a
                ' null offsetParent, which are hidden. The last pass compares value against
                ' valueMap and does not check visibility. A radio is clicked only if it is not
                ' already checked.
                Dim r As String = ExecuteScript(script, Nothing, 3000, False)
                ' Script errors come back as 'err:'+message from the in-page catch and land in
                ' Case Else along with any unexpected text.
                Select Case r
                    Case "ok"
                        _pubInfo = $"radio[{[field]}] 已选中 '{optionText}'"
                        Return True
                    Case "nomatch"
                        _pubInfo = $"radio[{[field]}] 未找到匹配项 '{optionText}'（可见项文本与值映射均未命中）"
                    Case "notfound"
                        _pubInfo = $"radio[{[field]}] 未找到 name={[field]} 的 radio 组"
                    Case "fail"
                        _pubInfo = $"radio[{[field]}] 点击后 checked 未生效"
                    Case Else
                        _pubInfo = $"radio[{[field]}] 异常: {r}"
                End Select
                DebugLog("[SwFormPickRadio] " & _pubInfo)
                Return False
            Catch ex As Exception
                DebugLog($"[SwFormPickRadio] 异常: {ex.Message}")
                Return False
            End Try
        End Function
#End Region

#Region "swFormXxx：hidden 隐藏域赋值"
        ''' <summary>
        ''' hidden 不可见且无焦点/选择事件，不能靠模拟键入赋值，必须赋值+派发 input/change
        ''' （系统 JS 靠这两个事件监听）。
        ''' </summary>
        Private Function SwFormSetHidden(formSel As String, ByVal [field] As String, ByVal value As String) As Boolean
            ' Finds the element by id, escaped with CSS.escape, and falls back to the name
            ' attribute. The value is written through the HTMLInputElement prototype setter, so
            ' any value setter on the element itself is bypassed. Bubbling input and change events
            ' follow. A missing form, a missing element or a script error all give '0', which
            ' means False.
            Try
                Dim script As String =
                    "(function(){try{" &
                    "var base=document.querySelector(" & JsonConvert.ToString(formSel) & ");if(!base)return '0';" &
                    "var el=base.querySelector('#'+CSS.escape(" & JsonConvert.ToString([field]) & "));" &
                    "if(!el){el=base.querySelector('[name=""'+" & JsonConvert.ToString([field]) & "+'""]');}" &
                    "if(!el)return '0';" &
                    "var sv=Object.getOwnPropertyDescriptor(window.HTMLInputElement.prototype,'value').set;" &
                    "sv.call(el," & JsonConvert.ToString(value) & ");" &
                    "el.dispatchEvent(new Event('input',{bubbles:true}));el.dispatchEvent(new Event('change',{bubbles:true}));" &
                    "return '1';}catch(e){return '0';}})()"
                Dim r As String = ExecuteScript(script, Nothing, 3000, False)
                ' Only the exact string '1' counts as success.
                Return r = "1"
            Catch ex As Exception
                DebugLog($"[SwFormSetHidden] 异常: {ex.Message}")
                Return False
            End Try
        End Function
#End Region

#Region "swFormXxx：别名解析（①用户表 / ②内置表 / ④自学习回填）"
        ''' <summary>
        ''' 把用户传的 fieldOrAlias 解析成真实字段名。
        ''' ①用户覆盖表 → ②内置别名表 → ④自学习 DOM 缓存 → 标签探测命中后回填 ④ 缓存 → 最后原样交 FormQuery 定位。
        ''' </summary>
        Private Function SwFormResolveField(ByVal fieldOrAlias As String, ByVal formSel As String) As String
            ' Nothing and whitespace-only input both become ''. Otherwise the first non-empty hit
            ' among the lookup stages wins, and each hit records its route in _pubInfo.
            Dim s As String = If(fieldOrAlias, "").Trim()
            If s = "" Then Return ""
            Dim key As String = Nothing
            ' ①用户覆盖表
            Dim u As String = Nothing
            ' The user table is keyed by the alias alone, without the business key, so an override
            ' applies on every page and beats every other stage.
            If _swFormAliasUser.TryGetValue(s, u) AndAlso Not String.IsNullOrEmpty(u) Then
                _pubInfo = $"别名[{s}]→①用户覆盖→{u}"
                Return u
            End If
            ' The business key is read only after a miss in the user table. It scopes both the
            ' built-in prefixes and the learned cache.
            Dim bizKey As String = SwFormBizKey()
            ' ②内置别名表（按 SwFormAliasKeys 给出的各前缀查找）
            For Each prefix As String In SwFormAliasKeys(bizKey)
                If _swFormAliasBuiltIn.TryGetValue(prefix & "|" & s, key) AndAlso Not String.IsNullOrEmpty(key) Then
                    _pubInfo = $"别名[{s}]→②内置表({prefix})→{key}"
                    Return key
                End If
            Next
            ' ④自学习 DOM 缓存（本进程已学到的）
            Dim ck As String = bizKey & "|" & s
            Dim dk As String = Nothing
            If _swFormAliasDomCache.TryGetValue(ck, dk) AndAlso Not String.IsNullOrEmpty(dk) Then
                _pubInfo = $"别名[{s}]→④DOM缓存→{dk}"
                Return dk
            End If
            ' 按标签探测，命中则回写缓存
            Dim probed As String = SwFormProbeFieldByLabel(s, formSel)
            If Not String.IsNullOrEmpty(probed) Then
                _swFormAliasDomCache(ck) = probed
                _pubInfo = $"别名[{s}]→④DOM探测→{probed}（已回写缓存）"
                Return probed
            End If
            ' Falls through with the trimmed input so that FormQuery can try to locate it
            ' directly.
            _pubInfo = $"别名[{s}]→未命中别名表，原样交由 FormQuery 定位"
            Return s
        End Function
#End Region

#Region "swFormXxx：FormQuery 缓存访问入口"
        ''' <summary>
        ''' 取（必要时制作）当前页当前 formSel 的 FormQuery，按 targetId|frame|formSel 缓存复用。
        ''' resolvedSelector 输出 SwFormResolveFormSel 解析后的 selector，供别名解析与元素判定使用。
        ''' </summary>
        Private Function SwFormGetFq(ByVal formSel As String, ByRef resolvedSelector As String) As IFormQuery
            ' When SwFormResolveFormSel yields '', both the ByRef output and the return are empty.
            ' The cache key has the form targetId|frameSelector|selector. A different tab or frame
            ' therefore gets its own IFormQuery, even for the same selector.
            Dim resolved As String = SwFormResolveFormSel(formSel)
            resolvedSelector = resolved
            If String.IsNullOrEmpty(resolved) Then Return Nothing
            Dim key As String = _targetId & "|" & _currentFrameSelector & "|" & resolved
            ' Holding the lock across the lookup and the creation means concurrent callers with
            ' the same key share a single QueryForm result.
            SyncLock _swFormQueryCacheLock
                Dim fq As IFormQuery = Nothing
                ' A cached Nothing is treated as a miss, so a failed QueryForm is retried on the
                ' next call.
                If _swFormQueryCache.TryGetValue(key, fq) AndAlso fq IsNot Nothing Then Return fq
                fq = QueryForm(resolved)
                _swFormQueryCache(key) = fq
                Return fq
            End SyncLock
        End Function

        ''' <summary>无需 resolvedSelector 的入口。</summary>
        Private Function SwFormGetFq(ByVal formSel As String) As IFormQuery
            ' The resolved selector is not needed here, so it is discarded.
            Dim ignore As String = ""
            Return SwFormGetFq(formSel, ignore)
        End Function
#End Region

#Region "swFormXxx：公开 API"
        ''' <summary>确认已连接并切入当前可见业务 iframe。</summary>
        Private Function SwFormEnsureFrame() As Boolean
            ' Returns False only when not connected. The selector picks iframes that have a name
            ' attribute and whose inline style lacks the exact text 'display: none;'. The result
            ' of the switch is not checked.
            If Not IsConnectedTrue("") Then Return False
            SwitchToFrame(False, "iframe[name]:not([style*=""display: none;""])", Nothing)
            Return True
        End Function

        ''' <summary>返回当前业务页上下文：menuId/bizKey/frameUrl/formId/formMode/fieldCount（中英文键各一份）。</summary>
        Public Function swFormContext(Optional ByVal formSel As String = "") As Global.VelreDex.DictionaryCOM.DictionaryCOM Implements ICDPWebSocket.swFormContext
            ' Always returns a dictionary. It stays empty when not connected, and also when an
            ' exception happens before the Add calls. menuId is read from the top document before
            ' switching into the iframe. frameUrl, bizKey and the form values are read inside the
            ' iframe, so this order matters.
            Dim result As New Global.VelreDex.DictionaryCOM.DictionaryCOM()
            Try
                If Not IsConnectedTrue("") Then Return result
                SwitchToDocument()
                Dim menuId As String = SwFormGetAttrJs("#menuId", "value")
                SwitchToFrame(False, "iframe[name]:not([style*=""display: none;""])", Nothing)
                Dim frameUrl As String = Url()
                Dim bizKey As String = SwFormBizKey()
                Dim resolved As String = SwFormResolveFormSel(formSel)
                Dim formId As String = ""
                ' formId is filled only for id selectors: '#queryForm' gives 'queryForm', while
                ' any other selector leaves it ''.
                If Not String.IsNullOrEmpty(resolved) AndAlso resolved.StartsWith("#") Then formId = resolved.Substring(1)
                Dim queryPage As String = SwFormGetAttrJs("#decQuery", "queryPage")
                ' A queryPage value other than these two, including a missing #decQuery, keeps the
                ' default single-screen label.
                Dim formMode As String = "单界面"
                If queryPage = "cusBasicQuery" Then formMode = "基本查询"
                If queryPage = "cusAdvancedQuery" Then formMode = "高级查询"
                Dim fieldCount As String = "0"
                ' The count is the number of input, select and textarea elements under the
                ' resolved form, returned as a string. It is '0' when the form is not found or the
                ' script fails.
                If Not String.IsNullOrEmpty(resolved) Then
                    Dim script As String =
                        "(function(){try{var f=document.querySelector(" & JsonConvert.ToString(resolved) & ");" &
                        "return f?f.querySelectorAll('input,select,textarea').length.toString():'0';}catch(e){return '0';}})()"
                    fieldCount = ExecuteScript(script, Nothing, 3000, False)
                End If
                ' Each value is stored twice, under an English key and a Chinese key, so callers
                ' can use either.
                result.Add("menuId", menuId, False)
                result.Add("顶层模块", menuId, False)
                result.Add("bizKey", bizKey, False)
                result.Add("业务键", bizKey, False)
                result.Add("frameUrl", frameUrl, False)
                result.Add("框架网址", frameUrl, False)
                result.Add("formId", formId, False)
                result.Add("表单id", formId, False)
                result.Add("formMode", formMode, False)
                result.Add("界面模式", formMode, False)
                result.Add("fieldCount", fieldCount, False)
                result.Add("字段数", fieldCount, False)
                _pubInfo = $"swFormContext: bizKey={bizKey}, formId={formId}, mode={formMode}, fields={fieldCount}"
            Catch ex As Exception
                DebugLog($"[swFormContext] 异常: {ex.Message}")
            End Try
            Return result
        End Function

        ''' <summary>切换基本查询/高级查询界面，等待 #decQuery 的 queryPage 变为目标值。</summary>
        Public Function swFormUse(ByVal mode As String, Optional ByVal timeoutSeconds As Single = 15.0F, Optional ByVal mode_基本查询_高级查询 As String = "") As Boolean Implements ICDPWebSocket.swFormUse
            ' Returns True without clicking in two cases: the page has no #decQuery marker, or
            ' queryPage already equals the target. Otherwise it clicks the button whose text
            ' matches and then polls every 300 ms. For example, timeoutSeconds 15 allows about
            ' 15000 ms, roughly 50 polls.
            Try
                If Not SwFormEnsureFrame() Then Return False
                Dim modeText As String = If(mode, "").Trim()
                Dim targetPage As String = ""
                ' The check for 基本 runs first, so a mode text that contains both words selects the
                ' basic page.
                If modeText.Contains("基本") Then
                    targetPage = "cusBasicQuery"
                ElseIf modeText.Contains("高级") Then
                    targetPage = "cusAdvancedQuery"
                Else
                    DebugLog($"[swFormUse] 无法识别界面模式: '{mode}'（支持 基本查询/高级查询）")
                    Return False
                End If
                Dim currentPage As String = SwFormGetAttrJs("#decQuery", "queryPage")
                ' An empty attribute means the page has a single screen, which is treated as
                ' success.
                If currentPage = "" Then
                    _pubInfo = "当前业务页无双查询界面（无 #decQuery 标记），视为单界面"
                    DebugLog("[swFormUse] " & _pubInfo)
                    Return True
                End If
                If currentPage = targetPage Then
                    _pubInfo = $"已在{modeText}界面"
                    Return True
                End If
                Dim button As IWebElement = FindTextForButton(modeText, "body button", -1, "and或or")
                If button Is Nothing Then
                    DebugLog($"[swFormUse] 未找到切换按钮: {modeText}")
                    Return False
                End If
                button.Click(True)
                Dim sw As Stopwatch = Stopwatch.StartNew()
                While sw.ElapsedMilliseconds < timeoutSeconds * 1000.0F
                    ' Once the attribute flips, the method waits for network idle and calls
                    ' SwFormClearCache before reporting success.
                    If SwFormGetAttrJs("#decQuery", "queryPage") = targetPage Then
                        WaitForNetworkIdle(10.0F, 300, 100)
                        SwFormClearCache()
                        _pubInfo = $"已切换到{modeText}界面"
                        DebugLog("[swFormUse] " & _pubInfo)
                        Return True
                    End If
                    Thread.Sleep(300)
                End While
                ' The timeout log reports the queryPage value at the moment of giving up, to show
                ' which screen the page stayed on.
                DebugLog(String.Format("[swFormUse] 切换{0}超时({1}s)，queryPage={2}", modeText, timeoutSeconds, SwFormGetAttrJs("#decQuery", "queryPage")))
                Return False
            Catch ex As Exception
                DebugLog($"[swFormUse] 异常: {ex.Message}")
                Return False
            End Try
        End Function

        ''' <summary>取（缓存）当前 form 的 IFormQuery；formSel 为空取第一个可见 form。</summary>
        Public Function swForm(Optional ByVal formSel As String = "", Optional ByVal formSel_空取第一个可见form As String = "") As IFormQuery Implements ICDPWebSocket.swForm
            ' Returns Nothing when not connected, when the form selector does not resolve, or on
            ' an exception.
            Try
                If Not SwFormEnsureFrame() Then Return Nothing
                Return SwFormGetFq(formSel)
            Catch ex As Exception
                DebugLog($"[swForm] 异常: {ex.Message}")
                Return Nothing
            End Try
        End Function

        ''' <summary>填写字段：autocompleter / hidden 走专用路径，其余交 FormQuery.SetField。</summary>
        Public Function swFormField(ByVal [field] As String, ByVal value As String, Optional ByVal isSendKeys As Boolean = False, Optional ByVal formSel As String = "") As Boolean Implements ICDPWebSocket.swFormField
            ' Aliases are resolved before the element kind is checked, so the kind test sees the
            ' real field name. For autocompleters, success is either a non-empty return or
            ' _pubInfo containing '已同步为' after the call. Fields that are neither autocompleter nor
            ' hidden go to SetField together with isSendKeys.
            Try
                If String.IsNullOrWhiteSpace([field]) Then Return False
                If Not SwFormEnsureFrame() Then Return False
                Dim resolvedSel As String = ""
                Dim fq As IFormQuery = SwFormGetFq(formSel, resolvedSel)
                If fq Is Nothing Then Return False
                Dim realField As String = SwFormResolveField([field], resolvedSel)
                Select Case SwFormElementKind(resolvedSel, realField)
                    Case "autocompleter"
                        Return SwFormAutocompleterPick(fq, resolvedSel, realField, value) <> "" OrElse _pubInfo.Contains("已同步为")
                    Case "hidden"
                        Return SwFormSetHidden(resolvedSel, realField, value)
                    Case Else
                        Return fq.SetField(realField, value, isSendKeys)
                End Select
            Catch ex As Exception
                DebugLog($"[swFormField] 异常: {ex.Message}")
                Return False
            End Try
        End Function

        ''' <summary>选择选项：autocompleter / radio 走专用路径，其余交 FormQuery.PickOption。</summary>
        Public Function swFormPick(ByVal [field] As String, ByVal optionText As String, Optional ByVal formSel As String = "") As Boolean Implements ICDPWebSocket.swFormPick
            ' Both arguments must be non-blank. Unlike swFormField, an autocompleter counts as
            ' successful here only when the pick returns non-empty text. Radios go to
            ' SwFormPickRadio, and everything else goes to PickOption with True.
            Try
                If String.IsNullOrWhiteSpace([field]) OrElse String.IsNullOrWhiteSpace(optionText) Then Return False
                If Not SwFormEnsureFrame() Then Return False
                Dim resolvedSel As String = ""
                Dim fq As IFormQuery = SwFormGetFq(formSel, resolvedSel)
                If fq Is Nothing Then Return False
                Dim realField As String = SwFormResolveField([field], resolvedSel)
                Select Case SwFormElementKind(resolvedSel, realField)
                    Case "autocompleter"
                        Return SwFormAutocompleterPick(fq, resolvedSel, realField, optionText) <> ""
                    Case "radio"
                        Return SwFormPickRadio(resolvedSel, realField, optionText)
                    Case Else
                        Return fq.PickOption(realField, optionText, True)
                End Select
            Catch ex As Exception
                DebugLog($"[swFormPick] 异常: {ex.Message}")
                Return False
            End Try
        End Function

        ''' <summary>取字段值。</summary>
        Public Function swFormValue(ByVal [field] As String, Optional ByVal formSel As String = "") As String Implements ICDPWebSocket.swFormValue
            ' Every element kind goes through GetField. A blank field, no connection, no form or
            ' an exception all return '', the same as a field whose value is empty.
            Try
                If String.IsNullOrWhiteSpace([field]) Then Return ""
                If Not SwFormEnsureFrame() Then Return ""
                Dim resolvedSel As String = ""
                Dim fq As IFormQuery = SwFormGetFq(formSel, resolvedSel)
                If fq Is Nothing Then Return ""
                Return fq.GetField(SwFormResolveField([field], resolvedSel))
            Catch ex As Exception
                DebugLog($"[swFormValue] 异常: {ex.Message}")
                Return ""
            End Try
        End Function

        ''' <summary>清空字段。</summary>
        Public Function swFormClear(ByVal [field] As String, Optional ByVal formSel As String = "") As Boolean Implements ICDPWebSocket.swFormClear
            ' Every element kind goes through ClearField with True. There is no special handling
            ' for autocompleter, hidden or radio here.
            Try
                If String.IsNullOrWhiteSpace([field]) Then Return False
                If Not SwFormEnsureFrame() Then Return False
                Dim resolvedSel As String = ""
                Dim fq As IFormQuery = SwFormGetFq(formSel, resolvedSel)
                If fq Is Nothing Then Return False
                Return fq.ClearField(SwFormResolveField([field], resolvedSel), True)
            Catch ex As Exception
                DebugLog($"[swFormClear] 异常: {ex.Message}")
                Return False
            End Try
        End Function
#End Region

    End Class
End Namespace
