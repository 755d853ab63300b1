' Stand-in for Microsoft.Web.WebView2.Core (CoreWebView2, frames, DevTools receivers, event args): each member the code calls is handed on to Chromium over DevTools.
Imports System.Threading
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Namespace Microsoft.Web.WebView2.Core

    Public Enum CoreWebView2ScriptDialogKind
        Alert = 0
        Confirm = 1
        Prompt = 2
        Beforeunload = 3
    End Enum

    Public Enum CoreWebView2WebErrorStatus
        Unknown = 0
        ConnectionAborted = 9
        CannotConnect = 12
        HostNameNotResolved = 13
        OperationCanceled = 14
    End Enum

    Public Class CoreWebView2NavigationCompletedEventArgs
        Inherits EventArgs
        Public ReadOnly Property IsSuccess As Boolean
        Public ReadOnly Property WebErrorStatus As CoreWebView2WebErrorStatus
        Friend Sub New(ok As Boolean, status As CoreWebView2WebErrorStatus)
            IsSuccess = ok
            WebErrorStatus = status
        End Sub
    End Class

    Public Class CoreWebView2FrameCreatedEventArgs
        Inherits EventArgs
        Public ReadOnly Property Frame As CoreWebView2Frame
        Friend Sub New(f As CoreWebView2Frame)
            Frame = f
        End Sub
    End Class

    Public Class CoreWebView2DevToolsProtocolEventReceivedEventArgs
        Inherits EventArgs
        Public ReadOnly Property ParameterObjectAsJson As String
        Friend Sub New(json As String)
            ParameterObjectAsJson = json
        End Sub
    End Class

    Public Class CoreWebView2ScriptDialogOpeningEventArgs
        Inherits EventArgs
        Public ReadOnly Property Kind As CoreWebView2ScriptDialogKind
        Public Property ResultText As String
        Friend Accepted As Boolean
        Friend Sub New(k As CoreWebView2ScriptDialogKind, defaultText As String)
            Kind = k
            ResultText = defaultText
        End Sub
        ''' <summary>Answers the dialog with OK (and ResultText for a prompt); without it the dialog is cancelled.</summary>
        Public Sub Accept()
            Accepted = True
        End Sub
    End Class

    ''' <summary>Raises one DevTools event by name, as subscribed through GetDevToolsProtocolEventReceiver.</summary>
    Public Class CoreWebView2DevToolsProtocolEventReceiver
        Public Event DevToolsProtocolEventReceived As EventHandler(Of CoreWebView2DevToolsProtocolEventReceivedEventArgs)
        Friend Sub Raise(sender As Object, json As String)
            RaiseEvent DevToolsProtocolEventReceived(sender, New CoreWebView2DevToolsProtocolEventReceivedEventArgs(json))
        End Sub
    End Class

    ''' <summary>An iframe of the page: scripts run in that frame's own JavaScript context.</summary>
    Public Class CoreWebView2Frame
        Private ReadOnly _owner As CoreWebView2
        Friend ReadOnly FrameId As String
        Public ReadOnly Property Name As String
        Public Event Destroyed As EventHandler(Of Object)

        Friend Sub New(owner As CoreWebView2, id As String, frameName As String)
            _owner = owner
            FrameId = id
            Name = frameName
        End Sub

        Friend Sub RaiseDestroyed()
            RaiseEvent Destroyed(Me, Nothing)
        End Sub

        ''' <summary>
        ''' Until Chromium reports this frame's default context, ContextOf gives 0 and the script
        ''' runs in the top page's context, whereas WebView2 runs a frame's script in that frame.
        ''' </summary>
        Public Function ExecuteScriptAsync(javaScript As String) As Task(Of String)
            Return _owner.Evaluate(javaScript, _owner.ContextOf(FrameId))
        End Function
    End Class

    ''' <summary>The browser core of one WebView2 control. Events are raised on the thread that
    ''' created it (the control's UI thread), as the real runtime does.</summary>
    Public Class CoreWebView2
        Private ReadOnly _ch As CdpChannel
        Private ReadOnly _ui As SynchronizationContext
        Private ReadOnly _receivers As New Dictionary(Of String, CoreWebView2DevToolsProtocolEventReceiver)()
        Private ReadOnly _frames As New Dictionary(Of String, CoreWebView2Frame)()
        Private ReadOnly _contexts As New Dictionary(Of String, Long)()
        Private _mainFrameId As String = ""
        Private _source As String = "about:blank"

        Public Event NavigationCompleted As EventHandler(Of CoreWebView2NavigationCompletedEventArgs)
        Public Event FrameCreated As EventHandler(Of CoreWebView2FrameCreatedEventArgs)
        Public Event ScriptDialogOpening As EventHandler(Of CoreWebView2ScriptDialogOpeningEventArgs)

        Friend Sub New(ch As CdpChannel, ui As SynchronizationContext)
            _ch = ch
            _ui = ui
            AddHandler _ch.EventReceived, AddressOf OnCdpEvent
            _ch.SendWait("Page.enable", Nothing, 10000)
            _ch.SendWait("Runtime.enable", Nothing, 10000)
            Dim tree = _ch.SendWait("Page.getFrameTree", Nothing, 10000)
            If tree IsNot Nothing Then
                _mainFrameId = CStr(tree.SelectToken("frameTree.frame.id"))
                _source = CStr(tree.SelectToken("frameTree.frame.url"))
            End If
        End Sub

        Friend ReadOnly Property Channel As CdpChannel
            Get
                Return _ch
            End Get
        End Property

        Private _settings As CoreWebView2Settings
        Private _profile As CoreWebView2Profile

        Public ReadOnly Property Settings As CoreWebView2Settings
            Get
                If _settings Is Nothing Then _settings = New CoreWebView2Settings(_ch)
                Return _settings
            End Get
        End Property

        Public ReadOnly Property Profile As CoreWebView2Profile
            Get
                If _profile Is Nothing Then _profile = New CoreWebView2Profile(_ch)
                Return _profile
            End Get
        End Property

        Private Sub OnUi(a As Action)
            If _ui Is Nothing Then
                a()
            Else
                _ui.Post(Sub(o) a(), Nothing)
            End If
        End Sub

        Private Sub OnCdpEvent(method As String, p As JObject)
            Select Case method
                Case "Page.frameNavigated"
                    Dim fr = p("frame")
                    Dim id = CStr(fr("id"))
                    If fr("parentId") Is Nothing Then
                        _mainFrameId = id
                        _source = CStr(fr("url"))
                        ' A new top document ends every frame of the old one.
                        Dim gone As List(Of CoreWebView2Frame)
                        SyncLock _frames
                            gone = _frames.Values.ToList()
                            _frames.Clear()
                        End SyncLock
                        For Each g In gone
                            OnUi(Sub() g.RaiseDestroyed())
                        Next
                    Else
                        Dim created As CoreWebView2Frame = Nothing
                        SyncLock _frames
                            If Not _frames.ContainsKey(id) Then
                                created = New CoreWebView2Frame(Me, id, If(CStr(fr("name")), ""))
                                _frames(id) = created
                            End If
                        End SyncLock
                        If created IsNot Nothing Then OnUi(Sub() RaiseEvent FrameCreated(Me, New CoreWebView2FrameCreatedEventArgs(created)))
                    End If
                Case "Page.navigatedWithinDocument"
                    If CStr(p("frameId")) = _mainFrameId Then _source = CStr(p("url"))
                Case "Page.frameDetached"
                    Dim gone As CoreWebView2Frame = Nothing
                    SyncLock _frames
                        If _frames.TryGetValue(CStr(p("frameId")), gone) Then _frames.Remove(gone.FrameId)
                    End SyncLock
                    If gone IsNot Nothing Then OnUi(Sub() gone.RaiseDestroyed())
                Case "Page.loadEventFired"
                    OnUi(Sub() RaiseEvent NavigationCompleted(Me, New CoreWebView2NavigationCompletedEventArgs(True, CoreWebView2WebErrorStatus.Unknown)))
                Case "Page.javascriptDialogOpening"
                    Dim kind As CoreWebView2ScriptDialogKind
                    [Enum].TryParse(CStr(p("type")), True, kind)
                    Dim args As New CoreWebView2ScriptDialogOpeningEventArgs(kind, If(CStr(p("defaultPrompt")), ""))
                    OnUi(Sub()
                             Try
                                 RaiseEvent ScriptDialogOpening(Me, args)
                             Finally
                                 ' The dialog is answered as soon as the handlers return, and
                                 ' there is no deferral, so a handler cannot answer later. This
                                 ' event is raised for every dialog, whereas WebView2 raises it
                                 ' only when default script dialogs are turned off and lets a
                                 ' handler defer the answer.
                                 _ch.Send("Page.handleJavaScriptDialog", New JObject From {{"accept", args.Accepted}, {"promptText", If(args.ResultText, "")}})
                             End Try
                         End Sub)
                Case "Runtime.executionContextCreated"
                    Dim ctx = p("context")
                    Dim aux = ctx("auxData")
                    If aux IsNot Nothing AndAlso aux("frameId") IsNot Nothing AndAlso (aux("isDefault") Is Nothing OrElse CBool(aux("isDefault"))) Then
                        SyncLock _contexts
                            _contexts(CStr(aux("frameId"))) = CLng(ctx("id"))
                        End SyncLock
                    End If
                Case "Runtime.executionContextDestroyed"
                    SyncLock _contexts
                        For Each k In _contexts.Where(Function(kv) kv.Value = CLng(p("executionContextId"))).Select(Function(kv) kv.Key).ToList()
                            _contexts.Remove(k)
                        Next
                    End SyncLock
                Case "Runtime.executionContextsCleared"
                    SyncLock _contexts
                        _contexts.Clear()
                    End SyncLock
            End Select
            Dim rcv As CoreWebView2DevToolsProtocolEventReceiver = Nothing
            SyncLock _receivers
                _receivers.TryGetValue(method, rcv)
            End SyncLock
            If rcv IsNot Nothing Then
                Dim json = p.ToString(Formatting.None)
                OnUi(Sub() rcv.Raise(Me, json))
            End If
        End Sub

        Friend Function ContextOf(frameId As String) As Long
            SyncLock _contexts
                Dim id As Long
                If _contexts.TryGetValue(frameId, id) Then Return id
            End SyncLock
            Return 0
        End Function

        ''' <summary>Runs a script and gives its value as JSON ("null" for undefined or a thrown error).
        ''' A DOM node, or a list of DOM nodes, comes back as its DevTools remote object (with
        ''' objectId), which the callers hand to Runtime.callFunctionOn/getProperties; other objects
        ''' and arrays come back as their JSON.</summary>
        Friend Async Function Evaluate(script As String, contextId As Long) As Task(Of String)
            Dim p As New JObject From {{"expression", script}, {"returnByValue", False}, {"awaitPromise", False}, {"userGesture", True}}
            If contextId > 0 Then p("contextId") = contextId
            Dim r = Await _ch.Send("Runtime.evaluate", p).ConfigureAwait(False)
            If r("exceptionDetails") IsNot Nothing Then Return "null"
            Dim res = TryCast(r("result"), JObject)
            If res Is Nothing Then Return "null"
            Select Case CStr(res("type"))
                Case "string", "number", "boolean"
                    Return If(res("value") Is Nothing, "null", res("value").ToString(Formatting.None))
                Case "object"
                    If CStr(res("subtype")) = "null" OrElse res("objectId") Is Nothing Then Return "null"
                    If CStr(res("subtype")) = "node" Then Return res.ToString(Formatting.None)
                    ' A list holding DOM nodes also stays a remote object; anything else is sent as JSON.
                    Dim j = Await _ch.Send("Runtime.callFunctionOn", New JObject From {{"objectId", res("objectId")}, {"functionDeclaration", "function(){ try{ if(typeof this.length==='number' && Array.prototype.some.call(this,function(x){ return x && typeof x.nodeType==='number'; })) return undefined; }catch(e){} return JSON.stringify(this); }"}, {"returnByValue", True}}).ConfigureAwait(False)
                    Dim v = j.SelectToken("result.value")
                    If v Is Nothing AndAlso CStr(j.SelectToken("result.type")) = "undefined" Then Return res.ToString(Formatting.None)
                    Dim _r = _ch.Send("Runtime.releaseObject", New JObject From {{"objectId", res("objectId")}})
                    Return If(v Is Nothing OrElse v.Type <> JTokenType.String, "null", CStr(v))
                Case Else
                    Return "null"
            End Select
        End Function

        Public ReadOnly Property Source As String
            Get
                Return _source
            End Get
        End Property

        ''' <summary>
        ''' Each read blocks for a DevTools round-trip of up to 3 seconds and gives "" when it times
        ''' out, whereas WebView2 returns a title it already holds.
        ''' </summary>
        Public ReadOnly Property DocumentTitle As String
            Get
                Dim r = _ch.SendWait("Runtime.evaluate", New JObject From {{"expression", "document.title"}, {"returnByValue", True}}, 3000)
                Dim v = r?.SelectToken("result.value")
                Return If(v Is Nothing, "", CStr(v))
            End Get
        End Property

        ''' <summary>
        ''' Any string is passed to Chromium unchecked. An unusable URI therefore shows up as a
        ''' failed NavigationCompleted, rather than the ArgumentException WebView2 throws from
        ''' Navigate.
        ''' </summary>
        Public Sub Navigate(uri As String)
            Dim t = _ch.Send("Page.navigate", New JObject From {{"url", uri}})
            t.ContinueWith(Sub(x)
                               Dim failed = x.IsFaulted OrElse (x.Result("errorText") IsNot Nothing AndAlso CStr(x.Result("errorText")) <> "")
                               If failed Then
                                   Dim st = CoreWebView2WebErrorStatus.Unknown
                                   If Not x.IsFaulted AndAlso CStr(x.Result("errorText")).Contains("NAME_NOT_RESOLVED") Then st = CoreWebView2WebErrorStatus.HostNameNotResolved
                                   If Not x.IsFaulted AndAlso CStr(x.Result("errorText")).Contains("CONNECTION_REFUSED") Then st = CoreWebView2WebErrorStatus.CannotConnect
                                   OnUi(Sub() RaiseEvent NavigationCompleted(Me, New CoreWebView2NavigationCompletedEventArgs(False, st)))
                               End If
                           End Sub)
        End Sub

        Public Sub Reload()
            _ch.Send("Page.reload")
        End Sub

        Private Function History() As JObject
            Return _ch.SendWait("Page.getNavigationHistory", Nothing, 3000)
        End Function

        ''' <summary>
        ''' CanGoBack and CanGoForward block for a history query of up to 3 seconds on every read
        ''' and give False on a timeout, whereas WebView2 answers these properties from state it
        ''' already holds.
        ''' </summary>
        Private Function HistoryStep(delta As Integer, go As Boolean) As Boolean
            Dim h = History()
            If h Is Nothing Then Return False
            Dim i = CInt(h("currentIndex")) + delta
            Dim entries = DirectCast(h("entries"), JArray)
            If i < 0 OrElse i >= entries.Count Then Return False
            If go Then _ch.Send("Page.navigateToHistoryEntry", New JObject From {{"entryId", entries(i)("id")}})
            Return True
        End Function

        Public ReadOnly Property CanGoBack As Boolean
            Get
                Return HistoryStep(-1, False)
            End Get
        End Property

        Public ReadOnly Property CanGoForward As Boolean
            Get
                Return HistoryStep(1, False)
            End Get
        End Property

        Public Sub GoBack()
            HistoryStep(-1, True)
        End Sub

        Public Sub GoForward()
            HistoryStep(1, True)
        End Sub

        Public Function ExecuteScriptAsync(javaScript As String) As Task(Of String)
            Return Evaluate(javaScript, 0)
        End Function

        ''' <summary>Calls a DevTools method; the task gives the result object as JSON text and fails with the protocol's error.</summary>
        Public Async Function CallDevToolsProtocolMethodAsync(methodName As String, parametersAsJson As String) As Task(Of String)
            Dim p = If(String.IsNullOrWhiteSpace(parametersAsJson), New JObject(), JObject.Parse(parametersAsJson))
            Dim r = Await _ch.Send(methodName, p).ConfigureAwait(False)
            Return r.ToString(Formatting.None)
        End Function

        Public Function GetDevToolsProtocolEventReceiver(eventName As String) As CoreWebView2DevToolsProtocolEventReceiver
            SyncLock _receivers
                Dim r As CoreWebView2DevToolsProtocolEventReceiver = Nothing
                If Not _receivers.TryGetValue(eventName, r) Then
                    r = New CoreWebView2DevToolsProtocolEventReceiver()
                    _receivers(eventName) = r
                End If
                Return r
            End SyncLock
        End Function
    End Class

End Namespace
