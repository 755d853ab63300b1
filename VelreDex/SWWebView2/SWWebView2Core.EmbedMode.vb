' Drives a hosted web page by injecting scripts so that a customs declaration detail page can be
' reached and checked. Each step builds a self-invoking JavaScript string and embeds caller values
' as JSON literals through JsonConvert. It runs the script with ExecuteJS and reads back a short
' status string such as "1", "0", "-1" or a "1|detail" form. Every wait goes through
' SwEmbedPumpSleep. swEmbedEnterDetail runs its steps in order: the ready gate, a fast link click,
' a fallback through the list page and query form, then a read-back check. swEmbedTopbarCleanup
' activates one tab, then compares tab counts before and after "close other".
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Namespace SWWebView2
Partial Public Class SWWebView2Core

    '私有变量命名都以下划线开头

#Region "内嵌模式 sw* 方法"

    ' ===== ExecuteJS 的返回值可能是 JSON 序列化后的字符串，这里解码还原 =====
    ' 解析为 JSON 字符串时返回其值，否则原样返回。
    Private Function SwEmbedUnwrapEval(raw As String) As String
        ' Nothing or "" is returned unchanged, so callers can still tell the two apart.
        If String.IsNullOrEmpty(raw) Then Return raw
        Try
            ' Example: raw "\"abc\"" parses to a string token and returns abc. Raw "42" parses to
            ' an integer token, so the text "42" is returned as it was. Malformed text throws, the
            ' exception is ignored, and raw is returned.
            Dim t = JToken.Parse(raw)
            If t.Type = JTokenType.String Then Return t.Value(Of String)()
        Catch
        End Try
        Return raw
    End Function

    ' ===== 等页面业务就绪再放行 =====
    ' 短轮询探测脚本是否就绪，就绪即放行；超过 maxWaitMs 上限也放行，走原有超时路径。
    Private Sub SwEmbedReadyGate(maxWaitMs As Integer, tag As String)
        ' Any exception ends the wait silently, so the caller carries on exactly as it would after
        ' a timeout.
        Try
            Dim w As New Stopwatch() : w.Start()
            ' Starting lastLog at -5000 makes elapsed minus lastLog at least 5000 on the first
            ' pass, so the first progress message is logged right away.
            Dim lastLog As Long = -5000
            ' poll is passed to the probe each round and goes 600, 1200, 2400, 4800. It then stays
            ' at 4800 because it only doubles while it is below that value.
            Dim poll As Integer = 600
            Do
                ' The in-flight count is read before probing and only feeds the log text. A
                ' non-zero count never holds the gate shut by itself.
                Dim inflight As Integer = GetNetInflightCount()
                If SwEmbedReadyProbe(poll) Then
                    If inflight > 0 Then
                        Log("[就绪门·" & tag & "] 脚本就绪但网络在途 " & inflight.ToString & " 个（多为心跳/长轮询），放行")
                    Else
                        Log("[就绪门·" & tag & "] 页面就绪（网络空闲+脚本通过），耗时 " & (w.ElapsedMilliseconds \ 1000).ToString & "s")
                    End If
                    Exit Do
                End If
                ' The timeout is checked after the probe, so at least one probe runs even when
                ' maxWaitMs is zero or negative. With 90000, release can come up to one 1500 ms
                ' sleep plus one probe after 90 s.
                If w.ElapsedMilliseconds > maxWaitMs Then
                    Log("[就绪门·" & tag & "][WARN] " & (maxWaitMs \ 1000).ToString & "s 未就绪（在途请求 " & inflight.ToString & " 个），放行走原有超时路径")
                    Exit Do
                End If
                ' The sleep between rounds stays fixed at 1500 ms, whatever the current poll value
                ' is.
                SwEmbedPumpSleep(1500)
                ' 退避：探测参数逐次翻倍，封顶 4800。
                If poll < 4800 Then poll *= 2
                ' Throttles progress messages to about one for every 5 s of elapsed time.
                If (w.ElapsedMilliseconds - lastLog) >= 5000 Then
                    Log("[就绪门·" & tag & "] 等待页面就绪… " & (w.ElapsedMilliseconds \ 1000).ToString & "s（在途请求 " & inflight.ToString & " 个；上限" & (maxWaitMs \ 1000).ToString & "s）")
                    lastLog = w.ElapsedMilliseconds
                End If
            Loop
        Catch
        End Try
    End Sub

    ' ===== 内嵌模式 selector 桥接 =====
    ' 查询文本：优先 jQuery（兼容 #temporaryNo:visible span 这类复杂选择器），
    ' jQuery 不可用或未命中时回退到 document.querySelectorAll。
    ' input/textarea/select/button 取 value（勾选框取 true/false），其余取文本。
    Private Function SwEmbedBridgeText(selector As String) As String
        Try
            ' Serializing turns the selector into a quoted, escaped JS string literal, so quotes
            ' or backslashes in it cannot end the script early.
            Dim selJs As String = JsonConvert.SerializeObject(selector)
            ' Only the first match is read. Checking e.length lets the same code handle a jQuery
            ' object or a NodeList. A button with an empty value falls back to its text. Any
            ' script error returns ''.
            Dim js As String = "(function(){try{var e=null;try{e=jQuery(" & selJs & ");}catch(e1){}" &
                "if(!e||e.length===0){try{e=document.querySelectorAll(" & selJs & ");}catch(e2){}}" &
                "if(!e||e.length===0)return '';var n=(e.length!==undefined)?e[0]:e;if(!n)return '';" &
                "var tag=(n.tagName||'').toLowerCase();var tp=((n.getAttribute&&n.getAttribute('type'))||'').toLowerCase();" &
                "var v='';if(tag==='input'){if(tp==='checkbox'||tp==='radio'){v=n.checked?'true':'false';}" &
                "else{v=(n.value!==undefined&&n.value!==null)?String(n.value):'';}}" &
                "else if(tag==='textarea'||tag==='select'){v=(n.value!==undefined&&n.value!==null)?String(n.value):'';}" &
                "else if(tag==='button'){v=(n.value!==undefined&&n.value!==null)?String(n.value):'';if(v===''){v=(n.textContent||n.innerText||'');}}" &
                "else{v=(n.textContent||n.innerText||'');}return String(v);}catch(e3){return '';}})()"
            ' The result is returned exactly as ExecuteJS gives it, without SwEmbedUnwrapEval.
            Return ExecuteJS(js)
        Catch
            ' Host-side failures map to "", the same as a missing element, so callers cannot tell
            ' the two apart.
            Return ""
        End Try
    End Function

    ' 按选择器取元素的 value，找不到元素返回空串。
    Private Function SwEmbedBridgeValue(id As String) As String
        Try
            ' The argument goes straight to document.querySelector on the main document only, with
            ' no jQuery or iframe lookup. A bare id therefore needs a leading #.
            Dim idJs As String = JsonConvert.SerializeObject(id)
            ' el.value||'' gives '' for elements without a value property and for empty values.
            Dim js As String = "(function(){try{var el=document.querySelector(" & idJs & ");" &
                  "if(!el)return '';" &
                  "return String(el.value||'');}catch(e){return '';}})()"
            Return ExecuteJS(js)
        Catch
            Return ""
        End Try
    End Function

    ' 用选择器取 input/textarea/select 的当前输入值（勾选框勾上时返回"是"），
    ' 其他元素取文本；找不到返回 ""。
    Private Function SwEmbedBridgeCss(selector As String) As String
        Try
            ' Uses the same lookup as SwEmbedBridgeText. The differences: a checked checkbox or
            ' radio returns '是' and an unchecked one returns ''. Buttons are read by their text
            ' rather than their value.
            Dim selJs As String = JsonConvert.SerializeObject(selector)
            Dim js As String = "(function(){try{var e=null;try{e=jQuery(" & selJs & ");}catch(e1){}" &
                "if(!e||e.length===0){try{e=document.querySelectorAll(" & selJs & ");}catch(e2){}}" &
                "if(!e||e.length===0)return '';var n=(e.length!==undefined)?e[0]:e;if(!n)return '';" &
                "var tag=(n.tagName||'').toLowerCase();" &
                "if(tag==='input'||tag==='textarea'||tag==='select'){var v=(n.value!==undefined&&n.value!==null)?String(n.value):'';" &
                "if(tag==='input'){var tp=((n.getAttribute&&n.getAttribute('type'))||'').toLowerCase();" &
                "if(tp==='checkbox'||tp==='radio'){return n.checked?'是':'';}}" &
                "return v;}return String(n.textContent||n.innerText||'');}catch(e3){return '';}})()"
            Return ExecuteJS(js)
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>内嵌改造：关闭残留的其他顶栏标签，只留查询标签。</summary>
    ''' <param name="keepQueryText">要保留并激活的标签文本（默认"查询"）</param>
    ''' <returns>关掉的标签个数（失败/无可关返回 0）</returns>
    Public Function swEmbedTopbarCleanup(Optional keepQueryText As String = "查询") As Integer
        Try
            Try
                ' A failure to switch is ignored, and the scripts below still run.
                SwitchToDocument()
            Catch
            End Try
            ' 1) 先激活查询标签（便于"关其他"后它保持 active）
            Dim actJs As String = "(function(){try{var as_=document.querySelectorAll('.page-tabs-content a.J_menuTab');" &
                "for(var i=0;i<as_.length;i++){var t=(as_[i].textContent||'').trim();" &
                "if(t.indexOf(" & JsonConvert.SerializeObject(If(keepQueryText, "")) & ")>=0 && t.indexOf('详情')<0){as_[i].click();return '1';}}" &
                "return '0';}catch(e){return '0';}})()"
            Dim act As String = ExecuteJS(actJs)
            Log("[顶栏扫尾] 激活查询标签: " & act)
            ' Pauses 800 ms only when a tab was actually clicked, so it is active before "close
            ' other" is pressed.
            If act = "1" Then SwEmbedPumpSleep(800)
            ' 2) 记录关前数量，点"关其他"，轮询等数量回落
            Dim countJs As String = "document.querySelectorAll('.page-tabs-content a.J_menuTab').length"
            Dim before As Integer = 0
            ' If the count cannot be parsed, before stays 0. closed then can never be positive, so
            ' the function returns 0.
            Int32.TryParse(ExecuteJS(countJs), before)
            Dim clkJs As String = "(function(){try{var el=document.querySelector('li.J_tabCloseOther > a');" &
                "if(!el)return '-1';el.click();return '1';}catch(e){return '-1';}})()"
            ' Any result other than '1' means the close-other link is missing or the script threw.
            ' The function then returns 0 without waiting.
            Dim r As String = ExecuteJS(clkJs)
            If r <> "1" Then
                Log("[顶栏扫尾] 关其他按钮不可用: " & r)
                Return 0
            End If
            ' Polls every 300 ms for up to 4 s and stops at the first count below before.
            ' Unparsable reads keep the previous value. Example: before 5 with reads 5, 5, 2 gives
            ' after 2 and closed 3. If the count never drops, 0 is returned.
            Dim deadline As Date = Date.Now.AddSeconds(4)
            Dim after As Integer = before
            While Date.Now < deadline
                Dim curText As String = ExecuteJS(countJs)
                Dim n As Integer = 0
                If Int32.TryParse(curText, n) Then after = n
                If after < before Then Exit While  ' 已回落（开始关掉）
                SwEmbedPumpSleep(300)
            End While
            Dim closed As Integer = before - after
            If closed > 0 Then Log("[顶栏扫尾] 已关闭 " & closed.ToString() & " 个标签（" & before.ToString() & "→" & after.ToString() & "）")
            ' Math.Max clamps a negative difference to 0. Example: before 2, then a read of 3 that
            ' never drops gives -1, which becomes 0.
            Return Math.Max(closed, 0)
        Catch ex As Exception
            Log("[顶栏扫尾] 异常: " & ex.Message)
            ' An exception gives the same result as "nothing closed".
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Every wait in this region goes through this single point, which delegates to MsgPumpSleep.
    ''' </summary>
    Private Sub SwEmbedPumpSleep(ms As Integer)
        MsgPumpSleep(ms)
    End Sub

    ''' <summary>内嵌改造：进入报关单详情页。先在当前页按单号精确点击链接；未命中则回到
    ''' 「报关数据查询」列表，切到基本查询，按统一编号（I/E 开头）或报关单号查询后点击结果链接；
    ''' 最后读回详情页编号校验。返回 True=已进详情且校验通过，False=失败。</summary>
    Public Function swEmbedEnterDetail(cusCiqNo As String, Optional waitSeconds As Integer = 40) As Boolean
        Try
            ' Blank input fails before any waiting or page interaction.
            If String.IsNullOrWhiteSpace(cusCiqNo) Then Return False
            ' 页面就绪门：先等列表页加载完整再开搜；就绪即放行，至多等到 90s 上限。
            SwEmbedReadyGate(90000, "进详情")
            ' Compares the first character, case-sensitive. 'I' or 'E' selects the 统一编号 field and
            ' a #cusCiqNo read-back. Any other prefix uses 报关单号 and #entryId.
            Dim isImport As Boolean = (Left(cusCiqNo, 1) = "I" Or Left(cusCiqNo, 1) = "E")
            Log("[swEmbedEnterDetail] 开始: " & cusCiqNo)
            Try
                SwitchToDocument()
            Catch
            End Try
            ' The serialized number replaces each NOPLACE marker, so it appears in the scripts as
            ' a quoted JS string.
            Dim noJs As String = JsonConvert.SerializeObject(cusCiqNo)
            ' ===== 入口A：在所有表格的 a 中按目标单号精确匹配后点击 =====
            Dim clickJsA As String = "(function(){ try{ var no=NOPLACE; var frs=document.querySelectorAll('iframe[name]:not([style*=" & Chr(34) & "display: none;" & Chr(34) & "])'); var docs=[document]; for(var i=0;i<frs.length;i++){ try{ if(frs[i].contentDocument) docs.push(frs[i].contentDocument); }catch(e){} } for(var d=0;d<docs.length;d++){ var as=docs[d].querySelectorAll('table a, tbody a'); for(var j=0;j<as.length;j++){ var t=(as[j].textContent||'').trim(); if(t===no){ as[j].click(); return '1'; } } } return '0'; }catch(e){ return '-1'; } })()"
            clickJsA = clickJsA.Replace("NOPLACE", noJs)
            Dim resA As String = ExecuteJS(clickJsA)
            ' Nothing, '0' or '-1' all mean the full fallback path runs.
            Dim entryClicked As Boolean = (resA IsNot Nothing AndAlso resA.StartsWith("1"))
            Log("[swEmbedEnterDetail] 快路径链接: " & If(entryClicked, "命中，跳过表单填写", "未命中（走完整路径）"))
            If Not entryClicked Then
                ' 未命中：切回主文档；不在查询列表页时点侧边栏「报关数据查询」菜单返回列表。
                Try
                    SwitchToDocument()
                Catch
                End Try
                ' The list page is recognised by #cusBasicQuery or #cusAdvancedQuery, either in
                ' the main document or in any visible named iframe.
                Dim onListJs As String = "(function(){ try{ var f=document.querySelector('#cusBasicQuery,#cusAdvancedQuery'); if(!f){ var fr=document.querySelectorAll('iframe[name]:not([style*=" & Chr(34) & "display: none;" & Chr(34) & "])'); for(var i=0;i<fr.length;i++){ try{ if(fr[i].contentDocument && fr[i].contentDocument.querySelector('#cusBasicQuery,#cusAdvancedQuery')) return true; }catch(e){} } return false; } return true; }catch(e){ return false; } })()"
                Dim onList As Boolean = ExecuteJSBool(onListJs)
                Log("[swEmbedEnterDetail] 查询页探测: " & onList.ToString)
                If Not onList Then
                    ' 点侧边栏「报关数据查询」菜单返回列表；未命中时等 1200ms 再试一次。
                    Dim retMenuJs As String = "(function(){try{var pat='报关数据查询';var re=new RegExp(pat,'i');var pl=pat.toLowerCase();var links=document.querySelectorAll('#menu_li a[data-href]');var exact=[];var fuzzy=[];for(var i=0;i<links.length;i++){var a=links[i];var lbl=a.querySelector('span.nav-label');var nm=lbl?(lbl.textContent||'').trim():((a.title||a.textContent||'').trim());if(nm.toLowerCase()===pl){exact.push(a);}else if(re.test(nm)||(a.title&&re.test(a.title))){fuzzy.push(a);}}var hits=exact.length>0?exact:fuzzy;if(hits.length===0)return '0';hits[0].click();return '1|'+hits.length;}catch(e){return '-1';}})()"
                    Dim retTry As String = ExecuteJS(retMenuJs)
                    Log("[swEmbedEnterDetail] 侧边栏点击返回: " & If(retTry Is Nothing, "(空)", retTry))
                    If retTry Is Nothing OrElse Not retTry.StartsWith("1") Then
                        SwEmbedPumpSleep(1200)
                        retTry = ExecuteJS(retMenuJs)
                        Log("[swEmbedEnterDetail] 侧边栏重试返回: " & If(retTry Is Nothing, "(空)", retTry))
                    End If
                    If retTry Is Nothing OrElse Not retTry.StartsWith("1") Then
                        ' 菜单找不到（疑似已偏模块）返 False
                        Log("[swEmbedEnterDetail] 未找到报关数据查询入口（未进入业务模块？）")
                        Return False
                    End If
                    ' Gives the list module 600 ms to load after the menu click.
                    SwEmbedPumpSleep(600)
                End If
                Try
                    SwitchToDocument()
                Catch
                End Try
                ' 切到基本查询模式：只找可见按钮，文本压空白后完全等于"基本查询"才点。
                Dim basicJs As String = "(function(){ try{ var frs=document.querySelectorAll('iframe[name]:not([style*=" & Chr(34) & "display: none;" & Chr(34) & "])'); var docs=[document]; for(var i=0;i<frs.length;i++){ try{ if(frs[i].contentDocument) docs.push(frs[i].contentDocument); }catch(e){} } " &
                    "for(var d=0;d<docs.length;d++){ var doc=docs[d]; if(!doc.querySelector('#cusBasicQuery,#cusAdvancedQuery')) continue; var btns=doc.querySelectorAll('button'); " &
                    "for(var i=0;i<btns.length;i++){ if(btns[i].offsetParent===null) continue; var t=(btns[i].textContent||'').replace(/\s+/g,''); if(t==='基本查询'){ btns[i].click(); return '1|基本查询已点击'; } } } " &
                    "return '0|未找到基本查询按钮（可能已在基本查询态）'; }catch(e){ return '-1|'+e.message; } })()"
                Dim basicRes As String = ExecuteJS(basicJs)
                Log("[swEmbedEnterDetail] 基本查询切换: " & If(basicRes, "(空)"))
                SwEmbedPumpSleep(300)
                ' 填表并查询：统一编号（I/E 开头）填"统一编号"，否则填"报关单号"；两框先清空，再点可见的查询按钮。
                Dim formJs As String = "(function(){ try{ function setVal(inp,val){ var proto=(inp.tagName==='TEXTAREA')?window.HTMLTextAreaElement.prototype:window.HTMLInputElement.prototype; var pd=Object.getOwnPropertyDescriptor(proto,'value'); if(pd&&pd.set){ pd.set.call(inp,val); } else { inp.value=val; } inp.dispatchEvent(new Event('input',{bubbles:true})); inp.dispatchEvent(new Event('change',{bubbles:true})); } " &
                    "var no=NOPLACE; var uni=ISUNI; var frs=document.querySelectorAll('iframe[name]:not([style*=" & Chr(34) & "display: none;" & Chr(34) & "])'); var docs=[document]; for(var i=0;i<frs.length;i++){ try{ if(frs[i].contentDocument) docs.push(frs[i].contentDocument); }catch(e){} } " &
                    "for(var d=0;d<docs.length;d++){ var doc=docs[d]; if(!doc.querySelector('#cusBasicQuery,#cusAdvancedQuery')) continue; var search=null; var btns=doc.querySelectorAll('button'); " &
                    "for(var i=0;i<btns.length;i++){ if(btns[i].offsetParent===null) continue; var t=(btns[i].textContent||'').replace(/\s+/g,''); if(t==='查询'){ search=btns[i]; } } " &
                    "if(!search){ for(var i2=0;i2<btns.length;i2++){ if(btns[i2].offsetParent===null) continue; var t2=(btns[i2].textContent||'').replace(/\s+/g,''); if(t2.indexOf('查询')===0){ search=btns[i2]; } } } " &
                    "var entry=null,cus=null; var lbs=doc.querySelectorAll('div.itswLable'); for(var i=0;i<lbs.length;i++){ if(lbs[i].offsetParent===null) continue; var lt=(lbs[i].textContent||'').trim(); if(!lt) continue; var inp=null; var sib=lbs[i].nextElementSibling; if(sib){ inp=sib.querySelector('input[type=text]'); } if(!inp){ var pe=lbs[i].parentElement; if(pe){ inp=pe.querySelector('input[type=text]'); } } if(!inp) continue; if(lt.indexOf('报关单号')>=0) entry=inp; if(lt.indexOf('统一编号')>=0) cus=inp; } " &
                    "var st='报关单号='+(entry?'有':'无')+' 统一编号='+(cus?'有':'无')+' 查询按钮='+(search?'有':'无'); if(!search) return '0|'+st; if(entry){ setVal(entry,''); } if(cus){ setVal(cus,''); } if(uni){ if(cus){ setVal(cus,no); } } else { if(entry){ setVal(entry,no); } } search.click(); return '1|'+st; } " &
                    "return '0|未找到查询表单文档'; }catch(e){ return '-1|'+e.message; } })()"
                ' ISUNI becomes the JS literal true or false, because Boolean.ToString gives
                ' "True" or "False" before ToLower.
                formJs = formJs.Replace("NOPLACE", noJs).Replace("ISUNI", isImport.ToString().ToLower())
                Dim formRes As String = ExecuteJS(formJs)
                Log("[swEmbedEnterDetail] 表单填写+查询: " & If(formRes, "(空)"))
                ' Only a missing search button, a missing form document or a script error stops
                ' here. A missing input box still leads to a search with both boxes cleared.
                If formRes Is Nothing OrElse Not formRes.StartsWith("1") Then
                    Log("[swEmbedEnterDetail] 查询表单操作失败（状态见上行），未能点击查询按钮")
                    Return False
                End If
                SwEmbedPumpSleep(500)
                WaitForNetworkIdle(10.0F, 300, 200)
                Try
                    SwitchToFrame(False, "iframe[name]:not([style*=" & Chr(34) & "display: none" & Chr(34) & "])", Nothing)
                Catch
                End Try
                Try
                    ' The result script walks the iframes itself starting from the main document,
                    ' so it runs after switching back there.
                    SwitchToDocument()
                Catch
                End Try
                ' 在查询结果中点编号链接：先精确匹配链接文本，再按行文本包含单号点行内首个链接；最多 3 次。
                Dim resultJs As String = "(function(){ try{ var no=NOPLACE; var frs=document.querySelectorAll('iframe[name]:not([style*=" & Chr(34) & "display: none;" & Chr(34) & "])'); var docs=[document]; for(var i=0;i<frs.length;i++){ try{ if(frs[i].contentDocument) docs.push(frs[i].contentDocument); }catch(e){} } " &
                    "for(var d=0;d<docs.length;d++){ var as=docs[d].querySelectorAll('table a, tbody a'); for(var j=0;j<as.length;j++){ var t=(as[j].textContent||'').trim(); if(t===no){ as[j].click(); return '1'; } } } " &
                    "for(var d2=0;d2<docs.length;d2++){ var trs=docs[d2].querySelectorAll('table tbody tr'); for(var r=0;r<trs.length;r++){ var rt=(trs[r].textContent||''); if(rt.indexOf(no)>=0){ var lk=trs[r].querySelector('a'); if(lk){ lk.click(); return '1'; } } } } " &
                    "return '0'; }catch(e){ return '-1'; } })()"
                resultJs = resultJs.Replace("NOPLACE", noJs)
                Dim resultRes As String = ""
                ' Up to 3 attempts, 1200 ms apart, which adds at most about 2.4 s of waiting.
                For tryNo As Integer = 1 To 3
                    resultRes = ExecuteJS(resultJs)
                    If resultRes IsNot Nothing AndAlso resultRes.StartsWith("1") Then Exit For
                    If tryNo < 3 Then SwEmbedPumpSleep(1200)
                Next
                Log("[swEmbedEnterDetail] 结果链接点击返回: " & If(resultRes, "(空)"))
                If resultRes Is Nothing OrElse Not resultRes.StartsWith("1") Then
                    Log("[swEmbedEnterDetail] 查询结果中未找到编号链接: " & cusCiqNo)
                    Return False
                End If
            End If
            SwEmbedPumpSleep(300)
            Try
                SwitchToDocument()
            Catch
            End Try
            ' Waits a fixed 2 s for the detail page to render before the first read-back.
            SwEmbedPumpSleep(2000)
            ' 详情校验：读回 #cusCiqNo（统一编号）或 #entryId（报关单号），与目标一致才算进入成功；最多 8 次。
            Dim verifyJs As String = "(function(){ try{ var sel='SELPLACE'; var frs=document.querySelectorAll('iframe[name]:not([style*=" & Chr(34) & "display: none;" & Chr(34) & "])'); var docs=[document]; for(var i=0;i<frs.length;i++){ try{ if(frs[i].contentDocument) docs.push(frs[i].contentDocument); }catch(e){} } " &
                "for(var d=0;d<docs.length;d++){ var el=null; try{ el=docs[d].querySelector(sel); }catch(e){} if(el){ var v=(el.value!==undefined&&el.value!==null&&el.value!=='')?el.value:''; if(v===''){ v=((el.textContent||'').trim()); } if(v!==''){ return v; } } } " &
                "return ''; }catch(e){ return ''; } })()"
            Dim verified As Boolean = False
            Dim readVal As String = ""
            verifyJs = verifyJs.Replace("SELPLACE", If(isImport, "#cusCiqNo", "#entryId"))
            ' Makes up to 8 reads, 2 s apart, so at most about 14 s of waiting after the first
            ' read. Only the read value is trimmed, and the comparison with cusCiqNo is exact and
            ' case-sensitive.
            For readNo As Integer = 1 To 8
                Dim raw As String = ExecuteJS(verifyJs)
                readVal = If(raw, "").Trim()
                Log("[swEmbedEnterDetail] 验证读值#" & readNo.ToString() & ": " & If(readVal = "", "(空)", readVal))
                If readVal = cusCiqNo Then
                    verified = True
                    Exit For
                End If
                If readNo < 8 Then SwEmbedPumpSleep(2000)
            Next
            Log("[swEmbedEnterDetail] 详情验证: 读值=" & If(readVal = "", "(空)", readVal) & " 期望=" & cusCiqNo & " → " & If(verified, "通过", "未通过"))
            ' CloseAllLayers(True) runs only for verified E-prefixed numbers. Its failure does not
            ' change the result.
            If verified AndAlso Left(cusCiqNo, 1) = "E" Then
                Try
                    CloseAllLayers(True)
                Catch
                End Try
            End If
            Return verified
        Catch ex As Exception
            Log("[swEmbedEnterDetail] 异常: " & ex.Message)
            ' Any exception is logged and reported as a failure to enter the detail page.
            Return False
        End Try
    End Function

#End Region

End Class
End Namespace
