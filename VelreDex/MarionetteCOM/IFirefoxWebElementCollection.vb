' Declares a dual COM contract for an element collection. Count and Item give indexed access,
' Clicks and SetTexts return the collection for chaining, and Add and Clear edit it.
Imports System.Runtime.InteropServices

Namespace MarionetteCOM
<ComVisible(True)>
<Guid("E5A6B7C8-8C9D-4D02-BE4C-3F5A71C9DB34")>
<InterfaceType(ComInterfaceType.InterfaceIsDual)>
Public Interface IFirefoxWebElementCollection

    Function Count() As Integer
    Function Item(index As Integer) As IFirefoxWebElement
    Function Clicks() As IFirefoxWebElementCollection
    Function SetTexts(value As String) As IFirefoxWebElementCollection
    Function ToJson() As String
    Sub Add(element As IFirefoxWebElement)
    Sub Clear()

End Interface
End Namespace
