' Stand-in for the WebView2 runtime's browser process (msedgewebview2): starts a Chromium child with --remote-debugging-port=9444 and talks DevTools to one page of it.
Imports System.Collections.Concurrent
Imports System.IO
Imports System.Net
Imports System.Threading
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Namespace Microsoft.Web.WebView2.Core

    ''' <summary>One DevTools connection to one page target of the shared Chromium child. Commands
    ''' are answered on the socket's thread; events go to <see cref="EventReceived"/>.</summary>
    Friend Class CdpChannel
        Friend Const DebugPort As Integer = 9444
        Private Shared ReadOnly _procLock As New Object()
        Private Shared _proc As Process
        Private Shared _users As Integer

        Private ReadOnly _ws As WebSocket4Net.WebSocket
        Private ReadOnly _pending As New ConcurrentDictionary(Of Integer, TaskCompletionSource(Of JObject))()
        Private _nextId As Integer
        Friend ReadOnly TargetId As String
        Friend Event EventReceived(method As String, params As JObject)

        Private Shared ReadOnly Property BaseUrl As String
            Get
                Return "http://127.0.0.1:" & DebugPort
            End Get
        End Property

        Private Shared Function HttpText(url As String, method As String) As String
            Dim req = DirectCast(WebRequest.Create(url), HttpWebRequest)
            req.Method = method
            req.Timeout = 3000
            req.Proxy = Nothing
            Using resp = req.GetResponse(), rd As New StreamReader(resp.GetResponseStream())
                Return rd.ReadToEnd()
            End Using
        End Function

        Private Shared Function BrowserUp() As Boolean
            Try
                Return HttpText(BaseUrl & "/json/version", "GET").Contains("webSocketDebuggerUrl")
            Catch
                Return False
            End Try
        End Function

        ''' <summary>Starts Chromium on the debug port unless one already answers there (True when it
        ''' was started now). Extra flags come from WEBVIEW2_ADDITIONAL_BROWSER_ARGUMENTS, as with the
        ''' real runtime.</summary>
        Private Shared Function EnsureBrowser(userDataFolder As String) As Boolean
            SyncLock _procLock
                _users += 1
                ' A Chromium already answering on the port is reused whatever userDataFolder this
                ' call was given, so every channel shares that one profile. The WebView2 runtime
                ' instead starts a separate browser process for each user data folder.
                If BrowserUp() Then Return False
                Dim exe = If(File.Exists("/usr/bin/chromium"), "/usr/bin/chromium", "chromium")
                If String.IsNullOrEmpty(userDataFolder) Then userDataFolder = Path.Combine(Path.GetTempPath(), "WebView2StandIn", "UserData")
                Directory.CreateDirectory(userDataFolder)
                Dim args = "--remote-debugging-port=" & DebugPort & " --remote-allow-origins=* --no-first-run --no-default-browser-check" &
                           " --disable-site-isolation-trials --user-data-dir=""" & userDataFolder & """ " &
                           "--headless " & If(Environment.UserName = "root", "--no-sandbox ", "") &   ' frames are painted into the control; as root Chromium needs --no-sandbox
                           Environment.GetEnvironmentVariable("WEBVIEW2_ADDITIONAL_BROWSER_ARGUMENTS") & " about:blank"
                Dim psi As New ProcessStartInfo(exe, args) With {.UseShellExecute = False, .RedirectStandardError = True, .RedirectStandardOutput = True}
                _proc = Process.Start(psi)
                Dim launched = _proc
                AddHandler AppDomain.CurrentDomain.ProcessExit, Sub(o, e)
                                                                    Try
                                                                        If Not launched.HasExited Then launched.Kill()
                                                                    Catch
                                                                    End Try
                                                                End Sub
                _proc.BeginErrorReadLine()
                _proc.BeginOutputReadLine()
                Dim sw = Stopwatch.StartNew()
                Do Until BrowserUp()
                    If _proc.HasExited Then Throw New InvalidOperationException("Chromium exited with code " & _proc.ExitCode)
                    If sw.ElapsedMilliseconds > 20000 Then Throw New TimeoutException("Chromium did not open port " & DebugPort)
                    Thread.Sleep(100)
                Loop
                Return True
            End SyncLock
        End Function

        Private Shared Sub ReleaseBrowser()
            SyncLock _procLock
                _users -= 1
                If _users > 0 OrElse _proc Is Nothing Then Return
                Try
                    If Not _proc.HasExited Then _proc.Kill()
                    _proc.WaitForExit(3000)
                Catch
                End Try
                _proc = Nothing
            End SyncLock
        End Sub

        ''' <summary>Connects to the page of a Chromium child started now, or opens a new page in one
        ''' already running (blocking).</summary>
        Friend Sub New(userDataFolder As String)
            Dim started = EnsureBrowser(userDataFolder)
            Try
                Dim info As JObject = Nothing
                If started Then info = JArray.Parse(HttpText(BaseUrl & "/json/list", "GET")).OfType(Of JObject)().FirstOrDefault(Function(t) CStr(t("type")) = "page")
                If info Is Nothing Then info = JObject.Parse(HttpText(BaseUrl & "/json/new?about:blank", "PUT"))
                TargetId = CStr(info("id"))
                _ws = New WebSocket4Net.WebSocket(CStr(info("webSocketDebuggerUrl")))
                Dim opened As New ManualResetEventSlim(False)
                AddHandler _ws.Opened, Sub(s, e) opened.Set()
                AddHandler _ws.Error, Sub(s, e) opened.Set()
                AddHandler _ws.MessageReceived, AddressOf OnMessage
                AddHandler _ws.Closed, Sub(s, e)
                                           For Each k In _pending.Keys
                                               Dim t As TaskCompletionSource(Of JObject) = Nothing
                                               If _pending.TryRemove(k, t) Then t.TrySetException(New InvalidOperationException("DevTools connection closed"))
                                           Next
                                       End Sub
                _ws.Open()
                If Not opened.Wait(10000) OrElse _ws.State <> WebSocket4Net.WebSocketState.Open Then
                    Throw New InvalidOperationException("DevTools connection to " & TargetId & " failed")
                End If
            Catch
                ReleaseBrowser()
                Throw
            End Try
        End Sub

        Private Sub OnMessage(sender As Object, e As WebSocket4Net.MessageReceivedEventArgs)
            Dim msg As JObject
            Try
                msg = JObject.Parse(e.Message)
            Catch
                Return
            End Try
            If msg("id") IsNot Nothing Then
                Dim t As TaskCompletionSource(Of JObject) = Nothing
                If _pending.TryRemove(CInt(msg("id")), t) Then
                    If msg("error") IsNot Nothing Then
                        t.TrySetException(New System.Runtime.InteropServices.COMException(CStr(msg("error")("message"))))
                    Else
                        t.TrySetResult(If(TryCast(msg("result"), JObject), New JObject()))
                    End If
                End If
            ElseIf msg("method") IsNot Nothing Then
                Try
                    RaiseEvent EventReceived(CStr(msg("method")), If(TryCast(msg("params"), JObject), New JObject()))
                Catch
                End Try
            End If
        End Sub

        ''' <summary>Sends one DevTools command; the task ends with its result object.</summary>
        Friend Function Send(method As String, Optional params As JObject = Nothing) As Task(Of JObject)
            Dim id = Interlocked.Increment(_nextId)
            Dim t As New TaskCompletionSource(Of JObject)(TaskCreationOptions.RunContinuationsAsynchronously)
            _pending(id) = t
            Dim cmd As New JObject From {{"id", id}, {"method", method}, {"params", If(params, New JObject())}}
            Try
                _ws.Send(cmd.ToString(Formatting.None))
            Catch ex As Exception
                _pending.TryRemove(id, t)
                t.TrySetException(ex)
            End Try
            Return t.Task
        End Function

        ''' <summary>Sends a command and waits for its result; Nothing after the timeout or on error.</summary>
        Friend Function SendWait(method As String, params As JObject, timeoutMs As Integer) As JObject
            Dim t = Send(method, params)
            Try
                If t.Wait(timeoutMs) Then Return t.Result
            Catch
            End Try
            Return Nothing
        End Function

        Friend Sub Close()
            Try
                _ws.Close()
            Catch
            End Try
            Try
                HttpText(BaseUrl & "/json/close/" & TargetId, "GET")
            Catch
            End Try
            ReleaseBrowser()
        End Sub
    End Class

End Namespace
