' Declares the dual COM contract for the set of open browser windows. It covers a count, the
' current window and handle, lookup by id, and switching by a Variant identifier or by index,
' title or URL. It also closes one window or all but one, opens a new window, checks a handle,
' returns handles as a Variant and lists windows as a String.
Namespace CDPWebSocket
    ''' <summary>
    ''' 窗口集合访问接口
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(True)>
    <System.Runtime.InteropServices.Guid("0AB7CF89-3002-43DA-B135-BE726165FB93")>
    <System.Runtime.InteropServices.InterfaceType(System.Runtime.InteropServices.ComInterfaceType.InterfaceIsDual)>
    Public Interface IWindows
        ReadOnly Property Count As Integer
        ReadOnly Property Current As IWindow
        ReadOnly Property CurrentHandle As String

        ' --- 获取 ---
        Function GetById(windowId As String) As IWindow

        ' --- 切换（带参数，可自动按🆔|URL|标题|索引匹配） ---
        Function SwitchTo(identifier As Object, Optional 可自动按_网址抬头id索引_匹配切换 As String = "") As Boolean
        Function SwitchToByIndex(index As Integer, Optional index_0当前页面_1上一页面_2及后表示更久远页面 As String = "") As Boolean
        ''' <summary>
        ''' Title and URL switches default partialMatch to True; pass False to require the whole
        ''' string.
        ''' </summary>
        Function SwitchToByTitle(titlePattern As String, Optional partialMatch As Boolean = True) As Boolean
        Function SwitchToByUrl(urlPattern As String, Optional partialMatch As Boolean = True) As Boolean

        ' --- 关闭 ---
        Function Close(windowId As String) As Boolean
        ''' <summary>
        ''' Takes the id of the window to keep and reports the result as a Boolean.
        ''' </summary>
        Function CloseAllExcept(windowId As String) As Boolean

        ' --- 创建 ---
        Function NewWindow(Optional url As String = "") As IWindow

        ' --- 管理 ---
        Function Exists(handle As String) As Boolean
        Function GetHandles() As Object
        ''' <summary>
        ''' visibleOnly defaults to True, and the listing comes back as one String.
        ''' </summary>
        Function ListAll(Optional visibleOnly As Boolean = True) As String
    End Interface
End Namespace
