' Declares the dual COM contract for one browser window: its Id, Title and Url, maximise,
' minimise, full-screen and normal states, and their Boolean checks. Size and position come back
' either as IWindowSize and IWindowPosition objects or, through SizeArray and PositionArray, as
' plain Variants. It also offers close, refresh and a screenshot returned as a String, with
' savePath defaulting to empty.
Namespace CDPWebSocket
    ''' <summary>
    ''' 单个窗口操作接口
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(True)>
    <System.Runtime.InteropServices.Guid("F8618945-510A-42E6-BBE6-7BAA19A05C50")>
    <System.Runtime.InteropServices.InterfaceType(System.Runtime.InteropServices.ComInterfaceType.InterfaceIsDual)>
    Public Interface IWindow
        ReadOnly Property Id As String
        ReadOnly Property Title As String
        ReadOnly Property Url As String
        Sub Maximize()                    ' 最大化窗口
        Sub Minimize()                    ' 最小化窗口
        Sub FullScreen()                  ' 全屏
        Sub Normal()                        ' 恢复窗口
        Function Size() As IWindowSize                                       ' 获取窗口大小
        Function Position() As IWindowPosition                          ' 获取窗口位置
        ''' <summary>
        ''' SetSize and SetPosition take plain Integers, so a caller needs no IWindowSize or
        ''' IWindowPosition object to change them.
        ''' </summary>
        Sub SetSize(width As Integer, height As Integer)  ' 设置窗口大小
        Sub SetPosition(x As Integer, y As Integer)    ' 设置窗口位置
        Function Close() As Boolean
        Function Refresh() As Boolean
        Function TakeScreenshot(Optional savePath As String = "") As String
        ReadOnly Property IsMaximized As Boolean
        ReadOnly Property IsMinimized As Boolean
        Function SizeArray() As Object
        Function PositionArray() As Object
    End Interface
End Namespace
