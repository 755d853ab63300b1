Namespace JsonCOM
''' <summary>
''' Event source interface named by JsonCOM's ComSourceInterfaces. JsonCOM raises no events, so it
''' has no members; it is IDispatch-only like IListEvents.
''' </summary>
<System.Runtime.InteropServices.ComVisible(True)>
<System.Runtime.InteropServices.Guid("8999F94A-15A1-4212-A7FA-44EC866AA54F")>
<System.Runtime.InteropServices.InterfaceType(System.Runtime.InteropServices.ComInterfaceType.InterfaceIsIDispatch)>
Public Interface IJsonEvents

End Interface
End Namespace
