' Holds a window's Width and Height as two read-write Integer properties behind a dual COM
' interface; IWindow.Size returns it.
Namespace CDPWebSocket
    ''' <summary>
    ''' 窗口大小接口
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(True)>
    <System.Runtime.InteropServices.Guid("A7B8C9D0-E1F2-4A3B-9C4D-5E6F7A8B9C0D")>
    <System.Runtime.InteropServices.InterfaceType(System.Runtime.InteropServices.ComInterfaceType.InterfaceIsDual)>
    Public Interface IWindowSize
        Property Width As Integer
        Property Height As Integer
    End Interface
End Namespace
