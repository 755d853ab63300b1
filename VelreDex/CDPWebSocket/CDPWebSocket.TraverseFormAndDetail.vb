' Handles a search-then-detail loop over a customs web page and writes the results into Excel. It
' turns a free-text list of document numbers into a flat list. It turns a loose field mapping into
' a case-insensitive dictionary and fills the query form from it. It then opens the first result
' row's detail view, waits until the detail data has loaded, returns to the result list, and
' writes the result dictionary into up to three sheet targets. Opening a detail view either clicks
' a link in the result table or, in "invt" mode, ticks the first row and presses a view button.
' Both ways retry once and finish in the same readiness wait, which polls the JavaScript probe
' built here. Every page step first re-selects the visible named iframe, because the active frame
' is shared state that other calls may change.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports System.Net.WebSockets
Imports System.Threading
Imports WebSocket4Net
Imports System.Windows.Forms
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports VelreDex.WaitConditionUtil
Imports VelreDex.RetryUtil
Imports VelreDex.ExcelHelper
Imports VelreDex.DictionaryCOM
Imports VelreDex.ExcelAPP
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text.Encoding
Imports VelreDex.CDPWebSocket.WebView
Imports VelreDex.MySqlHelper
Imports VelreDex.CDPBrowser
Imports MySql.Data.MySqlClient
Imports VelreDex.CDPWebDriver
Imports VelreDex.Classes

Namespace CDPWebSocket
Partial Public Class CDPWebSocket

    Implements ICDPWebSocket

