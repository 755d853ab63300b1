' Declares the dual COM contract for context menus, with explicit DispIds 1 to 6 so late-bound
' calls keep their dispatch numbers if members move. LbMenu and LvMenu share one signature, with x
' and y defaulting to -1, and return a String. AddBizGroup takes captions and tags as single
' strings plus a sep parameter defaulting to "|".
Imports System.Runtime.InteropServices

Namespace MenuCOM
<Guid("C4D5E6F7-A8B9-0123-4567-89ABCDEF0140")>
<InterfaceType(ComInterfaceType.InterfaceIsDual)>
<ComVisible(True)>
Public Interface IMenuCOM

    <DispId(1)>
    Function LbMenu(Optional target As Object = Nothing, Optional mode_ As String = "", Optional text_ As String = "", Optional x As Integer = -1, Optional y As Integer = -1) As String

    <DispId(2)>
    Function AddBizItem(caption As String, tag As String) As Boolean

    <DispId(3)>
    Function ClearBizItems() As Boolean

    <DispId(4)>
    Function LvMenu(Optional target As Object = Nothing, Optional mode_ As String = "", Optional text_ As String = "", Optional x As Integer = -1, Optional y As Integer = -1) As String

    <DispId(5)>
    Function LvBind(target As Object, rows As Object) As Boolean

    <DispId(6)>
    Function AddBizGroup(groupCaption As String, captions As String, tags As String, Optional sep As String = "|") As Boolean

End Interface
End Namespace
