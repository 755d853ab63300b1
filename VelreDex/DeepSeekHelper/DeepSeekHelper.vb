' Sends chat requests to an OpenAI-style chat/completions endpoint with a Bearer key, and keeps a
' text conversation in _history so COM callers can hold multi-turn chats. Init must succeed first:
' it takes the key from its argument or from ApiHelper's parameters after CheckLicenseFast, and
' gives WebApiClient the base address and timeout. Each send path ends in an error result while
' the key is empty. Chat appends the user turn, trims history, prepends the system prompt, sends
' through ChatCompletion, then keeps the reply or removes the user turn. ChatWithFile goes through
' Chat, while ChatWithImage builds its own multimodal request; all results are DictionaryCOM
' objects with status, content, usage_tokens and error keys.
Imports System.Runtime.InteropServices
Imports System.Runtime.CompilerServices
Imports System.IO
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports VelreDex.VelreDex

Namespace DeepSeekHelper

    ''' <summary>
    ''' DeepSeek大模型对话辅助类（COM友好）
    ''' 封装 DeepSeek API 调用、多轮对话管理、JSON序列化/反序列化
    ''' 
    ''' 【API KEY 安全】
    ''' Init()会调用ApiHelper的CheckLicenseFast(appName,0,0,False,True)
    ''' 先补发激活请求，确保param表中最新全部参数存入Param，
    ''' 再从Param中读取"deepseek_api_key"原文
    ''' 
    ''' 【多轮对话】
    ''' Chat()自动管理对话历史，连续调用即可实现多轮对话
    ''' ListCOM存储历史消息，DictionaryCOM表示每条消息（role+content）
    ''' 自动裁剪超出上下文限制的旧消息
    ''' 
    ''' 【COM用法】
    '''   Dim ai As New VelreDex.DeepSeekHelper.DeepSeekHelper()
    '''   ai.Init()
    '''   ai.SetSystemPrompt("你是一位资深C#编程专家...")
    '''   Dim reply = ai.Chat("如何实现多线程池？")   ' 第1轮
    '''   reply = ai.Chat("具体代码是怎样的？")       ' 第2轮，自动带上下文
    ''' </summary>
    <ComVisible(True)>
    <Guid("D3FFDE91-67A8-41DC-97DF-D3865059D3FF")>
    <ClassInterface(ClassInterfaceType.None)>
    <ProgId("VelreDex.DeepSeekHelper")>
    Public Class DeepSeekHelper
        Implements IDeepSeekHelper

        ''' <summary>
        ''' Empty until Init assigns it, and every send path tests it for emptiness to detect a
        ''' missing Init. A failed lookup in a later Init leaves a key from an earlier call in
        ''' place.
        ''' </summary>
        Private _apiKey As String = ""
        ''' <summary>
        ''' Init replaces this with a slash-terminated form, because request URLs are built by
        ''' appending "chat/completions" with no separator.
        ''' </summary>
        Private _apiBaseUrl As String = "https://api.deepseek.com"
        Private _client As WebApiClient
        ''' <summary>
        ''' Written by Init, ChatCompletion, QuickChat, ExportHistory and ImportHistory;
        ''' ChatCompletion clears it at the start of each call. Chat's own checks and ChatWithImage
        ''' report problems only through their result dictionaries.
        ''' </summary>
        Private _lastError As String = ""
        ''' <summary>
        ''' Set to the response text after each POST from ChatCompletion or ChatWithImage.
        ''' ChatCompletion clears it first, so a failure before its request leaves it empty.
        ''' </summary>
        Private _lastRawResponse As String = ""
        Private _api As ApiHelper.ApiHelper

        ' 多轮对话
        Private _history As New ListCOM.ListCOM()     ' ListCOM存储DictionaryCOM消息
        ''' <summary>
        ''' Kept outside _history, which holds DictionaryCOM messages with role and content keys, so
        ''' trimming and history export never touch it. An empty value means no system message is
        ''' sent.
        ''' </summary>
        Private _systemPrompt As String = ""
        ''' <summary>
        ''' Read by TrimHistory as a cap of _maxRounds * 2 messages; zero or a negative value turns
        ''' the round cap off and leaves only the character limit.
        ''' </summary>
        Private _maxRounds As Integer = 20     ' 最大保留轮数（一轮=问+答）

        ' 上下文字符数上限
        Private Const MAX_CONTEXT_CHARS As Integer = 30000
        ' 单文件最大截取字符数（可通过SetMaxFileChars调整）
        Private _maxFileChars As Integer = 20000

        ''' <summary>
        ''' 构造函数，初始化HTTP客户端和ApiHelper
        ''' </summary>
        Public Sub New()
            ' The client is created here but receives its base address and timeout only in Init.
            _client = New WebApiClient()
            _api = New ApiHelper.ApiHelper()
        End Sub

        ''' <summary>
        ''' 初始化DeepSeek客户端
        ''' 从ApiHelper的Param中获取API Key（安全：先补发激活请求再取参数）
        ''' </summary>
        ''' <param name="appName">应用名称</param>
        ''' <param name="apiKey">手动指定API Key（如果不想走网络取）</param>
        ''' <param name="apiBaseUrl">API基础地址，默认https://api.deepseek.com</param>
        ''' <returns>是否初始化成功</returns>
        Public Function Init(Optional appName As String = "", Optional apiKey As String = "", Optional apiBaseUrl As String = "https://api.deepseek.com") As Boolean Implements IDeepSeekHelper.Init
            ' Any exception from the licence check, the parameter lookup or client setup is caught
            ' and turned into a False return, with the message in _lastError.
            Try
                _lastError = ""
                If String.IsNullOrEmpty(apiKey) Then
                    ' 先补发激活请求，确保param表中最新全部参数已存入Param
                    _api.CheckLicenseFast(appName, 0, 0, False, True)
                    ' 再从Param获取API Key
                    Dim key As String = _api.GetParam("deepseek_api_key")
                    ' Returning here keeps whatever _apiKey held before, so a helper initialised
                    ' earlier stays usable after a failed re-Init.
                    If String.IsNullOrEmpty(key) Then
                        _lastError = "param表中未找到 deepseek_api_key，请先配置"
                        Return False
                    End If
                    _apiKey = key
                Else
                    _apiKey = apiKey
                End If

                ' Trim on a Nothing argument throws and lands in the Catch, after _apiKey has
                ' already been assigned. A base given as "X/v1" becomes "X/v1/", so requests go to
                ' "X/v1/chat/completions".
                Dim baseUrl As String = apiBaseUrl.Trim()
                If String.IsNullOrEmpty(baseUrl) Then baseUrl = "https://api.deepseek.com"
                If Not baseUrl.EndsWith("/") Then baseUrl &= "/"
                _apiBaseUrl = baseUrl

                ' DeepSeek API可能较慢，超时设60秒
                _client.Init(_apiBaseUrl, 60000)

                Return True
            Catch ex As Exception
                _lastError = "Init失败: " & ex.Message
                Return False
            End Try
        End Function

        ''' <summary>
        ''' 设置系统提示词（对话开始时设置一次即可）
        ''' </summary>
        Public Sub SetSystemPrompt(systemPrompt As String) Implements IDeepSeekHelper.SetSystemPrompt
            ' Nothing is stored as an empty string, which Chat and ChatWithImage treat as no
            ' system prompt.
            _systemPrompt = If(systemPrompt, "")
        End Sub

        ''' <summary>
        ''' 清空对话历史（保留系统提示词）
        ''' </summary>
        Public Sub ClearHistory() Implements IDeepSeekHelper.ClearHistory
            ' Replaces the list rather than clearing it; the system prompt is held separately and
            ' stays.
            _history = New ListCOM.ListCOM()
        End Sub

        ''' <summary>
        ''' 撤回最近一轮对话（删除最后一条user和最后一条assistant消息）
        ''' 在prompt失败时调用，避免污染上下文
        ''' </summary>
        Public Sub RemoveLastExchange() Implements IDeepSeekHelper.RemoveLastExchange
            ' 删除最后一条assistant回复
            If _history.Count >= 1 AndAlso GetRole(CType(_history(_history.Count - 1), DictionaryCOM.DictionaryCOM)) = "assistant" Then
                ' Checks run assistant-first, then user. After a completed turn, [u, a, u, a]
                ' becomes [u, a]. If the list ends with a user message that has no reply yet, only
                ' that one is removed. A message without a role counts as user via GetRole.
                _history.RemoveAt(_history.Count - 1)
            End If
            ' 删除最后一条user提问
            If _history.Count >= 1 AndAlso GetRole(CType(_history(_history.Count - 1), DictionaryCOM.DictionaryCOM)) = "user" Then
                _history.RemoveAt(_history.Count - 1)
            End If
        End Sub

        ''' <summary>
        ''' 获取当前对话轮数（一轮=1问+1答=2条消息）
        ''' </summary>
        Public Function GetHistoryCount() As Integer Implements IDeepSeekHelper.GetHistoryCount
            ' Integer division, so an odd message count rounds down: 5 messages report 2 rounds.
            Return _history.Count \ 2
        End Function

        ''' <summary>
        ''' 设置最大保留轮数（超出时自动裁剪最早的对话）
        ''' </summary>
        ''' <param name="maxRounds">最大轮数，默认20轮</param>
        Public Sub SetMaxHistoryRounds(maxRounds As Integer) Implements IDeepSeekHelper.SetMaxHistoryRounds
            ' Not validated; the new cap takes effect at the next Chat, the only caller of
            ' TrimHistory.
            _maxRounds = maxRounds
        End Sub

        ''' <summary>
        ''' 导出历史记录为JSON字符串（全部对话，不含system prompt）
        ''' 可用于持久化保存，重启后通过ImportHistory恢复
        ''' </summary>
        Public Function ExportHistory() As String Implements IDeepSeekHelper.ExportHistory
            Try
                ' Each entry is read through GetRole and GetContent, so missing keys export as
                ' "user" and an empty string.
                Dim arr As New JArray()
                Dim i As Integer
                For i = 0 To _history.Count - 1
                    Dim msg As DictionaryCOM.DictionaryCOM = CType(_history(i), DictionaryCOM.DictionaryCOM)
                    arr.Add(New JObject From {
                        {"role", GetRole(msg)},
                        {"content", GetContent(msg)}
                    })
                Next
                ' JArray.ToString emits indented JSON, which ImportHistory parses back with
                ' JArray.Parse.
                Return arr.ToString()
            Catch ex As Exception
                _lastError = "ExportHistory异常: " & ex.Message
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' 从JSON字符串导入对话历史
        ''' </summary>
        Public Sub ImportHistory(historyJson As String) Implements IDeepSeekHelper.ImportHistory
            Try
                ' The list is reset before parsing and again in the Catch. Bad input (invalid
                ' JSON, a non-object element, or a missing role or content key) therefore leaves
                ' an empty history rather than a partial one.
                _history = New ListCOM.ListCOM()
                If String.IsNullOrEmpty(historyJson) Then Return
                Dim arr As JArray = JArray.Parse(historyJson)
                For Each item As JObject In arr
                    Dim msg As New DictionaryCOM.DictionaryCOM()
                    msg.Add("role", item("role").ToString(), False)
                    msg.Add("content", item("content").ToString(), False)
                    _history.Add(msg)
                Next
            Catch ex As Exception
                _lastError = "ImportHistory异常: " & ex.Message
                _history = New ListCOM.ListCOM()
            End Try
        End Sub

        ''' <summary>
        ''' 对话（最常用方法，自动管理多轮上下文）
        ''' 第1轮只需传入用户消息，后续轮次自动带上之前的对话内容
        ''' </summary>
        ''' <param name="userMessage">用户消息</param>
        ''' <param name="model">模型名称，默认deepseek-chat</param>
        ''' <param name="temperature">温度0~2，越低越确定性</param>
        ''' <param name="maxTokens">最大生成token数</param>
        ''' <returns>DictionaryCOM，包含status、content、usage_tokens等</returns>
        Public Function Chat(userMessage As String, Optional model As String = "deepseek-chat", Optional temperature As Double = 0.7, Optional maxTokens As Integer = 2048) As DictionaryCOM.DictionaryCOM Implements IDeepSeekHelper.Chat
            ' Pre-filled with error defaults so every early return still carries all four keys;
            ' callers read status to tell success from failure.
            Dim result As New DictionaryCOM.DictionaryCOM()
            result.Add("status", "error", False)
            result.Add("content", "", False)
            result.Add("usage_tokens", 0, False)
            result.Add("error", "", False)

            Try
                If String.IsNullOrEmpty(_apiKey) Then
                    result("error") = "未初始化，请先调用Init()"
                    Return result
                End If
                If String.IsNullOrEmpty(userMessage) Then
                    result("error") = "userMessage不能为空"
                    Return result
                End If

                ' 追加用户消息到历史
                Dim userMsg As New DictionaryCOM.DictionaryCOM()
                userMsg.Add("role", "user", False)
                userMsg.Add("content", userMessage, False)
                ' Added before trimming so its length counts toward the limits. TrimHistory
                ' removes from the front and always keeps at least two messages, so this newest
                ' message stays last, which the rollback after a failed request relies on.
                _history.Add(userMsg)

                ' 自动裁剪超出上下文的旧消息
                TrimHistory()

                ' 组装完整消息列表（含system prompt）
                Dim fullMessages As New ListCOM.ListCOM()
                ' The system message is rebuilt on every call and placed first. Since it is not in
                ' _history, trimming never removes it, but it also does not count toward
                ' MAX_CONTEXT_CHARS.
                If Not String.IsNullOrEmpty(_systemPrompt) Then
                    Dim sysMsg As New DictionaryCOM.DictionaryCOM()
                    sysMsg.Add("role", "system", False)
                    sysMsg.Add("content", _systemPrompt, False)
                    fullMessages.Add(sysMsg)
                End If
                For i As Integer = 0 To _history.Count - 1
                    fullMessages.Add(_history(i))
                Next

                ' 调用ChatCompletion
                result = ChatCompletion(fullMessages, model, temperature, maxTokens)

                ' 请求成功则追加assistant回复到历史
                If result("status").ToString() = "ok" Then
                    ' ChatCompletion also reports "ok" when the reply was cut off by max_tokens,
                    ' putting a warning in error, so truncated replies are kept in history too. On
                    ' failure only the user message is removed, and older messages already dropped
                    ' by TrimHistory stay dropped.
                    Dim assistantMsg As New DictionaryCOM.DictionaryCOM()
                    assistantMsg.Add("role", "assistant", False)
                    assistantMsg.Add("content", result("content").ToString(), False)
                    _history.Add(assistantMsg)
                Else
                    ' 请求失败则回滚，删除刚添加的user消息
                    _history.RemoveAt(_history.Count - 1)
                End If

            Catch ex As Exception
                result("error") = "Chat异常: " & ex.Message
            End Try

            Return result
        End Function

        ''' <summary>
        ''' 设置单文件最大截取字符数（ChatWithFile用）
        ''' </summary>
        ''' <param name="maxChars">最大字符数，默认20000</param>
        Public Sub SetMaxFileChars(maxChars As Integer) Implements IDeepSeekHelper.SetMaxFileChars
            ' Not validated; ChatWithFile passes it straight to Substring, so zero sends the
            ' question with an empty attachment plus the truncation note for any non-empty file.
            _maxFileChars = maxChars
        End Sub

        ''' <summary>
        ''' 对话并附带文件内容（纯文本文件，自动读取并拼接到问题中）
        ''' 文件内容作为问题的一部分发给DeepSeek，不存入多轮历史（只存问题文本）
        ''' </summary>
        ''' <param name="filePath">文件路径（.txt/.log/.md/.csv等纯文本）</param>
        ''' <param name="question">针对文件的问题</param>
        ''' <param name="model">模型名称</param>
        ''' <param name="temperature">温度</param>
        ''' <param name="maxTokens">最大token数</param>
        ''' <returns>DictionaryCOM，包含status、content等</returns>
        Public Function ChatWithFile(filePath As String, question As String, Optional model As String = "deepseek-chat", Optional temperature As Double = 0.7, Optional maxTokens As Integer = 2048) As DictionaryCOM.DictionaryCOM Implements IDeepSeekHelper.ChatWithFile
            Dim result As New DictionaryCOM.DictionaryCOM()
            result.Add("status", "error", False)
            result.Add("content", "", False)
            result.Add("usage_tokens", 0, False)
            result.Add("error", "", False)

            Try
                ' No key check here; Chat performs it after the file has been read.
                If String.IsNullOrEmpty(filePath) OrElse Not File.Exists(filePath) Then
                    result("error") = "文件不存在：" & filePath
                    Return result
                End If

                ' 读取文本文件
                Dim fileContent As String = File.ReadAllText(filePath)
                ' File.ReadAllText detects a byte-order mark and otherwise decodes as UTF-8.
                Dim fileName As String = Path.GetFileName(filePath)

                ' 截断过长文件
                Dim truncated As String = ""
                ' Example with the default 20000: a 25000-character file keeps its first 20000
                ' characters, and a note stating the limit is appended after the content.
                If fileContent.Length > _maxFileChars Then
                    fileContent = fileContent.Substring(0, _maxFileChars)
                    truncated = vbCrLf & "（注：文件过长，已截断至前" & _maxFileChars & "字符）"
                End If

                ' 将文件内容拼接到问题中
                Dim fileQuestion As String = question & vbCrLf & "===== 附件：" & fileName & " =====" & vbCrLf & fileContent & truncated

                ' 调用Chat()发送（自动管理多轮历史）
                result = Chat(fileQuestion, model, temperature, maxTokens)

                ' 请求成功后修正历史记录：将最后入栈的user消息替换为不含文件内容的简洁版本
                If result("status").ToString() = "ok" Then
                    ' During Chat the full file text sat in history and counted toward
                    ' TrimHistory, so older messages may already have been dropped. The entry is
                    ' shortened afterwards so later turns do not resend the file. On failure Chat
                    ' has already removed the user message, so nothing is replaced.
                    ReplaceLastUserMessage("[已提供文件：" & fileName & "] " & question)
                End If

            Catch ex As Exception
                result("error") = "ChatWithFile异常: " & ex.Message
            End Try

            Return result
        End Function

        ''' <summary>
        ''' 替换历史中最后一条user消息的内容（用于修正带文件内容的消息）
        ''' </summary>
        Private Sub ReplaceLastUserMessage(newText As String)
            If _history.Count < 1 Then Return
            ' Searches backwards because the assistant reply added by Chat sits after the user
            ' message. The content key is removed and re-added to replace its value.
            For i As Integer = _history.Count - 1 To 0 Step -1
                Dim lastMsg As DictionaryCOM.DictionaryCOM = CType(_history(i), DictionaryCOM.DictionaryCOM)
                If GetRole(lastMsg) = "user" Then
                    lastMsg.Remove("content")
                    lastMsg.Add("content", newText, False)
                    Return
                End If
            Next
        End Sub

        ''' <summary>
        ''' 对话并附带图片（多模态，图片转base64内联发送）
        ''' 需要使用支持视觉的模型（如deepseek-v4-flash-vision-exp）
        ''' 图片以OpenAI多模态格式：content为数组，[{type:"text",...},{type:"image_url",...}]
        ''' 图片不存储在多轮历史中（只存文字部分）
        ''' </summary>
        ''' <param name="imagePath">图片路径（jpg/png/gif/webp格式）</param>
        ''' <param name="question">针对图片的问题</param>
        ''' <param name="model">模型名称，默认deepseek-v4-flash-vision-exp</param>
        ''' <param name="temperature">温度</param>
        ''' <param name="maxTokens">最大token数</param>
        ''' <returns>DictionaryCOM，包含status、content等</returns>
        Public Function ChatWithImage(imagePath As String, question As String, Optional model As String = "deepseek-v4-flash-vision-exp", Optional temperature As Double = 0.7, Optional maxTokens As Integer = 2048) As DictionaryCOM.DictionaryCOM Implements IDeepSeekHelper.ChatWithImage
            Dim result As New DictionaryCOM.DictionaryCOM()
            result.Add("status", "error", False)
            result.Add("content", "", False)
            result.Add("usage_tokens", 0, False)
            result.Add("error", "", False)

            Try
                If String.IsNullOrEmpty(_apiKey) Then
                    result("error") = "未初始化，请先调用Init()"
                    Return result
                End If
                If String.IsNullOrEmpty(imagePath) OrElse Not File.Exists(imagePath) Then
                    result("error") = "图片不存在：" & imagePath
                    Return result
                End If

                ' 检测MIME类型
                Dim ext As String = Path.GetExtension(imagePath).ToLower().TrimStart("."c)
                ' The MIME type comes from the file extension only; the bytes are not inspected.
                ' ".JPG" is lowercased and loses its dot to become "jpg", giving image/jpeg.
                Dim mimeType As String = ""
                Select Case ext
                    Case "jpg", "jpeg" : mimeType = "image/jpeg"
                    Case "png" : mimeType = "image/png"
                    Case "gif" : mimeType = "image/gif"
                    Case "webp" : mimeType = "image/webp"
                    Case Else
                        result("error") = "不支持的图片格式：" & ext & "（仅支持jpg/png/gif/webp）"
                        Return result
                End Select

                ' 读取并检查文件大小（DeepSeek内联上限~32MiB）
                Dim imgBytes As Byte() = File.ReadAllBytes(imagePath)
                ' 33554432 bytes is 32 x 1024 x 1024. The limit applies to the raw file; the
                ' base64 text actually sent is about four thirds of that size.
                If imgBytes.Length > 33554432 Then
                    result("error") = "图片超过32MiB内联上限，请压缩后重试"
                    Return result
                End If

                Dim base64Img As String = Convert.ToBase64String(imgBytes)

                ' 构建OpenAI多模态消息格式：content为数组
                ' [{"type": "text", "text": "..."}, {"type": "image_url", "image_url": {"url": "data:image/jpeg;base64,..."}}]
                Dim fullMessages As New JArray()
                ' The request is assembled here instead of through ChatCompletion, whose messages
                ' carry only string content. History is copied as-is and TrimHistory is not
                ' called, so any trimming waits for the next Chat.
                If Not String.IsNullOrEmpty(_systemPrompt) Then
                    fullMessages.Add(New JObject From {{"role", "system"}, {"content", _systemPrompt}})
                End If
                ' 纯文本历史（role + content string）
                For i As Integer = 0 To _history.Count - 1
                    Dim msg As DictionaryCOM.DictionaryCOM = CType(_history(i), DictionaryCOM.DictionaryCOM)
                    fullMessages.Add(New JObject From {{"role", GetRole(msg)}, {"content", GetContent(msg)}})
                Next

                ' 图片消息用多模态content数组格式
                Dim multimodalContent As New JArray()
                multimodalContent.Add(New JObject From {
                    {"type", "text"},
                    {"text", question}
                })
                ' The image travels as a data URL: data:image/png;base64, followed by the encoded
                ' bytes, after the text part of the same message.
                multimodalContent.Add(New JObject From {
                    {"type", "image_url"},
                    {"image_url", New JObject From {{"url", "data:" & mimeType & ";base64," & base64Img}}}
                })

                ' 图片消息直接构造JSON（因为_history存的是纯字符串，而图片消息需要混合格式）
                Dim imageUserMsg As New JObject()
                imageUserMsg.Add("role", "user")
                imageUserMsg.Add("content", multimodalContent)
                fullMessages.Add(imageUserMsg)

                ' 构建请求体
                Dim requestBody As New JObject()
                ' Same request fields as ChatCompletion: model, temperature, max_tokens and
                ' messages.
                requestBody.Add("model", model)
                requestBody.Add("temperature", temperature)
                requestBody.Add("max_tokens", maxTokens)
                requestBody.Add("messages", fullMessages)

                ' 发送HTTP POST
                Dim headers As New DictionaryCOM.DictionaryCOM()
                headers.Add("Authorization", "Bearer " & _apiKey, False)
                Dim url As String = _apiBaseUrl & "chat/completions"
                Dim responseJson As String = _client.HttpPostJson(url, requestBody.ToString(), headers)
                ' The raw response is kept even when it later fails to parse.
                _lastRawResponse = responseJson

                If String.IsNullOrEmpty(responseJson) Then
                    result("error") = "请求返回空，" & _client.LastError
                    Return result
                End If

                ' 解析响应
                Dim respObj As JObject = JObject.Parse(responseJson)
                ' Only the error message is reported here, without the bracketed code that
                ' ChatCompletion adds. An error object lacking message throws and ends in the
                ' Catch.
                If respObj("error") IsNot Nothing Then
                    result("error") = CType(respObj("error"), JObject)("message").ToString()
                    Return result
                End If

                Dim choices As JArray = CType(respObj("choices"), JArray)
                If choices.Count > 0 Then
                    Dim firstChoice As JObject = CType(choices(0), JObject)
                    Dim msgObj As JObject = CType(firstChoice("message"), JObject)
                    result("content") = msgObj("content").ToString()
                End If

                ' usage_tokens stays 0 when the response has no usage.total_tokens.
                If respObj("usage") IsNot Nothing AndAlso CType(respObj("usage"), JObject)("total_tokens") IsNot Nothing Then
                    result("usage_tokens") = CInt(CType(respObj("usage"), JObject)("total_tokens"))
                End If
                ' finish_reason is not examined here, so a reply cut off by max_tokens is returned
                ' as ok with no warning.
                result("status") = "ok"

                ' 将图片消息的文字部分存入历史（图片本身不存，只用于本轮）
                ' 注意：_history是纯文本格式（role+content string），
                ' 所以这里存入纯文字部分，确保后续对话能理解之前发过图片
                Dim userMsg As New DictionaryCOM.DictionaryCOM()
                ' History is appended only after success, as a text-only pair. The image is not
                ' kept, so later turns see only the tagged question text and the reply.
                userMsg.Add("role", "user", False)
                userMsg.Add("content", "[图片消息] " & question, False)
                _history.Add(userMsg)
                Dim assistantMsg As New DictionaryCOM.DictionaryCOM()
                assistantMsg.Add("role", "assistant", False)
                assistantMsg.Add("content", result("content").ToString(), False)
                _history.Add(assistantMsg)

            Catch ex As Exception
                ' Exceptions such as an unreadable file or malformed JSON leave _history
                ' unchanged, because the append happens last.
                result("error") = "ChatWithImage异常: " & ex.Message
            End Try

            Return result
        End Function

        ''' <summary>
        ''' 原始对话方法：发送完整消息列表（不管理历史，调用者自行控制上下文）
        ''' </summary>
        ''' <param name="messages">ListCOM，每条DictionaryCOM含role和content</param>
        ''' <param name="model">模型名称</param>
        ''' <param name="temperature">温度0~2</param>
        ''' <param name="maxTokens">最大生成token数</param>
        ''' <returns>DictionaryCOM，包含status、content等</returns>
        Public Function ChatCompletion(messages As ListCOM.ListCOM, Optional model As String = "deepseek-chat", Optional temperature As Double = 0.7, Optional maxTokens As Integer = 2048) As DictionaryCOM.DictionaryCOM Implements IDeepSeekHelper.ChatCompletion
            Dim result As New DictionaryCOM.DictionaryCOM()
            result.Add("status", "error", False)
            result.Add("content", "", False)
            result.Add("usage_tokens", 0, False)
            result.Add("error", "", False)

            Try
                ' Both diagnostics are cleared at the start so they describe only this call.
                _lastError = ""
                _lastRawResponse = ""

                If String.IsNullOrEmpty(_apiKey) Then
                    result("error") = "未初始化，请先调用Init()"
                    Return result
                End If
                If messages Is Nothing OrElse messages.Count = 0 Then
                    result("error") = "messages不能为空"
                    Return result
                End If

                ' 组装请求体JObject
                Dim requestObj As New JObject()
                requestObj.Add("model", model)
                requestObj.Add("temperature", temperature)
                requestObj.Add("max_tokens", maxTokens)

                ' messages数组
                Dim messagesArr As New JArray()
                Dim i As Integer
                For i = 0 To messages.Count - 1
                    ' Items that are not DictionaryCOM are skipped silently. A dictionary missing
                    ' role is sent as user, and one missing content sends an empty string. Passing
                    ' only non-dictionary items produces an empty messages array.
                    Dim item As Object = messages(i)
                    If TypeOf item Is DictionaryCOM.DictionaryCOM Then
                        Dim dict As DictionaryCOM.DictionaryCOM = CType(item, DictionaryCOM.DictionaryCOM)
                        Dim msgObj As New JObject()
                        msgObj.Add("role", If(dict.Exists("role"), dict("role").ToString(), "user"))
                        msgObj.Add("content", If(dict.Exists("content"), dict("content").ToString(), ""))
                        messagesArr.Add(msgObj)
                    End If
                Next
                requestObj.Add("messages", messagesArr)

                ' 设置请求头（Bearer认证）
                Dim headers As New DictionaryCOM.DictionaryCOM()
                headers.Add("Authorization", "Bearer " & _apiKey, False)

                ' 发送HTTP POST
                Dim url As String = _apiBaseUrl & "chat/completions"
                Dim responseJson As String = _client.HttpPostJson(url, requestObj.ToString(), headers)
                _lastRawResponse = responseJson

                ' An empty body is treated as a transport failure, and the client's own LastError
                ' text is appended to explain it.
                If String.IsNullOrEmpty(responseJson) Then
                    result("error") = "请求返回空，" & _client.LastError
                    Return result
                End If

                ' 解析响应JSON
                Dim respObj As JObject = JObject.Parse(responseJson)

                ' 检查API级别错误
                If respObj("error") IsNot Nothing Then
                    Dim errObj As JObject = CType(respObj("error"), JObject)
                    Dim errCode As String = If(errObj("code") IsNot Nothing, errObj("code").ToString(), "")
                    ' With code "X" and message "Y" the error reads "[X] Y"; without a code it is
                    ' just "Y".
                    result("error") = If(errCode <> "", "[" & errCode & "] ", "") & errObj("message").ToString()
                    Return result
                End If

                ' 提取回复内容
                If respObj("choices") IsNot Nothing Then
                    Dim choices As JArray = CType(respObj("choices"), JArray)
                    If choices.Count > 0 Then
                        Dim firstChoice As JObject = CType(choices(0), JObject)
                        If firstChoice("message") IsNot Nothing Then
                            Dim msgObj As JObject = CType(firstChoice("message"), JObject)
                            result("content") = If(msgObj("content") IsNot Nothing, msgObj("content").ToString(), "")
                        End If
                        ' 检查finish_reason
                        If firstChoice("finish_reason") IsNot Nothing AndAlso
                           firstChoice("finish_reason").ToString() = "length" Then
                            ' status is still set to "ok" below, so callers must check error to
                            ' notice truncation; the partial content is returned.
                            result("error") = "警告：回复因max_tokens被截断，请增大maxTokens"
                        End If
                    End If
                End If

                ' usage
                If respObj("usage") IsNot Nothing Then
                    Dim usageObj As JObject = CType(respObj("usage"), JObject)
                    If usageObj("total_tokens") IsNot Nothing Then
                        ' CInt converts the JSON token; usage_tokens stays 0 if the response lacks
                        ' usage or total_tokens.
                        result("usage_tokens") = CInt(usageObj("total_tokens"))
                    End If
                End If

                ' Also reached when choices is missing or empty, in which case content stays empty
                ' but status is ok.
                result("status") = "ok"

            Catch ex As Exception
                _lastError = "ChatCompletion异常: " & ex.Message
                ' Errors go to both the result and _lastError, so QuickChat and COM callers can
                ' read them either way.
                result("error") = _lastError
            End Try

            Return result
        End Function

        ''' <summary>
        ''' 快捷单轮对话（不管理历史，一问一答）
        ''' </summary>
        ''' <param name="userMessage">用户消息</param>
        ''' <param name="systemPrompt">可选系统提示词</param>
        ''' <returns>回复内容，失败返回空字符串</returns>
        Public Function QuickChat(userMessage As String, Optional systemPrompt As String = "") As String Implements IDeepSeekHelper.QuickChat
            ' Runs a single stateless exchange: _history and _systemPrompt are neither read nor
            ' changed, and model, temperature and maxTokens are fixed.
            Try
                If String.IsNullOrEmpty(_apiKey) Then
                    _lastError = "未初始化"
                    Return ""
                End If

                Dim messages As New ListCOM.ListCOM()
                ' 添加系统提示词
                If Not String.IsNullOrEmpty(systemPrompt) Then
                    Dim sysMsg As New DictionaryCOM.DictionaryCOM()
                    sysMsg.Add("role", "system", False)
                    sysMsg.Add("content", systemPrompt, False)
                    messages.Add(sysMsg)
                End If

                Dim userMsg As New DictionaryCOM.DictionaryCOM()
                userMsg.Add("role", "user", False)
                userMsg.Add("content", userMessage, False)
                messages.Add(userMsg)

                ' 调用ChatCompletion
                Dim resp As DictionaryCOM.DictionaryCOM = ChatCompletion(messages, "deepseek-chat", 0.7, 2048)
                If resp("status").ToString() = "ok" Then
                    Return resp("content").ToString()
                Else
                    ' Copies the result's error into _lastError, since the string return cannot
                    ' carry it. A truncation warning that comes with ok status is not copied.
                    _lastError = resp("error").ToString()
                    Return ""
                End If

            Catch ex As Exception
                _lastError = "QuickChat异常: " & ex.Message
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' 获取最后一次调用的错误信息（COM友好）
        ''' </summary>
        Public Function GetLastError() As String Implements IDeepSeekHelper.GetLastError
            Return _lastError
        End Function

        ''' <summary>
        ''' 获取最后一次API返回的原始JSON（调试用）
        ''' </summary>
        Public Function GetLastRawResponse() As String Implements IDeepSeekHelper.GetLastRawResponse
            Return _lastRawResponse
        End Function

        ' ===== 内部工具 =====

        ''' <summary>安全获取消息role</summary>
        Private Function GetRole(d As DictionaryCOM.DictionaryCOM) As String
            ' Missing role defaults to "user", and RemoveLastExchange, ReplaceLastUserMessage and
            ' ExportHistory all inherit that default.
            Return If(d.Exists("role"), d("role").ToString(), "user")
        End Function

        ''' <summary>安全获取消息content</summary>
        Private Function GetContent(d As DictionaryCOM.DictionaryCOM) As String
            Return If(d.Exists("content"), d("content").ToString(), "")
        End Function

        ''' <summary>
        ''' 自动裁剪历史：按轮数上限 + 上下文字符数上限双重控制
        ''' 注意：保留system prompt（不是history的一部分，始终最先发）
        ''' </summary>
        Private Sub TrimHistory()
            ' 1. 按轮数裁剪（保留最近_maxRounds*2条消息）
            If _maxRounds > 0 AndAlso _history.Count > _maxRounds * 2 Then
                ' Example with _maxRounds 20: 43 messages lose the three oldest, leaving 40. The
                ' cap counts messages, not pairs, so an odd removal can leave an assistant reply
                ' as the oldest entry.
                Dim removeCount As Integer = _history.Count - _maxRounds * 2
                For i As Integer = 1 To removeCount
                    _history.RemoveAt(0)
                Next
            End If

            ' 2. 按上下文字符数裁剪（控制在MAX_CONTEXT_CHARS以内）
            While _history.Count > 2 AndAlso TotalChars() > MAX_CONTEXT_CHARS
                ' Drops the oldest message until content totals at most MAX_CONTEXT_CHARS (30000)
                ' or only two messages remain. Two messages are kept even if they alone exceed the
                ' limit, and TotalChars is recomputed on every pass.
                _history.RemoveAt(0)
            End While
        End Sub

        ''' <summary>计算当前history总字符数</summary>
        Private Function TotalChars() As Integer
            Dim total As Integer = 0
            For i As Integer = 0 To _history.Count - 1
                ' Counts only content lengths in UTF-16 characters; roles and the system prompt
                ' are not included.
                total += GetContent(CType(_history(i), DictionaryCOM.DictionaryCOM)).Length
            Next
            Return total
        End Function

    End Class

End Namespace
