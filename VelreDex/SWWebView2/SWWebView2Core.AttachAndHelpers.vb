Imports System.Threading
Imports System.Windows.Forms
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports Microsoft.Web.WebView2.Core

Namespace SWWebView2

    ''' <summary>导航完成事件委托（参数：页面 URL、是否成功）</summary>
    Public Delegate Sub NavigationCompletedEventHandler(url As String, isSuccess As Boolean)
    ''' <summary>子框架创建事件委托（参数：子框架名称）</summary>
    Public Delegate Sub FrameCreatedEventEventHandler(name As String)
    ''' <summary>子框架销毁事件委托（参数：子框架名称）</summary>
    Public Delegate Sub FrameDestroyedEventEventHandler(name As String)

Partial Public Class SWWebView2Core

#Region "构造、挂接与日志"

    ''' <summary>
    ''' Creates every shared collection and its lock object up front, so event handlers and helpers
    ''' can lock and read them even before Attach. The frame selector and internal frame id start as
    ''' empty strings, which IsInFrameMode and ClearFrameState also treat as "no frame".
    ''' </summary>
    Public Sub New()
        _frameIdToContextId = New Dictionary(Of String, Long)
        _consoleLogs = New List(Of String)
        _consoleLock = New Object()
        _netRequests = New List(Of String)
        _netLock = New Object()
        _netInflight = New HashSet(Of String)
        _netInflightLock = New Object()
        _frames = New List(Of CoreWebView2Frame)
        _timers = New Dictionary(Of String, Stopwatch)
        _frameStateLock = New Object()
        _currentFrameSelector = ""
        _currentFrameInternalId = ""
    End Sub

    ''' <summary>Core 层日志外接口（宿主赋值，如 quabeNor 的 SwLog）；为空时只写调试输出。</summary>
    Public Shared Property CoreLogSink As Action(Of String)

    ''' <summary>
    ''' Always writes to the debug output first. It then forwards to the host sink only if one is
    ''' set.
    ''' </summary>
    Public Shared Sub Log(msg As String)
        Debug.WriteLine("[SWWebView2Core] " & msg)
        ' The sink is copied to a local, so a concurrent reassignment to Nothing between the check
        ' and the call cannot cause a call on Nothing.
        Dim sink = CoreLogSink
        If sink Is Nothing Then Return
        ' Exceptions thrown by the host sink are swallowed, so logging can never break the code
        ' that called Log.
        Try
            sink(msg)
        Catch
        End Try
    End Sub

    ''' <summary>当前挂接的 CoreWebView2（未挂接时为 Nothing）。</summary>
    Public ReadOnly Property Core As CoreWebView2
        Get
            ' Reads the field directly, so callers see Nothing once Detach has run.
            Return _core
        End Get
    End Property

    ''' <summary>挂接 WebView2 核心：订阅导航/框架事件与 Console/Network 的 CDP 事件，并启用 Runtime/Network 域。须在窗体 UI 线程调用。</summary>
    Public Sub Attach(ByVal core As CoreWebView2)
        ' A null core is ignored. Attaching while another core is attached first detaches the old
        ' one, so its handlers stop firing into this instance.
        If core Is Nothing Then Return
        If _core IsNot Nothing Then Detach()
        _core = core
        ' Stores the calling thread's synchronization context in _syncContext for other members of
        ' the class. This is why Attach must be called on the UI thread.
        _syncContext = SynchronizationContext.Current
        AddHandler _core.NavigationCompleted, AddressOf OnNavigationCompleted
        AddHandler _core.FrameCreated, AddressOf OnFrameCreated
        ' Each CDP event gets its own receiver by event name. CDP only delivers these events once
        ' the Runtime and Network domains are enabled, which the summary assigns to the CDP setup
        ' started below.
        AddHandler _core.GetDevToolsProtocolEventReceiver("Runtime.consoleAPICalled").DevToolsProtocolEventReceived, AddressOf OnConsoleApiCalled
        AddHandler _core.GetDevToolsProtocolEventReceiver("Network.requestWillBeSent").DevToolsProtocolEventReceived, AddressOf OnNetRequestWillBeSent
        AddHandler _core.GetDevToolsProtocolEventReceiver("Network.loadingFinished").DevToolsProtocolEventReceived, AddressOf OnNetLoadingFinished
        AddHandler _core.GetDevToolsProtocolEventReceiver("Network.responseReceived").DevToolsProtocolEventReceived, AddressOf OnNetResponseReceived
        ' The setup task is started but not awaited, so Attach returns and logs before CDP setup
        ' has finished.
        Dim t = AttachCdpAsync()
        Log("Attach 完成: " & _core.Source)
    End Sub

    Public Sub Detach()
        ' Works on a local copy and returns when nothing is attached, so calling Detach twice is
        ' harmless.
        Dim c = _core
        If c Is Nothing Then Return
        ' Removes the handlers Attach added. It also unsubscribes the Runtime execution-context
        ' receivers, which Attach itself does not subscribe.
        RemoveHandler c.NavigationCompleted, AddressOf OnNavigationCompleted
        RemoveHandler c.FrameCreated, AddressOf OnFrameCreated
        RemoveHandler c.GetDevToolsProtocolEventReceiver("Runtime.consoleAPICalled").DevToolsProtocolEventReceived, AddressOf OnConsoleApiCalled
        RemoveHandler c.GetDevToolsProtocolEventReceiver("Network.requestWillBeSent").DevToolsProtocolEventReceived, AddressOf OnNetRequestWillBeSent
        RemoveHandler c.GetDevToolsProtocolEventReceiver("Network.loadingFinished").DevToolsProtocolEventReceived, AddressOf OnNetLoadingFinished
        RemoveHandler c.GetDevToolsProtocolEventReceiver("Network.responseReceived").DevToolsProtocolEventReceived, AddressOf OnNetResponseReceived
        RemoveHandler c.GetDevToolsProtocolEventReceiver("Runtime.executionContextCreated").DevToolsProtocolEventReceived, AddressOf OnExecutionContextCreated
        RemoveHandler c.GetDevToolsProtocolEventReceiver("Runtime.executionContextDestroyed").DevToolsProtocolEventReceived, AddressOf OnExecutionContextDestroyed
        RemoveHandler c.GetDevToolsProtocolEventReceiver("Runtime.executionContextsCleared").DevToolsProtocolEventReceived, AddressOf OnExecutionContextsCleared
        ' With _core cleared, SendCommandSync returns Nothing and WaitForUrlNotContainingAsync
        ' returns False from now on.
        _core = Nothing
        ' The cached frame list is locked on the list itself, not on _frameStateLock. The
        ' current-frame state is not reset by Detach.
        SyncLock _frames
            _frames.Clear()
        End SyncLock
        Log("Detach 完成")
    End Sub

    ''' <summary>
    ''' 同步调用 CDP 方法：返回 {"result": CDP 返回对象}（如 result.result.value、result.data），
    ''' 失败或超时返回 Nothing。UI 线程上等待时处理消息。
    ''' </summary>
    Friend Function SendCommandSync(method As String, params As JObject, Optional timeoutMs As Integer = 5000) As JObject
        ' With no core attached there is nowhere to send the command, so it fails fast with
        ' Nothing, the same as any other failure.
        If _core Is Nothing Then Return Nothing
        Try
            ' Null params are sent as an empty JSON object. The CDP call is started asynchronously
            ' and polled below instead of awaited, which gives callers a blocking API.
            Dim t = _core.CallDevToolsProtocolMethodAsync(method, If(params, New JObject()).ToString(Newtonsoft.Json.Formatting.None))
            Dim sw = Stopwatch.StartNew()
            ' Messages are pumped only on a WinForms UI thread. WebView2 completes its calls
            ' through that thread's message loop, so blocking it without pumping would keep the
            ' result from ever arriving.
            Dim onUi = TypeOf SynchronizationContext.Current Is WindowsFormsSynchronizationContext
            While Not t.IsCompleted
                ' The timeout is checked before each wait slice, so the real wait can exceed
                ' timeoutMs by one slice plus any time spent in DoEvents. On timeout the CDP call
                ' keeps running and its eventual result is dropped.
                If sw.ElapsedMilliseconds > timeoutMs Then
                    Log("[SendCommandSync] " & method & " 超时 " & timeoutMs & "ms")
                    Return Nothing
                End If
                ' DoEvents can re-enter other event handlers on this thread while the command is
                ' still pending.
                If onUi Then Application.DoEvents()
                ' Waits in 5 ms slices so the timeout and message pumping are both checked often.
                ' The default 5000 ms timeout allows roughly a thousand iterations.
                t.Wait(5)
            End While
            ' Wraps the raw CDP reply under a "result" key. Callers therefore read paths such as
            ' result.result.value after Runtime.callFunctionOn, or result.data after a page
            ' capture.
            Return New JObject From {{"result", JObject.Parse(t.Result)}}
        Catch ex As Exception
            ' Task.Result wraps failures in an AggregateException, so the inner exception's
            ' message is logged when there is one. The same catch also covers a reply that fails
            ' to parse.
            Dim inner = If(ex.InnerException, ex)
            Log("[SendCommandSync] " & method & " 失败: " & inner.Message)
            Return Nothing
        End Try
    End Function

#End Region

#Region "元素辅助（控制器转调）"

    ''' <summary>选择器对应单个元素的 JS 表达式（jQuery 选择器走 $()[0]，其余走 querySelector）。</summary>
    Private Function ElJs(selector As String) As String
        ' jQuery selectors are evaluated only when the page defines a global $; otherwise the
        ' expression yields null, just like a selector that finds nothing. JsonConvert.ToString
        ' quotes and escapes the selector, so it is embedded as a JS string literal rather than as
        ' code.
        If IsJQuerySelector(selector) Then Return "(typeof $!=='undefined'? $(" & JsonConvert.ToString(selector) & ")[0] : null)"
        ' Returns an expression rather than a statement, so callers can embed it as var el=...;.
        Return "document.querySelector(" & JsonConvert.ToString(selector) & ")"
    End Function

    ''' <summary>在元素上执行函数体脚本（this 为元素），按值返回字符串；undefined/失败返回空串。</summary>
    Friend Function ExecuteScriptOnElement(objectId As String, script As String) As String
        Try
            ' An empty object id means there is no element handle, so no CDP call is made.
            If String.IsNullOrEmpty(objectId) Then Return ""
            ' The script is wrapped as a function body so that CDP calls it with the remote
            ' element bound to this. returnByValue makes CDP serialize the result into value
            ' instead of returning another object handle.
            Dim callParams As New JObject From {
                {"objectId", objectId},
                {"functionDeclaration", $"function(){{ {script} }}"},
                {"returnByValue", True}
            }
            EnsureExecutionContextId(callParams)
            Dim result = SendCommandSync("Runtime.callFunctionOn", callParams, 5000)
            If result Is Nothing Then Return ""
            ' The path follows SendCommandSync's wrapper: the outer result key, then CDP's
            ' RemoteObject under result, then its value.
            Dim v = result.SelectToken("result.result.value")
            ' An undefined result carries no value field in CDP, so it arrives here as missing and
            ' also returns an empty string.
            If v Is Nothing OrElse v.Type = JTokenType.Null Then Return ""
            If v.Type = JTokenType.String Then Return v.Value(Of String)()
            ' Booleans become lowercase "true"/"false", the strings other members compare against.
            ' A plain ToString would give "True"/"False".
            If v.Type = JTokenType.Boolean Then Return If(v.Value(Of Boolean)(), "true", "false")
            ' Objects and arrays come back as compact JSON. Numbers and other scalars fall through
            ' to ToString, so a value of 3 is returned as "3".
            If v.Type = JTokenType.Object OrElse v.Type = JTokenType.Array Then Return v.ToString(Formatting.None)
            Return v.ToString()
        Catch ex As Exception
            Log("[ExecuteScriptOnElement] 异常: " & ex.Message)
            Return ""
        End Try
    End Function

    ''' <summary>当前锁定的框架（SwitchToFrame 取得）。</summary>
    Friend ReadOnly Property CurrentFrameRef As CoreWebView2Frame
        Get
            ' Read under _frameStateLock, the same lock ClearFrameState holds while it resets the
            ' frame state.
            SyncLock _frameStateLock
                Return _currentFrame
            End SyncLock
        End Get
    End Property

    ''' <summary>是否处于框架模式（已锁定框架对象且有框架选择器）。</summary>
    Public ReadOnly Property IsInFrameMode As Boolean
        Get
            SyncLock _frameStateLock
                ' Both conditions are read inside one lock, so a concurrent ClearFrameState is
                ' never seen half-done. A frame object with an empty selector still counts as
                ' main-document mode.
                Return _currentFrame IsNot Nothing AndAlso Not String.IsNullOrEmpty(_currentFrameSelector)
            End SyncLock
        End Get
    End Property

    ''' <summary>清除框架锁定状态，回到主文档。</summary>
    Private Sub ClearFrameState()
        ' Resets all four pieces of frame state together under the lock. The empty strings match
        ' the constructor's starting values.
        SyncLock _frameStateLock
            _currentFrame = Nothing
            _currentFrameSelector = ""
            _frameExecutionContextId = 0
            _currentFrameInternalId = ""
        End SyncLock
    End Sub

    Public Function IsElementVisible(selector As String) As Boolean
        ' Looks only at the element's own computed display, visibility and opacity. A missing
        ' element returns false. Because the result is compared with the literal "true", an empty
        ' or failed ExecuteJS result also reads as false.
        Return ExecuteJS($"(function(){{ var el={ElJs(selector)}; if(!el) return false; var s=window.getComputedStyle(el); return s.display!=='none' && s.visibility!=='hidden' && s.opacity!=='0'; }})()") = "true"
    End Function

    Public Function IsElementEnabled(selector As String) As Boolean
        ' Elements that have no disabled property give !undefined, which is true, so non-form
        ' elements count as enabled. A missing element is false.
        Return ExecuteJS($"(function(){{ var el={ElJs(selector)}; return el?!el.disabled:false; }})()") = "true"
    End Function

    Public Function IsElementSelected(selector As String) As Boolean
        ' Covers checkboxes and radios (checked) as well as options (selected). The !! turns
        ' undefined into false.
        Return ExecuteJS($"(function(){{ var el={ElJs(selector)}; if(!el) return false; return !!(el.checked||el.selected); }})()") = "true"
    End Function

    ''' <summary>元素相对视口的矩形：x, y, width, height（未找到返回全 0）。</summary>
    Public Function GetElementRect(selector As String) As DictionaryCOM.DictionaryCOM
        ' The rect is built in JS and returned as JSON text for JsonToDictionaryCOM.
        ' getBoundingClientRect is relative to the viewport, so the values change as the page
        ' scrolls. A missing element gives zeros rather than an error.
        Return JsonToDictionaryCOM(ExecuteJS($"(function(){{ var el={ElJs(selector)}; if(!el) return JSON.stringify({{x:0,y:0,width:0,height:0}}); var r=el.getBoundingClientRect(); return JSON.stringify({{x:r.left,y:r.top,width:r.width,height:r.height}}); }})()"))
    End Function

    Public Function GetElementValue(selector As String) As String
        ' null and undefined values map to an empty string and anything else is forced to a
        ' string. A missing element and an empty field therefore look the same.
        Return ExecuteJS($"(function(){{ var el={ElJs(selector)}; return el?(el.value==null?'':String(el.value)):''; }})()")
    End Function

    Public Function SetElementAttribute(selector As String, attributeName As String, value As String) As Boolean
        ' Both the attribute name and the value are JSON-escaped into string literals. The method
        ' returns false only when the element is missing or the script fails.
        Return ExecuteJS($"(function(){{ var el={ElJs(selector)}; if(!el) return false; el.setAttribute({JsonConvert.ToString(attributeName)},{JsonConvert.ToString(value)}); return true; }})()") = "true"
    End Function

    ''' <summary>在元素中心依次派发一组鼠标事件。</summary>
    Private Function DispatchMouse(selector As String, events As String, button As Integer) As Boolean
        ' events is spliced in as raw JS array source, so callers must pass a valid array literal.
        ' Every event reuses one init object whose click point is the element's centre; a rect at
        ' left 100 with width 40 gives clientX 120. These are synthetic events, so isTrusted is
        ' false on the page.
        Return ExecuteJS($"(function(){{ var el={ElJs(selector)}; if(!el) return false; var r=el.getBoundingClientRect(); var o={{bubbles:true,cancelable:true,view:window,button:{button},clientX:r.left+r.width/2,clientY:r.top+r.height/2}}; {events}.forEach(function(t){{ el.dispatchEvent(new MouseEvent(t,o)); }}); return true; }})()") = "true"
    End Function

    Public Function DoubleClickElement(selector As String) As Boolean
        ' Replays two full primary-button clicks before the dblclick event, matching the order a
        ' real double-click produces.
        Return DispatchMouse(selector, "['mousedown','mouseup','click','mousedown','mouseup','click','dblclick']", 0)
    End Function

    Public Function RightClickElement(selector As String) As Boolean
        ' Button 2 is the secondary button in MouseEvent. No click event is sent, only contextmenu
        ' after the press and release.
        Return DispatchMouse(selector, "['mousedown','mouseup','contextmenu']", 2)
    End Function

    Public Function HoverElement(selector As String) As Boolean
        ' Sends enter and move events only; this method dispatches no leave events.
        Return DispatchMouse(selector, "['mouseover','mouseenter','mousemove']", 0)
    End Function

    ''' <summary>选择下拉项：selectBy = "text" 按文本、"index" 按序号，其余按值；触发 change/input。</summary>
    Public Function SelectOption(selector As String, value As String, Optional selectBy As String = "value") As Boolean
        Dim pick As String
        ' A null selectBy becomes an empty string and falls to the value branch. The match is
        ' case-insensitive, so "Text" and "TEXT" both select by text.
        Select Case If(selectBy, "").ToLower()
            ' Compares against each option's trimmed text, while value is not trimmed. The first
            ' match wins. If nothing matches, the selection stays unchanged and the method still
            ' returns true.
            Case "text" : pick = $"for(var i=0;i<sel.options.length;i++){{ if(sel.options[i].text.trim()==={JsonConvert.ToString(value)}){{ sel.selectedIndex=i; break; }} }}"
            ' The value is parsed as an integer inside the page, so "2" selects the third option.
            Case "index" : pick = $"sel.selectedIndex=parseInt({JsonConvert.ToString(value)});"
            ' Assigning value selects the first option with that value. If no option has it, the
            ' select is left with no selection.
            Case Else : pick = $"sel.value={JsonConvert.ToString(value)};"
        End Select
        ' Non-select elements are rejected. change and input are dispatched after every branch, so
        ' page listeners run even when the choice did not actually change.
        Return ExecuteJS($"(function(){{ var sel={ElJs(selector)}; if(!sel||sel.tagName!=='SELECT') return false; {pick} sel.dispatchEvent(new Event('change',{{bubbles:true}})); sel.dispatchEvent(new Event('input',{{bubbles:true}})); return true; }})()") = "true"
    End Function

    Private Function SetCheckedState(selector As String, state As Boolean) As Boolean
        ' The boolean is written into the script as a JS literal.
        Dim st = If(state, "true", "false")
        ' Toggles through el.click() instead of setting checked, so the page's own click and
        ' change handlers run. It returns whether the final state matches the request, so a
        ' handler that cancels the click makes the result false.
        Return ExecuteJS($"(function(){{ var el={ElJs(selector)}; if(!el) return false; if(el.checked!=={st}) el.click(); return el.checked==={st}; }})()") = "true"
    End Function

    Public Function CheckCheckbox(selector As String) As Boolean
        Return SetCheckedState(selector, True)
    End Function

    Public Function UncheckCheckbox(selector As String) As Boolean
        Return SetCheckedState(selector, False)
    End Function

    ''' <summary>在 selector 匹配的单选框中选中 value 相同的一项。</summary>
    Public Function SelectRadio(selector As String, value As String) As Boolean
        ' Uses querySelectorAll directly, so unlike ElJs this does not use jQuery. Only the first
        ' radio whose value matches exactly is clicked, and no match returns false.
        Return ExecuteJS($"(function(){{ var els=document.querySelectorAll({JsonConvert.ToString(selector)}); for(var i=0;i<els.length;i++){{ if(els[i].value==={JsonConvert.ToString(value)}){{ if(!els[i].checked) els[i].click(); return els[i].checked; }} }} return false; }})()") = "true"
    End Function

    Public Function IsRadioSelected(selector As String) As Boolean
        ' Returns true if any radio in the matched set is checked, whichever one it is.
        Return ExecuteJS($"(function(){{ var els=document.querySelectorAll({JsonConvert.ToString(selector)}); for(var i=0;i<els.length;i++){{ if(els[i].checked) return true; }} return false; }})()") = "true"
    End Function

    ''' <summary>下拉框全部选项：每项 {value, text, selected}。</summary>
    Public Function GetSelectOptions(selector As String) As ListCOM.ListCOM
        ' A missing element, or one without an options collection, gives an empty list. Option
        ' text is trimmed but value is not.
        Return JsonToListCOM(ExecuteJS($"(function(){{ var sel={ElJs(selector)}; if(!sel||!sel.options) return '[]'; var a=[]; for(var i=0;i<sel.options.length;i++){{ var o=sel.options[i]; a.push({{value:o.value,text:o.text.trim(),selected:o.selected}}); }} return JSON.stringify(a); }})()"))
    End Function

    Public Function GetSelectValue(selector As String) As String
        ' A missing select gives an empty string. Otherwise the value is forced to a string.
        Return ExecuteJS($"(function(){{ var sel={ElJs(selector)}; return sel?String(sel.value):''; }})()")
    End Function

    Public Function GetSelectText(selector As String) As String
        ' selectedIndex is -1 when nothing is selected, and that case returns the same empty
        ' string as a missing select.
        Return ExecuteJS($"(function(){{ var sel={ElJs(selector)}; if(!sel||!sel.options||sel.selectedIndex<0) return ''; return sel.options[sel.selectedIndex].text.trim(); }})()")
    End Function

    ''' <summary>当前选中项 JSON：{index, value, text}；无选中项返回空串。</summary>
    Public Function GetSelectedOption(selector As String) As String
        ' Returns compact JSON text rather than a dictionary, for example
        ' {"index":1,"value":"b","text":"B"}.
        Return ExecuteJS($"(function(){{ var sel={ElJs(selector)}; if(!sel||!sel.options||sel.selectedIndex<0) return ''; var o=sel.options[sel.selectedIndex]; return JSON.stringify({{index:sel.selectedIndex,value:o.value,text:o.text.trim()}}); }})()")
    End Function

    ''' <summary>数据对象（JSON 文本、字典或可序列化对象）转为 JObject。</summary>
    Private Function ToJObject(data As Object) As JObject
        ' Nothing becomes an empty object, so the batch helpers just set nothing and return 0.
        If data Is Nothing Then Return New JObject()
        ' A string must hold a JSON object. Invalid JSON or a JSON array throws, and the calling
        ' batch helpers catch it and return 0.
        If TypeOf data Is String Then Return JObject.Parse(CStr(data))
        ' The non-generic IDictionary check also matches generic Dictionary instances. Keys are
        ' converted with CStr, so two keys with the same string form overwrite each other.
        If TypeOf data Is IDictionary Then
            Dim dic = DirectCast(data, IDictionary)
            Dim jo As New JObject()
            For Each k In dic.Keys
                ' Null values become JSON null explicitly. Every other value is serialized with
                ' JToken.FromObject.
                jo(CStr(k)) = If(dic(k) Is Nothing, JValue.CreateNull(), JToken.FromObject(dic(k)))
            Next
            Return jo
        End If
        ' Any other object is serialized from its public members by JObject.FromObject.
        Return JObject.FromObject(data)
    End Function

    ''' <summary>按字段名批量赋值：在 baseSelector 范围内依次找 [name=字段]、#字段，写值并触发 input/change；返回成功个数。</summary>
    Public Function BatchSetValues(fieldValueMap As Object, Optional baseSelector As String = "form[id]") As Integer
        Try
            ' The JSON text is embedded directly as a JS object literal, which works because JSON
            ' is valid JavaScript object syntax.
            Dim data = ToJObject(fieldValueMap).ToString(Formatting.None)
            ' For each key, looks up [name="key"] first, then #key escaped with CSS.escape. The
            ' search runs inside baseSelector's element, or the whole document if that selector
            ' matches nothing. Checkboxes and radios are checked when the value is "true", "1" or
            ' equal to their own value, so {agree:"1"} ticks the box. Only keys whose element was
            ' found are counted.
            Dim r = ExecuteJS($"(function(){{ var root=document.querySelector({JsonConvert.ToString(baseSelector)})||document; var d={data}; var n=0; for(var k in d){{ var el=root.querySelector('[name=""'+k+'""]')||root.querySelector('#'+CSS.escape(k)); if(!el) continue; var v=d[k]==null?'':String(d[k]); if(el.type==='checkbox'||el.type==='radio'){{ el.checked=(v==='true'||v==='1'||v===el.value); }} else {{ el.value=v; }} el.dispatchEvent(new Event('input',{{bubbles:true}})); el.dispatchEvent(new Event('change',{{bubbles:true}})); n++; }} return n; }})()")
            Dim n As Integer
            ' A failed script returns non-numeric text, so TryParse leaves n at 0.
            Integer.TryParse(r, n)
            Return n
        Catch ex As Exception
            Log("[BatchSetValues] 异常: " & ex.Message)
            Return 0
        End Try
    End Function

    ''' <summary>按选择器批量赋值：data 的键为选择器、值写入其匹配的每个元素（可选触发 input/change，下拉框总触发）；返回写入的选择器个数。</summary>
    Public Function ImportToElements(data As Object, Optional triggerEvents As Boolean = True) As Integer
        Try
            ' Here the keys are selectors rather than field names. The object is embedded as a JS
            ' literal, as in BatchSetValues.
            Dim d = ToJObject(data).ToString(Formatting.None)
            Dim ev = If(triggerEvents, "true", "false")
            ' Uses jQuery when present, and its .get() yields a plain array; an invalid selector
            ' throws inside the try and is skipped. Elements with a value property get value,
            ' others get textContent. Selects always receive input/change, even when triggerEvents
            ' is false. n counts selectors with at least one match, not elements, so {".a":"x"}
            ' matching three inputs returns 1.
            Dim r = ExecuteJS($"(function(){{ var d={d}; var ev={ev}; var n=0; for(var s in d){{ var els; try{{ els=(typeof $!=='undefined')?$(s).get():document.querySelectorAll(s); }}catch(e){{ continue; }} if(!els||els.length===0) continue; var v=d[s]==null?'':String(d[s]); for(var i=0;i<els.length;i++){{ var el=els[i]; if('value' in el) el.value=v; else el.textContent=v; if(ev||el.tagName==='SELECT'){{ el.dispatchEvent(new Event('input',{{bubbles:true}})); el.dispatchEvent(new Event('change',{{bubbles:true}})); }} }} n++; }} return n; }})()")
            Dim n As Integer
            ' Non-numeric script output leaves the count at 0.
            Integer.TryParse(r, n)
            Return n
        Catch ex As Exception
            Log("[ImportToElements] 异常: " & ex.Message)
            Return 0
        End Try
    End Function

    ''' <summary>元素在父元素中的位置 JSON（index/indexOfType 从 1 开始）。</summary>
    Public Function GetElementIndexInfo(selector As String) As String
        ' An empty selector is rejected before any script runs.
        If String.IsNullOrEmpty(selector) Then Return "{}"
        ' Positions are 1-based and count element children only; indexOfType counts siblings with
        ' the same tag. For a third child that is the second li, index is 3 and indexOfType is 2.
        ' A missing element returns only an error field. A parent that is not an element, such as
        ' the document, gives zeros with error no_parent.
        Dim r = ExecuteJS($"(function(){{ var el={ElJs(selector)}; if(!el) return JSON.stringify({{error:'element_not_found'}}); var p=el.parentNode; if(!p||p.nodeType!==1) return JSON.stringify({{index:0,indexOfType:0,tagName:el.tagName||'',totalSiblings:0,sameTypeCount:0,error:'no_parent'}}); var ch=p.children,idx=0,ito=0,same=0; for(var i=0;i<ch.length;i++){{ if(ch[i]===el) idx=i+1; if(ch[i].tagName===el.tagName){{ same++; if(ch[i]===el) ito=same; }} }} return JSON.stringify({{index:idx,indexOfType:ito,tagName:el.tagName,totalSiblings:ch.length,sameTypeCount:same,parentTag:p.tagName||'',selector:{JsonConvert.ToString(selector)}}}); }})()")
        ' An empty result from ExecuteJS is turned into an empty JSON object.
        Return If(String.IsNullOrEmpty(r), "{}", r)
    End Function

    ''' <summary>按 FindElementByCss 的规则定位元素并返回其文本（未找到返回空串）。</summary>
    Public Function ExecuteText(Optional baseSelector As String = "11", Optional searchText As String = "", Optional index As Integer = -1, Optional R As Integer = 1, Optional C As Integer = 2, Optional base2 As String = "", Optional waitS As Single = 0, Optional mode As Integer = 0, Optional multi As String = "and或or") As String
        ' A negative index is clamped to 0 before the lookup. Every other argument is passed
        ' unchanged to FindElementByCss, and a missing element yields an empty string.
        Dim el = FindElementByCss(baseSelector, searchText, Math.Max(index, 0), R, C, base2, waitS, mode, multi)
        Return If(el Is Nothing, "", el(False))
    End Function

    ''' <summary>容器内可见叶子元素的文本（文档顺序；unique 时忽略大小写去重，保留首个写法）。</summary>
    Public Function GetVisibleTexts(Optional containerSelector As String = "body", Optional unique As Boolean = True) As ListCOM.ListCOM
        ' The list is created before the try, so callers always get a list, which is empty on
        ' error.
        Dim result As New ListCOM.ListCOM()
        Try
            ' Keeps leaf elements plus selects, which always have option children, and skips
            ' non-rendered tags. It drops anything with zero size or with hidden or none style.
            ' Form controls contribute their value, other elements their innerText.
            Dim arr = JArray.Parse(ExecuteJS($"(function(){{ var root=document.querySelector({JsonConvert.ToString(containerSelector)}); if(!root) return '[]'; var out=[]; var all=root.querySelectorAll('*'); for(var i=0;i<all.length;i++){{ var el=all[i]; if(el.children.length>0&&el.tagName!=='SELECT') continue; if(/^(SCRIPT|STYLE|NOSCRIPT|TEMPLATE|OPTION)$/.test(el.tagName)) continue; var r=el.getBoundingClientRect(); var s=window.getComputedStyle(el); if(r.width===0||r.height===0||s.visibility==='hidden'||s.display==='none') continue; var t=(/^(INPUT|TEXTAREA|SELECT)$/.test(el.tagName)?String(el.value):(el.innerText||'')).trim(); if(t) out.push(t); }} return JSON.stringify(out); }})()"))
            ' The set ignores case, so with unique on, "OK" followed by "ok" keeps only "OK", the
            ' first spelling.
            Dim seen As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For Each t In arr
                Dim s = CStr(t)
                ' Whitespace-only entries are dropped again on this side.
                If String.IsNullOrWhiteSpace(s) Then Continue For
                ' HashSet.Add returns false for a repeat, which is what filters duplicates. With
                ' unique off, the set is never touched.
                If Not unique OrElse seen.Add(s) Then result.Add(s)
            Next
        Catch ex As Exception
            Log("[GetVisibleTexts] 异常: " & ex.Message)
        End Try
        Return result
    End Function

    ''' <summary>滚动：有选择器时把元素滚入视口中部，否则滚到页面坐标 (x, y)。</summary>
    Public Function ScrollTo(Optional selector As String = "", Optional x As Integer = 0, Optional y As Integer = 0, Optional smooth As Boolean = True) As Boolean
        ' Smooth scrolling is animated, so positions read right after this call may not be final
        ' yet.
        Dim behavior = If(smooth, "smooth", "auto")
        If String.IsNullOrEmpty(selector) Then
            ' x and y are page coordinates, written into the script as integer literals.
            Return ExecuteJS($"(function(){{ window.scrollTo({{left:{x},top:{y},behavior:'{behavior}'}}); return true; }})()") = "true"
        End If
        ' block:'center' places the element in the vertical middle of the viewport.
        Return ExecuteJS($"(function(){{ var el={ElJs(selector)}; if(!el) return false; el.scrollIntoView({{behavior:'{behavior}',block:'center'}}); return true; }})()") = "true"
    End Function

#End Region

#Region "表格"

    ''' <summary>取表体行的 JS 片段：有 tbody 取 tbody 行，否则取全部行；表格不存在时返回 missing。</summary>
    Private Function TableRowsJs(tableSelector As String, missing As String) As String
        ' Returns statements, not an expression: it declares t and rows, and returns early with
        ' the given missing literal. It must therefore open a function body. When a table has
        ' several tbody sections, only the first one's rows are used.
        Return $"var t={ElJs(tableSelector)}; if(!t) return {missing}; var rows=(t.tBodies&&t.tBodies.length)?t.tBodies[0].rows:t.rows;"
    End Function

    ''' <summary>表体行数（未找到表格返回 0）。</summary>
    Public Function GetTableRowCount(Optional tableSelector As String = "table[id][style]") As Integer
        Dim n As Integer
        ' A failed script yields non-numeric text, which leaves n at 0.
        Integer.TryParse(ExecuteJS($"(function(){{ {TableRowsJs(tableSelector, "0")} return rows.length; }})()"), n)
        Return n
    End Function

    ''' <summary>表体第 rowIndex 行第 colIndex 列的文本（均从 0 开始）。</summary>
    Public Function GetTableCellText(tableSelector As String, rowIndex As Integer, colIndex As Integer) As String
        ' The indexes are spliced in as numbers. An index that is past the end or negative yields
        ' undefined, and so an empty string.
        Return ExecuteJS($"(function(){{ {TableRowsJs(tableSelector, "''")} var r=rows[{rowIndex}]; if(!r||!r.cells[{colIndex}]) return ''; return r.cells[{colIndex}].innerText.trim(); }})()")
    End Function

    ''' <summary>表头第 colIndex 列（从 0 开始）的文本。</summary>
    Public Function GetTableHeaderText(tableSelector As String, colIndex As Integer) As String
        ' Uses the first thead row when there is one, otherwise the table's first row, which may
        ' be a body row.
        Return ExecuteJS($"(function(){{ var t={ElJs(tableSelector)}; if(!t) return ''; var h=(t.tHead&&t.tHead.rows.length)?t.tHead.rows[0]:t.rows[0]; if(!h||!h.cells[{colIndex}]) return ''; return h.cells[{colIndex}].innerText.trim(); }})()")
    End Function

    ''' <summary>表体第 columnIndex 列（从 0 开始）的全部文本；includeHeader 时首项为表头。</summary>
    Public Function GetTableColumnValues(tableSelector As String, columnIndex As Integer, Optional includeHeader As Boolean = False) As ListCOM.ListCOM
        Dim result As New ListCOM.ListCOM()
        ' The header comes from a separate script call and is added first, so it sits at index 0
        ' when requested.
        If includeHeader Then result.Add(GetTableHeaderText(tableSelector, columnIndex))
        Try
            ' Rows that lack the column add an empty string, so list positions stay aligned with
            ' row indexes.
            Dim arr = JArray.Parse(ExecuteJS($"(function(){{ {TableRowsJs(tableSelector, "'[]'")} var a=[]; for(var i=0;i<rows.length;i++){{ var c=rows[i].cells[{columnIndex}]; a.push(c?c.innerText.trim():''); }} return JSON.stringify(a); }})()"))
            For Each t In arr
                result.Add(CStr(t))
            Next
        Catch ex As Exception
            Log("[GetTableColumnValues] 异常: " & ex.Message)
        End Try
        Return result
    End Function

