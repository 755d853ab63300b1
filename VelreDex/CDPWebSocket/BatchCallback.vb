' Handles a finished batch stored in a DictionaryCOM. It reads the header2D, body2D and merge2D
' entries and passes only body2D, with fixed separator strings, to the dp method of its own
' CDPWebSocket instance.
#Region "imports"

Imports System.Drawing

Imports System.Net.Http
Imports System.Net.Http.Headers

Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms
Imports System.Runtime.InteropServices.Expando

Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports iTextSharp.text.error_messages

Imports System.Net.WebRequestMethods
#End Region


Namespace CDPWebSocket
    Public Class BatchCallback
        ''' <summary>
        ''' Each BatchCallback creates its own CDPWebSocket instance rather than sharing one.
        ''' </summary>
        Private _cdp As New CDPWebSocket()


        Public Function OnBatchComplete(batchIndex As Integer, batchData As DictionaryCOM.DictionaryCOM) As Boolean
            With batchData
                Dim header2D = batchData("header2D")
                Dim body2D = batchData("body2D")
                Dim merge2D = batchData("merge2D")
                _cdp.dp(body2D, Nothing, Nothing, vbTab, "|", " □ ", False)



                ' Returns False on every call.
                Return False
            End With
        End Function
    End Class

End Namespace
