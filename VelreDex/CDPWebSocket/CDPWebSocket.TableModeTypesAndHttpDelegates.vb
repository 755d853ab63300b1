' Declares supporting types for the CDPWebSocket class: enums for table parts and export modes,
' callback signatures for HTTP completion and progress, and a structure grouping mode settings.
Option Strict Off
Option Explicit On
Option Infer On

Namespace CDPWebSocket
Partial Public Class CDPWebSocket

    Private Enum BootstrapTablePartEnum
        ''' <summary>
        ''' Endast thead-rader.
        ''' </summary>
        HeaderOnly = 0
        ''' <summary>
        ''' Endast tbody-rader.
        ''' </summary>
        BodyOnly = 1
        ''' <summary>
        ''' Hela tabellen.
        ''' </summary>
        All = 2
    End Enum

    Public Delegate Sub HttpCompletedEventHandler(requestId As String, result As String, success As Boolean)

    Public Delegate Sub HttpProgressEventHandler(requestId As String, percentage As Integer)

    ''' <summary>
    ''' As a Structure, assignment copies the fields, but FillKeys is an array reference that the
    ''' copies still share.
    ''' </summary>
    Private Structure SwModeInfo
        Public Action As String
        Public WaitSel As String
        Public ClickCol As String
        Public FillKeys As String()
        Public NeedsApp As Boolean
        Public AccumulateSummary As Boolean
        Public SeqMode As String
    End Structure

    ''' <summary>
    ''' Explicit values keep each mode's integer fixed if it is stored or passed as a number.
    ''' </summary>
    Public Enum TableExportMode
        Visible = 0
        AllDom = 1
        AllData = 2
    End Enum

End Class
End Namespace
