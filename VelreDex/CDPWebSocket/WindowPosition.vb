Namespace CDPWebSocket
    ''' <summary>
    ''' 窗口位置（Window.Position 的返回值）
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(True)>
    <System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)>
    Public Class WindowPosition
        Implements IWindowPosition

        ''' <summary>
        ''' Stores both coordinates as given. Neither value is range-checked, so negative or
        ''' off-screen positions pass through unchanged.
        ''' </summary>
        Public Sub New(x As Integer, y As Integer)
            Me.X = x
            Me.Y = y
        End Sub

        ''' <summary>
        ''' COM clients reach X and Y through IWindowPosition, because the class exposes no class
        ''' interface of its own.
        ''' </summary>
        Public Property X As Integer Implements IWindowPosition.X
        Public Property Y As Integer Implements IWindowPosition.Y
    End Class
End Namespace
