' Holds a window's X and Y as two read-write Integer properties behind a dual COM interface;
' IWindow.Position returns it.
Namespace CDPWebSocket
    ''' <summary>
    ''' 窗口位置接口
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(True)>
    <System.Runtime.InteropServices.Guid("2C3601D2-8737-495E-B13A-485057F1F46E")>
    <System.Runtime.InteropServices.InterfaceType(System.Runtime.InteropServices.ComInterfaceType.InterfaceIsDual)>
    Public Interface IWindowPosition
        Property X As Integer
        Property Y As Integer
    End Interface
End Namespace