#Region "苏州关区全启动"

    ''' <summary>
    ''' SW编号串解析(纯函数)：把「编号内容」清单串解析为扁平编号清单,
    ''' 兼容a/b/c,d/e/f、a-c、a:c融合格式(短编号自动继承上一项同类型前缀,
    ''' 区间端点自动继承上一项同类型前缀后展开)。任何非编号形态/解析失败
    ''' 返回空清单并在failReason给出原因;null/""/"{"或"["前缀返回空清单。
    ''' 展开总数超SW_NO_RANGE_MAX即判失败
    ''' </summary>
    Public Function SwParseDecNoListFlat(ByVal noStr As String, Optional ByRef failReason As String = "") As List(Of String)
        ' Cleared up front so that a successful parse, or an input that is simply empty, leaves no
        ' reason behind; only the failing branches below set it.
        failReason = ""
        Dim result As New List(Of String)()
        Try
            If noStr Is Nothing Then Return result
            Dim s = noStr.Trim()
            ' Text starting with "{" or "[" is treated as structured content, not a number list,
            ' so it yields an empty list with no failure reason.
            If s = "" OrElse s.StartsWith("{") OrElse s.StartsWith("[") Then Return result

            ' Line breaks become commas so multi-line input splits like a comma list; a CRLF
            ' becomes two commas, and the empty entry between them is dropped by the split.
            s = s.Replace(vbCr, ",").Replace(vbLf, ",")
            Dim tokens As New List(Of String)()
            ' ASCII and full-width commas and semicolons, plus "|", all separate tokens; blank and
            ' whitespace-only pieces are discarded, so "A1,,  ,A2" gives two tokens.
            For Each t0 In s.Split({","c, "，"c, ";"c, "；"c, "|"c}, StringSplitOptions.RemoveEmptyEntries)
                Dim tr As String = t0.Trim()
                If tr <> "" Then tokens.Add(tr)
            Next
            If tokens.Count = 0 Then Return result

            Dim expanded As New List(Of String)()
            ' The cursor holds the type, digit part and prefix of the last resolved number so a
            ' later short item can inherit them; -1 means nothing has been resolved yet, so a
            ' leading short item cannot be completed.
            Dim cursorType As Integer = -1
            Dim cursorDigits As String = ""
            Dim cursorPrefix As String = ""

            For Each tok0 In tokens
                Dim t As String = tok0.ToUpper()   '编号统一转大写
                ' Full-width colons and dashes are folded to ASCII before classification, so the
                ' range branch only has to look for ":" and "-".
                t = t.Replace("："c, ":"c).Replace("－"c, "-"c).Replace("—"c, "-"c)   '全角冒号/横线→半角
                ' Kind 0 is kept as a complete number, kind 1 is completed from the cursor, kind 2
                ' is expanded as a range, and any other kind aborts the whole parse.
                Dim kind As Integer = SwNoItemKind(t)
                If kind = 0 Then
                    expanded.Add(t)
                    Dim ft As Integer = SwNoFullType(t)
                    cursorType = ft
                    cursorDigits = SwNoDigitsPart(t, ft)
                    ' Prefix rule used everywhere in this loop: type 1 keeps its first character,
                    ' type 2 uses the literal "QD", and every other type has no prefix.
                    cursorPrefix = If(ft = 1, t(0).ToString(), If(ft = 2, "QD", ""))
                ElseIf kind = 1 Then
                    Dim comp As String = SwNoCompleteShort(t, SwNoShortKind(t), cursorType, cursorDigits, cursorPrefix)
                    ' The position in the message is expanded.Count + 1, which counts expanded
                    ' numbers, not tokens: after a range that expanded to 3 numbers, a failing
                    ' next token is reported as item 4.
                    If comp = "" Then failReason = $"第{expanded.Count + 1}项[{t}]为短编号但无同类型前缀可补" : Return result
                    expanded.Add(comp)
                    Dim ft As Integer = SwNoFullType(comp)
                    cursorType = ft
                    cursorDigits = SwNoDigitsPart(comp, ft)
                    cursorPrefix = If(ft = 1, comp(0).ToString(), If(ft = 2, "QD", ""))
                ElseIf kind = 2 Then
                    ' A colon takes priority when present, otherwise the dash splits the range;
                    ' only the first two pieces are used as start and end.
                    Dim sep As Char = If(t.IndexOf(":"c) >= 0, ":"c, "-"c)
                    Dim parts = t.Split(sep)
                    ' The start resolves against the previous item's cursor, but the end (next
                    ' lines) resolves against the start's own type, digits and prefix, so a short
                    ' end inherits from its own range start.
                    Dim head As String = SwNoResolveEndpoint(parts(0).Trim(), cursorType, cursorDigits, cursorPrefix)
                    If head = "" Then failReason = $"第{expanded.Count + 1}项[{t}]区间起点无法解析" : Return result
                    Dim headType As Integer = SwNoFullType(head)
                    Dim headDigits As String = SwNoDigitsPart(head, headType)
                    Dim headPrefix As String = If(headType = 1, head(0).ToString(), If(headType = 2, "QD", ""))
                    Dim tail As String = SwNoResolveEndpoint(parts(1).Trim(), headType, headDigits, headPrefix)
                    If tail = "" Then failReason = $"第{expanded.Count + 1}项[{t}]区间终点无法解析" : Return result
                    ' A Nothing return means the range was rejected; the message names reversed
                    ' order, mismatched prefix or suffix, or too many numbers as the possible
                    ' causes.
                    Dim sub0 As List(Of String) = SwNoExpandRange(head, tail)
                    If sub0 Is Nothing Then failReason = $"第{expanded.Count + 1}项[{t}]区间非法(倒序/前后缀不一/超{SW_NO_RANGE_MAX})" : Return result
                    expanded.AddRange(sub0)
                    ' The cursor moves to the range end, so a short item after "A:C" inherits from
                    ' C, not from A.
                    Dim tailType As Integer = SwNoFullType(tail)
                    cursorType = tailType
                    cursorDigits = SwNoDigitsPart(tail, tailType)
                    cursorPrefix = If(tailType = 1, tail(0).ToString(), If(tailType = 2, "QD", ""))
                Else
                    failReason = $"第{expanded.Count + 1}项[{t}]非编号形态"
                    Return result
                End If
                ' The cap is checked on the running total after every token, so several ranges
                ' that are each small can still fail together; every failure returns the empty
                ' result list, never the partial expansion.
                If expanded.Count > SW_NO_RANGE_MAX Then failReason = $"展开票数超{SW_NO_RANGE_MAX}" : Return result
            Next
            Return expanded
        Catch ex As Exception
            DebugLog($"[SwParseDecNoListFlat] 异常(按空清单返回): {ex.Message}")
            ' An unexpected exception gives the same outcome as null input: an empty list and an
            ' empty reason.
            failReason = ""
            Return New List(Of String)()
        End Try
    End Function


    ''' <summary>
    ''' 遍历区通用归一：把调用方传入的遍历区字段映射(DictionaryCOM、
    ''' Dictionary(Of String,Object/String)、JSON对象字符串或"键=值|键=值"串)
    ''' 归一为不区分大小写的Dictionary(Of String,String)
    ''' </summary>
    Private Function SwTraverseNormalizeMapping(ByVal fieldMapping As Object) As Dictionary(Of String, String)
        ' The ignore-case comparer lets the later ContainsKey checks in SwTraverseFillForm match
        ' keys regardless of case; keys that differ only by case collapse, and the last value
        ' wins.
        Dim m As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        If fieldMapping Is Nothing Then Return m
        Try
            If TypeOf fieldMapping Is DictionaryCOM.DictionaryCOM Then
                Dim dc = DirectCast(fieldMapping, DictionaryCOM.DictionaryCOM)
                ' If Keys(False) does not come back as an Object array, the cast yields Nothing
                ' and the mapping stays empty.
                Dim ks = TryCast(dc.Keys(False), Object())
                If ks IsNot Nothing Then
                    For Each k In ks
                        Dim v As Object = dc(CStr(k))
                        m(CStr(k)) = If(v Is Nothing, "", System.Convert.ToString(v))
                    Next
                End If
            ElseIf TypeOf fieldMapping Is Dictionary(Of String, Object) Then
                For Each kv In DirectCast(fieldMapping, Dictionary(Of String, Object))
                    m(kv.Key) = If(kv.Value Is Nothing, "", System.Convert.ToString(kv.Value))
                Next
            ElseIf TypeOf fieldMapping Is Dictionary(Of String, String) Then
                For Each kv In DirectCast(fieldMapping, Dictionary(Of String, String))
                    m(kv.Key) = If(kv.Value, "")
                Next
            ElseIf TypeOf fieldMapping Is String Then
                Dim js = CStr(fieldMapping).Trim()
                ' For a JSON object, string values come out unquoted through ToString, while
                ' nested objects or arrays come out as JSON text.
                If js.StartsWith("{") Then
                    Dim jo = JObject.Parse(js)
                    For Each p In jo.Properties()
                        m(p.Name) = If(p.Value IsNot Nothing, p.Value.ToString(), "")
                    Next
                Else
                    ' Fallback pair syntax: entries are split on "|", "," or a full-width comma,
                    ' and each entry is cut at its first "=" or ":", so "a=b:c" gives key "a" and
                    ' value "b:c"; entries with neither separator are ignored.
                    For Each part In js.Split({"|"c, ","c, "，"c}, StringSplitOptions.RemoveEmptyEntries)
                        Dim kv = part.Split({"="c, ":"c}, 2)
                        If kv.Length = 2 Then m(kv(0).Trim()) = kv(1).Trim()
                    Next
                End If
            End If
        Catch ex As Exception
            ' Parse errors, such as malformed JSON, are only logged; whatever pairs were added
            ' before the error are still returned.
            DebugLog($"[SwTraverseNormalizeMapping] 异常: {ex.Message}")
        End Try
        Return m
    End Function

    ''' <summary>
    ''' 遍历区通用填单：切到表单iframe,对归一映射的每字段调既有字段赋值函数逐一赋值。
    ''' 映射只带一种编号键时(统一编号/报关单号、预录入统一编号/清单编号)先清另一编号栏的
    ''' 残留,防止旧值留在界面上
    ''' </summary>
    Private Function SwTraverseFillForm(ByVal item As Dictionary(Of String, String)) As Boolean
        Try
            ' An empty or null mapping counts as success without touching the page, not even
            ' switching frames.
            If item Is Nothing OrElse item.Count = 0 Then Return True
            SwitchToFrame(False, "iframe[name]:not([style*=""display: none;""])", Nothing)
            Dim hasUni As Boolean = item.ContainsKey("统一编号")
            Dim hasDecl As Boolean = item.ContainsKey("报关单号")
            Dim hasPre As Boolean = item.ContainsKey("预录入统一编号")
            Dim hasList As Boolean = item.ContainsKey("清单编号")
            ' Only the first matching branch of this ElseIf chain runs: a mapping with 统一编号 but no
            ' 报关单号, and also with 清单编号 but no 预录入统一编号, clears only 报关单号.
            If hasUni AndAlso Not hasDecl Then
                Try
                    ' A failed or throwing clear is only logged and never affects the return
                    ' value, since the current screen may not have that field.
                    If Not swFormClear("报关单号", "") Then DebugLog("[SwTraverseFillForm] 清报关单号残留未确认（当前界面可能无此字段）")
                Catch
                End Try
            ElseIf hasDecl AndAlso Not hasUni Then
                Try
                    If Not swFormClear("统一编号", "") Then DebugLog("[SwTraverseFillForm] 清统一编号残留未确认（当前界面可能无此字段）")
                Catch
                End Try
            ElseIf hasPre AndAlso Not hasList Then
                Try
                    If Not swFormClear("清单编号", "") Then DebugLog("[SwTraverseFillForm] 清清单编号残留未确认（当前界面可能无此字段）")
                Catch
                End Try
            ElseIf hasList AndAlso Not hasPre Then
                Try
                    If Not swFormClear("预录入统一编号", "") Then DebugLog("[SwTraverseFillForm] 清预录入统一编号残留未确认（当前界面可能无此字段）")
                Catch
                End Try
            End If
            Dim ok As Boolean = True
            ' Fields are filled in dictionary order, and every field is attempted even after one
            ' fails; the result is False if any assignment was not confirmed.
            For Each kv In item
                If Not swFormField(kv.Key, kv.Value, True, "") Then
                    DebugLog($"[SwTraverseFillForm] 字段[{kv.Key}] 赋值未确认")
                    ok = False
                End If
            Next
            Return ok
        Catch ex As Exception
            DebugLog($"[SwTraverseFillForm] 异常: {ex.Message}")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' 遍历区通用：查询结果表点第1行明细进入详情;首次失败等800ms后重试一次
    ''' </summary>
    Private Function SwTraverseEnterDetailWithRetry(ByVal tableSel As String,
                                                    ByVal containerSel As String,
                                                    ByVal clickCol As Object,
                                                    ByVal linkSel As String,
                                                    ByVal waitSel As String,
                                                    ByVal waitSelSeconds As Integer) As Boolean
        ' At most two attempts in total, with an 800 ms message-pumping pause between them; each
        ' attempt includes its own full data-ready wait.
        If SwTraverseClickDetailOnce(tableSel, containerSel, clickCol, linkSel, waitSel, waitSelSeconds) Then Return True
        SleepWithDoEvents(800)
        Return SwTraverseClickDetailOnce(tableSel, containerSel, clickCol, linkSel, waitSel, waitSelSeconds)
    End Function

    ''' <summary>
    ''' 详情页异步数据就绪等待:
    ''' 1) 先等详情专属元素waitSel出现(超时则切iframe再查一次,仍无则返回False);
    ''' 2) 等网络空闲(未达成也继续);
    ''' 3) 在15秒内轮询数据探针:rows即就绪,empty时复探一次确认后也判就绪,超时返回False
    ''' </summary>
    Private Function SwTraverseWaitDetailDataReady(ByVal waitSel As String,
                                                   ByVal bodyTableSel As String,
                                                   ByVal waitSelSeconds As Integer) As Boolean
        Try
            '(1) 详情专属元素
            If Not String.IsNullOrEmpty(waitSel) Then
                If Not WaitForElement(waitSel, waitSelSeconds, "", 0, 0, "and或or", "") Then
                    ' The element wait ran in the current context; re-selecting the visible iframe
                    ' and checking once more catches detail content that rendered inside the
                    ' frame.
                    SwitchToFrame(False, "iframe[name]:not([style*=""display: none;""])", Nothing)
                    If Not ElementExists(waitSel) Then
                        DebugLog($"[DetailReady] 详情特征元素未出现: {waitSel}") : Return False
                    End If
                End If
            End If
            '(2) 网络空闲
            Dim idleSeconds As Single = Math.Max(CSng(waitSelSeconds), 15.0F)
            If Not WaitForNetworkIdle(idleSeconds, 500, 100) Then DebugLog("[DetailReady] 网络空闲未达成(超时)，转 DOM 数据探针兜底")
            '(3) 数据探针
            Dim deadline As DateTime = DateTime.Now.AddSeconds(15)
            Dim lastState As String = ""
            Dim emptySeen As Boolean = False
            While DateTime.Now < deadline
                ' The probe returns rows, empty, loading, notable, waiting or err; only rows and a
                ' confirmed empty end the loop successfully.
                Dim st = ExecuteScript(SwDetailDataProbeJs(bodyTableSel), Nothing, 3000, False)
                If st = "rows" Then Return True
                '空表：复探一次确认,防半加载误判
                If st = "empty" Then
                    If emptySeen Then Return True
                    emptySeen = True
                    DebugLog("[DetailReady] 探针empty，追加复探一次（防半加载误判）")
                    System.Threading.Thread.Sleep(1200)
                    Dim st2 = ExecuteScript(SwDetailDataProbeJs(bodyTableSel), Nothing, 3000, False)
                    If st2 = "rows" Then Return True
                    If st2 = "empty" Then Return True
                End If
                ' Logs only when the state changes, so a long run of "waiting" writes one line.
                If st <> lastState Then lastState = st : DebugLog($"[DetailReady] 等待中 {st}")
                System.Threading.Thread.Sleep(250)
            End While
            DebugLog($"[DetailReady] 数据探针超时，最后状态={lastState}")
            Return False
        Catch ex As Exception
            DebugLog($"[DetailReady] 异常: {ex.Message}") : Return False
        End Try
    End Function

    ''' <summary>
    ''' 详情页数据就绪探针JS:加载遮罩可见返回loading;取首个可见的目标表(无可见则取第一个),
    ''' 无表返回notable;bootstrap-table按getData判断,否则按tbody行判断:
    ''' rows=有数据行,empty=仅"无记录"行,waiting=尚无行,err=脚本异常
    ''' </summary>
    Private Function SwDetailDataProbeJs(ByVal bodySel As String) As String
        ' JsonConvert.ToString yields a quoted, escaped JavaScript string literal, which is
        ' spliced straight in as the querySelectorAll argument; an empty selector falls back to
        ' SW_TRV_TABLE_SEL.
        Dim sSel As String = Newtonsoft.Json.JsonConvert.ToString(If(String.IsNullOrEmpty(bodySel), SW_TRV_TABLE_SEL, bodySel))
        ' Only the first loading-mask element is checked, and it blocks only if it is displayed,
        ' visible, non-transparent and has a non-zero size. For bootstrap-table (detected through
        ' jQuery data), getData decides; otherwise tbody rows are counted, with rows whose class
        ' contains "no-records" counted as empty markers.
        Return "(function(){try{" &
        "var ld=document.querySelector('.fixed-table-loading,.skeleton,.el-loading-mask');" &
        "if(ld){var st=getComputedStyle(ld);if(st.display!=='none'&&st.visibility!=='hidden'&&st.opacity!=='0'){var r=ld.getBoundingClientRect();if(r.width>0&&r.height>0)return 'loading';}}" &
        "var t=null;var cands=document.querySelectorAll(" & sSel & ");" &
        "for(var i=0;i<cands.length;i++){var r2=cands[i].getBoundingClientRect();if(r2.width>0&&r2.height>0){t=cands[i];break;}}" &
        "if(!t&&cands.length)t=cands[0];if(!t)return 'notable';" &
        "var isBs=false;try{isBs=!!($(t).data('bootstrap.table'));}catch(e0){}" &
        "if(isBs){var d=$(t).bootstrapTable('getData')||[];if(d.length>0)return 'rows';  if(t.querySelector('tbody tr.no-records-found'))return 'empty';return 'waiting';}" &
        "var trs=t.querySelectorAll('tbody tr');var n=0,none=0;for(var i=0;i<trs.length;i++){if(trs[i].className.indexOf('no-records')>=0){none++;}else{n++;}}" &
        "if(n>0)return 'rows';if(none>0)return 'empty';return 'waiting';}catch(e){return 'err';}})()"
    End Function

    ''' <summary>
    ''' 遍历区进入详情通用:modeAction为invt时走核注清单流程,否则点结果表明细链接。
    ''' </summary>
    Private Function SwTraverseEnterDetailByMode(ByVal tableSel As String,
                                                 ByVal containerSel As String,
                                                 ByVal clickCol As Object,
                                                 ByVal waitSel As String,
                                                 ByVal waitSelSeconds As Integer,
                                                 ByVal modeAction As String) As Boolean
        ' Mode matching ignores case. The "invt" path ignores containerSel and clickCol, and the
        ' other path always uses "a" as the link selector.
        If String.Equals(modeAction, "invt", StringComparison.OrdinalIgnoreCase) Then
            Return SwTraverseEnterInvtDetailWithRetry(tableSel, waitSel, waitSelSeconds)
        End If
        Return SwTraverseEnterDetailWithRetry(tableSel, containerSel, clickCol, "a", waitSel, waitSelSeconds)
    End Function

    ''' <summary>
    ''' Same retry shape as the generic path: one more full attempt after an 800 ms message-pumping
    ''' pause.
    ''' </summary>
    Private Function SwTraverseEnterInvtDetailWithRetry(ByVal tableSel As String,
                                                        ByVal waitSel As String,
                                                        ByVal waitSelSeconds As Integer) As Boolean
        If SwTraverseEnterInvtDetailOnce(tableSel, waitSel, waitSelSeconds) Then Return True
        SleepWithDoEvents(800)
        Return SwTraverseEnterInvtDetailOnce(tableSel, waitSel, waitSelSeconds)
    End Function

    ''' <summary>
    ''' 核注清单遍历进入详情:勾选首行(BS优先,兜底DOM checkbox)→点查看明细→就绪
    ''' </summary>
    Private Function SwTraverseEnterInvtDetailOnce(ByVal tableSel As String,
                                                   ByVal waitSel As String,
                                                   ByVal waitSelSeconds As Integer) As Boolean
        Try
            SwitchToFrame(False, "iframe[name]:not([style*=""display: none;""])", Nothing)
            Dim tSel As String = Newtonsoft.Json.JsonConvert.ToString(If(String.IsNullOrEmpty(tableSel), SW_TRV_TABLE_SEL, tableSel))
            ' Looks for #queryTable first and falls back to the given selector. For
            ' bootstrap-table it checks row 0; otherwise it clicks the first row's checkbox only
            ' when it is unchecked, so repeated polling never un-ticks it.
            Dim sTick As String = "(function(){try{var $t=$('#queryTable').first();if(!$t.length){$t=$(" & tSel & ").first();}if(!$t.length)return 'notable';var isBs=false;try{isBs=!!($t.data('bootstrap.table'));}catch(e0){}if(isBs){  var data=$t.bootstrapTable('getData')||[];  if(data.length===0)return 'empty';  $t.bootstrapTable('check',0);  return 'bs';}var tr=$t[0].querySelector('tbody tr');if(!tr||tr.className.indexOf('no-records')>=0)return 'empty';var cb=tr.querySelector('input[type=checkbox]');if(!cb)return 'nobox';if(!cb.checked)cb.click();return 'dom';}catch(e){return 'err:'+e.message;}})()"
            Dim ret As String = ""
            Dim sw As Stopwatch = Stopwatch.StartNew()
            ' Repeats about every 200 ms for about 3 seconds, stopping early on "bs" or "dom";
            ' empty, notable and nobox keep polling because the table may still be loading.
            While True
                ret = ExecuteScript(sTick, Nothing, 3000, False)
                If ret = "bs" OrElse ret = "dom" Then Exit While
                If sw.ElapsedMilliseconds >= 3000 Then Exit While
                System.Threading.Thread.Sleep(200)
            End While
            If ret <> "bs" AndAlso ret <> "dom" Then
                DebugLog($"[SwTraverseEnterInvtDetail] 勾选第1行失败 ret={ret}")
                Return False
            End If
            ' Uses the button with id btn-invt-view, otherwise the first button whose text
            ' contains 查看明细; a disabled button is reported rather than clicked.
            Dim sClick As String = "(function(){try{var b=document.getElementById('btn-invt-view');if(!b){var bs=document.querySelectorAll('button'); for(var i=0;i<bs.length;i++){if((bs[i].textContent||'').indexOf('查看明细')>=0){b=bs[i];break;}}}if(!b)return 'nobtn';if(b.disabled)return 'disabled';b.click();return 'clicked';}catch(e){return 'err:'+e.message;}})()"
            Dim ret2 As String = ""
            Dim sw2 As Stopwatch = Stopwatch.StartNew()
            While True
                ret2 = ExecuteScript(sClick, Nothing, 3000, False)
                ' "nobtn" and script errors stop at once, while "disabled" keeps polling until the
                ' 3-second budget runs out, in case the button enables after the row selection
                ' registers.
                If ret2 = "clicked" OrElse ret2 = "nobtn" OrElse ret2.StartsWith("err:") Then Exit While
                If sw2.ElapsedMilliseconds >= 3000 Then Exit While
                System.Threading.Thread.Sleep(200)
            End While
            If ret2 <> "clicked" Then
                DebugLog($"[SwTraverseEnterInvtDetail] 点击查看明细失败 ret={ret2}")
                Return False
            End If
            ' The detail list of this flow is #InvtListTable, so the probe is pointed there
            ' instead of the default table selector.
            Return SwTraverseWaitDetailDataReady(waitSel, "#InvtListTable", waitSelSeconds)
        Catch ex As Exception
            DebugLog($"[SwTraverseEnterInvtDetail] 异常: {ex.Message}")
            Return False
        End Try
    End Function


    ''' <summary>
    ''' 单趟点明细：查表定位第1行点击列单元格 → 先点单元格内详情链接(找不到再按行查找)
    ''' → 仍未点到则在该行点链接或派发双击 → 等详情数据就绪
    ''' </summary>
    Private Function SwTraverseClickDetailOnce(ByVal tableSel As String,
                                               ByVal containerSel As String,
                                               ByVal clickCol As Object,
                                               ByVal linkSel As String,
                                               ByVal waitSel As String,
                                               ByVal waitSelSeconds As Integer) As Boolean
        Try
            SwitchToFrame(False, "iframe[name]:not([style*=""display: none;""])", Nothing)
            ' clickCol may be a name or an index, so it is checked both for Nothing and for a
            ' blank string form before any table lookup.
            If clickCol Is Nothing Then DebugLog("[SwTraverseClickDetail] clickCol 为 Nothing，无法定位点击列") : Return False
            Dim colStr As String = System.Convert.ToString(clickCol)
            If String.IsNullOrWhiteSpace(colStr) Then DebugLog("[SwTraverseClickDetail] clickCol 为空串，无法定位点击列") : Return False
            Dim qt As ITableQuery = QueryTable(tableSel, containerSel)
            ' Row 1 of the located table in the click column; a missing cell ends this attempt,
            ' and the caller's retry gets one more chance.
            Dim cell As IWebElement = qt.GetCell(1, clickCol, False)
            If cell Is Nothing Then DebugLog($"[SwTraverseClickDetail] 未定位到目标单元格（行1, 列[{colStr}]）") : Return False
            Dim done As Boolean = False
            '先点详情链接
            If Not String.IsNullOrEmpty(linkSel) Then
                Dim lw As IWebElement = Nothing
                ' Exceptions from the in-cell search are swallowed, and the fallback searches the
                ' whole row through jQuery.
                Try : lw = cell.FindElement(linkSel, -1, 1, 2, "", 0, "and或or", "") : Catch : End Try
                If lw Is Nothing Then lw = ExecToElementInCell(cell, linkSel)
                ' Counts as clicked only when Click returns a non-Nothing value.
                If lw IsNot Nothing Then done = (lw.Click(True) IsNot Nothing)
            End If
            '再在该行点链接,没有链接则派发双击；linkSel为空时按"a"查找
            If Not done Then
                ' Single quotes are escaped because the selector is placed inside a single-quoted
                ' JavaScript literal.
                Dim escLinkSel As String = (If(String.IsNullOrEmpty(linkSel), "a", linkSel)).Replace("'", "\'")
                ' Runs with the cell as "this". It clicks the row's first match for the selector,
                ' or else dispatches a bubbling dblclick on the row, and returns that element; it
                ' returns null only when the cell has no enclosing row.
                Dim rowClickJs As String = "(function(){" &
                                           "var r=this.closest('tr');if(!r)return null;" &
                                           "var a=r.querySelector('" & escLinkSel & "');" &
                                           "if(a){a.click();return a;}" &
                                           "r.dispatchEvent(new MouseEvent('dblclick',{bubbles:true}));return r;" &
                                           "}).call(this)"
                done = (cell.Exec(rowClickJs, False) IsNot Nothing)
            End If
            If Not done Then DebugLog($"[SwTraverseClickDetail] 三级点击链均未生效（列[{colStr}]）") : Return False
            ' The generic path probes the default result-table selector for detail data.
            Return SwTraverseWaitDetailDataReady(waitSel, SW_TRV_TABLE_SEL, waitSelSeconds)
        Catch ex As Exception
            DebugLog($"[SwTraverseClickDetail] 异常: {ex.Message}")
            Return False
        End Try
    End Function


    ''' <summary>
    ''' 遍历区取单元格所在行内的元素：先 closest tr 再 find
    ''' </summary>
    Private Function ExecToElementInCell(ByVal cell As IWebElement, ByVal selector As String) As IWebElement
        Try
            ' Backslashes are doubled before quotes are escaped; in the other order the backslash
            ' added before a quote would itself be doubled. For example, a'b becomes a\'b.
            Dim rawSel As String = selector.Replace("\", "\\").Replace("'", "\'")
            ' Returns the first match in the cell's row through jQuery, with the cell as "this".
            Return cell.Exec($"$(this).closest('tr').find('{rawSel}')[0]", False)
        Catch ex As Exception
            DebugLog($"[ExecToElementInCell] {ex.Message}")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' 遍历区从详情返回查询列表:有选项卡名时主动点回该选项卡,否则切回iframe;
    ''' 然后最多等10秒直到查询结果表出现
    ''' </summary>
    Private Sub SwTraverseBackToQueryList(ByVal queryTabName As String)
        Try
            If Not String.IsNullOrEmpty(queryTabName) Then
                ' Clicks back to the named tab rather than relying on the frame switch alone.
                swTopbarTabClick(queryTabName, 1, True, False, "")
            Else
                SwitchToFrame(False, "iframe[name]:not([style*=""display: none;""])", Nothing)
            End If
            ' Polls for up to 10 seconds, every 300 ms, re-selecting the visible iframe each time
            ' because the tab change can swap which frame is shown. A timeout is silent: the Sub
            ' returns nothing, so callers cannot tell whether the table appeared.
            Dim ddl As DateTime = DateTime.Now.AddSeconds(10)
            While DateTime.Now < ddl
                Try
                    SwitchToFrame(False, "iframe[name]:not([style*=""display: none;""])", Nothing)
                    If ElementExists(SW_TRV_TABLE_SEL) Then Exit While
                Catch : End Try
                System.Threading.Thread.Sleep(300)
                ' Pumps the message loop so the UI stays responsive during the wait.
                Application.DoEvents()
            End While
        Catch ex As Exception
            DebugLog("[SwTraverseBackToQueryList] 异常: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' 遍历结果通用填表：对前3组落点逐一处理,fillSpecs(q)为"-"时跳过;
    ''' 按fillKeys(q)从结果字典取数据,缺键则跳过该表;按目标表名确定所属工作簿并激活,
    ''' 取消保护后写入落点,再规整行高。成功返回"",失败返回原因
    ''' </summary>
    Private Function SwTraverseFillSheetGeneric(ByVal xh As ExcelHelper.ExcelHelper,
                           ByVal detailResult As DictionaryCOM.DictionaryCOM,
                           ByVal fillKeys As String(),
                           ByVal fillSpecs As String(),
                           ByVal seqMode As String,
                           ByVal bizKind As String) As String
        Try
            If xh Is Nothing OrElse detailResult Is Nothing Then Return "填表组件未初始化"
            ' Exactly three slots are read, so fillSpecs must have at least three entries, or the
            ' index error surfaces as a 填表异常 message; a shorter fillKeys only skips the missing
            ' slots.
            For q As Integer = 0 To 2
                Dim spec As String = fillSpecs(q)
                If spec = "-" Then Continue For
                If q >= fillKeys.Length Then Continue For
                Dim rowVal As Object = Nothing
                ' A throwing lookup is treated the same as a missing key.
                Try : rowVal = detailResult(fillKeys(q)) : Catch : End Try
                If rowVal Is Nothing Then
                    SwDiagLog("[填表]", "数据键缺失: " & fillKeys(q) & "（结果字典无此键，跳过该表）")
                    Continue For
                End If
                '按目标表名确定所属工作簿
                Dim tn As String = spec.Split("!"c)(0).Trim()
                Dim wb As Object = SwFillResolveTargetWb(xh, tn, bizKind)
                ' An unresolvable workbook aborts the remaining slots, and slots already written
                ' stay written.
                If wb Is Nothing Then Return "无法唯一确定[" & tn & "]所属工作簿(报关单/核注清单存档同名表冲突)，请关闭多余存档簿后重试"
                ' The workbook is activated before the write, and any activation error is ignored.
                Try : wb.Activate() : Catch : End Try
                SwDiagLog("[填表]", "落点簿: " & SwFillWbPath(wb) & " → " & spec & " 数据行数: " & SwFillDataRows(rowVal))
                '写入前确保目标表未受保护
                SwFillEnsureUnprotectInWb(wb, tn)
                ' A failed write stops the run at this slot, again leaving earlier slots as
                ' written.
                If Not xh.WriteDataToCell(rowVal, spec, False, False, seqMode) Then Return "写入失败(请检查目标表[" & spec & "]是否存在)"
                '写入后规整行高
                SwFillNormalizeRowHeight(xh, tn, rowVal, wb)
                SwDiagLog("[填表]", "写入完成: " & spec)
            Next
            ' An empty string means every slot that was not skipped was written; slots skipped for
            ' "-" or a missing key do not count as failures.
            Return ""
        Catch ex As Exception
            Return "填表异常: " & ex.Message
        End Try
    End Function

#End Region

End Class
End Namespace
