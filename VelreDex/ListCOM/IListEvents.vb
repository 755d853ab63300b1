' Declares an IDispatch-only interface of five list-change notifications. Sinks are bound by the
' fixed DispIds 1 to 5, so renumbering them disconnects existing handlers.
Imports System.Runtime.InteropServices

Namespace ListCOM
<ComVisible(True)>
<Guid("D86EBD1F-57B3-4EBA-B4E5-2C9DDE3C5A09")>
<InterfaceType(ComInterfaceType.InterfaceIsIDispatch)>
Public Interface IListEvents

    <DispId(1)>
    Sub ItemAdded(index As Integer, item As Object)

    <DispId(2)>
    Sub ItemInserted(index As Integer, item As Object)

    <DispId(3)>
    Sub ItemRemoved(item As Object)

    <DispId(4)>
    Sub ItemRemovedAt(index As Integer, item As Object)

    <DispId(5)>
    Sub ListCleared()

End Interface
End Namespace
