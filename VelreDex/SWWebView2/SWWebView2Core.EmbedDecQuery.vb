' Drives the embedded WebView2 page through a customs declaration data query and reports the
' outcome as a string that starts with "ok:" or "error:". The inputs are normalized and validated
' first. The date span then picks either the basic view (one week) or the advanced view (half
' year). If the query form is missing, the sidebar menu is used to reach it. Each later step
' injects a script that searches the top document and every visible named iframe for the form
' marked by #cusBasicQuery or #cusAdvancedQuery. In order, those steps switch the view, fill the
' dropdown conditions, write the dates, clear the number fields, click search and wait for the
' network to go idle.
Imports System.Net.WebSockets
Imports System.Runtime.InteropServices
Imports Microsoft.Web.WebView2.Core
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Namespace SWWebView2
    Partial Public Class SWWebView2Core

        ''' <summary>
        ''' Returns "error:…" for unrecognized input, navigation failure, date-write failure or any
        ''' exception, and otherwise "ok:…". keepUnset=True fills only the conditions the caller
        ''' gave and leaves the rest as the page has them. keepUnset=False writes every dropdown and
        ''' may clear the closed-status box.
        ''' </summary>
        Public Function swEmbedDecQueryExecute(ByVal declType As String, ByVal ieFlag As String, ByVal closedFlag As String, ByVal etpsCategory As String, ByVal dateStart As String, ByVal dateEnd As String, Optional ByVal appName As String = "", Optional ByVal keepUnset As Boolean = False) As String
            Try
                Log("[swEmbedDecQueryExecute] 0 开始（无授权门槛）")
                ' 编排前先确保内嵌 Edge 已绘制就绪。
                SwEmbedReadyGate(90000, "报关数据查询")
                ' ===== 入参归一化 + 校验 =====
                Log("[swEmbedDecQueryExecute] 开始: 类型=" & declType & " 进出口=" & ieFlag & " 结关=" & closedFlag & " 企业=" & etpsCategory & " 日期=" & dateStart & "~" & dateEnd)
                ' The code treats "?" from the normalizer as unrecognized and an empty result as
                ' "not specified". The later keepUnset checks depend on that empty value.
                Dim nType As String = SwEmbedDecQueryNorm("报关单类型", declType)
                Dim nIe As String = SwEmbedDecQueryNorm("进出口标志", ieFlag)
                Dim nClosed As String = SwEmbedDecQueryNorm("是否结关", closedFlag)
                Dim nEtps As String = SwEmbedDecQueryNorm("企业类别", etpsCategory)
                If nType = "?" Then Return "error:报关单类型无法识别：" & declType
                If nIe = "?" Then Return "error:进出口标志无法识别：" & ieFlag
                If nClosed = "?" Then Return "error:是否结关无法识别：" & closedFlag
                If nEtps = "?" Then Return "error:企业类别无法识别：" & etpsCategory
                Dim d1 As DateTime, d2 As DateTime
                ' Both dates must parse before the range checks, so d1 and d2 are always set from
                ' here on.
                If Not SwEmbedDecQueryParseDate(dateStart, d1) Then Return "error:起始日期无法识别：" & dateStart
                If Not SwEmbedDecQueryParseDate(dateEnd, d2) Then Return "error:终止日期无法识别：" & dateEnd
                If d2 < d1 Then Return "error:终止日期早于起始日期：" & dateStart & " → " & dateEnd
                ' The span counts both end days: the same start and end day gives 1, and an end
                ' seven days after the start gives 8. If the parsed values carry a time of day,
                ' CInt rounds the fractional day count.
                Dim spanDays As Integer = CInt((d2 - d1).TotalDays) + 1
                ' 184 days is the largest span the advanced view accepts, so wider ranges fail
                ' before the page is touched.
                If spanDays > 184 Then Return "error:日期区间 " & spanDays & " 天超过高级查询半年上限（184天），请缩小范围"
                ' ===== 选界面：>7 天 高级查询(半年)，<=7 天 基本查询(一周内) =====
                Dim targetView As String = If(spanDays > 7, "高级查询", "基本查询")

                ' ===== 3 进入查询页：必须到达 #cusBasicQuery 才放行 =====
                Try : SwitchToDocument() : Catch : End Try
                ' The probe returns '1' if either form exists in the top document or in any named
                ' iframe without an inline display:none. Iframes that throw on contentDocument
                ' access are skipped. Appending "" turns a Nothing result into an empty string so
                ' the comparisons below never see null.
                Dim _qFound As String = ExecuteJS("(function(){ try{ var f=document.querySelector('#cusBasicQuery,#cusAdvancedQuery'); if(!f){ var fr=document.querySelectorAll('iframe[name]:not([style*=""display: none;""])'); for(var i=0;i<fr.length;i++){ try{ if(fr[i].contentDocument && fr[i].contentDocument.querySelector('#cusBasicQuery,#cusAdvancedQuery')) return '1'; }catch(e){} } return '0'; } return '1'; }catch(e){ return '0'; } })()") & ""
                Log("[swEmbedDecQueryExecute] 3 查询页探测: " & _qFound)
                ' Only when the form is absent does the code navigate through the sidebar; an
                ' already-open query page is used as is.
                If _qFound <> "1" Then
                    ' 在侧边栏做同口径查找+点击（文本 trim；优先精确等于"报关数据查询"，否则模糊匹配）。
                    ' 不区分后面的业务模块（报关/复式预核等）——点到哪个是哪个，够用即可。
                    Dim _menuClickJS As String = "(function(){try{var pat='报关数据查询';var re=new RegExp(pat,'i');var pl=pat.toLowerCase();var links=document.querySelectorAll('#menu_li a[data-href]');" & _
                        "var exact=[];var fuzzy=[];for(var i=0;i<links.length;i++){var a=links[i];var lbl=a.querySelector('span.nav-label');var nm=lbl?(lbl.textContent||'').trim():((a.title||a.textContent||'').trim());if(nm.toLowerCase()===pl){exact.push(a);}else if(re.test(nm)||(a.title&&re.test(a.title))){fuzzy.push(a);}}var hits=exact.length>0?exact:fuzzy;if(hits.length===0)return '0';hits[0].click();return '1|'+hits.length;}catch(e){return '-1';}})()"
                    ' The menu script returns '1|n' after clicking the first of n matches, '0'
                    ' when nothing matches and '-1' on a script error. Exact label matches win
                    ' over fuzzy ones.
                    Dim _menuClickRes As String = ExecuteJS(_menuClickJS) & ""
                    Log("[swEmbedDecQueryExecute] 侧边栏点击: " & (If(_menuClickRes = "", "(空)", _menuClickRes)))
                    ' One retry after 1.2 s covers a sidebar that has not finished rendering on
                    ' the first attempt.
                    If _menuClickRes <> "1" AndAlso Not _menuClickRes.StartsWith("1|") Then
                        SwEmbedPumpSleep(1200)
                        _menuClickRes = ExecuteJS(_menuClickJS) & ""
                        Log("[swEmbedDecQueryExecute] 侧边栏重试: " & (If(_menuClickRes = "", "(空)", _menuClickRes)))
                    End If
                    ' Any result other than '1' or '1|…' after the retry means no entry was
                    ' clicked, so the call stops with an error.
                    If _menuClickRes <> "1" AndAlso Not _menuClickRes.StartsWith("1|") Then
                        Log("[swEmbedDecQueryExecute] ✘ 未找到报关数据查询入口（未进入业务模块？）")
                        Return "error:未找到报关数据查询入口（请确认已登录单一窗口并进入通关业务页）"
                    End If
                    ' Clicking the menu only starts loading the iframe. The same probe as above is
                    ' polled every 600 ms for up to 15 s until the form's contentDocument is
                    ' reachable.
                    SwEmbedPumpSleep(600)
                    ' 点完 menu 需要等报关数据查询 iframe 建立 contentDocument 才有 #cusBasicQuery。
                    ' 轮询 #cusBasicQuery 出现，超时 15 秒才放弃。
                    Dim _queryFormSw As Stopwatch = Stopwatch.StartNew()
                    While _queryFormSw.ElapsedMilliseconds < 15000
                        _qFound = ExecuteJS("(function(){ try{ var f=document.querySelector('#cusBasicQuery,#cusAdvancedQuery'); if(!f){ var fr=document.querySelectorAll('iframe[name]:not([style*=""display: none;""])'); for(var i=0;i<fr.length;i++){ try{ if(fr[i].contentDocument && fr[i].contentDocument.querySelector('#cusBasicQuery,#cusAdvancedQuery')) return '1'; }catch(e){} } return '0'; } return '1'; }catch(e){ return '0'; } })()") & ""
                        If _qFound = "1" Then Exit While
                        SwEmbedPumpSleep(600)
                    End While
                    ' Reaching the timeout without '1' means the page never showed the form,
                    ' usually because the user is not logged in.
                    If _qFound <> "1" Then
                        Log("[swEmbedDecQueryExecute] ✘ 无法进入报关数据查询页面")
                        Return "error:无法进入报关数据查询页面（请先登录单一窗口）"
                    End If
                End If

                ' ===== 4 表单检查点 =====
                Dim findFormJS As String = "(function(){ try{ var frs=document.querySelectorAll('iframe[name]:not([style*=""display: none;""])'); var docs=[document]; for(var i=0;i<frs.length;i++){ try{ if(frs[i].contentDocument) docs.push(frs[i].contentDocument); }catch(e){} } for(var d=0;d<docs.length;d++){ var doc=docs[d]; if(!doc.querySelector('#cusBasicQuery,#cusAdvancedQuery')) continue; function g(s){ var e=doc.querySelector(s); return e?(e.value||''):''; } var dqb=doc.querySelector('#decQuery'); var qp3=dqb?(dqb.getAttribute('queryPage')||''):'无decQuery'; var fm3=null; if(qp3==='cusBasicQuery'||qp3==='cusAdvancedQuery'){ fm3=doc.querySelector('#'+qp3); } if(!fm3){ fm3=doc.querySelector('#cusBasicQuery')||doc.querySelector('#cusAdvancedQuery'); } var du=fm3?(fm3.querySelector('input[name=updateTime]')||fm3.querySelector('#updateTime')):null; var de=fm3?(fm3.querySelector('input[name=updateTimeEnd]')||fm3.querySelector('#updateTimeEnd')):null; return '页='+qp3+' 日期框='+(du?((du.id||du.name)+'='+(du.value||'(空)')):'未命中')+' 至框='+(de?((de.id||de.name)+'='+(de.value||'(空)')):'未命中')+' 结关框='+(g('#tableFlagName')||'(空)'); } return ''; }catch(e){ return 'ERR:'+e.message; } })()"
                ' This checkpoint is diagnostic only: it logs which queryPage the #decQuery
                ' element reports, along with the current date and status box values, and nothing
                ' below depends on its result.
                Log("[swEmbedDecQueryExecute] 3b 表单检查点: " & If(ExecuteJS(findFormJS), "(空返回)"))

                ' ===== 切换到目标界面（点顶部按钮）=====
                Dim gotoView As String = "(function(){ try{ var frs=document.querySelectorAll('iframe[name]:not([style*=""display: none;""])'); var docs=[document]; for(var i=0;i<frs.length;i++){ try{ if(frs[i].contentDocument) docs.push(frs[i].contentDocument); }catch(e){} } for(var d=0;d<docs.length;d++){ var doc=docs[d]; if(!doc.querySelector('#cusBasicQuery,#cusAdvancedQuery')) continue; var btns=doc.querySelectorAll('button'); for(var i=0;i<btns.length;i++){ if(btns[i].offsetParent===null) continue; var t=(btns[i].textContent||'').replace(/\s+/g,''); if(t==='BTNTXT'){ btns[i].click(); return '1|BTNTXT已点击'; } } } return '0|未找到基本查询按钮（可能已在基本查询态）'; }catch(e){ return '-1|'+e.message; } })()"
                ' BTNTXT becomes the visible button label of the target view. A '0|…' result,
                ' meaning no such button, is not an error, because the form may already be in that
                ' view.
                gotoView = gotoView.Replace("BTNTXT", If(targetView = "高级查询", "高级查询", "基本查询"))
                gotoView = gotoView.Replace("未找到基本查询按钮", "未找到切换按钮（可能已在目标界面）")
                Dim gotoRaw As String = ExecuteJS(gotoView) & ""
                Log("[swEmbedDecQueryExecute] 切换" & targetView & ": " & (If(gotoRaw = "", "(空)", gotoRaw)))
                ' Together with the next pause this gives about 900 ms for the view switch to
                ' re-render before the fields are looked up.
                SwEmbedPumpSleep(300)

                SwEmbedPumpSleep(600)
                ' ===== 7 按分支字段名精确 fill（用目标分支的 ID/NAME）=====
                Dim _typeId As String, _ieId As String, _etpsId As String, _statusId As String, _statusName As String
                ' 基本查询显示隐藏插件控件（NAME1/ID1 写法）；高级查询正常控件（NAME 写法）
                If targetView = "高级查询" Then
                    _typeId = "#dclTrnRelFlagName" : _ieId = "#cusIEFlagName" : _etpsId = "#etpsCategoryName"
                    _statusId = "#cusDecStatusName" : _statusName = "cusDecStatus"
                Else
                    _typeId = "#dclTrnRelFlag1Name" : _ieId = "#cusIEFlag1Name" : _etpsId = "#etpsCategory1Name"
                    _statusId = "#tableFlagName" : _statusName = "tableFlag"
                End If
                ' 等目标分支查询表单真正出现再 fill。
                ' "目标字段元素出现且可见"才放行（基本查的 #dclTrnRelFlag1Name，高级的 #dclTrnRelFlagName）。
                Dim _stableJS As String = "(function(){ try{ var frs=document.querySelectorAll('iframe[name]:not([style*=""display: none;""])'); var docs=[document]; for(var i=0;i<frs.length;i++){ try{ if(frs[i].contentDocument) docs.push(frs[i].contentDocument); }catch(e){} } for(var d=0;d<docs.length;d++){ var doc=docs[d]; if(!doc.querySelector('#cusBasicQuery,#cusAdvancedQuery')) continue; var el=doc.querySelector('DISPID'); return (el&&el.offsetParent!==null)?'1':'0'; } return '0'; }catch(e){ return '0'; } })()"
                ' The stability gate waits until the target view's declaration-type field exists
                ' and is visible (offsetParent not null). It polls every 400 ms for up to 6 s, and
                ' a timeout is only logged, never fatal.
                _stableJS = _stableJS.Replace("DISPID", _typeId)
                Dim _stableSw As Stopwatch = Stopwatch.StartNew()
                Dim _stableRes As String = "0"
                While _stableSw.ElapsedMilliseconds < 6000
                    _stableRes = ExecuteJS(_stableJS) & ""
                    If _stableRes = "1" Then Exit While
                    SwEmbedPumpSleep(400)
                End While
                Log("[swEmbedDecQueryExecute] 表单稳定门: " & (If(_stableRes = "1", "通过", "超时(继续)")) & " " & (_stableSw.ElapsedMilliseconds \ 1000).ToString() & "s")
                SwEmbedPumpSleep(600)
                ' _totalCount counts the conditions attempted and _filledCount those the fill
                ' helper confirmed. Both feed the "条件=x/y" part of the result.
                Dim _filledCount As Integer = 0, _totalCount As Integer = 0, _fillFails As String = ""
                ' keepUnset（目标框查询）下三框只填有值的，未指定的保留原值。
                ' 全量查询(keepUnset=False)仍无条件填全。
                If Not keepUnset OrElse nType <> "" Then
                    ' Stripping and re-adding "#" yields the same selector as _typeId. The last
                    ' argument is the hidden field name that goes with the visible display input.
                    If Not SwEmbedDecQueryFillAuto("报关单类型", nType, "#" & _typeId.Replace("#", ""), "dclTrnRelFlag") Then
                        _fillFails &= "报关单类型 "
                    Else
                        _filledCount += 1
                    End If
                    _totalCount += 1
                End If
                If Not keepUnset OrElse nIe <> "" Then
                    If Not SwEmbedDecQueryFillAuto("进出口标志", nIe, _ieId, "cusIEFlag") Then
                        _fillFails &= "进出口标志 "
                    Else
                        _filledCount += 1
                    End If
                    _totalCount += 1
                End If
                If Not keepUnset OrElse nEtps <> "" Then
                    If Not SwEmbedDecQueryFillAuto("企业类别", nEtps, _etpsId, "etpsCategory") Then
                        _fillFails &= "企业类别 "
                    Else
                        _filledCount += 1
                    End If
                    _totalCount += 1
                End If
                ' ===== 7 按结关字段分支填料 =====
                ' 高级查询：是否结关=是 时填 报关状态=结关，否/空 不填。
                ' 基本查询：是否结关有值才填。
                If targetView = "高级查询" Then
                    If nClosed = "是" Then
                        If Not SwEmbedDecQueryFillAuto("报关状态", "结关", _statusId, _statusName) Then
                            _fillFails &= "报关状态 "
                        Else
                            _filledCount += 1
                        End If
                        _totalCount += 1
                    End If
                Else
                    ' In the basic view the normalized closed flag is written as is, but only when
                    ' one was given.
                    If nClosed <> "" Then
                        If Not SwEmbedDecQueryFillAuto("是否结关", nClosed, _statusId, _statusName) Then
                            _fillFails &= "是否结关 "
                        Else
                            _filledCount += 1
                        End If
                        _totalCount += 1
                    End If
                End If
                ' A partial fill only produces a warning; the query still runs with whatever the
                ' page holds.
                If _filledCount < _totalCount Then
                    ' 查询 fill 不变量：填了指定值、没填的保留原值，不做“未填=留空”校验，仅警告。
                    Log("[swEmbedDecQueryExecute] ⚠ 部分条件未确认：" & _fillFails & "（继续执行——Chrome 30014 同款仅警告；否/空=清空即预期口径，Run2 实证误报）")
                End If

                ' ===== 日期 setVal 重试（取可见的 updateTime/updateTimeEnd 输入框）=====
                ' setVal 是 React 原型 setter 写对控件（React controlled input 裸写 value 会被覆盖，实测不见效）。
                Dim tmTmpl As String = "(function(){ try{ " & _
                    "function setVal(inp,val){ var proto=(inp.tagName==='TEXTAREA')?window.HTMLTextAreaElement.prototype:window.HTMLInputElement.prototype; var pd=Object.getOwnPropertyDescriptor(proto,'value'); if(pd&&pd.set){ pd.set.call(inp,val); } else { inp.value=val; } inp.dispatchEvent(new Event('input',{bubbles:true})); inp.dispatchEvent(new Event('change',{bubbles:true})); } " & _
                    "var frs=document.querySelectorAll('iframe[name]:not([style*=""display: none;""])'); var docs=[document]; for(var i=0;i<frs.length;i++){ try{ if(frs[i].contentDocument) docs.push(frs[i].contentDocument); }catch(e){} } " & _
                    "for(var d=0;d<docs.length;d++){ var doc=docs[d]; if(!doc.querySelector('#cusBasicQuery,#cusAdvancedQuery')) continue; " & _
                    "function vis(sel){ var es=doc.querySelectorAll(sel); for(var q=0;q<es.length;q++){ if(es[q].offsetParent!==null) return es[q]; } return null; } function df(n){ return vis('input[name=' + n + ']')||vis('#' + n); } " & _
                    "var fA=df('updateTime'); var fB=df('updateTimeEnd'); " & _
                    "if(fA&&fB){ setVal(fA,'D1'); setVal(fB,'D2'); return '1|起='+(fA.value||'')+'|止='+(fB.value||''); } " & _
                    "var arr=[]; var is=doc.querySelectorAll('input'); for(var i=0;i<is.length&&arr.length<8;i++){ var low=((is[i].id||'')+' '+(is[i].name||'')).toLowerCase(); if(low.indexOf('update')>-1||low.indexOf('time')>-1||low.indexOf('date')>-1){ arr.push((is[i].id||'-')+'/'+(is[i].name||'-')+'/'+(is[i].type||'-')+'/'+(is[i].offsetParent!==null?'可见':'隐藏')); } } " & _
                    "return '0|未命中;候选='+(arr.join(',')||'(无)'); } return '0|无表单文档'; }catch(e){ return '-1|'+e.message; } })()"
                ' The date placeholders are filled as yyyy-MM-dd before injection. setVal goes
                ' through the prototype value setter and fires input and change events, so
                ' framework-controlled inputs keep the value.
                tmTmpl = tmTmpl.Replace("D1", d1.ToString("yyyy-MM-dd")).Replace("D2", d2.ToString("yyyy-MM-dd"))
                Dim _tmRes As String = "0|未执行"
                ' There are up to 12 attempts 400 ms apart, roughly 5 s in total, because the date
                ' inputs can appear after the dropdowns. Only a result starting with '1' means
                ' both visible date boxes were written.
                For tmLoop As Integer = 1 To 12
                    _tmRes = ExecuteJS(tmTmpl) & ""
                    If _tmRes.StartsWith("1") Then Exit For
                    SwEmbedPumpSleep(400)
                Next
                Log("[swEmbedDecQueryExecute] 日期写入: " & (If(_tmRes = "", "(空)", _tmRes)))
                ' 日期写不进 → 不查。
                If Not _tmRes.StartsWith("1") Then
                    Return "error:日期未能写入页面（" & _tmRes & "），请重试"
                End If

                ' ===== 查询、等待、返回 =====
                ' 清空报关单号/统一编号，按需清空结关框，再点击查询按钮。
                Dim searchJS As String = "(function(){ try{ function setVal(inp,val){ var proto=(inp.tagName==='TEXTAREA')?window.HTMLTextAreaElement.prototype:window.HTMLInputElement.prototype; var pd=Object.getOwnPropertyDescriptor(proto,'value'); if(pd&&pd.set){ pd.set.call(inp,val); } else { inp.value=val; } inp.dispatchEvent(new Event('input',{bubbles:true})); inp.dispatchEvent(new Event('change',{bubbles:true})); } " & _
                    "var frs=document.querySelectorAll('iframe[name]:not([style*=""display: none;""])'); var docs=[document]; for(var i=0;i<frs.length;i++){ try{ if(frs[i].contentDocument) docs.push(frs[i].contentDocument); }catch(e){} } " & _
                    "for(var d=0;d<docs.length;d++){ var doc=docs[d]; if(!doc.querySelector('#cusBasicQuery,#cusAdvancedQuery')) continue; " & _
                    "var search=null; var btns=doc.querySelectorAll('button'); for(var i=0;i<btns.length;i++){ if(btns[i].offsetParent===null) continue; var t=(btns[i].textContent||'').replace(/\s+/g,''); if(t==='查询'){ search=btns[i]; } } " & _
                    "if(!search){ for(var i2=0;i2<btns.length;i2++){ if(btns[i2].offsetParent===null) continue; var t2=(btns[i2].textContent||'').replace(/\s+/g,''); if(t2.indexOf('查询')===0){ search=btns[i2]; } } } " & _
                    "var entry=null,cus=null; var lbs=doc.querySelectorAll('div.itswLable'); for(var i=0;i<lbs.length;i++){ if(lbs[i].offsetParent===null) continue; var lt=(lbs[i].textContent||'').trim(); if(!lt) continue; var inp=null; var sib=lbs[i].nextElementSibling; if(sib){ inp=sib.querySelector('input[type=text]'); } if(!inp){ var pe=lbs[i].parentElement; if(pe){ inp=pe.querySelector('input[type=text]'); } } if(!inp) continue; if(lt.indexOf('报关单号')>=0) entry=inp; if(lt.indexOf('统一编号')>=0) cus=inp; } " & _
                    "var st='报关单号='+(entry?'有':'无')+' 统一编号='+(cus?'有':'无')+' 查询按钮='+(search?'有':'无'); " & _
                    "if(!search) return '0|'+st; " & _
                    "if(entry){ setVal(entry,''); } if(cus){ setVal(cus,''); } " & _
                    "function vis(sel){ var es=doc.querySelectorAll(sel); for(var q=0;q<es.length;q++){ if(es[q].offsetParent!==null) return es[q]; } return null; } " & _
                    "var f; var dq2=doc.querySelector('#decQuery'); st+='|页='+((dq2?(dq2.getAttribute('queryPage')||''):'')||'?');  CLSCLEAR search.click(); return '1|'+st; } return '0|未找到查询表单文档'; }catch(e){ return '-1|'+e.message; } })()"
                searchJS = searchJS.Replace("D1", d1.ToString("yyyy-MM-dd")).Replace("D2", d2.ToString("yyyy-MM-dd"))
                ' keepOriginal=True 时在查询前清空结关框。
                Dim keepOriginal As Boolean
                If targetView = "高级查询" Then
                    ' Advanced view: with keepUnset it is cleared only for "否". Without keepUnset
                    ' it is cleared for anything but "是", so "", "否" and every other value clear
                    ' and only "是" keeps the "结关" just filled.
                    keepOriginal = If(keepUnset, nClosed = "否", nClosed = "" OrElse nClosed <> "是")
                Else
                    ' Basic view: it is cleared only for a full query (keepUnset=False) with no
                    ' closed flag given. An explicit value was already filled above and must
                    ' survive.
                    keepOriginal = (Not keepUnset AndAlso nClosed = "")
                End If
                If keepOriginal Then
                    ' The inserted fragment clears the visible status box and then the hidden
                    ' input of the same name within its .input-group. If that group lacks it, the
                    ' fragment falls back to the whole document.
                    searchJS = searchJS.Replace("CLSCLEAR", "" & _
                        "f=vis('IDCLOSED'); if(f){ setVal(f,''); } " & _
                        "var gg=f?(f.closest('.input-group')||f.parentElement):null; var h2=(gg?gg.querySelector('input[name=""NMCLOS""]'):null)||doc.querySelector('input[name=""NMCLOS""]'); if(h2){ setVal(h2,''); } st+='|结关已清';")
                    ' This replacement must come after the fragment is inserted, because IDCLOSED
                    ' and NMCLOS appear only inside that fragment.
                    searchJS = searchJS.Replace("IDCLOSED", _statusId).Replace("NMCLOS", _statusName)
                Else
                    ' Without clearing, the placeholder is simply removed so the script remains
                    ' valid JavaScript.
                    searchJS = searchJS.Replace("CLSCLEAR", "")
                End If
                ' The search script takes the last visible button whose text is exactly "查询", or
                ' failing that the last one starting with "查询". It clears the 报关单号 and 统一编号 inputs
                ' found next to their label divs. It returns '0|' without clicking if no button is
                ' found.
                Dim searchRaw As String = ExecuteJS(searchJS) & ""
                Log("[swEmbedDecQueryExecute] 表单填写+查询: " & (If(searchRaw = "", "(空)", searchRaw)))
                ' An empty return usually means the script did not run. Logging its length and
                ' both ends helps spot a broken placeholder substitution.
                If searchRaw = "" Then Log("[swEmbedDecQueryExecute] fillJs空返! 长度=" & searchJS.Length & " 头=" & Left(searchJS, 80) & " 尾=" & Right(searchJS, 80))
                ' Only a '1|' result means the search button was actually clicked.
                If Not searchRaw.StartsWith("1") Then Return "error:查询表单操作失败（" & searchRaw & "）"

                ' 7 等待开始：先等 500ms，再等网络空闲。
                Log("[swEmbedDecQueryExecute] 7 等待开始")
                ' The 500 ms pause lets the click start its request before waiting for network
                ' idle.
                SwEmbedPumpSleep(500)
                WaitForNetworkIdle(10.0F, 300, 200)
                Log("[swEmbedDecQueryExecute] 7 等待完成")
                ' 9 回退到主窗口
                Try : SwitchToDocument() : Catch : End Try
                ' The success string reports the view, confirmed/attempted conditions, the range
                ' as yyyyMMdd-yyyyMMdd and the inclusive day count. A four-condition basic query
                ' with all fills confirmed reads "ok:界面=基本查询|条件=4/4|区间=…(5天)|已点击查询".
                Return "ok:界面=" & targetView & "|条件=" & _filledCount & "/" & _totalCount & "|区间=" & d1.ToString("yyyyMMdd") & "-" & d2.ToString("yyyyMMdd") & "(" & spanDays & "天)|已点击查询"
            Catch ex As Exception
                ' The logged exception text is cut to 400 characters; the caller gets only
                ' ex.Message after "error:".
                Log("[swEmbedDecQueryExecute] 异常: " & Left(ex.ToString(), 400))
                Return "error:异常：" & ex.Message
            End Try
        End Function

    End Class
End Namespace
