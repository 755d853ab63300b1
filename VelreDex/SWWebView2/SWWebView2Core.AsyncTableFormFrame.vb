' Reads data from web pages hosted in WebView2, running scripts either in an iframe or in the main
' document. GetBootstrapTableJsonAsync and SerializeFormAsync each build a self-contained
' JavaScript expression whose result is a JSON string, run it, and pass the raw result through
' UnwrapWebView2Result. SwitchToFrameAsync chooses a CoreWebView2Frame from the shared _frames
' list and stores it with its selector in the _currentFrame group of fields under _frameStateLock.
' GetBootstrapTableJsonAsync calls SwitchToFrameAsync first when its selector differs from the
' cached one, and puts the previous frame state back afterwards.
Imports System.Collections.Concurrent
Imports System.Net.Http
Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.ComTypes
Imports System.Text
Imports System.Text.RegularExpressions
Imports Microsoft.Web.WebView2.Core
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Namespace SWWebView2
Partial Public Class SWWebView2Core

    ''' <summary>
    ''' Runs in the frame for the given selector unless it is already cached, then tries the
    ''' cached frame, then the first known frame, then the main page. No frame found here is
    ''' cached.
    ''' </summary>
    <ComVisible(False)>
    Public Async Function GetBootstrapTableJsonAsync(Optional ByVal frameSelector As String = "iframe[name]:not([style*=""display: none""])") As Task(Of String)
        ' JS：查找页面中第一个包含 id 和 style 的 <table>，返回其 id、数据来源和表格数据
        '     source: "bootstrapTable_memory" 表示来自 BootstrapTable 内存（含不可见列）
        '     source: "bootstrapTable_api" 表示通过 bootstrapTable('getData') 获取
        '     source: "dom" 表示从 DOM 读取（仅可见列，适用于分页表格）
        Dim jsCode As String = _
            "(function(){ " & _
            "try{ " & _
            "var tbl=document.querySelector('table[id][style]'); " & _
            "if(!tbl) return JSON.stringify({error:'未找到 table[id][style]'}); " & _
            "var id=tbl.id||''; " & _
            "var result={id:id,source:'',count:0,data:[]}; " & _
            "if(window.jQuery&&jQuery(tbl).data('bootstrap.table')){ " & _
            "var bt=jQuery(tbl).data('bootstrap.table'); " & _
            "if(bt&&bt.options&&bt.options.data){ " & _
            "result.source='bootstrapTable_memory'; " & _
            "result.count=bt.options.data.length; " & _
            "result.data=bt.options.data; " & _
            "return JSON.stringify(result); " & _
            "} " & _
            "} " & _
            "if(window.jQuery&&jQuery(tbl).bootstrapTable){ " & _
            "var data=jQuery(tbl).bootstrapTable('getData'); " & _
            "result.source='bootstrapTable_api'; " & _
            "result.count=data.length; " & _
            "result.data=data; " & _
            "return JSON.stringify(result); " & _
            "} " & _
            "var headers=[]; " & _
            "tbl.querySelectorAll('thead th, thead td').forEach(function(th){ " & _
            "headers.push(th.innerText.trim()); " & _
            "}); " & _
            "var rows=[]; " & _
            "tbl.querySelectorAll('tbody tr').forEach(function(tr){ " & _
            "var row={}; " & _
            "var cells=tr.querySelectorAll('td'); " & _
            "for(var i=0;i<cells.length;i++){ " & _
            "row[headers[i]||('col'+i)]=cells[i].innerText.trim(); " & _
            "} " & _
            "rows.push(row); " & _
            "}); " & _
            "result.source='dom'; " & _
            "result.count=rows.length; " & _
            "result.data=rows; " & _
            "return JSON.stringify(result); " & _
            "}catch(e){ " & _
            "return JSON.stringify({error:e.message,stack:e.stack}); " & _
            "} " & _
            "})()"

        ' The selector's frame serves this read only: the caller's frame state comes back after it.
        If Not String.IsNullOrEmpty(frameSelector) AndAlso (_currentFrame Is Nothing OrElse frameSelector <> _currentFrameSelector) Then
            ' All four fields are saved together because SwitchToFrameAsync overwrites all four,
            ' and the Finally block restores them as one unit.
            Dim prevFrame = _currentFrame, prevSelector = _currentFrameSelector, prevContextId = _frameExecutionContextId, prevInternalId = _currentFrameInternalId
            Try
                ' A True result can also mean the frame did not answer its test within two
                ' seconds, so this script may still fail and fall into the Catch below. On a False
                ' result nothing is returned here, and after the state is restored the code moves
                ' on to the cached-frame attempt.
                If Await SwitchToFrameAsync(False, frameSelector) Then Return UnwrapWebView2Result(Await _currentFrame.ExecuteScriptAsync(jsCode))
            Catch ex As Exception
                Log($"[GetBootstrapTableJsonAsync] 选择器 frame 执行失败: {ex.Message}")
            Finally
                ' The Finally block also runs after the Return above, so even a successful read
                ' leaves the caller's frame selection unchanged.
                SyncLock _frameStateLock
                    _currentFrame = prevFrame
                    _currentFrameSelector = prevSelector
                    _frameExecutionContextId = prevContextId
                    _currentFrameInternalId = prevInternalId
                End SyncLock
            End Try
        End If

        ' 优先在缓存的 frame 上下文执行
        If _currentFrame IsNot Nothing Then
            ' If the restored frame is the caller's previous frame, it is tried here even though
            ' the selector's frame was just tried and failed.
            Log($"[GetBootstrapTableJsonAsync] 使用缓存 frame: Name={_currentFrame.Name}")
            Try
                ' ExecuteScriptAsync returns the script's result encoded as JSON, so the JSON text
                ' the script builds arrives as a quoted string literal before UnwrapWebView2Result
                ' receives it.
                Return UnwrapWebView2Result(Await _currentFrame.ExecuteScriptAsync(jsCode))
            Catch ex As Exception
                Log($"[GetBootstrapTableJsonAsync] frame 执行失败，回退主页面: {ex.Message}")
                ' The cached frame is dropped so that later calls do not keep retrying a frame
                ' that failed to run the script.
                _currentFrame = Nothing
                _currentFrameSelector = ""
                _frameExecutionContextId = 0
                _currentFrameInternalId = ""
            End Try
        End If

        ' 自动查找第一个 frame 执行
        Dim firstFrame As CoreWebView2Frame = Nothing
        SyncLock _frames
            ' "First" means index 0 in the order of _frames, whether or not the frame has a name.
            ' The list is read under its own lock, and the script then runs outside the lock.
            If _frames.Count > 0 Then firstFrame = _frames(0)
        End SyncLock
        If firstFrame IsNot Nothing Then
            Log($"[GetBootstrapTableJsonAsync] 自动使用 frame: Name={firstFrame.Name}")
            Try
                Return UnwrapWebView2Result(Await firstFrame.ExecuteScriptAsync(jsCode))
            Catch ex As Exception
                Log($"[GetBootstrapTableJsonAsync] 自动 frame 执行失败: {ex.Message}")
            End Try
        End If

        ' 回退到主页面
        Log("[GetBootstrapTableJsonAsync] 无可用 frame，回退到主页面")
        ' This is the last fallback, and it has no Catch of its own, so a failure here reaches the
        ' caller.
        Return UnwrapWebView2Result(Await ExecuteJSAsync(jsCode))
    End Function

    ''' <summary>
    ''' The form is located in the page, then a script runs in the current frame context and returns
    ''' a JSON object mapping field names to values. If no element matches the selector, the result
    ''' is {"error":"form_not_found"}.
    ''' </summary>
    Public Async Function SerializeFormAsync(
     Optional ByVal baseSelector As String = "form[id]",
     Optional ByVal searchText As String = "",
     Optional ByVal fieldList As String = "",
     Optional ByVal includeHidden As Boolean = True,
     Optional ByVal includeDisabled As Boolean = True,
     Optional ByVal waitS As Single = 0.0F,
     Optional ByVal baseSelector_当前表单1税费当前表单2 As String = "") As Task(Of String)

        ' 1. 等待 form 元素出现（Async WaitForElementAsync）
        If waitS > 0 Then
            ' The wait happens only when waitS is positive, so the default of 0 skips it. Its
            ' result is ignored, and the form lookup still runs if the wait ends without finding
            ' the element.
            Await WaitForElementAsync(baseSelector, waitS, "", 100, 0, "and或or")
        End If

        ' 2. 定位实际表单选择器
        Dim actualSelector As String = If(String.IsNullOrEmpty(searchText),
            baseSelector, FindSelectorBaseByText(baseSelector, searchText, False, ""))

        ' Encoding the selector as a JSON string gives a quoted, escaped JavaScript literal. For
        ' example, form[id] becomes "form[id]", so quotes inside a selector cannot break the
        ' script.
        Dim selectorLiteral As String = JsonConvert.ToString(actualSelector)

        ' A fieldList of "a, b|c；d" becomes ["a","b","c","d"]. Empty entries are removed before
        ' trimming, so a blank-only entry such as " " stays in the list as "". No field can match
        ' it, because elements without a name are skipped. An empty fieldList gives [], which the
        ' script treats as "include every field".
        Dim processedFieldList As String =
            If(Not String.IsNullOrEmpty(fieldList),
               JsonConvert.SerializeObject(
                   fieldList.Split(New Char() {","c, "，"c, "|"c, ";"c, "；"c}, StringSplitOptions.RemoveEmptyEntries).
                      Select(Function(s) s.Trim()).
                      ToArray()),
               "[]")

        ' Fields are keyed by name, or by id if there is no name. A later element with the same
        ' key overwrites an earlier one, except in a radio group: it gives the checked button's
        ' value, or false when none is checked.
        Dim js As String =
            "(function(){ " &
                "var form=document.querySelector(" & selectorLiteral & "); " &
                "if(!form) return '{""error"":""form_not_found""}'; " &
                "var fields=" & processedFieldList & "; " &
                "var includeHidden=" & includeHidden.ToString.ToLower & "; " &
                "var includeDisabled=" & includeDisabled.ToString.ToLower & "; " &
                "var result={}; " &
                "var elements=form.querySelectorAll('input, select, textarea'); " &
                "for(var i=0;i<elements.length;i++){ " &
                    "var el=elements[i]; " &
                    "var name=el.name||el.id||''; " &
                    "if(!name) continue; " &
                    "if(fields.length>0 && fields.indexOf(name)===-1) continue; " &
                    "if(!includeHidden && el.type==='hidden') continue; " &
                    "if(!includeDisabled && el.disabled) continue; " &
                    "var tag=el.tagName.toLowerCase(); " &
                    "if(tag==='input'){ " &
                        "var type=el.type.toLowerCase(); " &
                        "if(type==='radio'){ " &
                            "if(el.checked || !(name in result)) result[name]=el.checked?el.value:false; " &
                        "} else if(type==='checkbox'){ " &
                            "result[name]=el.checked; " &
                        "} else { " &
                            "result[name]=el.value; " &
                        "} " &
                    "} " &
                    "else if(tag==='select'){ " &
                        "result[name]=el.value; " &
                    "} " &
                    "else if(tag==='textarea'){ " &
                        "result[name]=el.value; " &
                    "} " &
                "} " &
                "return JSON.stringify(result); " &
            "})()"

        ' The script is not sent straight to _core. It goes through the frame-context helper, so
        ' it reads the form inside whichever frame is currently selected.
        Return UnwrapWebView2Result(Await ExecuteScriptInFrameContextAsync(js))

    End Function

    ''' <summary>
    ''' Selects the frame that later scripts will use, and returns whether a frame was selected. A
    ''' frame that is busy and misses the two-second test still counts as selected.
    ''' </summary>
    Public Async Function SwitchToFrameAsync(
         Optional ByVal forceReconnect As Boolean = False,
         Optional ByVal frameSelector As String = "iframe[name]:not([style*=""display: none""])",
         Optional ByVal name As String = Nothing) As Task(Of Boolean)

        ' 若未显式传 name，则从 frameSelector 中提取 #NAME
        If String.IsNullOrEmpty(name) AndAlso frameSelector.Contains("#") Then
            ' The pattern takes the characters after '#' up to the first of [ = : , ' " or a
            ' space. For example, iframe#main[src] yields "main".
            Dim m As System.Text.RegularExpressions.Match = System.Text.RegularExpressions.Regex.Match(frameSelector, "#([^[=:,'"" ]+)")
            If m.Success Then name = m.Groups(1).Value
        End If

        Try
            ' Without _core there is no main document to probe, so the method fails before any
            ' frame state is touched.
            If _core Is Nothing Then
                Log("[SwitchToFrame] 错误：_core 未绑定")
                Return False
            End If

            ' ===== 阶段1: Async 获取主页面 iframe 的 name/id =====
            Dim probeScript As String =
                "(function(){" & vbCrLf &
                "var f=document.querySelector(" & JsonConvert.ToString(frameSelector) & ");" & vbCrLf &
                "if(!f) return {};" & vbCrLf &
                "return {name: f.name||'', id: f.id||'', src: f.src||''};" & vbCrLf &
                "})()"
            ' The probe runs in the main document and reads the matching iframe element's
            ' attributes. WebView2 serialises the returned object to JSON, and a missing element
            ' comes back as "{}".
            Dim probeResult As String = ""
            Try
                probeResult = Await _core.ExecuteScriptAsync(probeScript)
            Catch ex As Exception
                Log("[SwitchToFrame] probeScript 执行异常: " & ex.Message)
                ' A probe that throws is treated the same as a probe that finds no element, so
                ' frame matching can still continue through the count-based fallbacks.
                probeResult = "{}"
            End Try
            Dim probeName As String = ""
            Dim probeId As String = ""
            ' 改为 JObject 解析（无反射，避免 Activator 死锁）
            If Not String.IsNullOrEmpty(probeResult) AndAlso probeResult <> "null" AndAlso probeResult <> "{}" Then
                Try
                    ' Attribute values that are missing or empty leave probeName and probeId as
                    ' "", which turns off the name-based and id-based matches below.
                    Dim probeObj As JObject = JObject.Parse(probeResult)
                    probeName = JTokStr(probeObj("name"))
                    probeId = JTokStr(probeObj("id"))
                Catch ex As Exception
                    Log("[Phase2a-Catch] " & ex.GetType().Name & ": " & ex.Message)
                End Try
            End If
            ' ===== 阶段2: 匹配 frame =====
            Dim targetFrame As CoreWebView2Frame = Nothing
            ' The matches are tried in priority order, and the first one that succeeds wins.
            ' Holding the lock keeps _frames stable while it is searched and the result is stored.
            SyncLock _frames
                ' 方法1: 通过 name 匹配（优先使用 #NAME 提取或显式传入的 name）
                If targetFrame Is Nothing AndAlso Not String.IsNullOrEmpty(name) Then
                    targetFrame = _frames.FirstOrDefault(Function(f) f.Name = name)
                End If
                ' 方法1b: 通过主页面 querySelector 获取的 name 匹配
                If targetFrame Is Nothing AndAlso Not String.IsNullOrEmpty(probeName) Then
                    targetFrame = _frames.FirstOrDefault(Function(f) f.Name = probeName)
                End If
                ' 方法2: 通过 DOM ID 匹配（主页面 querySelector 获取的实际 ID）
                If targetFrame Is Nothing AndAlso Not String.IsNullOrEmpty(probeId) Then
                    ' Here the frame's Name is compared with the iframe element's id attribute,
                    ' which covers iframes that have an id but no name attribute.
                    targetFrame = _frames.FirstOrDefault(Function(f) f.Name = probeId)
                End If
                ' 方法3: 只有一个 frame 时直接使用
                If targetFrame Is Nothing AndAlso _frames.Count = 1 Then
                    targetFrame = _frames(0)
                End If
                ' 方法4: 取第一个有名称的 frame，否则取第一个 frame
                If targetFrame Is Nothing AndAlso _frames.Count > 0 Then
                    ' Once _frames has at least one entry, this step always picks a frame. That
                    ' means targetFrame can only be Nothing when _frames is empty.
                    targetFrame = _frames.FirstOrDefault(Function(f) Not String.IsNullOrEmpty(f.Name))
                    If targetFrame Is Nothing Then targetFrame = _frames(0)
                End If
                ' The selector is stored even when targetFrame is Nothing. The context id and
                ' internal id are reset because they belonged to the previous frame.
                SyncLock _frameStateLock
                    _currentFrame = targetFrame
                    _currentFrameSelector = frameSelector
                    _frameExecutionContextId = 0
                    _currentFrameInternalId = ""
                End SyncLock
            End SyncLock
            ' ===== 阶段3: 在新 frame 上执行连通性测试（2s 超时）=====
            If _currentFrame Is Nothing Then
                Log("[SwitchToFrame] 未找到匹配 frame")
                Return False
            End If
            Try
                ' 2s 超时：在 frame 上执行 'alive'
                Dim queryTask As Task(Of String) = _currentFrame.ExecuteScriptAsync("'alive';")
                ' The timeout is 2000 ms. The timer task is not cancelled when the script answers
                ' first.
                Dim timeoutTask As Task = Task.Delay(2000)
                Dim completed As Task = Await Task.WhenAny(queryTask, timeoutTask)
                ' A timeout or a failed script both return True, and the frame chosen above stays
                ' selected. Only a wrong answer or an exception leads to the state being cleared.
                If completed IsNot queryTask OrElse queryTask.IsFaulted Then
                    ' TimeoutTask 先完成（frame 忙），或执行失败；框架状态已设置
                    Log($"[SwitchToFrame] frame 忙（2s 未响应）——框架态已设，执行通道按需自愈: Name={_currentFrame.Name}")
                    Return True
                End If
                Dim testResult As String = Await queryTask
                ' Both the JSON-encoded form "alive" with its quotes and the bare text are
                ' accepted as a successful answer.
                If testResult = """alive""" OrElse testResult = "alive" Then
                    Log($"[SwitchToFrame] 成功: Name={_currentFrame.Name}")
                    Return True
                End If
                Log($"[SwitchToFrame] frame 测试异常: {testResult}")
                ' ClearFrameState is called on every False path after a frame was chosen, so the
                ' caller does not keep a frame that answered incorrectly.
                ClearFrameState()
                Return False
            Catch ex As Exception
                Log($"[SwitchToFrame] frame 测试异常: {ex.Message}")
                ClearFrameState()
                Return False
            End Try
        Catch ex As Exception
            ' This outer handler catches failures outside the inner blocks, such as an exception
            ' while _frames is locked or while the state is set, and clears the state the same
            ' way.
            Log($"[SwitchToFrame] 异常: {ex.Message}")
            ClearFrameState()
            Return False
        End Try
    End Function

End Class

End Namespace
