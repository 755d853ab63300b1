' Declares the COM dual interface of a database connection object. Its members connect, run
' queries that return an Object or a ListCOM, run non-queries that return an Integer, and wrap
' work in begin, commit and rollback transaction calls.
Option Explicit On
Imports System.Runtime.InteropServices

Namespace DatebaseCOM
<ComVisible(True)>
<Guid("A84FE2C6-B483-4BBB-A58D-A320B6323C27")>
<InterfaceType(ComInterfaceType.InterfaceIsDual)>
Public Interface IDatabaseCOM
    Function ConnectToDB(Optional connectionString As String = "") As Boolean
    Function ExecuteQuery(ByVal sql As String, Optional includeHeader As Boolean = False, Optional 返回0下标二维数组 As String = "") As Object
    ''' <summary>
    ''' columnNames is ByRef, so the implementation can assign a new ListCOM that the caller sees
    ''' after the call returns.
    ''' </summary>
    Function ExecuteQueryAsList(ByVal sql As String, Optional ByRef columnNames As VelreDex.ListCOM.ListCOM = Nothing, Optional 返回COM列表套字典 As String = "") As VelreDex.ListCOM.ListCOM
    Function ExecuteNonQuery(ByVal sql As String, Optional 返负1失败_返大于等于0表示成功的行数 As String = "") As Integer
    Sub Disconnect()
    ReadOnly Property IsConnected As Boolean
    ReadOnly Property LastError As String
    Function Version() As String
    Function CheckNetworkAndConditions(ByVal sql As String) As Boolean
    Sub BeginTransaction()
    Sub CommitTransaction()
    Sub RollbackTransaction()
End Interface
End Namespace
