' Declares the per-instance and shared state of a COM-visible Chrome DevTools Protocol client that
' talks to a browser over a WebSocket, plus a few connection helpers. ConnectCurrent picks the
' remembered port, falling back to 9222, and passes it to Connect. EnsureConnected builds on that
' by reconnecting only when IsConnected reports no live link. IsPortReady gives a separate
' TCP-level check of a loopback port. A shared, lock-guarded registry of ApiHelper instances lets
' SyncToRegisteredHelpers point every registered helper, and three JsonCOM types, at the current
' instance.
Imports WebSocket4Net
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Threading
Imports System.Runtime.InteropServices
Imports System.Collections.Concurrent
Imports System.Web
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text.RegularExpressions
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms
Imports System.Management
Imports System.Drawing.Imaging
Imports System.Runtime.Serialization.Formatters
Imports System.Windows.Forms
Imports VelreDex.WinAPIHelper
Imports VelreDex.DlgHelper

Namespace CDPWebSocket


<ComVisible(True)>
<Guid("A8A5E70C-8974-4C6F-A57D-676CF9056260")>
<ProgId("VelreDex.CDPWebSocket")>
<ClassInterface(ClassInterfaceType.None)>
<ComDefaultInterface(GetType(ICDPWebSocket))>
Partial Public Class CDPWebSocket
    Implements ICDPWebSocket
    Private _port As Integer
    Private _ws As WebSocket4Net.WebSocket = Nothing
    Private _openMre As System.Threading.ManualResetEvent = Nothing
    Private _connected As Boolean = False
    Private ReadOnly _wsLock As New Object()
    ''' <summary>
    ''' Two tables keyed by the same Integer type: one holds a wait handle per key and the other a
    ''' JObject per key, next to an Integer counter and a dedicated lock object.
    ''' </summary>
    Private _messageQueue As New Dictionary(Of Integer, ManualResetEventSlim)()
    Private _messageResponses As New Dictionary(Of Integer, JObject)()
    Private _messageIdCounter As Integer = 0
    Private ReadOnly _messageLock As New Object()
    Private Shared ReadOnly _httpClient As HttpClient
    Private Shared ReadOnly _clientHandler As HttpClientHandler
    Private Shared ReadOnly _httpClientLong As HttpClient
    Private Shared _scriptingDictType As Type
    Private Shared ReadOnly _argumentsRegex As Regex
    ''' <summary>
    ''' Starting at DateTime.MinValue means any elapsed-time comparison against this field sees a
    ''' very large gap until a real connect time is stored.
    ''' </summary>
    Private _lastConnectTime As DateTime = DateTime.MinValue
    Private _connectionValidDuration As Integer = 300
    Private _lastSessionPingTime As DateTime = DateTime.MinValue
    Private _heartbeatTimer As System.Threading.Timer
    Private _isConnecting As Boolean = False
    Private _preConnecting As Boolean = False
    Private ReadOnly _preConnectLock As New Object()
    ''' <summary>
    ''' Zero means no port has been remembered; ConnectCurrent maps it to 9222, so for example 0
    ''' becomes 9222 and 9333 stays 9333.
    ''' </summary>
    Private _currentPort As Integer = 0
    Private _consoleMessages As New List(Of String)()
    Private _networkRequests As New List(Of Dictionary(Of String, String))()
    Private _networkMonitoringEnabled As Boolean = False
    Private _currentFrameSelector As String = ""
    Private _currentFrameInfo As String = ""
    Private _sessionId As String = ""
    Private _targetId As String = ""
    ''' <summary>
    ''' Unlike _sessionId and _targetId, which start as an empty string, this one starts as Nothing,
    ''' so checks on it must handle null rather than only empty.
    ''' </summary>
    Friend _pendingTargetId As String = Nothing
    Friend Property LastFoundElement As IWebElement
    Friend Property LastFoundElements As IWebElementCollection
    Private Shared _expiryTimers As Dictionary(Of String, Stopwatch)
    Private Shared _expirySliding As Dictionary(Of String, Boolean)
    '=== 原生网络活跃度探测 ===
    Private ReadOnly _netClock As Stopwatch = Stopwatch.StartNew()
    Private ReadOnly _inFlightReqs As New ConcurrentDictionary(Of String, Long)()
    Private _lastNetActivityMs As Long = 0L
    ''' <summary>
    ''' A comma-separated list of three type names held as one string, not as an array.
    ''' </summary>
    Private _netTrackTypes As String = "XHR,Fetch,Document"
    ' Network 域是否已在本 Session 启用
    Private _networkDomainEnabledForSession As Boolean = False
    '列表/分页语义指纹
    Private _lastListFingerprint As String = ""
    Private Shared _jqueryOkKey As String
    ''' <summary>
    ''' Because these are instance field initialisers, every new CDPWebSocket creates its own set of
    ''' these seven helper objects.
    ''' </summary>
    Friend mArr As New ArrayCOM.ArrayCOM(), mJson As New JsonCOM.JsonCOM(),
        mApi As New ApiHelper.ApiHelper(), mDic As New DictionaryCOM.DictionaryCOM(),
        mList As New ListCOM.ListCOM(), mMd As New MethodCOM.MethodCOM(),
        mStr As New StringCOM.StringCOM()
    '回调函数接口变量
    Friend EmbedPageText As Func(Of String, String) = Nothing
    ''' <summary>
    ''' These callbacks default to Nothing, so code that invokes them must check for that first.
    ''' </summary>
    Friend EmbedPageValue As Func(Of String, String) = Nothing
    Friend EmbedPageTable As Func(Of String, String) = Nothing
    Friend EmbedPageCss As Func(Of String, String) = Nothing
    ''' <summary>
    ''' Exposed read-only through LastJson, and starts as an empty string rather than Nothing.
    ''' </summary>
    Private _lastJson As String = ""
    Public _username As String
    Public _pubInfo As String
    Public Event HttpCompleted As HttpCompletedEventHandler
    Public Event HttpProgress As HttpProgressEventHandler

    ''' <summary>
    ''' SetLastError is set, so after a False result Marshal.GetLastWin32Error can report why the
    ''' native call failed.
    ''' </summary>
    <DllImport("kernel32.dll", EntryPoint:="SetDllDirectory", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Private Shared Function SetDllDirectory(lpPathName As String) As Boolean
    End Function

    ''' <summary>
    ''' Returns True only when a loopback TCP connect to the port both finishes within timeoutMs
    ''' (default 500) and leaves the client connected. A refused connection or an elapsed wait gives
    ''' False. Any exception also gives False, so a caller cannot tell a closed port from a fault.
    ''' </summary>
    Private Function IsPortReady(port As Integer, Optional timeoutMs As Integer = 500) As Boolean
        Try
            Using client As New System.Net.Sockets.TcpClient()
                ' Only the IPv4 loopback address is tried, so a service bound to another interface
                ' is reported as not ready.
                Dim result As IAsyncResult = client.BeginConnect("127.0.0.1", port, Nothing, Nothing)
                ' AndAlso matters here: Connected is read only after the wait handle signals. A
                ' refused attempt also signals, but leaves Connected False and therefore gives
                ' False.
                If result.AsyncWaitHandle.WaitOne(timeoutMs) AndAlso client.Connected Then
                    client.EndConnect(result)
                    Return True
                End If
            End Using
            ' Reached after a timeout or a refused connect; disposing the client through Using
            ' closes any attempt still pending.
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The forceReconnect flag passes straight through to Connect, along with the resolved port and
    ''' a literal 0 third argument.
    ''' </summary>
    Friend Function ConnectCurrent(Optional forceReconnect As Boolean = False) As Boolean
        Dim port As Integer = If(_currentPort = 0, 9222, _currentPort)
        Return Connect(forceReconnect, port, 0)
    End Function

    ''' <summary>
    ''' Tries at most one reconnect per call and never loops, so a failing browser costs one Connect
    ''' attempt each time this is called.
    ''' </summary>
    Private Function EnsureConnected() As Boolean
        If Not IsConnected("") Then
            ConnectCurrent(False)
            ' The result of ConnectCurrent is ignored and IsConnected is asked again, so the
            ' answer reflects the actual state after the attempt.
            Return IsConnected("")
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Read-only to COM callers; the backing field is written only from inside the class.
    ''' </summary>
    Public ReadOnly Property LastJson As String Implements ICDPWebSocket.LastJson
        Get
            Return _lastJson
        End Get
    End Property
    '异步任务字典
    Private _asyncTasks As New Dictionary(Of String, Task)
    '定义请求头字典属性 
    Private _dicHeaders As DictionaryCOM.DictionaryCOM
    '定义表单属性
    Private _dicBody As DictionaryCOM.DictionaryCOM
    '附加字段
    Private _fieldOverrides As Dictionary(Of String, String)
    '=== Auto-sync service (static) ===
    ' 串行化访问共享实例的锁与注册表
    Private Shared _autoSyncTargets As List(Of Global.VelreDex.ApiHelper.ApiHelper)
    ''' <summary>
    ''' Both the registration methods and SyncToRegisteredHelpers lock on this shared object, so a
    ''' list change cannot overlap an iteration.
    ''' </summary>
    Private Shared _autoSyncLock As Object

    ''' <summary>
    ''' Nothing is ignored, and the Contains check runs under the lock. Concurrent calls with the
    ''' same helper therefore add it only once.
    ''' </summary>
    Public Shared Sub AutoSyncTo(api As Global.VelreDex.ApiHelper.ApiHelper)
        If api Is Nothing Then Return
        SyncLock _autoSyncLock
            If Not _autoSyncTargets.Contains(api) Then _autoSyncTargets.Add(api)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Removing a helper that was never registered is harmless, because List.Remove simply returns
    ''' False.
    ''' </summary>
    Public Shared Sub StopSyncTo(api As Global.VelreDex.ApiHelper.ApiHelper)
        If api Is Nothing Then Return
        SyncLock _autoSyncLock
            _autoSyncTargets.Remove(api)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Every registered helper is pointed at this instance. When several instances call this, the
    ''' most recent caller becomes the shared client for all of them.
    ''' </summary>
    Private Sub SyncToRegisteredHelpers()
        SyncLock _autoSyncLock
            For Each helper As Global.VelreDex.ApiHelper.ApiHelper In _autoSyncTargets
                If helper IsNot Nothing Then helper.SharedCDPClient = Me
            Next
        End SyncLock
        ' These three static assignments run after the lock is released, so they are not
        ' serialised with AutoSyncTo or StopSyncTo.
        JsonCOM.JsonArray.SetSharedCdp(Me)
        JsonCOM.JsonObject.SetSharedCdp(Me)
        JsonCOM.JsonCOM.SetSharedCdp(Me)
    End Sub

    ''' <summary>
    ''' Returns a fixed literal compiled into the class and not read from the assembly.
    ''' </summary>
    Public Function Version() As String Implements ICDPWebSocket.Version
        Return "2026-09-02-03"
    End Function

    Public Function PubInfo() As String Implements ICDPWebSocket.PubInfo
        ' Microsoft.VisualBasic Trim returns an empty string for Nothing, so an unset _pubInfo
        ' yields "" rather than a null.
        Return Trim(_pubInfo)
    End Function

    ' === 单例WebView2窗口支持 ===
    Private Shared _swForm As SWWebView2.SWWebView2Form  ' 共享的WebView2窗口
    ''' <summary>
    ''' The thread, the form created on it and the signal are shared across every instance, so all
    ''' instances use the same single window.
    ''' </summary>
    Private Shared _uiThread As System.Threading.Thread  ' WebView2 UI线程
    Private Shared _uiForm As SWWebView2.SWWebView2Form  ' UI线程中的窗口实例
    Private Shared _uiInitEvent As ManualResetEvent  ' UI线程初始化完成信号
    ' === CDP 日志 ===
    Private Shared ReadOnly _logQueue As ConcurrentQueue(Of String)
    Private Shared _logWriterThread As Thread
    Private Shared ReadOnly _logWriterLock As Object
    ' === 内存诊断环形缓冲,供外部读取最近 CDP 动作 ===
    Private Shared _diagTail As List(Of String)
    Private Shared ReadOnly _diagTailLock As Object
    Private Const _DIAG_TAIL_MAX As Integer = 8
    Private Const LogFilePath_Fixed As String = "C:\temp\cdp_DebugLog.log"
    '=== SW 门户 URL 自愈缓存 ===
    Private Shared ReadOnly BaseResolveCache As ConcurrentDictionary(Of String, String) ' h --> h0
    '=== 自动 login 节流 ===
    Private Shared _autoLoginTimes As List(Of DateTime)
    Private Shared ReadOnly _autoLoginLock As Object
    Private Shared ReadOnly _autoLoginRng As Random
    Private Shared ReadOnly SwStandardHosts() As String
    Private Shared ReadOnly SwLocalPortalHosts() As String
    '=== 基地标题 --> 选择器 映射 ===
    Private Shared ReadOnly BaseSelectorMap As Dictionary(Of Integer, String)
    Private Shared _cardCompanyName As String   '当前登录的卡所属公司
    Private Shared _cardCompanyDone As Boolean '是否已做过卡校验
    Private _lastImportDateFieldsJson As String = "[]" '最近一次统一导入表的日期型字段
    '查询列表字段名
    Private Shared ReadOnly QUERY_LIST_FIELDS() As String
    ''' <summary>
    ''' Pipe-delimited list of 23 tokens. The first and the 21st are the quoted-empty token ''
    ''' rather than field names, so the position of each name within the string matters.
    ''' </summary>
    Private Const SW_QUERY_LIST_FIELDLIST As String = "''|cusCiqNo|entryId|consigneeCname|rcvgdTradeScc|billNo|iEDate|supvModeCddeName|contrNo|goodsNum|trafName|cusDecStatusName|agentName|cusIEFlagName|customMasterName|ciqEntyPortCodeName|cusTradeNationCode|contaCount|encryptString|dclTrnRelFlag|''|chktstFlagName|noteS"
    '批量查询库存备案列表
    Private Const SW_INVT_QUERY_LIST_FIELDLIST As String = "''|''|''|''|seqNo|bondInvtNo|bondInvtTypeName|putrecNo|listStatName|dclTypecdName|vrfdedMarkcdName|etpsInnerInvtNo|bizopEtpsNM|rcvgdEtpsNM|impexpPortCDName|supvModeCDName|dclcusFlagName|dclcusTypeCDName|invtDclTime|decSeqNo|entryNo|rltEntryNo|impExpMarkCd|listStat"
    Private Shared ReadOnly SYBEVO_FIELDS_LEGACY() As String
    Private Shared ReadOnly SYBEVO_POS_FIELDS() As String
    Private Shared _sybeVoKeysCache() As String    '字段名缓存
    ''' <summary>
    ''' Declared without Shared, so every instance carries its own copy of these nine names. The
    ''' next array holds ten names, also per instance.
    ''' </summary>
    Private ReadOnly PRE_DEC_CIQ_GOODS_LIMIT_FIELDS() As String = {"goodsLimitSeqNo", "licTypeCode", "licTypeName", "licenceNo", "licWrtofDetailNo", "licWrtofQty", "licWrtofUnit", "licWrtofUnitName", "licProduceDate"}
    Private ReadOnly GOODS_TARGET_FIELDS() As String = {"stuff", "prodValidDt", "prodQgp", "engManEntCnm", "goodsSpec", "goodsModel", "goodsBrand", "produceDate", "prodBatchNo", "mnufctrRegNo"}
    Private Shared ReadOnly GOODS_POS_FIELDS() As String
    Private Shared ReadOnly LICENSE_POS_FIELDS() As String

    '=== 税款支付页签映射配置 ===
    Private Shared ReadOnly _taxPayTabMap As Dictionary(Of String, String())
    Private Shared ReadOnly _taxPayTabNames As Dictionary(Of String, String)
    Private Shared ReadOnly _taxPayNextTab As Dictionary(Of String, String)

    '=== 税款支付 case 内部共享变量 ===
    Private _lastFailCodes As String = "", _lastFailNos As String = "", _lastFailPath As String = "D:\Chrome下载\", _lastFailRename As String = "", _lastFailIe As String = "I", _lastFailMerge As Boolean = False, _lastFailWatermark As String = ""
    ''' <summary>
    ''' Defaults give skipping as on, 1500 for the per-item value and 2 retries until a run stores
    ''' its own values.
    ''' </summary>
    Private _lastFailSkip As Boolean = True, _lastFailPerMs As Integer = 1500, _lastFailRetryTimes As Integer = 2
    Private _lastFailHas As Boolean = False
    Private _simFailSet As List(Of String) = New List(Of String)(), _simFailTypes As List(Of String) = New List(Of String)()
    Private _lastRoundCodes As List(Of String) = New List(Of String)(), _lastRoundTypes As List(Of String) = New List(Of String)(), _lastRoundRenames As List(Of String) = New List(Of String)()

    ' === SW 单证映射表 ===
    Private Shared ReadOnly SwDocUserAlias As Dictionary(Of String, String)    '单证 userName 别名
    Private Shared ReadOnly SwDocNameToNo As Dictionary(Of String, String)     '单证名称 --> 表头 数据No
    Private Shared ReadOnly SwPackSpec As Dictionary(Of String, String)        'Packing 单证用到的列对
    Private Shared ReadOnly SwPackNoToCol As Dictionary(Of String, String)     'Packing TR No --> 单证列
    ''' <summary>
    ''' A concurrent dictionary, so entries can be added or removed from several threads without the
    ''' instance locks.
    ''' </summary>
    Private _asyncDownloads As New ConcurrentDictionary(Of String, AsyncDownloadTask)()
    ''' <summary>
    ''' The JavaScript expression evaluates to a number: the count of anchor elements with class
    ''' J_menuTab under .page-tabs-content.
    ''' </summary>
    Private Const SwTabCountJs As String = "document.querySelectorAll('.page-tabs-content a.J_menuTab').length"

    ' === FILL 表单名对照表 ===
    Private Shared ReadOnly _swFormAliasBuiltIn As Dictionary(Of String, String)             '内置默认别名
    ''' <summary>
    ''' User-registered aliases and DOM-probe results live in concurrent dictionaries that are
    ''' separate from the read-only built-in table, so the three sources stay distinct.
    ''' </summary>
    Private Shared ReadOnly _swFormAliasUser As ConcurrentDictionary(Of String, String)      '用户注册的别名
    Private Shared ReadOnly _swFormAliasDomCache As ConcurrentDictionary(Of String, String)  '运行时 DOM 探测缓存

    ''' <summary>
    ''' Keyed by form name and guarded by the lock on the next line, because a plain Dictionary is
    ''' not thread-safe.
    ''' </summary>
    Private ReadOnly _swFormQueryCache As New Dictionary(Of String, IFormQuery)()  '表单缓存：按formName缓存表单查询器
    Private ReadOnly _swFormQueryCacheLock As New Object()                '缓存锁

    '定时器系统
    Private _timers As New Dictionary(Of String, Diagnostics.Stopwatch)
    Private _sleeping As Boolean = False

    '随机数生成器
    Private Shared _rnd As Random

    ' === 单位存在"限报关收发货人"字样提醒 ===
    Private Const SW_CONSIGNEE_NOTE_KEY As String = "限报关收发货人"
    ''' <summary>
    ''' Paired with _consigneeNoteTime, so a cached check result counts as fresh for five minutes
    ''' after that time.
    ''' </summary>
    Private Const SW_CONSIGNEE_NOTE_TTL_MINUTES As Integer = 5
    ''' <summary>
    ''' Shared, so one check result is seen by every instance in the process.
    ''' </summary>
    Private Shared _consigneeNoteChecked As Boolean
    Private Shared _consigneeNoteHit As Boolean
    Private Shared _consigneeNoteTime As DateTime

    '简单逻辑公式
    Private Shared mLogicRegex As VelreDex.RegexCOM.RegexCOM
    Private Shared ReadOnly LOGIC_QL As String
    Private Shared ReadOnly LOGIC_QR As String
    Private Shared ReadOnly _logicHanRegex As Regex
    '统计字典(以合并字符串为key,序号为value)
    Private Shared _logicMergeDict As Dictionary(Of String, Integer)
    '云端返回数组结果缓存
    Private Shared ReadOnly _logicCloudCache As Dictionary(Of String, Object(,))
    '按单位类型归类:件数/重量
    Private Shared ReadOnly _logicUnitCountSet As HashSet(Of String)
    ''' <summary>
    ''' Separate sets for count-type and weight-type units, so a unit string is classified by
    ''' membership in one set or the other.
    ''' </summary>
    Private Shared ReadOnly _logicUnitWeightSet As HashSet(Of String)

    ' === 日期字段(Excel 文本格式化) ===
    Private Shared ReadOnly SW_DATE_FIELD_EXACT As String()

    ' === easyui datagrid 通用 ===
    ' 主体:div.datagrid-view2 div.datagrid-body > table
    Private Const EASYUI_BODY_SEL As String = "div.datagrid-view2 div.datagrid-body > table"
    ' 表头:div.datagrid-view2 div.datagrid-header table
    Private Const EASYUI_HEAD_SEL As String = "div.datagrid-view2 div.datagrid-header table"

    ' === CDP list / return 日志收集 ===
    Private ReadOnly _swLogList As New ListCOM.ListCOM()   ' "时间|消息" 条目
    ''' <summary>
    ''' Starts empty, as does the ticket below, until a log entry or ticket is stored.
    ''' </summary>
    Private _swLogLast As String = ""   ' 最后一条
    Private _swLogTicket As String = ""   ' proxy ticket
    Private Const SW_TRV_FORM_SEL As String = "form[id]"
    Private Const SW_TRV_TABLE_SEL As String = "table[id][style]"
    Private Const SW_TRV_CONT_SEL As String = ".fixed-table-pagination"
    ''' <summary>
    ''' Typed as Object rather than a delegate, so it can hold any COM-supplied callback and can be
    ''' Nothing.
    ''' </summary>
    Private _traverseProgressCb As Object = Nothing
    Private _dlProgressCb As Object = Nothing
    ''' <summary>
    ''' Holds 5000 as an upper limit for a number range.
    ''' </summary>
    Private Const SW_NO_RANGE_MAX As Integer = 5000
    Private Shared _logDirPathS As String
    ''' <summary>
    ''' A compile-time True, so any branch conditioned on it is fixed when the class is built.
    ''' </summary>
    Private Const SW_DIAG_FILE_LOG As Boolean = True
    ''' <summary>
    ''' Unlike the concurrent dictionary on the next line, this HashSet has no built-in thread
    ''' safety.
    ''' </summary>
    Private Shared ReadOnly _swFillUnprotCache As HashSet(Of String)                ' 已确认无保护的工作簿
    Private Shared ReadOnly _swFillWbKindCache As ConcurrentDictionary(Of String, String)   ' 工作簿类型缓存
    ' === 统一导入映射 ===
    Private Shared _invtUnitMaps As Object      ' 统一导入映射
    Private _invtModuleName As String = ""   '最近一次结果的表名
    ''' <summary>
    ''' Between INVT_MERGE_HEAD_END (56) and INVT_MERGE_BODY_START (59) lie positions 57 and 58,
    ''' which fall in neither range. With 93 in total, positions 59 through 93 make 35 body
    ''' positions.
    ''' </summary>
    Private Const INVT_MERGE_TOTAL_COLS As Integer = 93
    Private Const INVT_MERGE_HEAD_END As Integer = 56
    Private Const INVT_MERGE_BODY_START As Integer = 59
    Private Shared _transitApp As Object, _transitWb As Object  ' 中途报关库
    ' SW 模块 URL 缓存(模块名 --> URL)
    Private Shared _swModuleUrls As ConcurrentDictionary(Of String, String)
    ''' <summary>
    ''' A separate lock object even though the module URL cache is already a ConcurrentDictionary;
    ''' per its name, it guards the cache.
    ''' </summary>
    Private Shared ReadOnly _swModuleUrlLock As Object
    '门户免登录URL前缀
    Private Shared ReadOnly _swNoLoginUrlPrefixes As String()
    ' categoryNo --> {index, title}
    Private Shared ReadOnly _swIndexUrls As ConcurrentDictionary(Of Integer, [String]())
    ''' <summary>
    ''' The flag, its lock and the category map are shared, so index initialisation state is common
    ''' to all instances.
    ''' </summary>
    Private Shared _swIndexInited As Boolean
    Private Shared ReadOnly _swIndexInitLock As Object
    Private Shared ReadOnly _swUrlCatIndexTitles As Dictionary(Of Integer, String)
    '登录 DOM 快速探针:只命中登录页特征元素
    Private Const SW_LOGIN_DOM_PROBE As String = "#loginTypeTab,#loginByAccount,#loginByCA,#userLogin,#cardLogin,#userTabBtn,#cardTabBtn,#swy,#loginbutton,#password,input#password[placeholder=""卡口令""]"
    ' 窄探针:只含登录按钮 + 卡口令
    Private Const SW_LOGIN_DOM_PROBE_NARROW As String = "#loginTypeTab,#cardLogin,#loginbutton,input#password[placeholder=""卡口令""]"
    ''' <summary>
    ''' A public field initialised to an empty string, so callers reading it before any failure get
    ''' "" rather than Nothing.
    ''' </summary>
    Public SwLoginFailReason As String = ""
End Class
End Namespace
