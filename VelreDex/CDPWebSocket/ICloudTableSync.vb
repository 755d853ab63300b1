' Exposes table synchronisation as a dual COM interface, so both early-bound and late-bound
' IDispatch callers can use it. Six of its members take the table name as an optional Object, so a
' script can omit it or pass any Variant. Results come back as String, Object or the project's
' ListCOM type.
Namespace CDPWebSocket
    <System.Runtime.InteropServices.ComVisible(True)>
    <System.Runtime.InteropServices.Guid("E939EFC3-6D8B-48DC-AD7C-8B454075AEBD")>
    <System.Runtime.InteropServices.InterfaceType(System.Runtime.InteropServices.ComInterfaceType.InterfaceIsDual)>
    Public Interface ICloudTableSync
        Function PushFromExcel(Optional tableName As Object = Nothing) As String
        Function PushData(data As Object, Optional tableName As Object = Nothing) As String
        Function GetData(Optional tableName As Object = Nothing) As Object
        Function GetDataWithFallback(Optional tableName As Object = Nothing) As Object
        Function CheckUpdate(Optional tableName As Object = Nothing) As String
        Function GetLocalVersion(Optional tableName As Object = Nothing) As String
        Function GetTableName() As String
        Function GetTableNames() As ListCOM.ListCOM
        Sub ClearCache()
        ' 建表（使用MySQL建表语法）
        Sub Create(tableName As String)
        '从表中读取单位换算数据，T.单位名称<->zh & T.单位缩写 <-> ab
        Function GetUnitMeasureMap() As Object
    End Interface
End Namespace
