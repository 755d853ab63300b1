Option Explicit On
Imports System.Runtime.InteropServices

Namespace DeepSeekHelper

    ''' <summary>
    ''' DeepSeek 接口类 - 用于与 DeepSeek API 进行交互（纯 API + 本地文件分析）
    ''' </summary>
    <ComVisible(True)>
    <Guid("4CC6E09D-9E67-44F0-9736-6C07CC212DB0")>
    <InterfaceType(ComInterfaceType.InterfaceIsDual)>
    Public Interface IDeepSeekHelper

        ''' <summary>
        ''' 初始化 API
        ''' </summary>
        Function Init(Optional appName As String = "", Optional apiKey As String = "", Optional apiBaseUrl As String = "https://api.deepseek.com") As Boolean

        ''' <summary>
        ''' 发送聊天请求（同步）
        ''' </summary>
        Function ChatCompletion(messages As VelreDex.ListCOM.ListCOM, Optional model As String = "deepseek-chat", Optional temperature As Double = 0.7, Optional maxTokens As Integer = 2048) As VelreDex.DictionaryCOM.DictionaryCOM

        ''' <summary>
        ''' 快速聊天
        ''' </summary>
        Function QuickChat(userMessage As String, Optional systemPrompt As String = "") As String

        ''' <summary>
        ''' 聊天（返回JSON）
        ''' </summary>
        Function Chat(userMessage As String, Optional model As String = "deepseek-chat", Optional temperature As Double = 0.7, Optional maxTokens As Integer = 2048) As VelreDex.DictionaryCOM.DictionaryCOM

        ''' <summary>
        ''' 本地文件分析（发送文件内容给 AI 分析）
        ''' </summary>
        ''' <param name="filePath">文件路径（支持 txt, csv, json, xml, vb, py 等）</param>
        ''' <param name="question">针对文件提出的问题或分析要求</param>
        Function ChatWithFile(filePath As String, question As String, Optional model As String = "deepseek-chat", Optional temperature As Double = 0.7, Optional maxTokens As Integer = 2048) As VelreDex.DictionaryCOM.DictionaryCOM

        ''' <summary>
        ''' 图像分析（使用视觉模型进行图像理解）
        ''' </summary>
        ''' <param name="imagePath">图像文件路径（支持 jpg, jpeg, png, gif, bmp, webp）</param>
        ''' <param name="question">针对图像提出的问题（如"这张图片里有什么？"）</param>
        ''' <param name="model">模型名称，默认为 deepseek-v4-flash-vision-exp（视觉模型）</param>
        Function ChatWithImage(imagePath As String, question As String, Optional model As String = "deepseek-v4-flash-vision-exp", Optional temperature As Double = 0.7, Optional maxTokens As Integer = 2048) As VelreDex.DictionaryCOM.DictionaryCOM

        ''' <summary>
        ''' 设置本地文件最大读取字符数
        ''' </summary>
        Sub SetMaxFileChars(maxChars As Integer)

        ''' <summary>
        ''' 设置系统提示词
        ''' </summary>
        Sub SetSystemPrompt(systemPrompt As String)

        ''' <summary>
        ''' 清空历史
        ''' </summary>
        Sub ClearHistory()

        ''' <summary>
        ''' 删除最近一轮对话（1条问答）
        ''' </summary>
        Sub RemoveLastExchange()

        ''' <summary>
        ''' 获取历史记录数量
        ''' </summary>
        Function GetHistoryCount() As Integer

        ''' <summary>
        ''' 导出历史记录（JSON）
        ''' </summary>
        Function ExportHistory() As String

        ''' <summary>
        ''' 导入历史记录（JSON）
        ''' </summary>
        Sub ImportHistory(historyJson As String)

        ''' <summary>
        ''' 设置最大对话轮数，避免上下文无限增长
        ''' </summary>
        Sub SetMaxHistoryRounds(maxRounds As Integer)

        ''' <summary>
        ''' 获取最后错误消息
        ''' </summary>
        Function GetLastError() As String

        ''' <summary>
        ''' 获取最后一次API的完整响应JSON，用于调试
        ''' </summary>
        Function GetLastRawResponse() As String

    End Interface

End Namespace
