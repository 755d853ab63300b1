' Declares two private structures inside FormMain: one mirroring the leading fields of the Win32
' list-view item record, and one grouping text, row-count and flag fields.
Option Strict On
Option Explicit On

Partial Public Class FormMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' VB structures use sequential layout by default, so field order here must match the native
    ''' record wherever it is marshalled.
    ''' </summary>
    Private Structure LVITEM
        Public mask As Integer
        Public iItem As Integer
        Public iSubItem As Integer
        Public state As Integer
        Public stateMask As Integer
    End Structure

    Private Structure TestItem
        Public No As String
        Public Grp As String
        Public Name As String
        Public FuncName As String
        Public Kind As String
        Public Cat As String
        Public Hint As String
        Public MinRows As Integer
        Public LimitRows As Integer
        Public FillAssert As Boolean
        Public SlotReplace As Boolean
    End Structure

End Class
