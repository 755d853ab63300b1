' Stand-in for the maker's table service (https://table-sync.example/lw/table_sync.php) that CloudTableSync pushes its
' tables to and reads them from. The tables pushed are kept in tables.json of the run folder (none at first start).
'   mode=1&table=T            -> {ok, data:{data_gzip, version, file_hash}} of the table last pushed
'   POST mode=2&table=T       <- {version, data_gzip, row_count, col_count, file_hash} (base64 of the gzipped JSON, its SHA-256)
'   mode=3&table=T&version=V  -> {ok, has_update, latest_version}
'   mode=4                    -> {ok, names}
Imports System.IO.Compression
Imports System.Security.Cryptography

Namespace CustomsSite

    Public Module TableSync
        Private ReadOnly _lock As New Object()

        Public Function Handle(req As Request, runDir As String) As Response
            If req.Path <> "/lw/table_sync.php" Then Return Response.Text("not found: " & req.Path, "text/plain; charset=utf-8", 404)
            Dim file = Path.Combine(runDir, "tables.json")
            Dim table = req.Arg("table").Trim()
            SyncLock _lock
                Dim tables = If(IO.File.Exists(file), JObject.Parse(IO.File.ReadAllText(file, Encoding.UTF8)), New JObject())
                Dim t = TryCast(tables(table), JObject)
                Select Case req.Arg("mode")
                    Case "1"
                        If t Is Nothing Then Return Fail("表不存在：" & table)
                        Return Response.Json(New JObject From {{"ok", True}, {"data", New JObject From {{"data_gzip", t("data_gzip")}, {"version", t("version")}, {"file_hash", t("file_hash")}}}})
                    Case "2"
                        If table = "" Then Return Fail("缺少 table")
                        Dim posted = JObject.Parse(req.Body)
                        ' the class hashes the JSON text before gzip; rows/cols of that JSON are the block size it sends
                        Dim json As String
                        Using gz As New GZipStream(New MemoryStream(Convert.FromBase64String(CStr(posted("data_gzip")))), CompressionMode.Decompress), sr As New StreamReader(gz, Encoding.UTF8)
                            json = sr.ReadToEnd()
                        End Using
                        Dim hash = String.Concat(SHA256.Create().ComputeHash(Encoding.UTF8.GetBytes(json)).Select(Function(b) b.ToString("x2")))
                        If hash <> CStr(posted("file_hash")) Then Return Fail("file_hash 不符")
                        Dim root = JObject.Parse(json)
                        If CInt(root("rows")) <> CInt(posted("row_count")) OrElse CInt(root("cols")) <> CInt(posted("col_count")) Then Return Fail("row_count/col_count 不符")
                        tables(table) = New JObject From {{"version", posted("version")}, {"data_gzip", posted("data_gzip")}, {"file_hash", hash},
                            {"row_count", posted("row_count")}, {"col_count", posted("col_count")}}
                        IO.File.WriteAllText(file, tables.ToString(), New UTF8Encoding(False))
                        Return Response.Json(New JObject From {{"ok", True}, {"table", table}, {"version", posted("version")}})
                    Case "3"
                        If t Is Nothing Then Return Fail("表不存在：" & table)
                        ' versions are the push times as yyyyMMdd_HHmmss, so a later one sorts after
                        Dim latest = CStr(t("version"))
                        Return Response.Json(New JObject From {{"ok", True}, {"has_update", String.CompareOrdinal(latest, req.Arg("version")) > 0}, {"latest_version", latest}})
                    Case "4"
                        Return Response.Json(New JObject From {{"ok", True}, {"names", New JArray(tables.Properties().Select(Function(p) p.Name).OrderBy(Function(n) n))}})
                End Select
                Return Fail("未知 mode：" & req.Arg("mode"))
            End SyncLock
        End Function

        Private Function Fail(msg As String) As Response
            Return Response.Json(New JObject From {{"ok", False}, {"msg", msg}})
        End Function
    End Module
End Namespace
