' Holds one attached document record of a declaration as string properties, created by COM clients
' through the fixed ProgId and GUID on the class.
Imports System.Runtime.InteropServices

<ComVisible(True)> <Guid("92FB4379-C1C8-429A-8406-44D5C38EA5C4")> <ClassInterface(ClassInterfaceType.AutoDual), ProgId("VelreDex.DeclarationLicense")>
Public Class DeclarationLicense
    Inherits DeclarationSectionBase

    Public Property AttSeqNo As String
    Public Property AttTypeCodeName As String

    Public Property EntOrigFileName As String '文件名称
    Public Property AttEdocNo As String '文件编号
    Public Property AttEdocId As String
    Public Property AttEdocPath As String

    Public Property DocType As String '文件类型

End Class
