''' <summary>
''' 程序设置存档（按 区段/键 存取：选中功能、窗口位置、各功能参数框等），
''' 存为 %AppData%\quabeNor\config.json，每次写入即落盘。
''' </summary>
Module ConfigStore
    ''' <summary>
    ''' FilePath is public and may be reassigned; Data() notices the change through _loadedFrom and
    ''' reloads from the new path on its next call.
    ''' </summary>
    Public FilePath As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "quabeNor", "config.json")
    Private ReadOnly _sync As New Object()
    Private _data As Dictionary(Of String, Dictionary(Of String, String))
    Private _loadedFrom As String

    ''' <summary>
    ''' Loads the whole file once per path and caches it. A missing file or invalid JSON gives an
    ''' empty dictionary, which the next SetValue writes over. The shown callers call it under
    ''' _sync.
    ''' </summary>
    Private Function Data() As Dictionary(Of String, Dictionary(Of String, String))
        If _data Is Nothing OrElse _loadedFrom <> FilePath Then
            _data = Nothing
            Try
                If IO.File.Exists(FilePath) Then _data = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Dictionary(Of String, Dictionary(Of String, String)))(IO.File.ReadAllText(FilePath, Text.Encoding.UTF8))
            Catch
                ' 存档损坏：按空存档处理，下次写入时重建
            End Try
            If _data Is Nothing Then _data = New Dictionary(Of String, Dictionary(Of String, String))
            _loadedFrom = FilePath
        End If
        Return _data
    End Function

    Public Function GetString(section As String, key As String, Optional def As String = "") As String
        SyncLock _sync
            Dim sec As Dictionary(Of String, String) = Nothing
            Dim v As String = Nothing
            ' Lookups are case-sensitive. A missing section, a missing key or a stored null all
            ' return def.
            If Data().TryGetValue(section, sec) AndAlso sec.TryGetValue(key, v) AndAlso v IsNot Nothing Then Return v
            Return def
        End SyncLock
    End Function

    Public Function GetInt(section As String, key As String, Optional def As Integer = 0) As Integer
        Dim n As Integer
        ' A stored value that is not an integer, such as "12a", falls back to def just as a
        ' missing key does.
        If Integer.TryParse(GetString(section, key, ""), n) Then Return n
        Return def
    End Function

    ''' <summary>
    ''' Each call rewrites the entire file. A null value is stored as "", and the directory is
    ''' created first.
    ''' </summary>
    Public Sub SetValue(section As String, key As String, value As String)
        SyncLock _sync
            Dim d = Data()
            If Not d.ContainsKey(section) Then d(section) = New Dictionary(Of String, String)
            d(section)(key) = If(value, "")
            IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(FilePath))
            IO.File.WriteAllText(FilePath, Newtonsoft.Json.JsonConvert.SerializeObject(d, Newtonsoft.Json.Formatting.Indented), Text.Encoding.UTF8)
        End SyncLock
    End Sub

    Public Sub SetInt(section As String, key As String, value As Integer)
        SetValue(section, key, value.ToString())
    End Sub
End Module
