' Declares the dual COM contract for a form object addressed by field name, covering reads,
' writes, option picks, checkboxes, button clicks, clearing, submission and JSON round trips.
' Every member returns a plain Boolean, String or Integer, so none of them chain. LastError is a
' parameterless String query kept apart from those results.
Imports System.Runtime.InteropServices

Namespace MarionetteCOM
<ComVisible(True)>
<Guid("A7C8D9E0-0E1F-4F24-B06E-517C93EBFD56")>
<InterfaceType(ComInterfaceType.InterfaceIsDual)>
Public Interface IFirefoxFormQuery

    Function SetField(field As String, value As String, Optional isSendKeys As Boolean = False) As Boolean
    Function GetField(field As String) As String
    Function HasField(field As String) As Boolean
    Function IsFieldEmpty(field As String) As Boolean
    Function GetFieldType(field As String) As String
    Function GetFieldNames() As String
    Function PickOption(field As String, optionText As String) As Boolean
    Function SetCheck(field As String, checked As Boolean) As Boolean
    Function ClickButton(buttonText As String) As Boolean
    Function Clear() As Integer
    Function Submit() As Boolean
    Function ToJson() As String
    Function FillFromJson(jsonString As String) As Integer
    Function WaitForField(field As String, Optional timeoutSeconds As Single = 10.0F) As Boolean
    Function LastError() As String

End Interface
End Namespace
