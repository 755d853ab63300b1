Namespace CDPWebSocket
    ''' <summary>
    ''' CDP 模块常量定义
    ''' </summary>
    ''' <remarks>
    ''' CDP 模块的公用常量统一在此定义，供内部模块直接使用（同模块内类/模块可直接访问 Friend 成员）。
    ''' </remarks>
    Public Module Constants

        ''' <summary>默认单窗口 UI 基地址</summary>
        Public Const SW_DEFAULT_BASE_URL As String = "https://swapp.singlewindow.cn/"

        ''' <summary>Domain.enable 超时（2秒）</summary>
        Friend Const DOMAIN_ENABLE_TIMEOUT_MS As Integer = 2000

        ''' <summary>Input 命令类超时（2秒）</summary>
        Friend Const INPUT_COMMAND_TIMEOUT_MS As Integer = 2000

        ''' <summary>Runtime.evaluate 短超时（1秒）</summary>
        Friend Const EVALUATE_SHORT_TIMEOUT_MS As Integer = 1000

        ''' <summary>Runtime.evaluate 推荐超时（10秒）</summary>
        Friend Const EVALUATE_LONG_TIMEOUT_MS As Integer = 10000

        ''' <summary>Runtime.callFunctionOn 超时（3秒）</summary>
        Friend Const CALLFUNCTION_TIMEOUT_MS As Integer = 3000

        ''' <summary>SendAndReceiveAsync 默认超时（5秒）</summary>
        Friend Const DEFAULT_CDP_TIMEOUT_MS As Integer = 5000

        ''' <summary>会话有效期阈值（10秒）：跳过 Domain.enable</summary>
        Friend Const SESSION_VALIDITY_THRESHOLD_MS As Integer = 10000

        ''' <summary>Runtime.releaseObject 超时（1秒）</summary>
        Friend Const RELEASE_OBJECT_TIMEOUT_MS As Integer = 1000
    End Module
End Namespace