#End Region

#Region "浏览器、登录与杂项"

    ''' <summary>
    ''' Case-insensitive store for the values passed to SetBrowserSetting; GetBrowserSetting reads
    ''' them back.
    ''' </summary>
    Private ReadOnly _browserSettings As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>同步执行 CDP 命令，返回结果 JSON 文本；失败返回空串。</summary>
    Public Function CallCdp(methodName As String, paramsJson As String) As String
        Try
            ' Waits up to 30 seconds through PumpWaitAsync. Any exception from the call or the
            ' wait is logged and turned into an empty string.
            Return PumpWaitAsync(Function() CallCdpAsync(methodName, paramsJson), 30000)
        Catch ex As Exception
            Log("[CallCdp] " & methodName & " 失败: " & ex.Message)
            Return ""
        End Try
    End Function

    ''' <summary>在当前上下文（已锁定框架或主文档）执行脚本，返回 JSON 编码的原始结果。</summary>
    Public Function ExecuteScriptAsync(script As String) As Task(Of String)
        ' Only forwards the call; choosing between the locked frame and the main document happens
        ' in ExecuteScriptInFrameContextAsync.
        Return ExecuteScriptInFrameContextAsync(script)
    End Function

    Public Function ProbeFrames() As String
        Try
            ' Uses a 10-second limit. Any failure returns an empty string.
            Return PumpWaitAsync(Function() ProbeFramesAsync(), 10000)
        Catch ex As Exception
            Log("[ProbeFrames] 异常: " & ex.Message)
            Return ""
        End Try
    End Function

    ''' <summary>会话失效时在当前页用卡介质口令重新登录（不导航）。</summary>
    Public Function AutoRelogin(Optional cardPassword As String = "88888888", Optional timeoutSec As Integer = 60) As Boolean
        ' Passes an empty first argument to AutoLogin, which keeps the current page instead of
        ' navigating.
        Return AutoLogin("", cardPassword, timeoutSec)
    End Function

    Public Async Function WaitForConditionAsync(jsCondition As String, timeoutSec As Integer, Optional intervalMs As Integer = 500) As Task(Of Boolean)
        Dim sw = Stopwatch.StartNew()
        Do
            ' The condition is checked before any delay, so one that is already true returns at
            ' once.
            If Await ExecuteJSBoolAsync(jsCondition) Then Return True
            ' timeoutSec is widened to Long before multiplying, so large values cannot overflow
            ' Integer. With 5 seconds and a 500 ms interval, the condition is evaluated about 11
            ' times.
            If sw.ElapsedMilliseconds >= timeoutSec * 1000L Then Return False
            Await Task.Delay(intervalMs)
        Loop
    End Function

    Public Async Function DetectPageStatusAsync() As Task(Of String)
        ' Task.Yield makes the method return to its caller before the synchronous DetectPageStatus
        ' runs. The check then resumes on the captured context.
        Await Task.Yield()
        Return DetectPageStatus()
    End Function

    Public Async Function WaitForUrlNotContainingAsync(part As String, timeoutSec As Integer) As Task(Of Boolean)
        Dim sw = Stopwatch.StartNew()
        Do
            ' A Detach during the wait ends it with False.
            If _core Is Nothing Then Return False
            ' Does a case-insensitive substring test on the current Source. An empty part is
            ' always found at index 0, so the wait then runs until the timeout and returns False.
            If _core.Source.IndexOf(part, StringComparison.OrdinalIgnoreCase) < 0 Then Return True
            If sw.ElapsedMilliseconds >= timeoutSec * 1000L Then Return False
            Await Task.Delay(500)
        Loop
    End Function

    ''' <summary>设置下载目录：建目录并让浏览器把下载直接存入该目录。</summary>
    Public Function SetDownloadPath(path As String) As Boolean
        ' Empty paths are rejected before touching the file system.
        If String.IsNullOrEmpty(path) Then Return False
        Try
            ' CreateDirectory also succeeds when the folder already exists.
            IO.Directory.CreateDirectory(path)
            ' A true result only means the CDP call returned; it does not mean any download has
            ' happened.
            Return SendCommandSync("Browser.setDownloadBehavior", New JObject From {{"behavior", "allow"}, {"downloadPath", path}}, 3000) IsNot Nothing
        Catch ex As Exception
            Log("[SetDownloadPath] 异常: " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>PDF 打开方式：0 内置查看器（浏览器默认下载行为），1 强制下载到下载目录。</summary>
    Public Function SetPdfBehavior(mode As Integer) As Boolean
        If mode = 1 Then
            ' Mode 1 reuses SetDownloadPath with the profile's default download folder.
            Return SetDownloadPath(_core.Profile.DefaultDownloadFolderPath)
        End If
        ' Every other mode restores the browser's default download handling.
        Return SendCommandSync("Browser.setDownloadBehavior", New JObject From {{"behavior", "default"}}, 3000) IsNot Nothing
    End Function

    ''' <summary>浏览器设置：UserAgent、IsScriptEnabled 经 CDP 生效，其余只记录。</summary>
    Public Function SetBrowserSetting(settingName As String, value As Object) As Boolean
        If String.IsNullOrEmpty(settingName) Then Return False
        ' Names are matched case-insensitively. Only these two names cause a CDP call.
        Select Case settingName.ToLower()
            Case "useragent"
                If SendCommandSync("Emulation.setUserAgentOverride", New JObject From {{"userAgent", CStr(value)}}, 3000) Is Nothing Then Return False
            Case "isscriptenabled"
                ' The CDP flag means "disabled", so the value is inverted: IsScriptEnabled True
                ' sends value false.
                If SendCommandSync("Emulation.setScriptExecutionDisabled", New JObject From {{"value", Not CBool(value)}}, 3000) Is Nothing Then Return False
        End Select
        ' A setting is stored only after its CDP call succeeded. Unknown names are stored without
        ' any effect on the browser.
        _browserSettings(settingName) = value
        Return True
    End Function

    Public Function GetBrowserSetting(settingName As String) As Object
        Dim v As Object = Nothing
        ' A null name is looked up as an empty string, because Dictionary rejects a null key.
        If _browserSettings.TryGetValue(If(settingName, ""), v) Then Return v
        ' Without a stored value, UserAgent is read live from the page. Any other unknown setting
        ' returns Nothing.
        If String.Equals(settingName, "UserAgent", StringComparison.OrdinalIgnoreCase) Then Return ExecuteJS("navigator.userAgent")
        Return Nothing
    End Function

    ''' <summary>宿主窗体控件树（广度优先）：每项 Name/Type/Text/Left/Top/Width/Height/Enabled/Visible；includeWebView2=False 时跳过 WebView2 控件。</summary>
    Public Function GetFormControlsInfo(Optional includeWebView2 As Boolean = True) As Object
        ' Finds the open SWWebView2Form whose browser field is this instance. If there is none,
        ' the result is Nothing rather than an empty list.
        Dim f = Application.OpenForms.OfType(Of SWWebView2Form)().FirstOrDefault(Function(x) x.browser Is Me)
        If f Is Nothing Then Return Nothing
        Dim info As New ListCOM.ListCOM()
        ' The queue gives breadth-first order: the form first, then its direct children, then
        ' their children.
        Dim queue As New Queue(Of Control)()
        queue.Enqueue(f)
        While queue.Count > 0
            Dim ctrl = queue.Dequeue()
            ' Skipping a WebView2 control also skips its children, because they are never
            ' enqueued.
            If Not includeWebView2 AndAlso TypeOf ctrl Is Microsoft.Web.WebView2.WinForms.WebView2 Then Continue While
            Dim dict As New DictionaryCOM.DictionaryCOM()
            dict.Add("Name", ctrl.Name, False)
            dict.Add("Type", ctrl.GetType().Name, False)
            dict.Add("Text", ctrl.Text, False)
            dict.Add("Left", ctrl.Left, False)
            dict.Add("Top", ctrl.Top, False)
            dict.Add("Width", ctrl.Width, False)
            dict.Add("Height", ctrl.Height, False)
            dict.Add("Enabled", ctrl.Enabled, False)
            dict.Add("Visible", ctrl.Visible, False)
            info.Add(dict)
            For Each c As Control In ctrl.Controls
                queue.Enqueue(c)
            Next
        End While
        Return info
    End Function

    ''' <summary>保存当前页：html（外层 HTML）、mhtml（页面快照）、png（截图）、pdf（打印）；返回保存路径，失败返回空串。</summary>
    Public Function DownloadCurrentPage(Optional savePath As String = "", Optional format As String = "html") As String
        Try
            Dim fmt = If(format, "html").ToLower()
            ' Without a path, a timestamped file in the temp folder is used, with the format as
            ' its extension. An unknown format such as "txt" therefore produces a .txt file
            ' holding HTML.
            If String.IsNullOrEmpty(savePath) Then savePath = IO.Path.Combine(IO.Path.GetTempPath(), "page_" & DateTime.Now.ToString("yyyyMMddHHmmss") & "." & fmt)
            Select Case fmt
                Case "png"
                    ' PNG capture is delegated, and its return value is passed back unchanged.
                    Return GetScreenshot(savePath)
                Case "mhtml"
                    ' MHTML comes back as text in result.data and is written with the default
                    ' encoding.
                    Dim r = SendCommandSync("Page.captureSnapshot", New JObject From {{"format", "mhtml"}}, 30000)
                    If r Is Nothing Then Return ""
                    IO.File.WriteAllText(savePath, CStr(r.SelectToken("result.data")))
                Case "pdf"
                    ' printToPDF returns base64 data, which is decoded to bytes. The longer
                    ' 60-second limit allows for large pages.
                    Dim r = SendCommandSync("Page.printToPDF", New JObject(), 60000)
                    If r Is Nothing Then Return ""
                    IO.File.WriteAllBytes(savePath, Convert.FromBase64String(CStr(r.SelectToken("result.data"))))
                Case Else
                    ' Any other format saves the outer HTML as UTF-8.
                    IO.File.WriteAllText(savePath, GetOuterHtml(), System.Text.Encoding.UTF8)
            End Select
            Return savePath
        Catch ex As Exception
            Log("[DownloadCurrentPage] 异常: " & ex.Message)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Win32 wait that returns when a handle is signalled, the timeout expires, or input matching
    ''' the wake mask is queued.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("user32.dll")>
    Private Shared Function MsgWaitForMultipleObjectsEx(nCount As UInteger, pHandles As IntPtr(), dwMilliseconds As UInteger, dwWakeMask As UInteger, dwFlags As UInteger) As UInteger
    End Function

#End Region

End Class
End Namespace
