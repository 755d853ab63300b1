Imports System.Runtime.InteropServices
Imports VelreDex.DictionaryCOM
Imports VelreDex.ListCOM

Namespace PushCOM
''' <summary>
''' PushCOM 推送模块COM接口 - VBA调用接口
''' </summary>
<ComVisible(True)>
<Guid("4B3C6697-70A2-4703-877F-2C970F9BB6AB")>
<InterfaceType(ComInterfaceType.InterfaceIsDual)>
Public Interface IPushCOM

    ' ════════════════════════════════════════════════════════════════════════
    '  板块 1 · 版本信息
    ' ════════════════════════════════════════════════════════════════════════

    ''' <summary>
    ''' 版本信息
    ''' </summary>
    Function Version() As String

    ' ════════════════════════════════════════════════════════════════════════
    '  板块 2 · 推送配置管理
    ' ════════════════════════════════════════════════════════════════════════

    ''' <summary>
    ''' 保存推送配置
    ''' </summary>
    ''' <param name="authJson">鉴权头JSON</param>
    Function SavePushConfig(profileName As String, url As String, authJson As String, Optional remark As String = "") As Boolean

    ''' <summary>
    ''' 读取指定profile的完整配置
    ''' </summary>
    Function LoadPushConfig(profileName As String) As String

    ''' <summary>
    ''' 列出所有已保存的profile名称
    ''' </summary>
    ''' <returns>ListCOM对象</returns>
    Function ListPushProfiles() As ListCOM.ListCOM

    ''' <summary>
    ''' 删除profile配置
    ''' </summary>
    Function DeletePushConfig(profileName As String) As Boolean

    ''' <summary>
    ''' 获取所有profile的摘要信息
    ''' </summary>
    ''' <returns>ListCOM对象</returns>
    Function GetProfileSummary() As ListCOM.ListCOM

    ' ════════════════════════════════════════════════════════════════════════
    '  板块 3 · 推送执行
    ' ════════════════════════════════════════════════════════════════════════

    ''' <summary>
    ''' 推送单条JSON数据
    ''' </summary>
    Function PushJson(json As String, Optional profileName As String = "default") As String

    ''' <summary>
    ''' 推送多条JSON数据
    ''' </summary>
    Function PushJsonBatch(jsonItems As Object, Optional profileName As String = "default") As String

    ''' <summary>
    ''' 测试连接
    ''' </summary>
    Function TestConnection(profileName As String) As String

    ' ════════════════════════════════════════════════════════════════════════
    '  板块 4 · 队列管理
    ' ════════════════════════════════════════════════════════════════════════

    ''' <summary>
    ''' 获取待推送队列
    ''' </summary>
    ''' <param name="profileName">可选：按profile过滤</param>
    ''' <returns>ListCOM对象</returns>
    Function GetPendingQueue(Optional profileName As String = "") As ListCOM.ListCOM

    ''' <summary>
    ''' 重试指定推送ID
    ''' </summary>
    Function RetryPending(pushId As String) As String

    ''' <summary>
    ''' 重试所有待推送项
    ''' </summary>
    Function RetryAllPending() As String

    ''' <summary>
    ''' 从队列中删除指定项
    ''' </summary>
    Function DeleteFromQueue(pushId As String) As Boolean

    ''' <summary>
    ''' 清空所有待推送队列
    ''' </summary>
    Function ClearQueue() As Boolean

    ''' <summary>
    ''' 获取待推送数量
    ''' </summary>
    Function PendingCount(Optional profileName As String = "") As Integer

    ' ════════════════════════════════════════════════════════════════════════
    '  板块 5 · 审计
    ' ════════════════════════════════════════════════════════════════════════

    ''' <summary>
    ''' 检查数据是否已推送成功（去重查询）
    ''' </summary>
    Function IsAlreadySent(json As String, Optional profileName As String = "default") As String

    ''' <summary>
    ''' 清理旧的sent日志记录
    ''' </summary>
    ''' <param name="retentionDays">保留最近N天</param>
    Function CleanupSentLog(Optional retentionDays As Integer = 30) As Integer

End Interface
End Namespace
