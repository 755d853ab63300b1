' Automates one autocomplete field of an embedded customs-declaration query form inside a WebView2
' page, and adds plain HTTP download and text-cleanup helpers. SwEmbedDecQueryFillAuto drives a
' field end to end through a fixed order of steps. It runs injected scripts through ExecuteJS and
' types through DevTools Input commands via SendCommandSync and SwEmbedDecQueryTypeText. It then
' clicks a matching candidate and reads back the hidden code input beside the field.
' SwEmbedDecQueryNorm turns raw codes or labels into the label texts that SwEmbedDecQueryKnownCode
' maps back to codes for the fill's last-resort assignment. Each download helper that fetches
' files goes through FastDownload, which reports success as an empty string and failure as the
' exception message.
Imports System.Collections.Concurrent
Imports System.Collections.Generic
Imports System.Drawing
Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Text
Imports System.Threading
Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.ComTypes
Imports System.Text.RegularExpressions
Imports System.Windows.Forms
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports WebSocket4Net

Namespace SWWebView2
Partial Public Class SWWebView2Core

    ''' <summary>
    ''' Browser core that DownloadViaBrowser navigates; if it is Nothing there, the resulting
    ''' exception is caught and that call returns False.
    ''' </summary>
    Private _core As CoreWebView2
    Private Const _netMaxEntries As Integer = 300

    Private Const _consoleMaxLines As Integer = 500

