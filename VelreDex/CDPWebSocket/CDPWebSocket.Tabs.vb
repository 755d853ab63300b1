Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Threading

Namespace CDPWebSocket
Partial Public Class CDPWebSocket
    Implements ICDPWebSocket

#Region "侧边栏与顶标签栏"

    ''' <summary>
    ''' 枚举左侧侧边栏菜单项（#menu_li a[data-href]）
    ''' </summary>
    ''' <param name="No">1=名称列表(ListCOM)，2=元素集合，3=Json明细</param>
    Public Function swSidebarTabs(Optional No As Integer = 1, Optional No_名称1元素2Json明细3 As String = "") As Object Implements ICDPWebSocket.swSidebarTabs
        ' Hands the sidebar selector and the sidebar collect script to SwTabsList, which picks the
        ' result shape from No.
        Return SwTabsList(No, "#menu_li a[data-href]", SwSidebarCollectJs(), "swSidebarTabs")
    End Function

    ''' <summary>
    ''' 按名称（精确匹配优先，其次正则）点击左侧侧边栏菜单项；enterFrame 时等到顶栏激活标签为该项，再切入其 iframe
    ''' </summary>
    ''' <param name="namePattern">菜单名称或正则</param>
    ''' <param name="matchIndex">命中多个时取第 N 个（1 基）</param>
    ''' <param name="enterFrame">点击后切入当前可见 iframe</param>
    ''' <param name="timeoutSeconds">等待菜单出现与页签激活的超时</param>
    Public Function swSidebarTabClick(Optional namePattern As String = "", Optional matchIndex As Integer = 1, Optional enterFrame As Boolean = True, Optional timeoutSeconds As Single = 20, Optional 名称正则_精确匹配优先 As String = "") As Boolean Implements ICDPWebSocket.swSidebarTabClick
        ' Any exception is logged and turned into False, so callers only ever get a Boolean.
        Try
            If Not IsConnectedTrue("") Then Return False
            If String.IsNullOrEmpty(namePattern) Then Return False
            ' Returns to the top document first, so the menu script does not run inside an iframe
            ' entered by an earlier call.
            SwitchToDocument()
            ' JsonConvert.ToString quotes and escapes the pattern, so it can be embedded in the
            ' script as a JS string literal.
            Dim patternJson As String = JsonConvert.ToString(namePattern)
            ' The deadline is at least one second away, even when timeoutSeconds is 0 or negative.
            ' Both wait loops below share it, so time spent finding the menu shortens the wait for
            ' tab activation.
            Dim deadline As DateTime = DateTime.Now.AddSeconds(Math.Max(1.0F, timeoutSeconds))
            Dim ret As String = ""
            ' 菜单可能尚未渲染：在超时内重试点击
            Do
                ' "1|n" means the item was clicked and n items matched, and "-2" means the regex
                ' is invalid. Any other result is retried every 300 ms until the deadline.
                ret = ExecuteScript(SwSidebarClickJs(patternJson, matchIndex), Nothing, 3000, False)
                If ret IsNot Nothing AndAlso ret.StartsWith("1|") Then Exit Do
                ' An invalid regex cannot succeed on a retry, so this returns at once instead of
                ' waiting out the timeout.
                If ret = "-2" Then
                    DebugLog($"[swSidebarTabClick] 正则非法: {namePattern}")
                    Return False
                End If
                Thread.Sleep(300)
            Loop While DateTime.Now < deadline
            ' After the loop, ret holds only the last attempt's result.
            If ret Is Nothing OrElse Not ret.StartsWith("1|") Then
                _pubInfo = $"侧边栏未找到: {namePattern}"
                DebugLog(_pubInfo)
                Return False
            End If
            ' Substring(2) drops the "1|" prefix. For "1|3" the message reports 3 matches.
            _pubInfo = $"侧边栏已点击: {namePattern}（命中{ret.Substring(2)}个）"
            DebugLog(_pubInfo)
            If Not enterFrame Then Return True

            ' 等顶栏激活标签与菜单名相符，再进入其 iframe
            Do
                ' If the active tab never matches before the deadline, the loop just ends and the
                ' frame switch below is still attempted.
                If ExecuteScript(SwTopbarActiveMatchJs(patternJson), Nothing, 2000, False) = "1" Then Exit Do
                Thread.Sleep(200)
            Loop While DateTime.Now < deadline
            WaitForNetworkIdle(5, 300, 100)
            ' Enters the first named iframe whose inline style lacks "display: none;", and the
            ' result of that switch is what gets returned.
            Return SwitchToFrame(False, "iframe[name]:not([style*=""display: none;""])", Nothing)
        Catch ex As Exception
            DebugLog($"[swSidebarTabClick] 异常: {ex.Message}")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' 枚举已打开的顶部选项卡（.page-tabs-content a.J_menuTab）
    ''' </summary>
    ''' <param name="No">1=名称列表(ListCOM)，2=元素集合，3=Json明细</param>
    Public Function swTopbarTabs(Optional No As Integer = 1, Optional No_名称1元素2Json明细3 As String = "") As Object Implements ICDPWebSocket.swTopbarTabs
        Return SwTabsList(No, ".page-tabs-content a.J_menuTab", SwTopbarCollectJs(), "swTopbarTabs")
    End Function

    ''' <summary>
    ''' 点击顶部选项卡：tab 为数字=1 基索引，"当前"/空/≤0=保持当前激活标签，其它=名称（精确匹配优先，其次正则）
    ''' </summary>
    ''' <param name="enterFrame">点击后切入当前可见 iframe</param>
    ''' <param name="wait">点击后等待网络空闲</param>
    Public Function swTopbarTabClick(Optional tab As Object = Nothing, Optional matchIndex As Integer = 1, Optional enterFrame As Boolean = True, Optional wait As Boolean = True, Optional tab_名称正则或1based索引或当前 As String = "") As Boolean Implements ICDPWebSocket.swTopbarTabClick
        Try
            If Not IsConnectedTrue("") Then Return False
            SwitchToDocument()
            Dim isIndex As Boolean = False
            Dim no As Integer = 0
            Dim pattern As String = ""
            ' Only these numeric types count as an index. A numeric string such as "2" goes to the
            ' name branch. Convert.ToInt32 rounds a Double to the nearest even number, so 2.5
            ' gives 2. A value of 0 or less means the current tab.
            If TypeOf tab Is Int32 OrElse TypeOf tab Is Int64 OrElse TypeOf tab Is Int16 OrElse TypeOf tab Is Double Then
                no = Convert.ToInt32(tab)
                isIndex = (no >= 1)
                If Not isIndex Then pattern = "当前"
            Else
                ' Null, empty and whitespace-only text all become "当前", meaning the active tab is
                ' kept.
                pattern = If(tab Is Nothing, "", Convert.ToString(tab).Trim())
                If pattern = "" Then pattern = "当前"
            End If

            If pattern <> "当前" Then
                ' One script handles both cases and isIndex tells it which. Unlike the sidebar
                ' click, this is tried once, with no retry loop.
                Dim ret As String = ExecuteScript(SwTopbarClickJs(isIndex, no, JsonConvert.ToString(pattern), matchIndex), Nothing, 3000, False)
                If ret Is Nothing OrElse Not ret.StartsWith("1|") Then
                    If ret = "-2" Then DebugLog($"[swTopbarTabClick] 正则非法: {pattern}")
                    _pubInfo = $"顶栏标签未找到: {If(isIndex, no.ToString(), pattern)}"
                    DebugLog(_pubInfo)
                    Return False
                End If
                _pubInfo = $"顶栏标签已点击: {If(isIndex, no.ToString(), pattern)}"
                DebugLog(_pubInfo)
                Thread.Sleep(200)
            ElseIf ExecuteScript(SwTabCountJs, Nothing, 2000, False) = "0" Then
                Return False
            End If

            ' The wait also runs when no click was made.
            If wait Then WaitForNetworkIdle(5, 300, 100)
            If enterFrame Then Return SwitchToFrame(False, "iframe[name]:not([style*=""display: none;""])", Nothing)
            Return True
        Catch ex As Exception
            DebugLog($"[swTopbarTabClick] 异常: {ex.Message}")
            Return False
        End Try
    End Function

