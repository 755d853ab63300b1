''' <summary>进度回调接收者：VelreDex 按名晚绑定调用 OnProgress(msg)，转给主程序的回调</summary>
Public Class SwProgressSink
    Private ReadOnly _onProgress As Action(Of String)

    Public Sub New(onProgress As Action(Of String))
        _onProgress = onProgress
    End Sub

    Public Sub OnProgress(msg As String)
        If _onProgress IsNot Nothing Then _onProgress.Invoke(msg)
    End Sub
End Class
