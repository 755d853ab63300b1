' Represents one browser page target by its target id and exposes window operations to COM callers
' through IWindow. Title and Url read the target list directly. Size, position, state, close,
' reload and screenshot calls run through ExecuteOnMe instead. ExecuteOnMe points the shared
' CDPWebSocket connection at this target, runs the work, then switches back to whichever target
' was current before. Window-level commands first resolve the browser window id with
' Browser.getWindowForTarget and cache it. Most failures are swallowed and become defaults such as
' 0, "unknown", "" or False.
Imports System.Runtime.InteropServices
Imports Newtonsoft.Json.Linq

Namespace CDPWebSocket
    ''' <summary>
    ''' The fixed Guid keeps the COM class id stable. ClassInterfaceType.None means COM clients see
    ''' only the IWindow members.
    ''' </summary>
    <ComVisible(True)>
    <Guid("E6C7481A-2438-4ABB-8EC5-E0C22052B0E2")>
    <ClassInterface(ClassInterfaceType.None)>
    <ComDefaultInterface(GetType(IWindow))>
    Public Class Window
        Implements IWindow

        ''' <summary>
        ''' The connection this window borrows. Its current target is changed and then restored by
        ''' ExecuteOnMe around each operation.
        ''' </summary>
        Private ReadOnly _cdp As CDPWebSocket
        Private ReadOnly _targetId As String
        ''' <summary>
        ''' Cached browser window id, where 0 means not yet resolved. Once it is non-zero it is
        ''' never queried again.
        ''' </summary>
        Private _windowId As Long = 0

        ''' <summary>
        ''' Friend, so only code in this assembly can create a window, and it must pass the target
        ''' id it wraps.
        ''' </summary>
        Friend Sub New(cdp As CDPWebSocket, targetId As String)
            _cdp = cdp
            _targetId = targetId
        End Sub

        ''' <summary>
        ''' Asks the connection for its list of page targets and returns the entry whose "id" equals
        ''' this target id. It returns Nothing when the list is Nothing, no entry matches, or any
        ''' step such as parsing throws.
        ''' </summary>
        Private Function GetMyTargetInfo() As JObject
            Try
                Dim targetsJson = _cdp.GetList(1, Nothing, "page", False, _cdp.Port, 0, Nothing)
                If targetsJson Is Nothing Then Return Nothing
                Dim targetsArray = JArray.Parse(targetsJson.ToString())
                For Each t As JToken In targetsArray
                    Dim id = t("id")
                    If id IsNot Nothing AndAlso id.ToString() = _targetId Then Return DirectCast(t, JObject)
                Next
            Catch ex As Exception
            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' Does nothing when the connection is already on this target. Otherwise it activates the
        ''' target and reconnects. If activation fails it throws, and Connect is never reached.
        ''' </summary>
        Private Sub EnsureConnectedToMe()
            If _cdp.CurrentTargetId <> _targetId Then
                If Not _cdp.ActivateTarget(_targetId) Then Throw New Exception(String.Format("无法激活窗口 {0}", _targetId))
                _cdp.Connect(True, _cdp.Port, 0)
            End If
        End Sub

        Private Sub ExecuteOnMe(action As Action)
            ' The original target is captured before switching so the Finally block can return to
            ' it.
            Dim originalId = _cdp.CurrentTargetId
            ' Restoring happens only when some other target was current. For example, with current
            ' "A" and this window "B", the work runs on B and then A is reactivated and
            ' reconnected. If no target was current, the connection stays on this window
            ' afterwards.
            Dim needRestore = originalId IsNot Nothing AndAlso originalId <> _targetId
            Try
                EnsureConnectedToMe()
                action()
            Finally
                ' Runs even when activation or the action throws. Restore errors are swallowed so
                ' they cannot replace the original exception.
                If needRestore Then
                    Try
                        _cdp.ActivateTarget(originalId)
                        _cdp.Connect(True, _cdp.Port, 0)
                    Catch ex As Exception
                    End Try
                End If
            End Try
        End Sub

        ''' <summary>
        ''' Same switching and restoring as the Action overload, but it returns the function's
        ''' value. The restore runs after that value is computed.
        ''' </summary>
        Private Function ExecuteOnMe(Of T)(func As Func(Of T)) As T
            Dim originalId = _cdp.CurrentTargetId
            Dim needRestore = originalId IsNot Nothing AndAlso originalId <> _targetId
            Try
                EnsureConnectedToMe()
                Return func()
            Finally
                If needRestore Then
                    Try
                        _cdp.ActivateTarget(originalId)
                        _cdp.Connect(True, _cdp.Port, 0)
                    Catch ex As Exception
                    End Try
                End If
            End Try
        End Function

        Public ReadOnly Property Id As String Implements IWindow.Id
            Get
                Return _targetId
            End Get
        End Property

        ''' <summary>
        ''' Read fresh from the target list on every access without switching the connection. It
        ''' returns "" when the window or its title is not found.
        ''' </summary>
        Public ReadOnly Property Title As String Implements IWindow.Title
            Get
                Dim info = GetMyTargetInfo()
                If info IsNot Nothing Then
                    Dim t = info("title")
                    If t IsNot Nothing Then Return t.ToString()
                End If
                Return ""
            End Get
        End Property

        ''' <summary>
        ''' Same lookup as Title, reading the "url" field instead.
        ''' </summary>
        Public ReadOnly Property Url As String Implements IWindow.Url
            Get
                Dim info = GetMyTargetInfo()
                If info IsNot Nothing Then
                    Dim u = info("url")
                    If u IsNot Nothing Then Return u.ToString()
                End If
                Return ""
            End Get
        End Property

        ''' <summary>
        ''' Resolves the browser window that hosts this target. A failed lookup returns 0 and is not
        ''' cached, so the next call tries again.
        ''' </summary>
        Private Function GetBrowserWindowId() As Long
            If _windowId <> 0 Then Return _windowId
            Try
                Dim paramsObj As New JObject From {{"targetId", _targetId}}
                Dim response = _cdp.SendCommandSync("Browser.getWindowForTarget", paramsObj, 5000)
                If response IsNot Nothing Then
                    Dim windowIdToken = response.SelectToken("result.windowId")
                    If windowIdToken IsNot Nothing Then
                        _windowId = CLng(windowIdToken)
                        Return _windowId
                    End If
                End If
            Catch ex As Exception
            End Try
            Return 0
        End Function

        ''' <summary>
        ''' Silently does nothing when the window id cannot be resolved or the command throws.
        ''' </summary>
        Private Sub SetWindowState(state As String)
            Dim windowId = GetBrowserWindowId()
            If windowId = 0 Then Return
            Try
                Dim boundsObj As New JObject From {{"windowState", state}}
                Dim paramsObj As New JObject From {{"windowId", windowId}, {"bounds", boundsObj}}
                _cdp.SendCommandSync("Browser.setWindowBounds", paramsObj, 5000)
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Returns the window state string reported by Browser.getWindowBounds, or "unknown" when
        ''' the id or the field is missing or the call fails.
        ''' </summary>
        Private Function GetWindowState() As String
            Try
                Dim windowId = GetBrowserWindowId()
                If windowId = 0 Then Return "unknown"
                Dim paramsObj As New JObject From {{"windowId", windowId}}
                Dim response = _cdp.SendCommandSync("Browser.getWindowBounds", paramsObj, 5000)
                If response IsNot Nothing Then
                    Dim stateToken = response.SelectToken("result.bounds.windowState")
                    If stateToken IsNot Nothing Then Return stateToken.ToString()
                End If
            Catch ex As Exception
            End Try
            Return "unknown"
        End Function

        ''' <summary>
        ''' Missing or non-integer width or height fields stay 0. For example, bounds of {width:
        ''' 1280} yield a size of 1280 by 0. An unresolved window gives 0 by 0.
        ''' </summary>
        Private Function DoSize() As IWindowSize
            Try
                Dim windowId = GetBrowserWindowId()
                If windowId = 0 Then Return New WindowSize(0, 0)
                Dim paramsObj As New JObject From {{"windowId", windowId}}
                Dim response = _cdp.SendCommandSync("Browser.getWindowBounds", paramsObj, 5000)
                If response IsNot Nothing Then
                    Dim boundsToken = response.SelectToken("result.bounds")
                    If boundsToken IsNot Nothing Then
                        Dim widthToken = boundsToken("width")
                        Dim heightToken = boundsToken("height")
                        Dim width = 0 : Dim height = 0
                        If widthToken IsNot Nothing Then Integer.TryParse(widthToken.ToString(), width)
                        If heightToken IsNot Nothing Then Integer.TryParse(heightToken.ToString(), height)
                        Return New WindowSize(width, height)
                    End If
                End If
            Catch ex As Exception
            End Try
            Return New WindowSize(0, 0)
        End Function

        ''' <summary>
        ''' Reads left and top the same way DoSize reads width and height, giving 0 for any missing
        ''' or unparsable value.
        ''' </summary>
        Private Function DoPosition() As IWindowPosition
            Try
                Dim windowId = GetBrowserWindowId()
                If windowId = 0 Then Return New WindowPosition(0, 0)
                Dim paramsObj As New JObject From {{"windowId", windowId}}
                Dim response = _cdp.SendCommandSync("Browser.getWindowBounds", paramsObj, 5000)
                If response IsNot Nothing Then
                    Dim boundsToken = response.SelectToken("result.bounds")
                    If boundsToken IsNot Nothing Then
                        Dim leftToken = boundsToken("left")
                        Dim topToken = boundsToken("top")
                        Dim x = 0 : Dim y = 0
                        If leftToken IsNot Nothing Then Integer.TryParse(leftToken.ToString(), x)
                        If topToken IsNot Nothing Then Integer.TryParse(topToken.ToString(), y)
                        Return New WindowPosition(x, y)
                    End If
                End If
            Catch ex As Exception
            End Try
            Return New WindowPosition(0, 0)
        End Function

        Private Sub DoSetSize(width As Integer, height As Integer)
            Dim windowId = GetBrowserWindowId()
            If windowId = 0 Then Return
            Try
                ' The state is forced to "normal" together with the new size, so a maximized or
                ' minimized window is restored as part of resizing.
                Dim boundsObj As New JObject From {{"width", width}, {"height", height}, {"windowState", "normal"}}
                Dim paramsObj As New JObject From {{"windowId", windowId}, {"bounds", boundsObj}}
                _cdp.SendCommandSync("Browser.setWindowBounds", paramsObj, 5000)
            Catch ex As Exception
            End Try
        End Sub

        Private Sub DoSetPosition(x As Integer, y As Integer)
            Dim windowId = GetBrowserWindowId()
            If windowId = 0 Then Return
            Try
                ' As in DoSetSize, moving the window also sets its state back to "normal".
                Dim boundsObj As New JObject From {{"left", x}, {"top", y}, {"windowState", "normal"}}
                Dim paramsObj As New JObject From {{"windowId", windowId}, {"bounds", boundsObj}}
                _cdp.SendCommandSync("Browser.setWindowBounds", paramsObj, 5000)
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Success means only that some response came back; its content is not inspected.
        ''' </summary>
        Private Function DoClose() As Boolean
            Try
                Dim paramsObj As New JObject From {{"targetId", _targetId}}
                Dim response = _cdp.SendCommandSync("Target.closeTarget", paramsObj, 5000)
                Return response IsNot Nothing
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Reloads whichever target the connection is on, which ExecuteOnMe has made this one. It
        ''' returns True unless Reload throws.
        ''' </summary>
        Private Function DoRefresh() As Boolean
            Try
                _cdp.Reload(False)
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Captures the currently connected target, which is this window when called through
        ''' TakeScreenshot. The path is passed through unchanged.
        ''' </summary>
        Private Function DoTakeScreenshot(Optional savePath As String = "") As String
            Return _cdp.GetScreenshot(savePath)
        End Function

        ''' <summary>
        ''' An "unknown" state compares unequal, so failures read as not maximized.
        ''' </summary>
        Private Function DoIsMaximized() As Boolean
            Return GetWindowState() = "maximized"
        End Function

        Private Function DoIsMinimized() As Boolean
            Return GetWindowState() = "minimized"
        End Function

        ''' <summary>
        ''' The state-changing members all pass a state name to SetWindowState inside ExecuteOnMe.
        ''' </summary>
        Public Sub Maximize() Implements IWindow.Maximize
            ExecuteOnMe(Sub()
                            SetWindowState("maximized")
                        End Sub)
        End Sub

        Public Sub Minimize() Implements IWindow.Minimize
            ExecuteOnMe(Sub()
                            SetWindowState("minimized")
                        End Sub)
        End Sub

        Public Sub FullScreen() Implements IWindow.FullScreen
            ExecuteOnMe(Sub()
                            SetWindowState("fullscreen")
                        End Sub)
        End Sub

        Public Sub Normal() Implements IWindow.Normal
            ExecuteOnMe(Sub()
                            SetWindowState("normal")
                        End Sub)
        End Sub

        Public Function Size() As IWindowSize Implements IWindow.Size
            Return ExecuteOnMe(Function() DoSize())
        End Function

        Public Function Position() As IWindowPosition Implements IWindow.Position
            Return ExecuteOnMe(Function() DoPosition())
        End Function

        Public Sub SetSize(width As Integer, height As Integer) Implements IWindow.SetSize
            ExecuteOnMe(Sub() DoSetSize(width, height))
        End Sub

        Public Sub SetPosition(x As Integer, y As Integer) Implements IWindow.SetPosition
            ExecuteOnMe(Sub() DoSetPosition(x, y))
        End Sub

        Public Function Close() As Boolean Implements IWindow.Close
            Return ExecuteOnMe(Function() DoClose())
        End Function

        Public Function Refresh() As Boolean Implements IWindow.Refresh
            Return ExecuteOnMe(Function() DoRefresh())
        End Function

        Public Function TakeScreenshot(Optional savePath As String = "") As String Implements IWindow.TakeScreenshot
            Return ExecuteOnMe(Function() DoTakeScreenshot(savePath))
        End Function

        ''' <summary>
        ''' Goes through ExecuteOnMe even though it only issues browser-level commands, so the
        ''' connection is switched and restored on each read.
        ''' </summary>
        Public ReadOnly Property IsMaximized As Boolean Implements IWindow.IsMaximized
            Get
                Return ExecuteOnMe(Function() DoIsMaximized())
            End Get
        End Property

        Public ReadOnly Property IsMinimized As Boolean Implements IWindow.IsMinimized
            Get
                Return ExecuteOnMe(Function() DoIsMinimized())
            End Get
        End Property

        ''' <summary>
        ''' Wraps Size into a plain Integer array returned as Object for COM callers. For example, a
        ''' 1280 by 720 window gives {1280, 720}.
        ''' </summary>
        Public Function SizeArray() As Object Implements IWindow.SizeArray
            Dim s = Size()
            Return New Integer() {s.Width, s.Height}
        End Function

        ''' <summary>
        ''' Returns {X, Y} from Position. An unresolved window gives {0, 0}.
        ''' </summary>
        Public Function PositionArray() As Object Implements IWindow.PositionArray
            Dim p = Position()
            Return New Integer() {p.X, p.Y}
        End Function
    End Class
End Namespace
