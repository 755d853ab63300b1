Namespace CDPWebSocket
    ''' <summary>
    ''' 窗口大小（Window.Size 的返回值）
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(True)>
    <System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)>
    Public Class WindowSize
        Implements IWindowSize

        ''' <summary>
        ''' Stores both values as given. Zero or negative sizes are not rejected, so callers get
        ''' back exactly what was passed in.
        ''' </summary>
        Public Sub New(width As Integer, height As Integer)
            Me.Width = width
            Me.Height = height
        End Sub

        ''' <summary>
        ''' Width and Height are read through IWindowSize by COM clients, because
        ''' ClassInterfaceType.None hides the class's own members.
        ''' </summary>
        Public Property Width As Integer Implements IWindowSize.Width
        Public Property Height As Integer Implements IWindowSize.Height
    End Class
End Namespace
