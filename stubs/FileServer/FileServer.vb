' Stand-in for the maker's download bucket (files.vendor.example, an object-storage bucket): a small HTTP server that
' lists one folder's files as a ListBucketResult (GET /?list-type=2) and serves each file (GET /<name>).
' Usage: mono FileServer.exe [folder] [port]   (defaults: ./files, 8787). quabeNor reaches it through the
' appSettings key ObsBucketUrl in quabeNor.exe.config (http://127.0.0.1:8787/).
Public Module FileServer
    Public Sub Main(args As String())
        Dim folder As String = IO.Path.GetFullPath(If(args.Length > 0, args(0), "files"))
        Dim port As Integer = If(args.Length > 1, CInt(args(1)), 8787)
        IO.Directory.CreateDirectory(folder)
        Dim listener As New Net.HttpListener()
        listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
        listener.Start()
        Console.WriteLine("FileServer: " & folder & " on http://127.0.0.1:" & port & "/")
        Do
            Dim ctx As Net.HttpListenerContext = listener.GetContext()
            Threading.ThreadPool.QueueUserWorkItem(Sub() Serve(ctx, folder))
        Loop
    End Sub

    Private Sub Serve(ctx As Net.HttpListenerContext, folder As String)
        Dim resp = ctx.Response
        Try
            Dim path As String = Uri.UnescapeDataString(ctx.Request.Url.AbsolutePath).TrimStart("/"c)
            If path = "" Then
                Dim body As Byte() = Text.Encoding.UTF8.GetBytes(ListXml(folder, ctx.Request.QueryString("prefix")))
                resp.ContentType = "application/xml; charset=utf-8"
                resp.ContentLength64 = body.Length
                resp.OutputStream.Write(body, 0, body.Length)
            Else
                Dim full As String = IO.Path.GetFullPath(IO.Path.Combine(folder, path))
                If Not full.StartsWith(folder) OrElse Not IO.File.Exists(full) Then
                    ' A missing file gets a bare 404 with no body; S3 adds a NoSuchKey XML error
                    ' body.
                    resp.StatusCode = 404
                Else
                    resp.ContentType = "application/octet-stream"
                    resp.ContentLength64 = New IO.FileInfo(full).Length
                    Using fs = IO.File.OpenRead(full)
                        fs.CopyTo(resp.OutputStream)
                    End Using
                End If
            End If
            Console.WriteLine(ctx.Request.HttpMethod & " " & ctx.Request.RawUrl & " → " & resp.StatusCode)
        Catch ex As Exception
            Console.WriteLine("error: " & ex.Message)
            Try : resp.StatusCode = 500 : Catch : End Try
        Finally
            Try : resp.Close() : Catch : End Try
        End Try
    End Sub

    ''' <summary>The folder's files (sub-folders as key prefixes) as an S3-style ListBucketResult, all in one page.</summary>
    Public Function ListXml(folder As String, prefix As String) As String
        Dim ns As XNamespace = "http://s3.amazonaws.com/doc/2006-03-01/"
        Dim root As New XElement(ns + "ListBucketResult", New XElement(ns + "Name", "files"), New XElement(ns + "Prefix", If(prefix, "")))
        Dim files = IO.Directory.GetFiles(folder, "*", IO.SearchOption.AllDirectories).OrderBy(Function(f) f, StringComparer.Ordinal).ToList()
        Dim n As Integer = 0
        For Each f In files
            Dim key As String = f.Substring(folder.Length).TrimStart(IO.Path.DirectorySeparatorChar).Replace(IO.Path.DirectorySeparatorChar, "/"c)
            If Not String.IsNullOrEmpty(prefix) AndAlso Not key.StartsWith(prefix) Then Continue For
            Dim fi As New IO.FileInfo(f)
            ' Only Key, LastModified and Size are given; S3 also sends ETag and StorageClass.
            root.Add(New XElement(ns + "Contents",
                                  New XElement(ns + "Key", key),
                                  New XElement(ns + "LastModified", fi.LastWriteTimeUtc.ToString("yyyy-MM-ddTHH:mm:ss.fffZ")),
                                  New XElement(ns + "Size", fi.Length)))
            n += 1
        Next
        ' All keys come back in one page with IsTruncated always false and max-keys ignored; S3
        ' returns at most 1000 keys per page.
        root.Add(New XElement(ns + "KeyCount", n), New XElement(ns + "IsTruncated", "false"))
        Return New XDeclaration("1.0", "UTF-8", Nothing).ToString() & root.ToString()
    End Function
End Module
