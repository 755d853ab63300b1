Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Threading
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates

' PdfPig's first use (PDF text) failed now and then under Mono beside parallel tests ("Method has zero rva"): run alone.
''' <summary>
''' Utilities part: files, forms cache, menus, themes, PDF, push, database, web API and licence, DeepSeek,
''' UKey signer. Each job once through the library's own classes, then the rules and error paths they rest on.
''' </summary>
<Collection("Run alone")>
Public Class UtilityTests

    ' ---------- helpers ----------

    Private Shared Function TempDir() As String
        ' A 32-digit GUID in the folder name gives each call its own empty folder, so tests that
        ' run in parallel or are rerun never see each other's files. The folder is created before
        ' it is returned, so callers can write into it at once.
        Dim d = Path.Combine(Path.GetTempPath(), "velredex-util-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(d)
        Return d
    End Function

    ''' <summary>Small HTTP receiver on 127.0.0.1: records each request body and answers with the given status and text.</summary>
    Private Class Receiver
        Implements IDisposable
        ''' <summary>
        ''' The listener is started in the constructor and stopped in Dispose. Stopping it makes the
        ''' blocked GetContext call throw, and that is how the serving thread's loop ends.
        ''' </summary>
        Private ReadOnly _l As New HttpListener()
        ''' <summary>
        ''' The Url always ends in "/", as HttpListener prefixes require. Tests append a relative
        ''' path such as "in" or "lw" to reach a sub-address of the same listener.
        ''' </summary>
        Public ReadOnly Url As String
        ''' <summary>
        ''' Bodies and Paths are appended together inside one lock on Bodies, so entry i of each
        ''' list belongs to the same request.
        ''' </summary>
        Public ReadOnly Bodies As New List(Of String)
        Public ReadOnly Paths As New List(Of String)
        ''' <summary>
        ''' The answer is read once per request on the serving thread. Setting it before the library
        ''' call under test makes every later request get the new text.
        ''' </summary>
        Public Answer As String = "{""ok"":true}"
        Public Status As Integer = 200

        ''' <summary>
        ''' A port of 0 means a free one is taken from ChromeFixture. The push tests pass a port
        ''' saved earlier in a push profile, so the receiver comes up exactly where queued pushes
        ''' were aimed while nothing was listening.
        ''' </summary>
        Public Sub New(Optional port As Integer = 0)
            If port = 0 Then port = ChromeFixture.FreePort()
            Url = "http://127.0.0.1:" & port & "/"
            _l.Prefixes.Add(Url)
            _l.Start()
            ' The thread is a background thread, so a test that ends without disposing cannot keep
            ' the process alive. The loop serves one request at a time, so Bodies keeps the order
            ' in which requests arrived.
            Dim t As New Thread(Sub()
                                    While _l.IsListening
                                        Try
                                            ' This blocks until a request comes. After Stop it
                                            ' throws, and the Catch below ends the thread.
                                            Dim ctx = _l.GetContext()
                                            ' The body is read in full and recorded before any
                                            ' answer is written. A client that waits for its
                                            ' response will therefore find its body already in
                                            ' Bodies when its call returns, and the assertions
                                            ' rely on that.
                                            Using r As New StreamReader(ctx.Request.InputStream, Encoding.UTF8)
                                                SyncLock Bodies
                                                    Bodies.Add(r.ReadToEnd())
                                                    Paths.Add(ctx.Request.Url.AbsolutePath)
                                                End SyncLock
                                            End Using
                                            ' The answer text is sent as UTF-8 bytes under the
                                            ' chosen status. Close sends the response and ends
                                            ' that exchange, so the client's call can return.
                                            Dim b = Encoding.UTF8.GetBytes(Answer)
                                            ctx.Response.StatusCode = Status
                                            ctx.Response.OutputStream.Write(b, 0, b.Length)
                                            ctx.Response.Close()
                                        Catch
                                            ' Any exception, not only the one raised after Stop,
                                            ' ends the thread. After a failed request, later
                                            ' requests are no longer answered.
                                            Return
                                        End Try
                                    End While
                                End Sub) With {.IsBackground = True}
            t.Start()
        End Sub

        ''' <summary>
        ''' Stop comes before Close, and errors from both are swallowed. Disposing at the end of a
        ''' Using block therefore cannot hide the assertion failure that caused the exit.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            Try
                _l.Stop()
                _l.Close()
            Catch
            End Try
        End Sub
    End Class

    ''' <summary>
    ''' Builds a PDF with one page per given string and returns the path, so a call can be used
    ''' inline as an argument. It uses iTextSharp's default page size.
    ''' </summary>
    Private Shared Function MakePdf(path As String, ParamArray pages As String()) As String
        Using fs As New FileStream(path, FileMode.Create)
            Dim doc As New iTextSharp.text.Document()
            iTextSharp.text.pdf.PdfWriter.GetInstance(doc, fs)
            doc.Open()
            For i = 0 To pages.Length - 1
                ' A new page is started before each text except the first, so n strings give n
                ' pages. For example, ("Alpha page one", "Alpha page two") gives two pages.
                If i > 0 Then doc.NewPage()
                doc.Add(New iTextSharp.text.Paragraph(pages(i)))
            Next
            ' The document is closed while the FileStream is still open, so the finished PDF is
            ' written out before the stream is disposed. Reversing the order would leave an
            ' incomplete file.
            doc.Close()
        End Using
        Return path
    End Function

    ''' <summary>Stands for a UserForm Frame (its TypeName is "Frame"), holding the given controls.</summary>
    Public Class Frame
        Public Property Name As String
        ''' <summary>
        ''' The list can hold nested Frame objects, which lets a test build a tree of frames for
        ''' FindEx to walk.
        ''' </summary>
        Public Property Controls As New List(Of Object)
    End Class

    ''' <summary>
    ''' Runs the body on a new single-threaded-apartment thread, as WinForms controls need, and
    ''' waits for it with Join. An exception is caught there and thrown again on the caller's
    ''' thread, with the original kept as the inner exception, so the test runner sees the failure.
    ''' </summary>
    Private Shared Sub RunSta(body As Action)
        Dim err As Exception = Nothing
        Dim t As New Thread(Sub()
                                Try
                                    body()
                                Catch ex As Exception
                                    err = ex
                                End Try
                            End Sub)
        t.SetApartmentState(ApartmentState.STA)
        t.Start()
        t.Join()
        If err IsNot Nothing Then Throw New Exception(err.Message, err)
    End Sub

    ' ---------- files ----------

    <Fact>
    Public Sub Files_SplitFileCutsSourceIntoOverlappingParts()
        Dim d = TempDir()
        Dim src = Path.Combine(d, "Big.vb")
        ' The file has 250 numbered lines, so the first and last parts can be checked by their
        ' first and last text.
        File.WriteAllLines(src, Enumerable.Range(1, 250).Select(Function(i) "line " & i))
        Dim fso As New FileSystemCOM.FileSystemCOM()
        Dim parts = fso.SplitFile(src, "", Path.Combine(d, "out"), 10, 100)
        Assert.True(parts.Count >= 3, "parts: " & parts.Count)
        ' The parts are read in file-name order, so this relies on part names sorting in the order
        ' the parts were cut.
        Dim texts = Directory.GetFiles(Path.Combine(d, "out")).OrderBy(Function(f) f).Select(Function(f) File.ReadAllText(f)).ToList()
        Assert.StartsWith("line 1", texts(0).TrimStart())
        Assert.Contains("line 250", texts.Last())
    End Sub

    <Fact>
    Public Sub Files_RenameFilesChangesMatchingNamesOnly()
        Dim d = TempDir()
        File.WriteAllText(Path.Combine(d, "a.vb"), "x")
        File.WriteAllText(Path.Combine(d, "b.cs"), "y")
        Dim fso As New FileSystemCOM.FileSystemCOM()
        ' Only a.vb is expected to change its extension. b.cs has to stay as it is.
        fso.RenameFiles(d)
        Assert.True(File.Exists(Path.Combine(d, "a.txt")))
        Assert.True(File.Exists(Path.Combine(d, "b.cs")))
    End Sub

    <Fact>
    Public Sub Files_SelfCheck()
        Dim root = TempDir()
        ' The variable is process-wide and is set before the self-check runs, so the check's Main
        ' reads this temp root.
        Environment.SetEnvironmentVariable("VELREDEX_TEST_ROOT", root)
        SelfCheck.AssertNoFail(SelfCheck.RunMain(AddressOf TestMode.TestFsoData.main))
    End Sub

    ' ---------- themes, menus, forms cache ----------

    <Fact>
    Public Sub Themes_SelfCheck()
        SelfCheck.AssertNoFail(SelfCheck.RunMain(AddressOf TestMode.TestThemeMgr.Main))
    End Sub

    <SkippableFact>
    Public Sub Menus_SelfCheck()
        ' Tests that build real WinForms controls are skipped when no X display is set, instead of
        ' failing.
        Skip.If(String.IsNullOrEmpty(Environment.GetEnvironmentVariable("DISPLAY")), "MenuCOM needs a display: run under xvfb-run")
        Dim output As String = ""
        ' The captured output variable is written on the STA thread. It is read only after
        ' RunSta's Join has returned.
        RunSta(Sub() output = SelfCheck.RunMain(AddressOf TestMode.TestMenuCom.Main))
        SelfCheck.AssertNoFail(output)
    End Sub

    <SkippableFact>
    Public Sub FormsCache_FindsControlsOfAFormByTagNameAndType()
        Skip.If(String.IsNullOrEmpty(Environment.GetEnvironmentVariable("DISPLAY")), "WinForms controls need a display: run under xvfb-run")
        RunSta(Sub()
                   Using f As New System.Windows.Forms.Form()
                       f.Controls.Add(New System.Windows.Forms.CheckBox() With {.Name = "chkA", .Tag = "下载单据类型", .Checked = True})
                       f.Controls.Add(New System.Windows.Forms.CheckBox() With {.Name = "chkB", .Tag = "其他"})
                       f.Controls.Add(New System.Windows.Forms.Button() With {.Name = "btnOk", .Tag = "下载单据类型确定"})
                       Dim cache As New FormControlCache.FormControlCache()
                       Assert.True(cache.BuildCache(f))
                       Assert.Equal(3, CInt(cache.GetStats()("TotalCount")))
                       ' Two controls are expected. chkA's tag equals the search text and btnOk's
                       ' tag begins with it, so tag lookup is not an exact-match lookup. chkB's
                       ' tag "其他" does not count.
                       Assert.Equal(2, cache.GetByTag("下载单据类型").Count)
                       Assert.Equal(1, cache.GetByName("btnOk").Count)
                       Assert.Equal(2, cache.GetByType("CheckBox").Count)
                   End Using
               End Sub)
    End Sub

    <Fact>
    Public Sub FormsCache_FindExSearchesInsideFramesThatFailTheFilter()
        Dim inner As New Frame() With {.Name = "fraInner"}
        inner.Controls.Add(New Frame() With {.Name = "txtNo"})
        Dim outer As New Frame() With {.Name = "fraOuter"}
        outer.Controls.Add(inner)
        ' Neither frame has the name txtNo, yet the search still goes down through both of them
        ' and finds the nested control once.
        Dim found = New FormControlCache.FormControlCache().FindEx(outer, "", True, name_:="txtNo")
        Assert.Equal(1, found.Count)
    End Sub

    ''' <summary>Stands for a UserForm ListBox: SetListBoxList writes its List.</summary>
    Public Class ListBox
        ''' <summary>
        ''' SetListBoxList assigns the range's values here. The test then reads them back as a
        ''' two-dimensional array.
        ''' </summary>
        Public Property List As Object
        Public Sub Clear()
        End Sub
    End Class

    <Fact>
    Public Sub FormsCache_ListBoxListTakesTheValuesOfAWorksheetRange()
        ' The workbook is made by late binding. The Finally closes it without saving, so a failed
        ' assertion leaves no open workbook.
        Dim wb As Object = CreateObject("Excel.Application").Workbooks.Add()
        Try
            Dim rg As Object = wb.Worksheets(1).Range("A1:A2")
            rg.Value = New Object(,) {{"CQ"}, {"CD"}}
            Dim lb As New ListBox()
            ' The two cells A1:A2 give the count 2. In the resulting List, row index 1, column 0
            ' holds the second cell, "CD", so indexes are zero-based.
            Assert.Equal(2, New FormControlCache.FormControlCache().SetListBoxList(lb, rg))
            Assert.Equal("CD", CStr(CType(lb.List, Object(,))(1, 0)))
        Finally
            wb.Close(False)
        End Try
    End Sub

    <SkippableFact>
    Public Sub Menus_OutputGridSelectAllOnAShownList()
        Skip.If(String.IsNullOrEmpty(Environment.GetEnvironmentVariable("DISPLAY")), "WinForms controls need a display: run under xvfb-run")
        RunSta(Sub()
                   Using f As New System.Windows.Forms.Form()
                       ' VirtualMode means the ListView draws rows from the list bound by LvBind.
                       ' Menu commands therefore change that same List(Of String()) in place.
                       Dim lv As New System.Windows.Forms.ListView() With {.View = System.Windows.Forms.View.Details, .VirtualMode = True}
                       lv.Columns.Add("A") : lv.Columns.Add("B")
                       f.Controls.Add(lv)
                       f.Show()
                       Dim rows As New List(Of String()) From {New String() {"1", "x"}, New String() {"2", "y"}, New String() {"3", "z"}}
                       Dim menu As New MenuCOM.MenuCOM()
                       Assert.True(menu.LvBind(lv, rows))
                       menu.LvMenu(lv, "op", "全选")
                       Assert.Equal(3, lv.SelectedIndices.Count)
                       ' The middle row has Nothing in its second cell. The summary below has to
                       ' count this row without adding anything for it.
                       Dim gaps As New List(Of String()) From {New String() {"A", "1"}, New String() {"A", Nothing}, New String() {"B", "2"}}
                       Assert.True(menu.LvBind(lv, gaps)) : menu.LvMenu(lv, "op", "分类汇总:1")   ' group summary over an empty cell
                       ' Worked through: group A holds "1" and an empty cell, giving the subtotal
                       ' "A 小计" with sum 1 over 2 rows. B gives sum 2 over 1 row, and "总计" gives 3
                       ' over 3. The Nothing cell appears as "" in "A,".
                       Assert.Equal("A,1|A,|A 小计,1,2|B,2|B 小计,2,1|总计,3,3", String.Join("|", gaps.Select(Function(r) String.Join(",", r))))
                   End Using
               End Sub)
    End Sub

    <SkippableFact>
    Public Sub Menus_OutputGridMoveToTopKeepsOnlyTheMovedRowsSelected()
        Skip.If(String.IsNullOrEmpty(Environment.GetEnvironmentVariable("DISPLAY")), "WinForms controls need a display: run under xvfb-run")
        RunSta(Sub()
                   Using f As New System.Windows.Forms.Form()
                       Dim lv As New System.Windows.Forms.ListView() With {.View = System.Windows.Forms.View.Details, .VirtualMode = True}
                       lv.Columns.Add("A")
                       f.Controls.Add(lv)
                       f.Show()
                       Dim rows As New List(Of String()) From {New String() {"1"}, New String() {"2"}, New String() {"3"}, New String() {"4"}}
                       Dim menu As New MenuCOM.MenuCOM()
                       Assert.True(menu.LvBind(lv, rows))
                       ' Only row index 2, the value "3", is selected before the move.
                       lv.SelectedIndices.Add(2)
                       menu.LvMenu(lv, "op", "移动至首行")
                       Assert.Equal("3,1,2,4", String.Join(",", rows.Select(Function(r) r(0))))
                       ' After the move the moved row sits at index 0 and is the only selected
                       ' index, so the selection follows the row rather than staying at index 2.
                       Assert.Equal({0}, lv.SelectedIndices.Cast(Of Integer)().ToArray())
                   End Using
               End Sub)
    End Sub

    <SkippableFact>
    Public Sub Menus_OutputGridShiftMovesAdjacentSelectedRowsAsOneBlock()
        Skip.If(String.IsNullOrEmpty(Environment.GetEnvironmentVariable("DISPLAY")), "WinForms controls need a display: run under xvfb-run")
        RunSta(Sub()
                   Using f As New System.Windows.Forms.Form()
                       Dim lv As New System.Windows.Forms.ListView() With {.View = System.Windows.Forms.View.Details, .VirtualMode = True}
                       lv.Columns.Add("A")
                       f.Controls.Add(lv)
                       f.Show()
                       Dim rows As New List(Of String()) From {New String() {"1"}, New String() {"2"}, New String() {"3"}, New String() {"4"}}
                       Dim menu As New MenuCOM.MenuCOM()
                       Assert.True(menu.LvBind(lv, rows))
                       ' The adjacent rows "2" and "3" are selected, at indexes 1 and 2.
                       lv.SelectedIndices.Add(1) : lv.SelectedIndices.Add(2)
                       menu.LvMenu(lv, "op", "选中项上移")
                       ' Both rows move up together past "1", giving 2,3,1,4, instead of each row
                       ' moving separately.
                       Assert.Equal("2,3,1,4", String.Join(",", rows.Select(Function(r) r(0))))
                       menu.LvMenu(lv, "op", "选中项下移")
                       ' The move down restores 1,2,3,4, which can happen only if the selection
                       ' followed the block to indexes 0 and 1 after the move up.
                       Assert.Equal("1,2,3,4", String.Join(",", rows.Select(Function(r) r(0))))
                   End Using
               End Sub)
    End Sub

    ' ---------- PDF ----------

    <Fact>
    Public Sub Pdf_MergeSplitWatermarkExtract()
        Dim d = TempDir()
        Dim a = MakePdf(Path.Combine(d, "a.pdf"), "Alpha page one", "Alpha page two")
        Dim b = MakePdf(Path.Combine(d, "b.pdf"), "Bravo page")
        Dim pdf As New PdfHelper.PdfHelper()
        Dim merged = Path.Combine(d, "merged.pdf")
        Assert.True(pdf.MergePdfs(merged, New String() {a, b}))
        ' a has 2 pages and b has 1, so the merge gives 3 pages in input order.
        Assert.Equal(3, pdf.GetPageCount(merged))

        Dim parts = pdf.SplitPdf(merged, Path.Combine(d, "split"), "2-3")
        ' The range "2-3" gives one output file per page, so parts(0) holds page 2, the second
        ' page of a.
        Assert.Equal(2, parts.Count)
        Assert.Equal("Alpha page two", CStr(pdf.ExtractText(CStr(parts(0)))(0)).Trim())

        Assert.True(pdf.AddTextWatermarkSimple(merged, "WMARK"))
        ' The watermark is stamped into merged itself, and the page count must stay at 3.
        Dim text = pdf.ExtractText(merged)
        Assert.Equal(3, text.Count)
        Assert.Contains("Bravo page", CStr(text(2)))
        ' Spaces and line feeds are removed before the search, because text extracted from a
        ' turned watermark can come back split across them.
        Assert.Contains("WMARK", CStr(text(0)).Replace(" ", "").Replace(vbLf, ""))
    End Sub

    <Fact>
    Public Sub Pdf_MissingInputIsRefusedBeforeAnyOutput()
        Dim d = TempDir()
        Dim pdf As New PdfHelper.PdfHelper()
        Dim outPath = Path.Combine(d, "m.pdf")
        ' The first input exists and the second does not. The call has to throw
        ' FileNotFoundException and must create no output file.
        Assert.Throws(Of FileNotFoundException)(Function() pdf.MergePdfs(outPath, New String() {MakePdf(Path.Combine(d, "a.pdf"), "x"), Path.Combine(d, "none.pdf")}))
        Assert.False(File.Exists(outPath))
    End Sub

    <Fact>
    Public Sub Pdf_SetMetadataUpdatesOnlyTheGivenEntries()
        Dim d = TempDir()
        Dim a = MakePdf(Path.Combine(d, "a.pdf"), "x")
        Dim pdf As New PdfHelper.PdfHelper()
        Dim m1 As New DictionaryCOM.DictionaryCOM()
        m1.Add("Title", "报关单", False)
        Assert.True(pdf.SetMetadata(a, m1))
        Dim m2 As New DictionaryCOM.DictionaryCOM()
        m2.Add("Author", "VelreDex", False)
        ' The second call carries only Author. Title from the first call has to survive it, so
        ' entries not given keep their old values.
        Assert.True(pdf.SetMetadata(a, m2))
        Dim meta = pdf.GetMetadata(a)
        Assert.Equal("报关单", CStr(meta("Title")))
        Assert.Equal("VelreDex", CStr(meta("Author")))
    End Sub

    ' ---------- push ----------

    <Fact>
    Public Sub Push_SendsToReceiverAndQueuesWhenItIsDown()
        ' Nothing listens on this port yet, so the first push cannot be delivered.
        Dim port = ChromeFixture.FreePort()
        ' A fresh profile name per run keeps the pending counts of this test apart from those of
        ' other runs.
        Dim profile = "t" & Guid.NewGuid().ToString("N")
        Dim push As New PushCOM.PushCOM()
        Assert.True(push.SavePushConfig(profile, "http://127.0.0.1:" & port & "/in", "{}"))
        ' The random entryId makes each run's message new to the duplicate check.
        Dim json = "{""entryId"":""" & Guid.NewGuid().ToString("N") & """,""v"":1}"

        ' receiver down: the push fails and waits in the queue
        Dim r1 = Newtonsoft.Json.Linq.JObject.Parse(push.PushJson(json, profile))
        Assert.False(CBool(r1("success")))
        Assert.Equal(1, push.PendingCount(profile))

        ' receiver up: the retry delivers it and empties the queue; a second push is a duplicate
        Using rcv As New Receiver(port)
            ' RetryPending is called with the pushId reported by the failed push, and this time
            ' the receiver is listening on the saved port.
            Dim r2 = Newtonsoft.Json.Linq.JObject.Parse(push.RetryPending(CStr(r1("pushId"))))
            Assert.True(CBool(r2("success")), r2.ToString())
            Assert.Equal(0, push.PendingCount(profile))
            Assert.Equal(json, rcv.Bodies.Single())
            push.PushJson(json, profile)
            ' The repeated push must not reach the receiver at all, so it is stopped before any
            ' HTTP request is sent.
            Assert.Single(rcv.Bodies)
        End Using
        push.DeletePushConfig(profile)
    End Sub

    <Fact>
    Public Sub Push_BatchSendsEveryItemOfAList()
        Using rcv As New Receiver()
            Dim profile = "t" & Guid.NewGuid().ToString("N")
            Dim push As New PushCOM.PushCOM()
            ' rcv.Url ends with "/", so the saved address ends in "/in".
            push.SavePushConfig(profile, rcv.Url & "in", "{}")
            Dim items As New ListCOM.ListCOM()
            items.Add("{""entryId"":""" & Guid.NewGuid().ToString("N") & """}")
            items.Add("{""entryId"":""" & Guid.NewGuid().ToString("N") & """}")
            Dim r = Newtonsoft.Json.Linq.JObject.Parse(push.PushJsonBatch(items, profile))
            ' For a batch, success is a count of delivered items, not a flag.
            Assert.Equal(2, CInt(r("success")))
            ' Since the receiver serves one request at a time, the bodies arrive in list order.
            Assert.Equal({CStr(items(0)), CStr(items(1))}, rcv.Bodies.ToArray())
            push.DeletePushConfig(profile)
        End Using
    End Sub

    <Fact>
    Public Sub Push_RetryAllPendingDeliversWhatWaitsInTheQueue()
        Dim port = ChromeFixture.FreePort()
        Dim profile = "t" & Guid.NewGuid().ToString("N")
        Dim push As New PushCOM.PushCOM()
        push.SavePushConfig(profile, "http://127.0.0.1:" & port & "/in", "{}")
        Dim json = "{""entryId"":""" & Guid.NewGuid().ToString("N") & """}"
        ' receiver down: a document number holding a path separator can't be written to the queue, so it is not reported queued
        Assert.False(CBool(Newtonsoft.Json.Linq.JObject.Parse(push.PushJson("{""entryId"":""HG/" & Guid.NewGuid().ToString("N") & """}", profile))("queued")))
        push.PushJson(json, profile)
        Using rcv As New Receiver(port)
            push.RetryAllPending()
            ' Only the second push was queued, so retrying everything delivers exactly that one
            ' body and leaves the profile's queue empty.
            Assert.Equal(json, rcv.Bodies.Single())
            Assert.Equal(0, push.PendingCount(profile))
        End Using
        push.DeletePushConfig(profile)
    End Sub

    ' ---------- database ----------

    Private Shared ReadOnly MySqlSocket As String =
        If(Environment.GetEnvironmentVariable("VELREDEX_TEST_MYSQL"), "Server=/run/mysqld/mysqld.sock;Protocol=unix;Uid=root;SslMode=None")

    ' The library's write policy refuses CREATE, so the test database and its log table are made directly;
    ' db is then connected to it, and the connection string is returned.
    Private Shared Function LogTableDatabase(db As DatebaseCOM.DatabaseCOM) As String
        ' The first connection has no database, which tests whether the server can be reached at
        ' all. Skip.IfNot only works in tests marked SkippableFact, as both callers are.
        Skip.IfNot(db.ConnectToDB(MySqlSocket), "MariaDB not reachable (" & MySqlSocket & "): " & db.LastError)
        Dim cs = MySqlSocket & ";Database=velredex_util_test"
        ' "IF NOT EXISTS" lets reruns reuse the database and table, so rows from earlier runs
        ' remain. The tests therefore filter by a fresh marker.
        MySql.Data.MySqlClient.MySqlHelper.ExecuteNonQuery(MySqlSocket, "CREATE DATABASE IF NOT EXISTS velredex_util_test")
        MySql.Data.MySqlClient.MySqlHelper.ExecuteNonQuery(cs, "CREATE TABLE IF NOT EXISTS accesslog (id INT AUTO_INCREMENT PRIMARY KEY, 网卡地址 VARCHAR(64), 备注 VARCHAR(200))")
        Assert.True(db.ConnectToDB(cs), db.LastError)
        Return cs
    End Function

    <SkippableFact>
    Public Sub Database_WritesAccessLogAndReadsItBack()
        Dim db As New DatebaseCOM.DatabaseCOM()
        Dim cs = LogTableDatabase(db)
        ' A new GUID marker picks out only the rows this run inserts.
        Dim mark = Guid.NewGuid().ToString("N")
        Assert.Equal(1, db.ExecuteNonQuery("INSERT INTO accesslog (网卡地址, 备注) VALUES ('AA', '" & mark & "')"))
        Dim rows = db.ExecuteQueryAsList("SELECT 网卡地址, 备注 FROM accesslog WHERE 备注 = '" & mark & "'")
        Assert.Equal(1, rows.Count)
        ' Each row comes back as a DictionaryCOM keyed by column name, including Chinese column
        ' names.
        Assert.Equal("AA", CStr(CType(rows(0), DictionaryCOM.DictionaryCOM)("网卡地址")))
        Assert.True(db.ConnectToDB(cs))
        ' Passing True gives a String(,) whose row 0 holds the column names and whose later rows
        ' hold the values, as the two assertions below check.
        Dim arr = CType(db.ExecuteQuery("SELECT 备注 FROM accesslog WHERE 备注 = '" & mark & "'", True), String(,))
        Assert.Equal("备注", arr(0, 0))
        Assert.Equal(mark, arr(1, 0))
    End Sub

    <Fact>
    Public Sub Database_WritesOutsideLogTablesAreRefused()
        Dim db As New DatebaseCOM.DatabaseCOM()
        Assert.True(db.CheckNetworkAndConditions("SELECT * FROM param"))
        ' Inserts into write_checking and updates on accesslog are let through.
        Assert.True(db.CheckNetworkAndConditions("insert into write_checking (a) values (1)"))
        Assert.True(db.CheckNetworkAndConditions("UPDATE accesslog SET a = 1"))
        Assert.False(db.CheckNetworkAndConditions("DELETE FROM param"))
        ' Leading blanks and lower case do not get this write on mac past the check.
        Assert.False(db.CheckNetworkAndConditions("  update mac set a = 1"))
    End Sub

    ' ---------- web API and licence ----------

    <Fact>
    Public Sub WebApi_GetRecordPostsCrudQueryAndParsesAnswer()
        Using rcv As New Receiver()
            rcv.Answer = "{""id"":""7"",""参数值"":""abc""}"
            ' The base address has no trailing slash, yet the request lands on "/lw/CRUD.php", so
            ' the client adds "/CRUD.php" itself.
            Dim client As New VelreDex.WebApiClient(rcv.Url & "lw")
            Dim cond As New DictionaryCOM.DictionaryCOM()
            cond.Add("参数名称", "k1", False)
            Dim rec = client.GetRecord("param", cond, "参数值", 1)
            Assert.Equal("abc", CStr(rec("参数值")))
            Assert.Equal("/lw/CRUD.php", rcv.Paths.Single())
            ' The form body arrives percent-encoded. Decoding it lets the Chinese condition key be
            ' matched as plain text, for example conditions[参数名称]=k1.
            Dim body = Uri.UnescapeDataString(rcv.Bodies.Single())
            Assert.Contains("mode=2", body)
            Assert.Contains("table=param", body)
            Assert.Contains("conditions[参数名称]=k1", body)
        End Using
    End Sub

    <Fact>
    Public Sub Licence_UnreachableServerRefusesEveryCheck()
        Dim api As New ApiHelper.ApiHelper()
        ' The port is free, so nothing answers there.
        api.Init("http://127.0.0.1:" & ChromeFixture.FreePort() & "/lw/", "昕熙报关助手")
        Assert.False(api.CheckLicenseFast("昕熙报关助手", 0, 0, True, True))
        Assert.Contains("授权验证未通过", api.GetLastError())
        ' The full status check reports is_valid as False, and EnsureValidated fails too.
        Dim status = api.CheckLicenseStatus("昕熙报关助手", True, True, True)
        Assert.False(CBool(status("is_valid")))
        Assert.False(api.EnsureValidated())
    End Sub

    <Fact>
    Public Sub Licence_RefusalStopsEveryGuardedCall()
        Using rcv As New Receiver()
            ' The receiver answers every request with this refusal text, licence checks included.
            rcv.Answer = "1.1 未授权 异常"
            Dim api As New ApiHelper.ApiHelper()
            api.Init(rcv.Url & "lw/", "加工贸易软件")
            Assert.False(api.CheckLicenseFast("加工贸易软件", 0, 0, True, True))
            Dim sentBefore = rcv.Bodies.Count
            ' Each guarded call then answers with its own refusal value: an "_ERROR_:" string, an
            ' empty list, -2, an empty string, or a message entry.
            Assert.Equal("_ERROR_:授权验证未通过", CStr(api.QuerySql("SELECT 1", New DictionaryCOM.DictionaryCOM())(0)))
            Assert.Equal(0, CType(api.DbOp("mac", "查"), ListCOM.ListCOM).Count)
            Assert.Equal(-2, api.ExecuteNonQuery("DELETE FROM mac"))
            Assert.Equal("", api.GetCriticalParam("CRUD签名密钥"))
            Assert.Equal("授权验证未通过", CStr(api.GetSwFields(10, 1, False, "加工贸易软件")("message")))
            ' nothing but licence checks reached the server: no CRUD request went out
            Assert.DoesNotContain(rcv.Paths, Function(p) p.EndsWith("CRUD.php"))
        End Using
    End Sub

    <Fact>
    Public Sub Licence_EnvCheckReportsTheRefusal()
        Dim api As New ApiHelper.ApiHelper()
        ' EnvCheck runs without Init. Its report still has numbered sections, and the refusal
        ' appears in the result section.
        Dim report = api.EnvCheck("昕熙小助理", Nothing, 0, False)
        Assert.Contains("3、验证结果：", report)
        Assert.Contains("授权验证未通过", report)
        Assert.Contains("4、问题汇总：", report)
    End Sub

    <Fact>
    Public Sub Version_IsAtLeastComparesNumerically()
        Dim vm As New VelreDex.VersionManager()
        Dim cur = New Version(vm.GetCurrentVersion())
        ' The current major.minor taken from GetCurrentVersion must count as reached. New Version
        ' throws if that text does not parse.
        Assert.True(vm.IsAtLeast(cur.Major & "." & cur.Minor))
        Assert.False(vm.IsAtLeast((cur.Major + 1).ToString()))
        ' A version string that does not parse, such as "1.x", counts as not reached rather than
        ' throwing.
        Assert.False(vm.IsAtLeast("1.x"))
    End Sub

    ' ---------- DeepSeek ----------

    <Fact>
    Public Sub DeepSeek_ChatKeepsHistoryAcrossRounds()
        Using server As New HostStubs.DeepSeek.ChatApiServer()
            Dim ai As New DeepSeekHelper.DeepSeekHelper()
            ' The first argument is empty and a key is given, so the chat stub at BaseUrl is used
            ' directly.
            Assert.True(ai.Init("", "test-key", server.BaseUrl))
            ai.SetSystemPrompt("你是助手")
            Dim r1 = ai.Chat("你好")
            Assert.Equal("ok", CStr(r1("status")))
            ' The stub numbers each answer by the questions it was sent, so "第1问：你好" shows that
            ' one question went out.
            Assert.Equal("第1问：你好", CStr(r1("content")))
            Dim r2 = ai.Chat("再见")
            Assert.Equal("第2问：再见", CStr(r2("content")))
            ' The count is in rounds: two chats give 2.
            Assert.Equal(2, ai.GetHistoryCount())
            ' The system prompt goes first in every request.
            Assert.Equal("system", CStr(server.LastRequest("messages")(0)("role")))
        End Using
    End Sub

    <Fact>
    Public Sub DeepSeek_HistoryIsTrimmedAndRolledBack()
        Using server As New HostStubs.DeepSeek.ChatApiServer()
            Dim ai As New DeepSeekHelper.DeepSeekHelper()
            Assert.True(ai.Init("", "test-key", server.BaseUrl))
            ai.SetMaxHistoryRounds(1)
            ai.Chat("你好")
            ' With a limit of 1 round, the second request carried only "再见", so the stub numbers
            ' it 1. The first round was dropped before sending.
            Assert.Equal("第1问：再见", CStr(ai.Chat("再见")("content")))
            Assert.Equal(1, ai.GetHistoryCount())
            ' Removing the last exchange takes out the one remaining round, so the count falls
            ' from 1 to 0.
            ai.RemoveLastExchange()
            Assert.Equal(0, ai.GetHistoryCount())
        End Using
    End Sub

    <Fact>
    Public Sub DeepSeek_WithoutKeyTheLicensedLookupRefuses()
        Dim ai As New DeepSeekHelper.DeepSeekHelper()
        ' No key is given and the lookup address has no listener, so Init fails. The error names
        ' the missing setting deepseek_api_key.
        Assert.False(ai.Init("昕熙报关助手", "", "http://127.0.0.1:" & ChromeFixture.FreePort() & "/"))
        Assert.Contains("deepseek_api_key", ai.GetLastError())
        ' After a failed Init, Chat answers with status "error" instead of throwing.
        Assert.Equal("error", CStr(ai.Chat("x")("status")))
    End Sub

    ' ---------- UKey signer ----------

    <Fact>
    Public Sub Signer_GenerateAndSignPutsVerifiableSignatureInDecSign()
        Dim msg As New DecMessageCOM()
        msg.SetHeadField("I_E_FLAG", "I")
        msg.SetHeadField("AGENT_CODE", "1234567890")
        msg.SetHeadField("TRADE_CO", "0987654321")
        msg.SetHeadField("TRADE_MODE", "0110")
        ' AddListItem takes the column names and the values as parallel arrays of equal length.
        Assert.True(msg.AddListItem(New String() {"G_NO", "CODE_TS", "G_NAME"}, New String() {"1", "8471300000", "笔记本电脑"}), msg.LastError)
        Dim signer As New DecUKeySigner()
        Assert.True(signer.Initialize(), signer.LastError)
        ' The PIN is read from UKEY_PIN when set, otherwise from the default in the code.
        Dim xml = msg.GenerateAndSign(signer, If(Environment.GetEnvironmentVariable("UKEY_PIN"), "12345678"))
        Assert.False(String.IsNullOrEmpty(xml), msg.LastError)

        Dim doc As New Xml.XmlDocument()
        doc.LoadXml(xml)
        Dim ns As New Xml.XmlNamespaceManager(doc.NameTable)
        ' The prefix d is bound to the message's namespace, since XPath cannot match
        ' default-namespace elements without a prefix.
        ns.AddNamespace("d", "http://www.chinaport.gov.cn/dec")
        Assert.Equal("C", doc.SelectSingleNode("//d:DecSign/d:OperType", ns).InnerText)
        Dim info = CType(signer.GetCertificateInfo(), Dictionary(Of String, String))
        ' The ICCode written into DecSign has to equal the one in the signer's certificate.
        Assert.Equal(info("ICCode"), doc.SelectSingleNode("//d:DecSign/d:ICCode", ns).InnerText)

        ' SHA1withRSA over the core fields joined by "|" and the signing time (the same second as SignDate or the one before)
        Dim key = CreateObject("HaiKeyCOM.HaiKey")
        key.SelectKey(0)
        ' The certificate is read straight from the key, apart from the signer, so the check does
        ' not rest on the signer's own account of its key.
        Dim cert As New X509Certificate2(CType(key.GetCertificate(0), Byte()))
        Dim sig = Convert.FromBase64String(doc.SelectSingleNode("//d:DecSign/d:Sign", ns).InnerText)
        Dim signDate = Date.ParseExact(doc.SelectSingleNode("//d:DecSign/d:SignDate", ns).InnerText, "yyyyMMddHHmmss", Nothing)
        Dim rsa = CType(cert.PublicKey.Key, RSACryptoServiceProvider)
        ' For a SignDate of second s, the strings for s, s-1 and s-2 are each tried. The empty
        ' slots between the bars are part of the signed text, and any change in them changes the
        ' hash.
        Dim ok = {0, -1, -2}.Any(Function(s) rsa.VerifyData(Encoding.UTF8.GetBytes("||I|1234567890|0987654321|0110||" & signDate.AddSeconds(s).ToString("yyyyMMddHHmmss")), "SHA1", sig))
        Assert.True(ok)
    End Sub

    <Fact>
    Public Sub Signer_WrongPinSignsNothing()
        Dim signer As New DecUKeySigner()
        ' Vendor 2 is chosen explicitly here instead of through Initialize.
        Assert.True(signer.InitializeWithVendor(2), signer.LastError)
        Assert.False(signer.VerifyPin("wrong-pin"))
        Assert.Contains("PIN码验证失败", signer.LastError)
        ' After a failed PIN, signing returns an empty string.
        Assert.Equal("", signer.SignDecXml("<a/>"))
        ' The right PIN still works after one wrong attempt.
        Assert.True(signer.VerifyPin(If(Environment.GetEnvironmentVariable("UKEY_PIN"), "12345678")))
    End Sub


    ' ---------- rules and error paths ----------

    <SkippableFact>
    Public Sub DataEditor_ReopensAfterCloseAndARepeatedKeyKeepsOneRow()
        Skip.If(String.IsNullOrEmpty(Environment.GetEnvironmentVariable("DISPLAY")), "WinForms controls need a display: run under xvfb-run")
        RunSta(Sub()
                   Using f As New DataEditorForm()
                       Dim d As New DictionaryCOM.DictionaryCOM()
                       d.Add("城市", "上海", False)
                       f.LoadDictionaryCOM(d)
                       f.ShowModeless()
                       ' Buttons are found by their caption, and First throws if no button has
                       ' that text.
                       Dim click = Sub(t As String) f.Controls.OfType(Of System.Windows.Forms.Button)().First(Function(b) b.Text = t).PerformClick()
                       click("关闭窗体")
                       ' After the close button, the same form object can be shown again and is
                       ' visible.
                       f.ShowModeless()
                       Assert.True(f.Visible)
                       Dim boxes = f.Controls.OfType(Of System.Windows.Forms.TextBox)().ToArray()
                       ' boxes(0) and boxes(1) are taken in the form's control order as the key
                       ' box and the value box. 城市 is already loaded with 上海 and is added here
                       ' again.
                       boxes(0).Text = "城市" : boxes(1).Text = "北京" : click("添加新项")
                       boxes(0).Text = "区" : click("添加新项")
                       boxes(0).Text = "城市" : boxes(1).Text = "广州" : click("修改当前项")
                       ' The results hold one row, and 城市 ends as 广州 from the last change.
                       Assert.Equal(1, CType(f.GetResultListCOM(), ListCOM.ListCOM).Count)
                       Assert.Equal("广州", CStr(CType(f.GetResultDictionaryCOM(), DictionaryCOM.DictionaryCOM)("城市")))
                   End Using
               End Sub)
    End Sub

    <SkippableFact>
    Public Sub Database_QueryInsideATransactionKeepsItAndDropIsRefused()
        Dim db As New DatebaseCOM.DatabaseCOM()
        LogTableDatabase(db)
        Dim mark = Guid.NewGuid().ToString("N")
        db.BeginTransaction()
        ' The insert runs inside the transaction begun above.
        Assert.Equal(1, db.ExecuteNonQuery("INSERT INTO accesslog (备注) VALUES ('" & mark & "')"))
        ' The query sees the uncommitted row and keeps the transaction open, so the next insert
        ' joins it as well.
        Assert.Equal(1, db.ExecuteQueryAsList("SELECT 备注 FROM accesslog WHERE 备注 = '" & mark & "'").Count)
        Assert.Equal(1, db.ExecuteNonQuery("INSERT INTO accesslog (备注) VALUES ('" & mark & "')"))
        db.RollbackTransaction()
        ' The rollback removes both inserts, so the marker finds no rows.
        Assert.Equal(0, db.ExecuteQueryAsList("SELECT 备注 FROM accesslog WHERE 备注 = '" & mark & "'").Count)
        Assert.False(db.CheckNetworkAndConditions("DROP TABLE param"))
        ' The log table's name appearing inside a string literal does not let an update on param
        ' pass.
        Assert.False(db.CheckNetworkAndConditions("UPDATE param SET 备注 = 'accesslog'"))
    End Sub

    <Fact>
    Public Sub DecMessage_ReadsOneBasedSheetArraysAndDeclaresUtf8()
        Dim m As New DecMessageCOM()
        ' Lower bounds of 1 in both dimensions copy the shape of Excel's Range.Value arrays, which
        ' the reader has to accept. Each row holds a field name and its value.
        Dim head = Array.CreateInstance(GetType(Object), {2, 2}, {1, 1})
        head.SetValue("I_E_FLAG", 1, 1) : head.SetValue("I", 1, 2) : head.SetValue("TRADE_MODE", 2, 1) : head.SetValue("0110", 2, 2)
        Assert.True(m.SetHeadFromArray(head), m.LastError)
        Dim goods = Array.CreateInstance(GetType(Object), {2, 2}, {1, 1})
        goods.SetValue("G_NO", 1, 1) : goods.SetValue("CODE_TS", 1, 2) : goods.SetValue("1", 2, 1) : goods.SetValue("8471300000", 2, 2)
        ' Row 1 holds the column names, so the one data row gives a count of 1.
        Assert.Equal(1, m.AddListsFromArray(goods))
        Dim xml = m.GenerateImportXml()
        ' The declaration has to say utf-8 in lower case, with double quotes, at the very start of
        ' the XML.
        Assert.StartsWith("<?xml version=""1.0"" encoding=""utf-8""?>", xml)
        Assert.Contains(">0110<", xml)
        Assert.Contains(">8471300000<", xml)
    End Sub

    <Fact>
    Public Sub Files_RenameSizeAndMoveKeepTheRightFilesAndBytes()
        Dim d = TempDir()
        File.WriteAllText(Path.Combine(d, "a.txt"), "A")
        ' The name b_a.txt ends in "a.txt" and has a later write time. It has to stay untouched by
        ' the rename of a.txt.
        File.WriteAllText(Path.Combine(d, "b_a.txt"), "B")
        File.SetLastWriteTime(Path.Combine(d, "b_a.txt"), Date.Now.AddMinutes(1))
        Dim fso As New FileSystemCOM.FileSystemCOM()
        fso.FsoOp(Path.Combine(d, "a.txt"), "rename", "c.txt")
        Assert.Equal("A", File.ReadAllText(Path.Combine(d, "c.txt")))
        Assert.Equal("B", File.ReadAllText(Path.Combine(d, "b_a.txt")))

        Directory.CreateDirectory(Path.Combine(d, "x", "y"))
        ' New Byte(9) is 10 bytes, since the VB bound is the upper index. With the 5 bytes in y,
        ' the recursive size is 10 + 5 = 15.
        File.WriteAllBytes(Path.Combine(d, "x", "1.bin"), New Byte(9) {})
        File.WriteAllBytes(Path.Combine(d, "x", "y", "2.bin"), New Byte(4) {})
        Assert.Equal(15L, CLng(fso.FsoOp(d, "size:folders,recursive")))

        ' Moving a file into the folder it is already in has to throw and leave c.txt and its text
        ' in place.
        Assert.ThrowsAny(Of Exception)(Sub() fso.MoveFilesToFolder(New String() {"c.txt"}, d, d))
        Assert.Equal("A", File.ReadAllText(Path.Combine(d, "c.txt")))
    End Sub

    <Fact>
    Public Sub DeepSeek_ChatWithFileKeepsOnlyTheQuestionInHistory()
        Using server As New HostStubs.DeepSeek.ChatApiServer()
            Dim ai As New DeepSeekHelper.DeepSeekHelper()
            Assert.True(ai.Init("", "test-key", server.BaseUrl))
            Dim txt = Path.Combine(TempDir(), "a.txt")
            File.WriteAllText(txt, "文件正文")
            Assert.Equal("ok", CStr(ai.ChatWithFile(txt, "总结")("status")))
            ai.Chat("再见")
            ' No system prompt was set, so messages(0) is the first stored question. It keeps the
            ' file name marker and the question, not the file text "文件正文".
            Assert.Equal("[已提供文件：a.txt] 总结", CStr(server.LastRequest("messages")(0)("content")))
        End Using
    End Sub

    <SkippableFact>
    Public Sub FormsCache_ToggleWithoutTagOrMarkerKeepsTheText()
        Skip.If(String.IsNullOrEmpty(Environment.GetEnvironmentVariable("DISPLAY")), "WinForms controls need a display: run under xvfb-run")
        RunSta(Sub()
                   Dim cache As New FormControlCache.FormControlCache()
                   ' A label with neither a tag nor a marker reads as not toggled.
                   Assert.False(cache.GetToggleState(New System.Windows.Forms.Label() With {.Text = "同意"}))
                   Dim lbl As New System.Windows.Forms.Label() With {.Text = "同意", .Tag = "复选"}
                   Assert.True(cache.ToggleControl(lbl, True))
                   ' With the tag "复选", turning the label on puts "√" in front of its text.
                   Assert.Equal("√同意", lbl.Text)
               End Sub)
    End Sub

    <SkippableFact>
    Public Sub CustomsFilter_ListViewFillsOnlyTheSpaceBetweenThePanels()
        Skip.If(String.IsNullOrEmpty(Environment.GetEnvironmentVariable("DISPLAY")), "WinForms controls need a display: run under xvfb-run")
        RunSta(Sub()
                   Using f As New Global.VelreDex.Forms.Customs.CustomsFilterForm()
                       f.ShowModeless()
                       Dim lv = f.Controls.OfType(Of System.Windows.Forms.ListView)().Single()
                       ' The list has to start exactly at x 320, y 72 once the form is shown.
                       Assert.Equal(New System.Drawing.Point(320, 72), lv.Location)
                       f.CloseForm()
                   End Using
               End Sub)
    End Sub

    <SkippableFact>
    Public Sub CustomsFilter_StatisticsShowEveryColumnAndANewLoadForgetsTheirHeaders()
        Skip.If(String.IsNullOrEmpty(Environment.GetEnvironmentVariable("DISPLAY")), "WinForms controls need a display: run under xvfb-run")
        RunSta(Sub()
                   Using f As New Global.VelreDex.Forms.Customs.CustomsFilterForm()
                       f.LoadFromArray(New Object(,) {{"姓名", "城市", "数量"}, {"张三", "上海", "3"}})
                       f.ShowModeless()
                       ' The column numbers are 1-based, so "1,3" means 姓名 and 数量.
                       f.SetDefaultColumns("1,3")                         ' the user shows 姓名 and 数量 only
                       f.ApplyStatistics("2", "3", "|", False, False)
                       Dim stats = Flat(f.ExportToArray(True)) : f.ResetColumns()
                       ' Grouping by column 2 with column 3 summed shows the hidden 城市 values as
                       ' group keys. Flat reads row by row, so the header 分类Key,记录数,数量 comes
                       ' before 上海,1,3.
                       Assert.Equal("分类Key,记录数,数量,上海,1,3", stats)
                       f.ApplyStatistics("2", "3", "|", False, False) : f.ApplyStatistics("2", "3", "|", False, False) : f.ApplyFilter()   ' pressed twice, then back to the rows
                       ' After statistics are pressed twice and the filter is applied, the rows
                       ' come back with all three columns.
                       Assert.Equal("姓名,城市,数量,张三,上海,3", Flat(f.ExportToArray(True)))
                       f.LoadFromArray(New Object(,) {{"单号", "金额"}, {"A1", "9"}})
                       f.Controls.OfType(Of System.Windows.Forms.ListView)().Single().SelectedIndices.Add(0)
                       ' After the new load, the selected raw row is keyed by the new header 单号,
                       ' so no statistics headers are carried over.
                       Assert.Equal("A1", CStr(CType(f.GetSelectedRawRow(), DictionaryCOM.DictionaryCOM)("单号")))
                       f.CloseForm()
                   End Using
               End Sub)
    End Sub

    <Fact>
    Public Sub Pdf_WatermarksLandCentredAndOnALandscapePage()
        Dim d = TempDir()
        Dim pdf As New PdfHelper.PdfHelper()
        ' a centred text watermark: the middle of its turned baseline is the middle of the page
        Dim a = MakePdf(Path.Combine(d, "a.pdf"), "x")
        Assert.True(pdf.AddTextWatermarkSimple(a, "WMARK"))
        Using doc = UglyToad.PdfPig.PdfDocument.Open(a)
            Dim pg = doc.GetPage(1)
            ' Only letters whose baseline rises belong to the turned watermark. The page's own
            ' horizontal "x" is left out.
            Dim wm = pg.Letters.Where(Function(l) l.EndBaseLine.Y > l.StartBaseLine.Y).ToList()
            Assert.Equal("WMARK", String.Concat(wm.Select(Function(l) l.Value)))
            ' The middle of the line from the first letter's start to the last letter's end must
            ' lie within 2 points of the page centre in both x and y.
            Assert.InRange((wm.First().StartBaseLine.X + wm.Last().EndBaseLine.X) / 2, pg.Width / 2 - 2, pg.Width / 2 + 2)
            Assert.InRange((wm.First().StartBaseLine.Y + wm.Last().EndBaseLine.Y) / 2, pg.Height / 2 - 2, pg.Height / 2 + 2)
        End Using
        ' a logo on a landscape page, turned by 90 degrees when no options are given, stays on the page
        Dim land = Path.Combine(d, "land.pdf")
        Using fs As New FileStream(land, FileMode.Create)
            ' A 842 by 595 point page is a landscape page, wider than it is tall.
            Dim doc As New iTextSharp.text.Document(New iTextSharp.text.Rectangle(842, 595))
            iTextSharp.text.pdf.PdfWriter.GetInstance(doc, fs)
            doc.Open()
            doc.Add(New iTextSharp.text.Paragraph("x"))
            doc.Close()
        End Using
        Assert.True(pdf.AddPdfWatermark(land, MakePdf(Path.Combine(d, "logo.pdf"), "LOGO")))
        Using doc = UglyToad.PdfPig.PdfDocument.Open(land)
            Dim pg = doc.GetPage(1)
            ' "LOG".Contains keeps the letters L, O and G, so "LOGO" gives 4 letters, and the
            ' page's "x" is not counted.
            Dim logo = pg.Letters.Where(Function(l) "LOG".Contains(l.Value)).ToList()
            Assert.Equal(4, logo.Count)
            Assert.All(logo, Sub(l) Assert.InRange(l.StartBaseLine.X, 0, pg.Width))
        End Using
    End Sub

    <Fact>
    Public Sub Pdf_BatchWatermarkStampsEachSourceOfAWildcardChain()
        Dim d = TempDir()
        Dim pdf As New PdfHelper.PdfHelper()
        Dim a = MakePdf(Path.Combine(d, "a.pdf"), "Alpha")
        MakePdf(Path.Combine(d, "b1.pdf"), "Bravo")
        MakePdf(Path.Combine(d, "b2.pdf"), "Charlie")
        Dim opts As New DictionaryCOM.DictionaryCOM()
        opts.Add("OutputPath", Path.Combine(d, "out.pdf"), False)
        ' "*.pdf" follows a's folder and adds a no second time; with no output folder every source is stamped in place
        Dim done = pdf.AddPdfWatermarkBatch(a & ",*.pdf", MakePdf(Path.Combine(TempDir(), "logo.pdf"), "LOGO"), opts)
        Assert.Equal(3, done.Count)
        For Each f In {"a.pdf", "b1.pdf", "b2.pdf"}
            Assert.Contains("LOGO", CStr(pdf.ExtractText(Path.Combine(d, f))(0)))
        Next
        ' Although OutputPath is set, no file of that name is written for this batch.
        Assert.False(File.Exists(Path.Combine(d, "out.pdf")))
    End Sub

    <Fact>
    Public Sub WebApi_ATopLevelArrayAnswerGivesItsRecords()
        Using rcv As New Receiver()
            rcv.Answer = "[{""id"":""1""},{""id"":""2""}]"
            Dim client As New VelreDex.WebApiClient(rcv.Url & "lw")
            ' A plain JSON array answer, with no wrapping object, is turned into one DictionaryCOM
            ' per element.
            Dim rows = client.GetRecords("param", Nothing)
            Assert.Equal(2, rows.Count)
            Assert.Equal("2", CStr(CType(rows(1), DictionaryCOM.DictionaryCOM)("id")))
        End Using
    End Sub

    <Fact>
    Public Sub WebApi_AServerThatNeverAnswersFailsAfterTheGivenTimeout()
        ' connections are taken but never answered
        Dim silent As New Sockets.TcpListener(IPAddress.Loopback, 0)
        silent.Start()
        Try
            Dim client As New VelreDex.WebApiClient("http://127.0.0.1:" & CType(silent.LocalEndpoint, IPEndPoint).Port & "/lw", 1000)
            Dim t0 = Date.Now
            ' The call ends with status "error" instead of throwing or hanging.
            Assert.Equal("error", CStr(client.GetRecord("param", Nothing)("status")))
            ' The upper bound of 20 seconds leaves room for a slow machine while still failing a
            ' call that waits with no limit.
            Assert.InRange((Date.Now - t0).TotalSeconds, 0, 20)
        Finally
            silent.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub Themes_StorageOnASheetTheWorkbookLacksWritesNothingOnTheAnchorSheet()
        Dim wb As Object = New HostStubs.Excel.Application().Workbooks.Add()
        Try
            Dim sheet As Object = wb.Worksheets(1)
            Dim tm As New ThemeManager.ThemeManager()
            ' The anchor is A1 of the only sheet. The first argument is Nothing and the second is
            ' empty.
            tm.Init(Nothing, "", sheet.Range("A1"))
            ' The workbook has no sheet named 数据源, so storage setup fails, and A3 below the anchor
            ' has to stay empty.
            Assert.False(tm.InitStorage("数据源", "主题设置"))
            Assert.Null(sheet.Range("A3").Value)
        Finally
            wb.Close(False)
        End Try
    End Sub

End Class