#End Region

    ''' <summary>swSidebarTabs / swTopbarTabs: 1=名称列表(ListCOM)，2=元素集合（selector），3=Json明细（collectJs 的结果）</summary>
    Private Function SwTabsList(No As Integer, selector As String, collectJs As String, caller As String) As Object
        Try
            If Not IsConnectedTrue("") Then Return Nothing
            SwitchToDocument()
            ' Mode 2 skips the collect script and returns the element collection that FEs builds
            ' for the selector.
            If No = 2 Then Return FEs(selector, "", -1, 1, 2, "", 0F, 0, "and或or", "", "")
            Dim ret As String = ExecuteScript(collectJs, Nothing, 3000, False)
            ' A null or empty result becomes "[]", so mode 3 returns that string and the name list
            ' comes back empty.
            If String.IsNullOrEmpty(ret) Then ret = "[]"
            ' Every No other than 2 or 3 falls through to the name list, not only 1.
            If No = 3 Then Return ret
            Dim names As New ListCOM.ListCOM()
            For Each item As JToken In JArray.Parse(ret)
                names.Add(CStr(item("name")))
            Next
            Return names
        Catch ex As Exception
            ' Errors from JArray.Parse on a malformed result also end here, and the caller gets
            ' Nothing.
            DebugLog($"[{caller}] 异常: {ex.Message}")
            Return Nothing
        End Try
    End Function

End Class
End Namespace
