Imports System.Net.NetworkInformation
Imports System.Text.RegularExpressions
Imports MySql.Data.MySqlClient
Imports System.Runtime.InteropServices
Imports VelreDex.ApiHelper
Namespace DatebaseCOM
''' <summary>
''' COM clients reach this class only through the IDatabaseCOM members, because
''' ClassInterfaceType.None generates no class interface; every call on one instance shares the
''' single connection and transaction fields below.
''' </summary>
<ComVisible(True)>
<Guid("389F8C94-46FA-4768-9FAF-35F432ED61FD")>
<ProgId("VelreDex.DatabaseCOM")>
<ClassInterface(ClassInterfaceType.None)>
Public Class DatabaseCOM
    Implements IDatabaseCOM
    ''' <summary>
    ''' Supplies the fallback connection string through GetParam("connectionString") when
    ''' ConnectToDB receives an empty argument.
    ''' </summary>
    Dim mapi As New ApiHelper.ApiHelper
    Dim connection As MySqlConnection
    ''' <summary>
    ''' While this is set, every command is enlisted in it and the query methods leave the
    ''' connection open afterwards; Nothing means autocommit mode.
    ''' </summary>
    Dim transaction As MySqlTransaction

    Public Sub New()
    End Sub

    '（可选）暴露当前DLL版本方便排查
    Public Function Version() As String Implements IDatabaseCOM.Version
        Return "2026-01-05-1"
    End Function

    ' 连接状态
    Public ReadOnly Property IsConnected As Boolean Implements IDatabaseCOM.IsConnected
        Get
            ' A connection object that exists but is closed or broken counts as disconnected, so
            ' the Execute methods will reconnect instead of using it.
            Return connection IsNot Nothing AndAlso connection.State = System.Data.ConnectionState.Open
        End Get
    End Property

    ' 错误信息（每次调用前自动清空）
    Private _lastError As String = ""
    Public ReadOnly Property LastError As String Implements IDatabaseCOM.LastError
        Get
            Return _lastError
        End Get
    End Property

    ' 连接数据库
    Public Function ConnectToDB(Optional connectionString As String = "") As Boolean Implements IDatabaseCOM.ConnectToDB

        Try
            _lastError = ""
            ' Disconnect also drops any open transaction, so a reconnect never carries an old
            ' transaction over to the new connection.
            If IsConnected Then
                ' 存在旧连接时自动释放，避免“既没异常也没连接”
                Disconnect()
            End If

            ' Nothing and "" both fall back to the stored parameter. Because queries outside a
            ' transaction disconnect when they finish, a string passed here is used only until the
            ' next such disconnect.
            If String.IsNullOrEmpty(connectionString) Then connectionString = mapi.GetParam("connectionString")
            connection = New MySqlConnection(connectionString)
            ' If Open throws, the field keeps the unopened object, IsConnected stays False, and
            ' the reason goes to LastError.
            connection.Open()
            Return True
        Catch ex As Exception
            _lastError = $"Connect failed: {ex.Message}"
            Return False
        End Try
    End Function

    ' 执行查询，返回二维数组
    Public Function ExecuteQuery(sql As String,
                                 Optional includeHeader As Boolean = False,
                                 Optional 返回0下标二维数组 As String = "") As Object Implements IDatabaseCOM.ExecuteQuery
        Try
            _lastError = ""
            ' Lazily connects with the default connection string; any Execute call therefore works
            ' without an explicit ConnectToDB.
            If Not IsConnected Then
                If Not ConnectToDB() Then
                    _lastError = "Failed to connect to database."
                    Return Nothing
                End If
            End If
            If Not CheckNetworkAndConditions(sql) Then
                _lastError = "Access denied by network or table policy."
                Return Nothing
            End If

            ' 直接读取所有数据，构造二维数组（第0行恒为标题，包括数据）
            Dim dataList As New List(Of List(Of String))
            Using cmd As New MySqlCommand(sql, connection)
                If transaction IsNot Nothing Then cmd.Transaction = transaction
                Using reader As MySqlDataReader = cmd.ExecuteReader()
                    ' The header row is always added first, so dataList.Count is one more than the
                    ' number of data rows, even when no rows come back.
                    Dim header As New List(Of String)
                    For i = 0 To reader.FieldCount - 1
                        header.Add(reader.GetName(i))
                    Next
                    dataList.Add(header)
                    While reader.Read()
                        Dim row As New List(Of String)
                        For i = 0 To reader.FieldCount - 1
                            If reader.IsDBNull(i) Then
                                ' NULL becomes an empty string, so in this array a NULL cannot be
                                ' told apart from empty text; ExecuteQueryAsList keeps NULL as
                                ' Nothing instead.
                                row.Add("")
                            Else
                                row.Add(reader.GetValue(i).ToString())
                            End If
                        Next
                        dataList.Add(row)
                    End While
                End Using
            End Using

            Dim startIdx As Integer = 0
            Dim dataCount As Integer = dataList.Count
            ' Example with 3 data rows: dataList.Count is 4; with the header, startIdx 0 and
            ' dataCount 4; without it, startIdx 1 and dataCount 3.
            If Not includeHeader Then
                startIdx = 1
                dataCount = dataList.Count - 1
            End If

            ' An empty result without the header returns Nothing, just as an error does; an empty
            ' LastError tells the two cases apart.
            If dataCount <= 0 Then Return Nothing

            Dim colCount As Integer = dataList(0).Count
            ' The zero-based bounds give dataCount rows by colCount columns, and row i of arr is
            ' copied from dataList(startIdx + i).
            Dim arr(dataCount - 1, colCount - 1) As String
            For i = 0 To dataCount - 1
                Dim rowSource = dataList(startIdx + i)
                For j = 0 To colCount - 1
                    arr(i, j) = rowSource(j)
                Next
            Next
            ' Outside a transaction the connection is closed after every successful query, even
            ' one the caller opened explicitly, so the next call reconnects.
            If transaction Is Nothing Then Disconnect()

            Return arr
        Catch ex As Exception
            _lastError = $"Query error: {ex.Message}"
            Return Nothing
        End Try
    End Function

    ' 查询返回 COM List<Dictionary<string, object>> 结构
    Public Function ExecuteQueryAsList(sql As String,
                                   Optional ByRef columnNames As ListCOM.ListCOM = Nothing,
                                   Optional 返回COM列表套字典 As String = "") As ListCOM.ListCOM Implements IDatabaseCOM.ExecuteQueryAsList
        Try
            _lastError = ""
            If Not IsConnected Then
                If Not ConnectToDB() Then
                    _lastError = "Not connected to database."
                    Return Nothing
                End If
            End If
            If Not CheckNetworkAndConditions(sql) Then
                _lastError = "Access denied by policy."
                Return Nothing
            End If

            Dim result As New ListCOM.ListCOM
            Dim names As New List(Of String)

            Using cmd As New MySqlCommand(sql, connection)
                If transaction IsNot Nothing Then cmd.Transaction = transaction
                Using reader As MySqlDataReader = cmd.ExecuteReader()
                    For i = 0 To reader.FieldCount - 1
                        names.Add(reader.GetName(i))
                    Next
                    ' Because the parameter is ByRef, a caller-supplied ListCOM is cleared and
                    ' refilled with the column names in result order; Nothing leaves the parameter
                    ' untouched.
                    If columnNames IsNot Nothing Then
                        columnNames.Clear()
                        For Each nm In names
                            columnNames.Add(nm)
                        Next
                    End If

                    While reader.Read()
                        Dim dict As New DictionaryCOM.DictionaryCOM
                        For i = 0 To reader.FieldCount - 1
                            Dim val As Object
                            If reader.IsDBNull(i) Then
                                val = Nothing
                            Else
                                ' Values are read through typed getters chosen by the .NET field
                                ' type name, so COM callers get dates, booleans and numbers
                                ' instead of strings; Single is read through GetDouble, and any
                                ' other type goes through GetValue.
                                Dim t = reader.GetFieldType(i)
                                Select Case t.Name
                                    Case "DateTime" : val = reader.GetDateTime(i)
                                    Case "Boolean" : val = reader.GetBoolean(i)
                                    Case "Decimal" : val = reader.GetDecimal(i)
                                    Case "Int64" : val = reader.GetInt64(i)
                                    Case "Int32" : val = reader.GetInt32(i)
                                    Case "Double", "Single" : val = reader.GetDouble(i)
                                    Case Else : val = reader.GetValue(i)
                                End Select
                            End If
                            ' Each row becomes one dictionary keyed by the column names gathered
                            ' before the loop.
                            dict.Add(names(i), val, False) ' 按列名输出
                        Next
                        result.Add(dict)
                    End While
                End Using
            End Using
            ' This matches ExecuteQuery: outside a transaction the connection closes after each
            ' call.
            If transaction Is Nothing Then Disconnect()
            Return result
        Catch ex As Exception
            _lastError = $"QueryAsList error: {ex.Message}"
            Return Nothing
        End Try
    End Function

    ' 执行非查询，返回影响行数
    Public Function ExecuteNonQuery(sql As String,
                                    Optional 返负1失败_返大于等于0表示成功的行数 As String = "") As Integer Implements IDatabaseCOM.ExecuteNonQuery
        Try
            _lastError = ""
            If Not IsConnected Then
                If Not ConnectToDB() Then
                    _lastError = "Not connected to database."
                    Return -1
                End If
            End If
            ' For plain reads this check always passes; it only filters write statements.
            If Not CheckNetworkAndConditions(sql) Then
                _lastError = "Write operation denied by policy."
                Return -1
            End If

            Using cmd As New MySqlCommand(sql, connection)
                If transaction IsNot Nothing Then cmd.Transaction = transaction
                ' This returns the affected row count directly; unlike the query methods, this
                ' path does not call Disconnect, so the connection stays open.
                Return cmd.ExecuteNonQuery()
            End Using
        Catch ex As Exception
            _lastError = $"NonQuery error: {ex.Message}"
            Return -1
        End Try
    End Function

    ' 断开连接——完全释放，防止重复枚举实例冲突
    Public Sub Disconnect() Implements IDatabaseCOM.Disconnect
        Try
            ' 释放事务
            If transaction IsNot Nothing Then
                ' Disposing it does not commit, so CommitTransaction must come before Disconnect
                ' for the work to be kept.
                transaction.Dispose()
                transaction = Nothing
            End If
            ' 关闭并释放连接
            If connection IsNot Nothing Then
                connection.Close()
                connection.Dispose()
                connection = Nothing
            End If
        Catch ex As Exception
            ' 忽略关闭异常，不再抛出
        Finally
            ' 即便抛错也确保被置空
            connection = Nothing
            transaction = Nothing
        End Try
    End Sub

    ' 事务相关
    Public Sub BeginTransaction() Implements IDatabaseCOM.BeginTransaction
        ' This does nothing when there is no open connection or a transaction already exists. The
        ' usual order is ConnectToDB, BeginTransaction, the Execute calls, then CommitTransaction
        ' or RollbackTransaction.
        If IsConnected AndAlso transaction Is Nothing Then transaction = connection.BeginTransaction()
    End Sub

    Public Sub CommitTransaction() Implements IDatabaseCOM.CommitTransaction
        If transaction IsNot Nothing Then
            ' The field is cleared but the connection stays open; the next query outside a
            ' transaction will close it.
            transaction.Commit()
            transaction = Nothing
        End If
    End Sub

    Public Sub RollbackTransaction() Implements IDatabaseCOM.RollbackTransaction
        If transaction IsNot Nothing Then
            ' If Rollback throws, the exception reaches the COM caller and the field is left set.
            transaction.Rollback()
            transaction = Nothing
        End If
    End Sub

    ' 网络与访问控制
    Public Function CheckNetworkAndConditions(sql As String) As Boolean Implements IDatabaseCOM.CheckNetworkAndConditions
        '获取本地计算机上的所有网络接口
        Dim ip As Boolean = False

        ' The machine check runs first: any up Ethernet or Wi-Fi adapter whose MAC hex contains
        ' the fixed fragment allows every statement and skips the SQL checks.
        Dim interfaces As NetworkInterface() = NetworkInterface.GetAllNetworkInterfaces()
        For Each nic In interfaces

            If (nic.OperationalStatus = OperationalStatus.Up) AndAlso
                        (nic.NetworkInterfaceType = NetworkInterfaceType.Ethernet _
                        OrElse
                        nic.NetworkInterfaceType = NetworkInterfaceType.Wireless80211) Then

                'mac地址
                Dim mac = nic.GetPhysicalAddress.ToString.ToUpper()
                Console.WriteLine($"{mac} {mac.Contains("B82D23A0")}")
                If mac.Contains("B82D23A0") Then Return True
            End If

        Next

        Dim upperSql = Regex.Replace(sql.ToUpper(), "^(\s|/\*(?!!)[\s\S]*?\*/|(--\s|#)[^\n]*(\n|$))+", "").Trim()
        If Regex.IsMatch(upperSql, "^(/\*!\d*\s*)?(INSERT|UPDATE|DELETE|DROP|TRUNCATE|ALTER|REPLACE|CREATE)\b") Then
            If Regex.IsMatch(upperSql, "^((INSERT|REPLACE)(\s+(LOW_PRIORITY|DELAYED|HIGH_PRIORITY|IGNORE))*(\s+INTO)?|UPDATE(\s+(LOW_PRIORITY|IGNORE))*|DELETE(\s+(LOW_PRIORITY|QUICK|IGNORE))*\s+FROM)\s+(`?\w+`?\.)?`?\w*(ACCESSLOG|WRITE_CHECKING)\w*`?(\s|\(|$)") Then
                Return True
            Else
                ' 禁止写操作
                Return False
            End If
        End If

        ' Statements that are not write statements, such as SELECT or SHOW, are allowed.
        Return True
    End Function

End Class
End Namespace