#Region "swEmbedDecQuery 内嵌查询专用"
    ' 返回布尔结果
    Private Function SwEmbedDecQueryFillAuto(labelText As String, value As String,
                                             dispId As String, hiddenName As String) As Boolean
        ' Returns True when the value is empty after clearing, when the hidden code input ends up
        ' non-empty, or when the known-code fallback writes it. Returns False if the field is not
        ' found, if nothing confirms the selection, or on any exception. dispId is a CSS selector
        ' substituted into every script. Each script looks at the top document and then every
        ' named iframe whose style lacks 'display: none;', skipping frames whose contentDocument
        ' throws, and acts in the first document that contains #cusBasicQuery or
        ' #cusAdvancedQuery.
        Try
            ' ① 清空并聚焦输入域
            Dim focusJs As String = "(function(){ try{ " &
                "var frs=document.querySelectorAll('iframe[name]:not([style*=""display: none;""])');" &
                "var docs=[document];" &
                "for(var i=0;i<frs.length;i++){ try{ if(frs[i].contentDocument) docs.push(frs[i].contentDocument); }catch(e){} }" &
                "for(var d=0;d<docs.length;d++){ var doc=docs[d];" &
                "  if(!doc.querySelector('#cusBasicQuery,#cusAdvancedQuery')) continue;" &
                "  var el=doc.querySelector('DISPID'); if(!el) return '0';" &
                "  var sv=Object.getOwnPropertyDescriptor(window.HTMLInputElement.prototype,'value').set;" &
                "  sv.call(el,'');" &
                "  el.focus(); if(el.scrollIntoViewIfNeeded) el.scrollIntoViewIfNeeded();" &
                "  try{el.setSelectionRange(el.value.length,el.value.length);}catch(e2){}" &
                "  return '1'; }" &
                "  return '0';" &
                "}catch(e){ return '0'; } })()"
            ' The script empties the field by calling the HTMLInputElement prototype's value
            ' setter directly instead of assigning el.value, then focuses the field, scrolls it
            ' into view where supported and puts the caret at the end.
            focusJs = focusJs.Replace("DISPID", dispId)
            Dim focusR As String = ExecuteJS(focusJs)
            ' A Nothing result from ExecuteJS becomes an empty string, so the check below treats
            ' it as not found instead of throwing.
            If focusR Is Nothing Then focusR = ""
            Log("[swEmbedDecQueryFillAuto] ①聚焦" & labelText & " → " & focusR)
            ' Only the exact string '1' means the container and the field were both found; '0' or
            ' any other result ends the fill before anything is typed.
            If focusR <> "1" Then
                Return False
            End If
            ' An empty value picks no entry (it is a prefix of every label): the emptied input leaves
            ' the condition open.
            If value = "" Then Return True
            ' ② 输入过滤词
            If value.Length > 1 Then
                ' All but the last character go in as one Input.insertText command, and only the
                ' final character is sent as key events. For example, 'abc' inserts 'ab' and then
                ' types 'c' with keyDown and keyUp.
                Dim pre As String = value.Substring(0, value.Length - 1)
                SendCommandSync("Input.insertText", New JObject From {
                    {"text", pre}
                }, 2000)
                SwEmbedPumpSleep(20)
                SwEmbedDecQueryTypeText(value.Substring(value.Length - 1))
            ElseIf value.Length = 1 Then
                ' A one-character value skips insertText and is typed entirely as key events.
                SwEmbedDecQueryTypeText(value)
            End If
            ' ②' blur 前置
            Dim blurPreJs As String = "(function(){ try{ " &
                "var frs=document.querySelectorAll('iframe[name]:not([style*=""display: none;""])');" &
                "var docs=[document];" &
                "for(var i=0;i<frs.length;i++){ try{ if(frs[i].contentDocument) docs.push(frs[i].contentDocument); }catch(e){} }" &
                "for(var d=0;d<docs.length;d++){ var doc=docs[d];" &
                "  if(!doc.querySelector('#cusBasicQuery,#cusAdvancedQuery')) continue;" &
                "  var el=doc.querySelector('DISPID'); if(!el) return '0';" &
                "  el.blur(); return '1'; }" &
                "  return '0';" &
                "}catch(e){ return '0'; } })()"
            blurPreJs = blurPreJs.Replace("DISPID", dispId)
            ' The blur, the 5 ms pause and the refocus below run without any check of their script
            ' results; only the later polls decide success.
            ExecuteJS(blurPreJs)
            SwEmbedPumpSleep(5)
            ' ③ refocus 输入域
            Dim reFocusSw As String = "(function(){ try{ " &
                "var frs=document.querySelectorAll('iframe[name]:not([style*=""display: none;""])');" &
                "var docs=[document];" &
                "for(var i=0;i<frs.length;i++){ try{ if(frs[i].contentDocument) docs.push(frs[i].contentDocument); }catch(e){} }" &
                "for(var d=0;d<docs.length;d++){ var doc=docs[d];" &
                "  if(!doc.querySelector('#cusBasicQuery,#cusAdvancedQuery')) continue;" &
                "  var el=doc.querySelector('DISPID'); if(!el) return '0';" &
                "  el.focus(); return '1'; }" &
                "  return '0';" &
                "}catch(e){ return '0'; } })()"
            reFocusSw = reFocusSw.Replace("DISPID", dispId)
            ExecuteJS(reFocusSw)
            ' Waits 300 ms after the refocus before the candidate
            ' list is polled.
            SwEmbedPumpSleep(300)
            ' ④ 在弹窗候选列表匹配 value 并 click li
            Dim clickJs As String = "(function(){ try{ " &
                "var frs=document.querySelectorAll('iframe[name]:not([style*=""display: none;""])');" &
                "var docs=[document];" &
                "for(var i=0;i<frs.length;i++){ try{ if(frs[i].contentDocument) docs.push(frs[i].contentDocument); }catch(e){} }" &
                "for(var d=0;d<docs.length;d++){ var doc=docs[d];" &
                "  if(!doc.querySelector('#cusBasicQuery,#cusAdvancedQuery')) continue;" &
                "  var el=doc.querySelector('DISPID'); if(!el) return '';" &
                "  var grp=el.closest('.input-group')||el.parentElement;" &
                "  var lis=grp.querySelectorAll('.autocompleter-list li');" &
                "  var t='VAL'.toLowerCase(); var hit=null;" &
                "  for(var j=0;j<lis.length;j++){ var lb=(lis[j].getAttribute('data-label')||lis[j].textContent||'').trim().toLowerCase(); if(lb===t){hit=lis[j];break;} }" &
                "  if(!hit){ for(var k=0;k<lis.length;k++){ var lb2=(lis[k].getAttribute('data-label')||lis[k].textContent||'').trim().toLowerCase(); if(lb2.indexOf(t)===0){hit=lis[k];break;} } }" &
                "  if(!hit){ for(var m=0;m<lis.length;m++){ var lb3=(lis[m].getAttribute('data-label')||lis[m].textContent||'').trim().toLowerCase(); if(lb3.indexOf(t)>-1){hit=lis[m];break;} } }" &
                "  if(hit){ hit.click(); return '1|'+(hit.getAttribute('data-value')||''); }" &
                "  return ''; }" &
                "  return ''; }catch(e){ return ''; } })()"
            ' VAL is placed inside a single-quoted JS literal and lowercased there. The li
            ' elements inside the field's .input-group, or its parent, are searched in three
            ' passes: exact label, then prefix, then substring. Each pass takes the first match in
            ' document order and uses data-label before textContent. For example, value 'E' first
            ' looks for a label equal to 'e', then one starting with 'e', then any containing 'e'.
            clickJs = clickJs.Replace("DISPID", dispId).Replace("VAL", value)
            Dim clickRes As String = ""
            Dim clickSw As Stopwatch = Stopwatch.StartNew()
            ' Retries every 300 ms for up to 4 s until a click returns '1|' followed by at least
            ' one character. A matched li with an empty data-value returns exactly '1|', so the
            ' loop keeps running and clicks it again.
            While clickSw.ElapsedMilliseconds < 4000
                Dim rr As String = ExecuteJS(clickJs)
                clickRes = If(rr, "")
                If clickRes.StartsWith("1|") AndAlso clickRes.Length > 2 Then Exit While
                SwEmbedPumpSleep(300)
            End While
            ' Holds the clicked li's data-value, or an empty string after a timeout, and is used
            ' only in the log lines below.
            Dim liHit As String = If(clickRes.StartsWith("1|"), clickRes.Substring(2), "")
            ' ⑤ 轮询隐藏域直至有值（最多1.5秒）
            Dim hvJs As String = "(function(){ try{ " &
                "var frs=document.querySelectorAll('iframe[name]:not([style*=""display: none;""])');" &
                "var docs=[document];" &
                "for(var i=0;i<frs.length;i++){ try{ if(frs[i].contentDocument) docs.push(frs[i].contentDocument); }catch(e){} }" &
                "for(var d=0;d<docs.length;d++){ var doc=docs[d];" &
                "  if(!doc.querySelector('#cusBasicQuery,#cusAdvancedQuery')) continue;" &
                "  var el=doc.querySelector('DISPID'); if(!el) continue;" &
                "  var box=el.closest('.input-group')||el.parentElement;" &
                "  var h=box.querySelector('input[type=""hidden""]');" &
                "  return h?(h.value||''):''; }" &
                "  return ''; }catch(e){ return ''; } })()"
            ' Unlike the other scripts, this one moves on to the next document when the field is
            ' missing. It reads the first hidden input inside the field's .input-group, or inside
            ' its parent element when there is no such group.
            hvJs = hvJs.Replace("DISPID", dispId)
            Dim hiddenValue As String = ""
            Dim hvSw As Stopwatch = Stopwatch.StartNew()
            ' Polls every 200 ms for up to 1.5 s; the result is trimmed, so a whitespace-only
            ' value counts as empty.
            While hvSw.ElapsedMilliseconds < 1500
                hiddenValue = If(ExecuteJS(hvJs), "").Trim()
                If hiddenValue <> "" Then Exit While
                SwEmbedPumpSleep(200)
            End While
            ' When the click has not filled the hidden input, bubbling blur and change events are
            ' sent to the visible field. After a 500 ms wait the hidden input is polled again for
            ' up to 1.5 s.
            If hiddenValue = "" Then
                Dim blurJs As String = "(function(){ try{ " &
                    "var frs=document.querySelectorAll('iframe[name]:not([style*=""display: none;""])');" &
                    "var docs=[document];" &
                    "for(var i=0;i<frs.length;i++){ try{ if(frs[i].contentDocument) docs.push(frs[i].contentDocument); }catch(e){} }" &
                    "for(var d=0;d<docs.length;d++){ var doc=docs[d];" &
                    "  if(!doc.querySelector('#cusBasicQuery,#cusAdvancedQuery')) continue;" &
                    "  var el=doc.querySelector('DISPID'); if(!el) return '0';" &
                    "  el.dispatchEvent(new Event('blur',{bubbles:true}));" &
                    "  el.dispatchEvent(new Event('change',{bubbles:true}));" &
                    "  return '1'; }" &
                    "  return '0'; }catch(e){ return '0'; } })()"
                blurJs = blurJs.Replace("DISPID", dispId)
                ExecuteJS(blurJs)
                SwEmbedPumpSleep(500)
                Dim hvSw2 As Stopwatch = Stopwatch.StartNew()
                While hvSw2.ElapsedMilliseconds < 1500
                    hiddenValue = If(ExecuteJS(hvJs), "").Trim()
                    If hiddenValue <> "" Then Exit While
                    SwEmbedPumpSleep(200)
                End While
            End If
            If hiddenValue <> "" Then
                Log("[swEmbedDecQueryFillAuto] ③" & labelText & " 隐藏域=" & hiddenValue & If(liHit <> "", "（li=" & liHit & "）", ""))
                Return True
            End If
            ' Last resort: for a label with a known label-to-code mapping, the code is written
            ' straight into the hidden input and a bubbling change event is fired. A label or
            ' value with no mapping goes directly to the failure logs.
            Dim knownCode As String = SwEmbedDecQueryKnownCode(labelText, value)
            If knownCode <> "" Then
                Dim setKnownJs As String = "(function(){ try{ " &
                    "var frs=document.querySelectorAll('iframe[name]:not([style*=""display: none;""])');" &
                    "var docs=[document];" &
                    "for(var i=0;i<frs.length;i++){ try{ if(frs[i].contentDocument) docs.push(frs[i].contentDocument); }catch(e){} }" &
                    "for(var d=0;d<docs.length;d++){ var doc=docs[d];" &
                    "  if(!doc.querySelector('#cusBasicQuery,#cusAdvancedQuery')) continue;" &
                    "  var el=doc.querySelector('DISPID'); if(!el) return '0';" &
                    "  var box=el.closest('.input-group')||el.parentElement;" &
                    "  var h=box.querySelector('input[type=""hidden""]');" &
                    "  if(!h) return '0';" &
                    "  h.value='CODE';" &
                    "  h.dispatchEvent(new Event('change',{bubbles:true}));" &
                    "  return '1'; }" &
                    "  return '0'; }catch(e){ return '0'; } })()"
                setKnownJs = setKnownJs.Replace("DISPID", dispId).Replace("CODE", knownCode)
                ' Appending "" turns a Nothing result into an empty string, so only an explicit
                ' '1' counts as written.
                If (ExecuteJS(setKnownJs) & "") = "1" Then
                    Log("[swEmbedDecQueryFillAuto] ⑤" & labelText & " 兜底直赋 " & hiddenName & "=" & knownCode)
                    Return True
                End If
            End If
            ' The two failure messages tell apart whether any candidate li was clicked; both lead
            ' to False.
            If liHit = "" Then
                Log("[swEmbedDecQueryFillAuto] ✘ " & labelText & " 未确认（无li命中且blur兜底后代码域仍空）")
            Else
                Log("[swEmbedDecQueryFillAuto] ✘ " & labelText & " 已点击li(" & liHit & ")但代码域未同步（结构化回读仍空）")
            End If
            Return False
        Catch ex As Exception
            ' Left keeps at most the first 400 characters of the exception text.
            Log("[swEmbedDecQueryFillAuto] 异常: " & Left(ex.ToString(), 400))
            Return False
        End Try
    End Function
    '逐字 KeyDown/Up
    Private Sub SwEmbedDecQueryTypeText(text As String)
        ' Sends each character as a keyDown that carries text, then a keyUp, through
        ' Input.dispatchKeyEvent, with a 30 ms pump-sleep between them. An exception stops the
        ' remaining characters and is only logged.
        Try
            For Each ch As Char In text
                ' The UTF-16 code of the character is sent as the virtual key code, with a–z mapped
                ' to their uppercase key codes, e.g. 65 for 'a'. Characters outside A–Z, 0–9 and
                ' space get an empty code.
                Dim vk As Integer = If(ch >= "a"c AndAlso ch <= "z"c, AscW(ch) - 32, AscW(ch))
                Dim kc As String = SwEmbedDecQueryCodeForChar(ch)
                Dim kp As New JObject From {
                    {"type", "keyDown"},
                    {"key", ch.ToString()},
                    {"code", kc},
                    {"windowsVirtualKeyCode", vk},
                    {"nativeVirtualKeyCode", vk},
                    {"text", ch.ToString()},
                    {"unmodifiedText", ch.ToString()},
                    {"autoRepeat", False},
                    {"isKeypad", False},
                    {"location", 0}
                }
                SendCommandSync("Input.dispatchKeyEvent", kp, 2000)
                SwEmbedPumpSleep(30)
                Dim ku As New JObject From {
                    {"type", "keyUp"},
                    {"key", ch.ToString()},
                    {"code", kc},
                    {"windowsVirtualKeyCode", vk},
                    {"nativeVirtualKeyCode", vk},
                    {"location", 0}
                }
                SendCommandSync("Input.dispatchKeyEvent", ku, 2000)
            Next
        Catch ex As Exception
            Log("[SwEmbedDecQueryTypeText] 异常: " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Gives the DOM KeyboardEvent code for a character: letters of either case become 'Key' plus
    ''' the uppercase letter, digits become 'Digit' plus the digit, and space becomes 'Space'. For
    ''' example, 'q' gives 'KeyQ' and '7' gives 'Digit7'.
    ''' </summary>
    Private Function SwEmbedDecQueryCodeForChar(ch As Char) As String
        Dim s As String = ch.ToString().ToUpper()
        If s >= "A" AndAlso s <= "Z" Then Return "Key" & s
        If ch >= "0"c AndAlso ch <= "9"c Then Return "Digit" & ch.ToString()
        If ch = " "c Then Return "Space"
        Return ""
    End Function
    ' 规范化 field/value（报关单类型/进出口标志/是否结关/企业类别）
    Private Function SwEmbedDecQueryNorm(field As String, val As String) As String
        ' Turns one query condition into the label text the form shows. Nothing, empty, '忽略' and
        ' '全部' give an empty string, and any value or field name it does not recognise gives '?'.
        ' Codes and labels both map to the label; for example, 报关单类型 '2' gives '备案清单'.
        Dim s As String = If(val, "").Trim()
        If s = "" OrElse s = "忽略" OrElse s = "全部" Then Return ""
        Select Case field
            Case "报关单类型"
                Select Case s
                    Case "0" : Return "一般报关单"
                    Case "1" : Return "转关提前报关单"
                    Case "2" : Return "备案清单"
                    Case "3" : Return "转关提前备案清单"
                    Case "4" : Return "出口二次转关"
                    Case "5" : Return "内贸货物备案清单"
                    Case "一般报关单", "转关提前报关单", "备案清单", "转关提前备案清单", "出口二次转关", "内贸货物备案清单"
                        Return s
                    Case Else : Return "?"
                End Select
            Case "进出口标志"
                Dim sv As String = s.ToUpper()
                If sv = "I" OrElse sv = "进口" OrElse sv = "J" Then
                    Return "进口"
                End If
                If sv = "E" OrElse sv = "出口" Then Return "出口"
                ' For a 'code-label' input such as 'I-进口', the text between the first and second
                ' hyphen is checked again. 'J' is accepted as 进口 only before this split.
                If sv.Contains("-") Then sv = sv.Split("-"c)(1).Trim()
                If sv = "I" OrElse sv = "进口" Then Return "进口"
                If sv = "E" OrElse sv = "出口" Then Return "出口"
                Return "?"
            Case "是否结关"
                ' N and Y match in either case through ToUpper, while 0/1 and 否/是 must match
                ' exactly.
                If s = "0" OrElse s = "否" OrElse s.ToUpper() = "N" Then Return "否"
                If s = "1" OrElse s = "是" OrElse s.ToUpper() = "Y" Then Return "是"
                Return "?"
            Case "企业类别"
                ' Letters A, C and D map to category labels, and 消费使用单位 and 生产销售单位 both fold into
                ' the combined label.
                Select Case s
                    Case "报关申报单位" : Return "报关申报单位"
                    Case "A" : Return "报关申报单位"
                    Case "消费使用/生产销售单位" : Return "消费使用/生产销售单位"
                    Case "消费使用单位" : Return "消费使用/生产销售单位"
                    Case "生产销售单位" : Return "消费使用/生产销售单位"
                    Case "C" : Return "消费使用/生产销售单位"
                    Case "D" : Return "报关收发货人"
                    Case "报关收发货人" : Return "报关收发货人"
                    Case "报关录入单位" : Return "报关录入单位"
                    Case Else : Return "?"
                End Select
        End Select
        Return "?"
    End Function
    ' 已知下拉候选编码映射
    Private Function SwEmbedDecQueryKnownCode(labelText As String, value As String) As String
        ' Maps normalised labels back to the codes that the fallback in SwEmbedDecQueryFillAuto
        ' writes. For 进出口标志, any value other than exactly '进口' gives 'E'. For the other two
        ' fields, an unlisted value gives an empty string, as does any other label, and that turns
        ' the fallback off.
        Select Case labelText
            Case "进出口标志"
                Return If(value = "进口", "I", "E")
            Case "报关单类型"
                Select Case value
                    Case "一般报关单" : Return "0"
                    Case "转关提前报关单" : Return "1"
                    Case "备案清单" : Return "2"
                    Case "转关提前备案清单" : Return "3"
                    Case "出口二次转关" : Return "4"
                    Case "内贸货物备案清单" : Return "5"
                End Select
            Case "企业类别"
                Select Case value
                    Case "报关申报单位" : Return "A"
                    Case "消费使用/生产销售单位" : Return "C"
                    Case "报关收发货人" : Return "D"
                    Case "报关录入单位" : Return "E"
                End Select
        End Select
        Return ""
    End Function
    '日期解析：YYYYMMDD / YYYY-MM-DD / YYYY.MM.DD
    Private Function SwEmbedDecQueryParseDate(s As String, ByRef d As Date) As Boolean
        ' Slashes and dots become hyphens first. An 8-character numeric string is read as
        ' four-digit year, two-digit month and two-digit day, and must form a real calendar date,
        ' or the Date constructor throws and False is returned without trying Date.Parse. Any
        ' other string containing a hyphen goes to Date.Parse under the current culture. On
        ' failure, d keeps its previous value.
        Dim v As String = (s & "").Trim().Replace("/", "-").Replace(".", "-")
        If v.Length = 8 AndAlso IsNumeric(v) Then
            Dim yy, mm, dd As Integer
            If Integer.TryParse(v.Substring(0, 4), yy) AndAlso Integer.TryParse(v.Substring(4, 2), mm) AndAlso Integer.TryParse(v.Substring(6, 2), dd) Then
                Try : d = New Date(yy, mm, dd) : Return True : Catch : End Try
            End If
            Return False
        End If
        If v.Contains("-") Then
            Try : d = Date.Parse(v) : Return True : Catch : End Try
        End If
        Return False
    End Function
#End Region

#Region "文件下载"

    ''' <summary>
    ''' 轻量HTTP下载
    ''' </summary>
    Public Function FastDownload(url As String, localPath As String, _
                                 Optional timeoutS As Integer = 60, _
                                 Optional autoCreateDir As Boolean = True) As String
        ' Any failure, including a failed directory creation, is returned as the exception
        ' message. timeoutS is turned into milliseconds for TimeoutWebClient, so the default 60
        ' becomes 60000.
        Try
            If autoCreateDir Then
                ' A bare file name gives an empty directory string, and no directory is created
                ' in that case.
                Dim dir = Path.GetDirectoryName(localPath)
                If Not String.IsNullOrEmpty(dir) AndAlso Not Directory.Exists(dir) Then Directory.CreateDirectory(dir)
            End If
            Using wc As New WebApiClient.TimeoutWebClient With {.Timeout = timeoutS * 1000}
                wc.DownloadFile(url, localPath)
            End Using
            Return ""  '成功返回空串
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

    ''' <summary>
    ''' 批量HTTP下载
    ''' </summary>
    Public Function FastDownloadBatch(urls As Object, localPaths As Object,
                                       Optional maxConcurrency As Integer = 3,
                                       Optional timeoutS As Integer = 60) As Global.VelreDex.DictionaryCOM.DictionaryCOM
        ' Builds a dictionary keyed by URL whose value is FastDownload's result, which is empty on
        ' success. String(), ListCOM and Object() inputs are accepted and converted with ToString;
        ' any other input type leaves its list empty.
        Dim result As New Global.VelreDex.DictionaryCOM.DictionaryCOM()
        Try
            Dim urlList As New List(Of String)
            Dim pathList As New List(Of String)
            '支持数组/ListCOM
            If TypeOf urls Is String() Then
                urlList.AddRange(CType(urls, String()))
            ElseIf TypeOf urls Is Global.VelreDex.ListCOM.ListCOM Then
                Dim lst = CType(urls, Global.VelreDex.ListCOM.ListCOM)
                For i = 0 To lst.Count - 1
                    urlList.Add(lst(i).ToString())
                Next
            ElseIf TypeOf urls Is Object() Then
                For Each u In CType(urls, Object())
                    urlList.Add(u.ToString())
                Next
            End If
            If TypeOf localPaths Is String() Then
                pathList.AddRange(CType(localPaths, String()))
            ElseIf TypeOf localPaths Is Global.VelreDex.ListCOM.ListCOM Then
                Dim lst = CType(localPaths, Global.VelreDex.ListCOM.ListCOM)
                For i = 0 To lst.Count - 1
                    pathList.Add(lst(i).ToString())
                Next
            ElseIf TypeOf localPaths Is Object() Then
                For Each p In CType(localPaths, Object())
                    pathList.Add(p.ToString())
                Next
            End If

            ' Mismatched counts return only an ERROR entry and download nothing. Two empty inputs
            ' pass this check and return an empty dictionary.
            If urlList.Count <> pathList.Count Then
                result.Add("ERROR", $"URL数量({urlList.Count})与路径数量({pathList.Count})不匹配", False)
                Return result
            End If

            ' Downloads run one at a time in list order, each with the same timeout and with
            ' missing directories created.
            For idx As Integer = 0 To urlList.Count - 1
                Dim err = FastDownload(urlList(idx), pathList(idx), timeoutS)
                result.Add(urlList(idx), err, False)  '空串=成功
            Next
        Catch ex As Exception
            ' An exception while building the lists, such as a Nothing element reaching ToString,
            ' is logged, and the dictionary is returned with whatever entries were added before
            ' it.
            Log("[Phase2a-Catch] " & ex.GetType().Name & ": " & ex.Message)
        End Try
        Return result
    End Function

    Public Function DownloadFileByHttp(url As String, savePath As String,
                                       Optional watermarkPdfPath As String = "",
                                       Optional useCookie As Object = True,
                                       Optional timeoutMs As Object = Nothing) As Boolean
        ' Succeeds exactly when FastDownload returns an empty string, using a fixed 60-second
        ' timeout.
        Dim err = FastDownload(url, savePath, 60)
        Return String.IsNullOrEmpty(err)
    End Function

    Public Function DownloadAndMergePdfs(urls As Object, savePath As String,
                                         Optional watermarkPdfPath As String = "",
                                         Optional useCookie As Object = True,
                                         Optional timeoutMs As Object = Nothing,
                                         Optional intervalMs As Object = Nothing) As Boolean
        Return False
    End Function

    Public Function DownloadViaBrowser(url As String, savePath As String,
                                           Optional timeoutMs As Object = Nothing,
                                           Optional checkIntervalMs As Object = Nothing,
                                           Optional stableThreshold As Object = Nothing,
                                           Optional browserDownloadDir As String = "") As Boolean
        ' Starts navigation and blocks the calling thread for five seconds. True only means
        ' Navigate did not throw; an exception is logged and gives False.
        Try
            _core.Navigate(url)
            Thread.Sleep(5000)
            Return True
        Catch ex As Exception
            Log("[Phase2a-Catch] " & ex.GetType().Name & ": " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Applies the steps chosen by bit flags in options, in a fixed order: 1 trims, 2 removes CR
    ''' and LF, 4 removes '?', 8 removes every whitespace character, and 16 HTML-decodes. Nothing or
    ''' empty input gives an empty string. The default 7 turns '  a?' + CRLF + 'b ' into 'ab': the
    ''' trim gives 'a?' CRLF 'b', removing line breaks gives 'a?b', and removing question marks
    ''' gives 'ab'.
    ''' </summary>
    Public Function CleanText(text As String, Optional options As Integer = 7, Optional options_1Trim2去换行4去问号8去所有空白_7为124_15为1248_31为全部 As String = "") As String
        If String.IsNullOrEmpty(text) Then Return ""
        Dim result As String = text
        If (options And 1) = 1 Then result = result.Trim()
        If (options And 2) = 2 Then result = result.Replace(vbCr, "").Replace(vbLf, "").Replace(vbCrLf, "")
        If (options And 4) = 4 Then result = result.Replace("?", "")
        If (options And 8) = 8 Then
            Dim sb As New StringBuilder()
            For Each ch As Char In result
                If Not Char.IsWhiteSpace(ch) Then sb.Append(ch)
            Next
            result = sb.ToString()
        End If
        ' HTML decoding runs last, so characters it produces, such as "?" from "&#63;", are not
        ' removed by the earlier steps.
        If (options And 16) = 16 Then result = System.Net.WebUtility.HtmlDecode(result)
        Return result
    End Function

#End Region

End Class

End Namespace
