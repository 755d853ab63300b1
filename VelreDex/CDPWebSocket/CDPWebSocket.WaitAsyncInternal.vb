' Waits until a condition in the browser page holds. A scene value and an optional argument are
' turned once into a JavaScript expression and an expected result string. That expression is then
' evaluated through ExecuteScript every poll interval until the result matches or the timeout
' passes. The method makes sure a connection exists before the loop, returns True on a match after
' an optional reconnect, and returns False on timeout. It reads the shared _currentFrameSelector
' field and may set _port.
Option Strict Off
Imports System
Imports System.Runtime.InteropServices
Imports System.Management
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports WebSocket4Net
Imports SuperSocket.ClientEngine
Imports System.Net.Http
Imports System.Threading.Tasks
Imports System.Diagnostics
Imports System.Linq
Imports System.Net.Sockets

Namespace CDPWebSocket
Partial Public Class CDPWebSocket

    ''' <summary>
    ''' The pre-sleep runs before the stopwatch starts, so it is not counted against timeoutSeconds.
    ''' </summary>
    Private Async Function WaitAsyncInternal(scene As ws, Optional arg As String = "", Optional timeoutSeconds As Single = 30.0F,
                                           Optional preSleepMs As Integer = 200, Optional pollIntervalMs As Integer = 300,
                                           Optional Reconnect As Boolean = False) As Task(Of Boolean)

        ' ==================== 1. 预处理：等待前置等待 ====================
        Await Task.Delay(preSleepMs).ConfigureAwait(False)

        ' ==================== 2. 预处理：构建目标和期望值 ====================
        Dim expectedValue As String = ""
        Dim targetValue As String = ""

        ' 动态获取文档根节点选择器
        Dim docSelector As String = If(String.IsNullOrEmpty(_currentFrameSelector), "document", "frame.document")

        ' A scene without a case leaves both strings empty; the loop then runs an empty script and
        ' accepts any result not in the failure list at the empty-expected branch.
        Select Case scene
            Case ws.DomReady_2
                ' The script returns a status word, and only the exact string 'ready' passes the
                ' ordinal comparison below.
                targetValue = "(function(){ try { if (document.readyState !== 'complete') return 'loading'; if (!document.body) return 'no_body'; if (window.performance && window.performance.timing && window.performance.timing.loadEventEnd === 0) return 'loading_event'; if (window.jQuery && window.jQuery.active !== undefined && window.jQuery.active > 0) return 'ajax_busy'; return 'ready'; } catch(e) { return 'error'; } })()"
                expectedValue = "ready"  ' 特殊标记
            Case ws.HandWriteJs_99
                ' A Nothing arg becomes "" here, and lower-casing lets "AJAX" or "Ready" select
                ' the built-in readiness check.
                Dim builtIn As String = If(arg?.ToLower(), "")
                If builtIn = "ajax" OrElse builtIn = "ready" Then
                    targetValue = "(function(){ try { if (document.readyState !== 'complete') return 'loading'; if (!document.body) return 'no_body'; if (window.performance && window.performance.timing && window.performance.timing.loadEventEnd === 0) return 'loading_event'; if (window.jQuery && window.jQuery.active !== undefined && window.jQuery.active > 0) return 'ajax_busy'; return 'ready'; } catch(e) { return 'error'; } })()"
                    expectedValue = "ready"
                ElseIf arg.Contains("|") Then
                    ' Split cuts at every pipe, so only exactly one pipe gives the
                    ' "loading|content" form. For example, ".spinner|#grid" gives two selectors,
                    ' while "a|b|c" falls through to being run as a raw expression.
                    Dim parts = arg.Split("|"c)
                    If parts.Length = 2 Then
                        Dim loadingSel As String = parts(0).Trim()
                        Dim contentSel As String = parts(1).Trim()

                        ' JsonConvert.ToString produces a quoted, escaped string literal, so each
                        ' selector enters the script as a string and not as code.
                        Dim jsonLoading As String = JsonConvert.ToString(loadingSel)
                        Dim jsonContent As String = JsonConvert.ToString(contentSel)

                        ' A non-null offsetParent serves as the visibility test. 'complete' needs
                        ' the loader to be absent or hidden and the content element to be visible.
                        targetValue = $"(function(){{ try {{ 
                        var loadEl = document.querySelector({jsonLoading});
                        if (loadEl && loadEl.offsetParent !== null) return 'loading'; // 还有加载动画
                        
                        var contentEl = document.querySelector({jsonContent});
                        if (contentEl && contentEl.offsetParent !== null) return 'complete'; // 加载完毕且内容已渲染
                        
                        // 如果没有加载动画且没有内容，视为等待中（可能还在初始化）
                        return 'waiting'; 
                    }} catch(e) {{ return 'error'; }} }})()"
                        expectedValue = "complete" ' 期望值
                    Else
                        ' arg is inserted verbatim as a JavaScript expression, and !! coerces it
                        ' so the result compares as "true" or "false".
                        targetValue = $"(function(){{ try {{ return !!({arg}); }} catch(e) {{ console.error('自定义JS错误:', e); return false; }} }})()"
                        expectedValue = "true"
                    End If
                Else
                    targetValue = $"(function(){{ try {{ return !!({arg}); }} catch(e) {{ console.error('自定义JS错误:', e); return false; }} }})()"
                    expectedValue = "true"
                End If
            Case ws.SkeletonHide_0
                ' docSelector points the query at the frame's document when a frame selector is
                ' set. If no loader matches, the script yields 'none', so a missing loader counts
                ' as hidden.
                targetValue = $"(function(){{ const s = {docSelector}.querySelector('.fixed-table-loading,.skeleton,.el-loading-mask'); return s ? window.getComputedStyle(s).display : 'none'; }})()"
                expectedValue = "none"
            Case ws.DataTablesProcessingHide_1
                targetValue = $"(function(){{ const p = {docSelector}.querySelector('.dataTables_processing'); return p ? window.getComputedStyle(p).display : 'none'; }})()"
                expectedValue = "none"
            Case ws.ListRowGe_3
                Dim rowCount As Integer = 1
                ' A failed TryParse leaves rowCount at 0, which is then raised to 1. For example,
                ' "abc" gives 1 and "5" gives 5. The script needs jQuery and passes once any
                ' visible table has that many visible body rows.
                Integer.TryParse(arg, rowCount)
                If rowCount < 1 Then rowCount = 1
                ' 目标 JS：只要找到一个可见表格的可见行数达标就返回 true
                targetValue = $"(function(){{ try {{ if (typeof $ === 'undefined') return 'no_jquery'; var tables = $('table'); for (var i = 0; i < tables.length; i++) {{ var $t = tables.eq(i); if ($t.is(':visible')) {{ var visibleRows = $t.find('tbody tr:visible'); if (visibleRows.length >= {rowCount}) return 'true'; }} }} return 'false'; }} catch(e) {{ return 'error'; }} }})()"
                expectedValue = "true"
            Case ws.ElementVisible_4
                ' An empty selector falls back to body, which makes the check pass as soon as the
                ' body has height.
                If String.IsNullOrEmpty(arg) Then arg = "body"
                targetValue = $"(function(){{ const el = document.querySelector({JsonConvert.ToString(arg)}); return el && el.offsetHeight > 0 && window.getComputedStyle(el).display !== 'none'; }})()"
                expectedValue = "true"
            Case ws.TextContains_5
                ' The limit of 2 keeps any later pipes in the container selector. For example,
                ' "Saved|#msg" searches #msg for "Saved", and plain "Saved" searches body.
                Dim parts = arg.Split(New Char() {"|"c}, 2, StringSplitOptions.None)
                Dim textFrag As String = If(parts.Length > 0, parts(0), "")
                Dim container As String = If(parts.Length > 1, parts(1), "body")
                targetValue = $"(function(){{ const box = document.querySelector({JsonConvert.ToString(container)}); return box ? box.textContent.includes({JsonConvert.ToString(textFrag)}) : false; }})()"
                expectedValue = "true"
            Case ws.ListColGe_6
                Dim colCount As Integer = 3
                ' An unparsable value or anything below 1 becomes 3. For example, "0" gives 3 and
                ' "6" gives 6.
                Integer.TryParse(arg, colCount)
                If colCount < 1 Then colCount = 3
                ' A table passes if either its first header row or its first body row has at least
                ' colCount cells.
                targetValue = $"(function(){{ try {{ const tables = document.querySelectorAll('table'); for (let i = 0; i < tables.length; i++) {{ let headerRow = tables[i].querySelector('thead tr:first-child'); if (headerRow) {{ const headerCols = headerRow.querySelectorAll('th, td'); if (headerCols.length >= {colCount}) return 'true'; }} let bodyRow = tables[i].querySelector('tbody tr:first-child'); if (bodyRow) {{ const bodyCols = bodyRow.querySelectorAll('td'); if (bodyCols.length >= {colCount}) return 'true'; }} }} return 'false'; }} catch(e) {{ return 'error'; }} }})()"
                expectedValue = "true"
        End Select

        ' ==================== 3. 开始轮询 ====================
        Dim sw As Stopwatch = Stopwatch.StartNew()
        ' Kept outside the loop so the timeout log can report the last value seen.
        Dim lastResult As String = ""

        ' 确保连接（只执行一次）
        If Not IsConnectedTrue("") Then
            ' A port of 0 is treated as unset and replaced with 9222 before connecting.
            If _port = 0 Then _port = 9222
            Connect(True, _port, 0)
        End If

        ' The deadline is checked only before each evaluation, so a slow ExecuteScript call can
        ' finish after timeoutSeconds × 1000 ms. For example, 30 gives a 30000 ms limit.
        While sw.ElapsedMilliseconds < timeoutSeconds * 1000.0F

            ' Task.Run moves the blocking ExecuteScript call off the caller's thread while the
            ' method awaits it.
            lastResult = Await Task.Run(Function() ExecuteScript(targetValue, Nothing, 15000, False)).ConfigureAwait(False)

            DebugLog($"等待场景 {scene}: 期望值='{expectedValue}', 实际值='{lastResult}'")

            ' The "true" and "false" branches compare without regard to case. Built-in status
            ' words must match exactly.
            Dim isReady As Boolean = False
            If String.IsNullOrEmpty(expectedValue) Then
                ' 返回任意正常结果（非错误、非false、非loading）
                isReady = (lastResult <> "error" AndAlso lastResult <> "false" AndAlso lastResult <> "loading" AndAlso lastResult <> "loading_event" AndAlso lastResult <> "ajax_busy" AndAlso lastResult <> "waiting")
            ElseIf expectedValue = "true" Then
                ' 要求真值
                isReady = (lastResult.ToLower() = "true")
            ElseIf expectedValue = "false" Then
                ' 要求假值（例如等待消失）
                isReady = (lastResult.ToLower() = "false")
            Else
                ' 精确匹配期望值（内置场景）
                isReady = (String.Equals(lastResult, expectedValue, StringComparison.Ordinal))
            End If

            If isReady Then
                ' On success the connection is re-established only when Reconnect is set, and the
                ' same port defaulting is applied.
                If Reconnect Then
                    If _port = 0 Then _port = 9222
                    Connect(True, _port, 0)
                End If
                Return True
            End If

            ' The delay follows only a miss, so a success returns without waiting another
            ' interval.
            Await Task.Delay(pollIntervalMs).ConfigureAwait(False)
        End While

        ' Reached only after every poll failed within the deadline.
        DebugLog($"等待超时: 场景={scene}, 期望={expectedValue}, 最后实际值={lastResult}")
        Return False
    End Function

End Class
End Namespace
