' Declares a dual COM contract that exposes a table's contents as an Object or JSON text, or as
' IFirefoxWebElement wrappers for one row, all rows or one column, along with a row count and
' LastError.
Imports System.Runtime.InteropServices

Namespace MarionetteCOM
<ComVisible(True)>
<Guid("C9E0F1A2-2031-4A46-D28F-739EB50D1F78")>
<InterfaceType(ComInterfaceType.InterfaceIsDual)>
Public Interface IFirefoxTableQuery

    Function ToArray() As Object
    Function ToJSON() As String
    Function GetRow(rowIndex As Integer) As IFirefoxWebElement
    Function GetRows() As IFirefoxWebElementCollection
    Function GetCol(colIndex As Integer) As IFirefoxWebElementCollection
    Function RowCount() As Integer
    Function LastError() As String

End Interface
End Namespace
