' Stand-in for the DeepSeek chat API (POST {base}/chat/completions): a local HTTP server on 127.0.0.1 that answers each request from what it carries.
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Threading
Imports Newtonsoft.Json.Linq

Namespace HostStubs.DeepSeek

    ''' <summary>
    ''' Answers chat completions with a Bearer key: the reply names how many user messages the request holds and
    ''' repeats the last one ("第N问：text"), cut to max_tokens characters (finish_reason "length").
    ''' usage.total_tokens counts the characters of every message plus the reply. A missing key gets 401.
    ''' </summary>
    Public Class ChatApiServer
        Implements IDisposable

        Private ReadOnly _listener As New HttpListener()
        Private ReadOnly _thread As Thread
        Private _requests As Integer

        Public ReadOnly Property BaseUrl As String
        ''' <summary>The body of the last chat request received.</summary>
        Public Property LastRequest As JObject

        Public Sub New()
            Dim port As Integer
            Dim probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
            probe.Start()
            port = CType(probe.LocalEndpoint, IPEndPoint).Port
            probe.Stop()
            BaseUrl = "http://127.0.0.1:" & port & "/"
            _listener.Prefixes.Add(BaseUrl)
            _listener.Start()
            _thread = New Thread(AddressOf Serve) With {.IsBackground = True}
            _thread.Start()
        End Sub

        Private Sub Serve()
            While _listener.IsListening
                Dim ctx As HttpListenerContext
                Try
                    ctx = _listener.GetContext()
                Catch
                    Return
                End Try
                Try
                    Handle(ctx)
                Catch ex As Exception
                    ReplyError(ctx, 500, "server_error", ex.Message)
                End Try
            End While
        End Sub

        Private Sub Handle(ctx As HttpListenerContext)
            Interlocked.Increment(_requests)
            If ctx.Request.HttpMethod <> "POST" OrElse Not ctx.Request.Url.AbsolutePath.TrimEnd("/"c).EndsWith("/chat/completions") Then
                ReplyError(ctx, 404, "not_found", "no such endpoint")
                Return
            End If
            Dim auth As String = If(ctx.Request.Headers("Authorization"), "")
            ' Any non-empty key after "Bearer " is accepted; the real API answers 401 for a key it
            ' did not issue.
            If Not auth.StartsWith("Bearer ") OrElse auth.Length <= 7 Then
                ReplyError(ctx, 401, "invalid_api_key", "Authentication Fails")
                Return
            End If
            Dim body As String
            Using r As New StreamReader(ctx.Request.InputStream, Encoding.UTF8)
                body = r.ReadToEnd()
            End Using
            ' The stream flag is ignored and one JSON body always comes back; the real API sends
            ' server-sent events when stream is true.
            Dim req As JObject = JObject.Parse(body)
            LastRequest = req
            Dim messages = If(TryCast(req("messages"), JArray), New JArray())
            Dim users = messages.Where(Function(m) CStr(m("role")) = "user").ToList()
            Dim promptChars As Integer = messages.Sum(Function(m) If(CStr(m("content")), "").Length)
            Dim last As String = If(users.Count > 0, CStr(users.Last()("content")), "")
            Dim content As String = "第" & users.Count & "问：" & last
            Dim maxTokens As Integer = If(req("max_tokens") IsNot Nothing, CInt(req("max_tokens")), Integer.MaxValue)
            Dim finish As String = "stop"
            If content.Length > maxTokens Then
                content = content.Substring(0, Math.Max(0, maxTokens))
                finish = "length"
            End If
            ' No created timestamp is given, though the real response carries one, and any model
            ' name, even a missing one, is echoed back where the real API rejects unknown models.
            Dim resp As New JObject(
                New JProperty("id", "chatcmpl-" & _requests),
                New JProperty("object", "chat.completion"),
                New JProperty("model", CStr(req("model"))),
                New JProperty("choices", New JArray(New JObject(
                    New JProperty("index", 0),
                    New JProperty("message", New JObject(New JProperty("role", "assistant"), New JProperty("content", content))),
                    New JProperty("finish_reason", finish)))),
                New JProperty("usage", New JObject(
                    New JProperty("prompt_tokens", promptChars),
                    New JProperty("completion_tokens", content.Length),
                    New JProperty("total_tokens", promptChars + content.Length))))
            Reply(ctx, 200, resp)
        End Sub

        Private Shared Sub Reply(ctx As HttpListenerContext, status As Integer, obj As JObject)
            Dim bytes As Byte() = Encoding.UTF8.GetBytes(obj.ToString())
            ctx.Response.StatusCode = status
            ctx.Response.ContentType = "application/json; charset=utf-8"
            ctx.Response.ContentLength64 = bytes.Length
            ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
            ctx.Response.Close()
        End Sub

        Private Shared Sub ReplyError(ctx As HttpListenerContext, status As Integer, code As String, message As String)
            Reply(ctx, status, New JObject(New JProperty("error", New JObject(New JProperty("code", code), New JProperty("message", message)))))
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Try
                _listener.Stop()
                _listener.Close()
            Catch
            End Try
        End Sub
    End Class

End Namespace
