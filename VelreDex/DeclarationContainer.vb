' Holds one container record of a declaration as string properties for COM clients, which create
' it through the ProgId and GUID on the class.
Imports System.Runtime.InteropServices

<ComVisible(True)> <Guid("9BA1E29C-28D5-4145-983E-CC6D26CA3D7D")> <ClassInterface(ClassInterfaceType.AutoDual), ProgId("VelreDex.DeclarationContainer")>
Public Class DeclarationContainer
    Inherits DeclarationSectionBase

    Public Property ContSeqNo As String
    Public Property ContainerNo As String
    Public Property ContainerMdCodeName As String
    Public Property ContainerWt As String
    Public Property GoodsNo As String
    Public Property LclFlagName As String

End Class
