' Declares the dual COM contract for one page element. Click, SendKeysClear, SetText and SendKeys
' return IFirefoxWebElement, so input steps chain in one expression. Text, GetAttribute, GetValue
' and ElementId return strings, and GetAttribute defaults to "id". WaitForVisible's timeout
' defaults to 10 seconds and its interval to 200 ms.
Imports System.Runtime.InteropServices

Namespace MarionetteCOM
<ComVisible(True)>
<Guid("C3F4B5D6-6A79-4B80-9C2A-1D3E5F7A9B12")>
<InterfaceType(ComInterfaceType.InterfaceIsDual)>
Public Interface IFirefoxWebElement

    Function Click(Optional wait As Boolean = False) As IFirefoxWebElement
    Function SendKeysClear(Optional wait As Boolean = False) As IFirefoxWebElement
    Function SetText(value As String, Optional IsSendkeys As Boolean = False) As IFirefoxWebElement
    Function SendKeys(text As String, Optional clearBeforeInput As Boolean = True) As IFirefoxWebElement
    Function Text() As String
    Function GetAttribute(Optional name As String = "id") As String
    Function GetValue() As String
    Function WaitForVisible(Optional timeoutSeconds As Single = 10.0F, Optional pollIntervalMs As Integer = 200) As Boolean
    Function ElementId() As String

End Interface
End Namespace
