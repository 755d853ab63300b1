' Finds a running or new spreadsheet application (Excel or a WPS variant, chosen by ProgID) and
' uses it to locate a sheet by a cell rule, read values and addresses, and create, save and open
' workbooks. The application is looked for in a fixed order: the workbook that owns the anchor
' range, then TryGetAnchoredApp, then GetActiveObject over a ProgID list, where a string anchor of
' "wps" moves the WPS ProgIDs to the front. Anchors that are not plain strings are passed through
' ExtractRange and ResolveAnchorRange first. SaveWorkbook moves an existing target file aside and
' puts it back if the save fails. OpenWorkbookByName turns a keyword into a file path and hands it
' to OpenWorkbook, which opens it through OpenWorkbookCore.
Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports VelreDex.FileSystemCOM
Imports VelreDex.ListCOM

Namespace ExcelHelper
    Partial Public Class ExcelHelper
        ''' <summary>
        ''' Makes three passes (0, 1, 2) over the application's workbooks, asking NamePassMatch
        ''' whether each book name fits wb at that pass. The first book in which
        ''' ScanSheetsWithCellRule finds a sheet is returned. A book accepted on an earlier pass is
        ''' therefore scanned before one accepted only later, and a book accepted on several passes
        ''' is scanned again each time.
        ''' </summary>
        Private Function ScanWorkbooksInAppWithRule(ByVal app As Object, ByVal wb As String, ByVal sht As String, ByVal cellAddr As String, ByVal expected As String, ByVal notMatch As Boolean) As Object
            Dim wbs As Object = app.Workbooks
            If wbs Is Nothing Then Return Nothing

            ' The count is read once before the passes, and Workbooks is indexed from 1 to cnt.
            Dim cnt As Integer = CInt(wbs.Count)
            For pass As Integer = 0 To 2
                Dim i As Integer = 1
                Do While i <= cnt
                    Dim book As Object = wbs.Item(i)
                    Dim nm As String = CStr(book.Name)

                    If NamePassMatch(nm, wb, pass) Then
                        Dim hit As Object = ScanSheetsWithCellRule(book, sht, cellAddr, expected, notMatch)
                        If hit IsNot Nothing Then Return hit
                    End If
                    i += 1
                Loop
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' Returns Nothing without touching COM if ParseCellRule rejects cellRule. Otherwise it
        ''' finds an application, then scans either the anchor's or the active workbook (when wb is
        ''' empty) or the workbooks whose names match wb.
        ''' </summary>
        Private Function ResolveSheetCascade(ByVal anchorRange As Object, ByVal wb As String, ByVal sht As String, ByVal cellRule As String) As Object
            Dim cellAddr As String = ""
            Dim expected As String = ""
            Dim notMatch As Boolean = False
            If Not ParseCellRule(cellRule, cellAddr, expected, notMatch) Then Return Nothing
            Dim anchor As Object = ResolveAnchorRange(ExtractRange(anchorRange))

            Dim app As Object = Nothing
            Dim appFromMarshal As Boolean = False
            ' The Finally releases app only when it came from GetActiveObject in this method. An
            ' app reached through the anchor or through TryGetAnchoredApp is not released here.
            Try
                If anchor IsNot Nothing Then
                    ' Errors while walking from the anchor to its sheet, workbook and application
                    ' are swallowed, so the lookup falls through to the next source.
                    Try
                        Dim anchorSheet As Object = GetParentSheet(anchor)
                        If anchorSheet IsNot Nothing Then
                            Dim parentWb As Object = anchorSheet.Parent   ' Workbook
                            If parentWb IsNot Nothing Then app = parentWb.Application
                        End If
                    Catch
                    End Try
                End If

                If app Is Nothing Then
                    Dim anchoredApp As Object = Nothing
                    If TryGetAnchoredApp(anchoredApp) Then app = anchoredApp
                End If

                If app Is Nothing Then
                    Dim anchorHint As String = ""
                    ' Only a string anchor gives a hint. It is trimmed and lower-cased, so " WPS "
                    ' becomes "wps" and the WPS ProgIDs are tried before Excel.
                    If anchorRange IsNot Nothing AndAlso TypeOf anchorRange Is String Then
                        anchorHint = CStr(anchorRange).Trim().ToLower()
                    End If

                    Dim candidates As String() = If(anchorHint = "wps",
                                                    New String() {"ET.Application", "Ket.Application", "KWPS.Application", "Excel.Application"},
                                                    New String() {"Excel.Application", "ET.Application", "Ket.Application", "KWPS.Application"})
                    For Each progId As String In candidates
                        Try
                            app = GetActiveObject(progId)
                            If app IsNot Nothing Then
                                appFromMarshal = True
                                Exit For
                            End If
                        Catch
                        End Try
                    Next
                End If

                If app Is Nothing Then Return Nothing

                ' With no workbook name, only one workbook is scanned: the anchor's own workbook
                ' if it can be read, otherwise the application's ActiveWorkbook. If neither
                ' exists, the result is Nothing.
                If String.IsNullOrEmpty(wb) Then
                    Dim activeWb As Object = Nothing
                    If anchor IsNot Nothing Then
                        Try
                            Dim anchorSheet As Object = GetParentSheet(anchor)
                            If anchorSheet IsNot Nothing Then
                                activeWb = anchorSheet.Parent
                            End If
                        Catch
                        End Try
                    End If
                    If activeWb Is Nothing Then activeWb = app.ActiveWorkbook
                    If activeWb Is Nothing Then Return Nothing
                    Return ScanSheetsWithCellRule(activeWb, sht, cellAddr, expected, notMatch)
                End If

                ' A named workbook is first looked for in the chosen application. Then every
                ' running instance of the four ProgIDs is tried, so a book open in a different
                ' program can still be found. The chosen application may be scanned a second time
                ' here.
                Dim hit As Object = ScanWorkbooksInAppWithRule(app, wb, sht, cellAddr, expected, notMatch)
                If hit IsNot Nothing Then Return hit

                Dim appCandidates As String() = {"ET.Application", "Ket.Application", "KWPS.Application", "Excel.Application"}

                For Each progId As String In appCandidates
                    Dim liveApp As Object = Nothing
                    ' GetActiveObject throws when no instance of the ProgID is running. The Catch
                    ' moves on to the next ProgID, and the Finally releases each instance whether
                    ' or not it produced a hit.
                    Try
                        liveApp = GetActiveObject(progId)
                        hit = ScanWorkbooksInAppWithRule(liveApp, wb, sht, cellAddr, expected, notMatch)
                        If hit IsNot Nothing Then Return hit
                    Catch
                    Finally
                        ReleaseComObject(liveApp)
                    End Try
                Next

                Return Nothing
            Finally
                If appFromMarshal AndAlso app IsNot Nothing Then
                    ReleaseComObject(app)
                End If
            End Try
        End Function

        ''' <summary>
        ''' Resolves the anchor and reads its value through RangeCOM.GetValue with the given
        ''' columns. A missing range or any exception gives Nothing.
        ''' </summary>
        Public Function GetValue(ByVal anchorRange As Object, Optional ByVal columns As Object = Nothing) As Object Implements IExcelHelper.GetValue
            Dim actualRange = ResolveAnchorRange(anchorRange)
            If actualRange Is Nothing Then Return Nothing
            Try
                Dim rangeHelper As New VelreDex.RangeCOM.RangeCOM(actualRange)
                Return rangeHelper.GetValue(columns, False)
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' When wb or sht is given, returns the address of cell A1 on the sheet found by name;
        ''' otherwise returns the address of the anchor range. Every failure returns an empty string
        ''' rather than throwing.
        ''' </summary>
        Public Function GetAddress(Optional ByVal anchorRange As Object = "excel",
                                   Optional ByVal rowAbsolute As Boolean = True,
                                   Optional ByVal columnAbsolute As Boolean = True,
                                   Optional ByVal wb As String = "",
                                   Optional ByVal sht As String = "") As String Implements IExcelHelper.GetAddress
            Dim r As Object = Nothing
            If Not String.IsNullOrEmpty(wb) OrElse Not String.IsNullOrEmpty(sht) Then
                Dim ws As Object = ResolveSheetByName(anchorRange, wb, sht)
                If ws Is Nothing Then Return String.Empty
                Try
                    ' The sheet is released as soon as A1 has been taken from it. The range r is
                    ' still used afterwards for its address.
                    r = ws.Range("A1")
                Finally
                    ReleaseComObject(ws)
                End Try
            Else
                r = ResolveAnchorRange(ExtractRange(anchorRange))
            End If
            If r Is Nothing Then Return String.Empty
            Try
                ' External False gives the address without a workbook or sheet prefix. For cell
                ' A1, both flags True give "$A$1", and rowAbsolute False gives "$A1".
                Dim n = r.Address(rowAbsolute, columnAbsolute, 1, False, Nothing)
                Return CStr(n)
            Catch ex As Exception
                Return String.Empty
            Finally
                ' This releases a sheet's A1 range, or the resolved anchor unless it is the caller's.
                ReleaseResolvedAnchor(r, anchorRange)
            End Try
        End Function

        ''' <summary>
        ''' A Nothing or Missing anchor falls back to the "excel" hint, so optional COM callers get
        ''' the Excel-first ProgID order.
        ''' </summary>
        Public Function CreateWorkbook(Optional ByVal anchorRange As Object = "excel") As Object Implements IExcelHelper.CreateWorkbook
            If anchorRange Is Nothing OrElse TypeOf anchorRange Is Missing Then
                anchorRange = "excel"
            End If

            Dim app As Object = Nothing
            Dim workbooks As Object = Nothing

            Try
                ' A non-string anchor is taken as a range. Its sheet and workbook are released
                ' once the application has been read from them, and any failure here leaves app as
                ' Nothing so the other sources are tried.
                If anchorRange IsNot Nothing AndAlso Not (TypeOf anchorRange Is String) Then
                    anchorRange = ExtractRange(anchorRange)
                    Try
                        Dim ws As Object = GetParentSheet(anchorRange)
                        If ws IsNot Nothing Then
                            Dim wb As Object = ws.Parent
                            If wb IsNot Nothing Then
                                app = wb.Application
                                ReleaseComObject(wb)
                            End If
                            ReleaseComObject(ws)
                        End If
                    Catch ex As Exception
                        app = Nothing
                    End Try
                End If

                If app Is Nothing Then
                    Dim anchoredApp As Object = Nothing
                    If TryGetAnchoredApp(anchoredApp) Then
                        app = anchoredApp
                    End If
                End If

                ' This ProgID list differs from the one in ResolveSheetCascade. It holds three
                ' entries, with "KET.Application" and no KWPS, and "wps" moves KET and ET before
                ' Excel.
                If app Is Nothing Then
                    Dim anchorHint As String = ""
                    If TypeOf anchorRange Is String Then
                        anchorHint = CStr(anchorRange).Trim().ToLower()
                    End If

                    Dim progIds As New List(Of String)()
                    If anchorHint = "wps" Then
                        progIds.AddRange(New String() {"KET.Application", "ET.Application", "Excel.Application"})
                    Else
                        progIds.AddRange(New String() {"Excel.Application", "KET.Application", "ET.Application"})
                    End If

                    Dim seen As New HashSet(Of String)()

                    For Each progId In progIds
                        If seen.Contains(progId) Then Continue For
                        seen.Add(progId)

                        Try
                            app = GetActiveObject(progId)
                            If app IsNot Nothing Then Exit For
                        Catch ex As Exception
                        End Try
                    Next

                    ' If no running instance was found, a new one is started in the same ProgID
                    ' order. GetTypeFromProgID returns Nothing for an unregistered ProgID, and
                    ' that entry is then skipped.
                    If app Is Nothing Then
                        seen.Clear()
                        For Each progId In progIds
                            If seen.Contains(progId) Then Continue For
                            seen.Add(progId)

                            Try
                                Dim t As System.Type = System.Type.GetTypeFromProgID(progId)
                                If t IsNot Nothing Then
                                    app = Activator.CreateInstance(t)
                                    If app IsNot Nothing Then Exit For
                                End If
                            Catch ex As Exception
                            End Try
                        Next
                    End If
                End If

                If app Is Nothing Then Return Nothing

                ' Each UI setting sits in its own Try, so an application that rejects one property
                ' still gets the rest. These settings stay on the application after the method
                ' returns, including DisplayAlerts set to False.
                Try
                    app.Visible = True
                Catch
                End Try

                Try
                    app.WindowState = -4143
                Catch
                End Try

                Try
                    app.ScreenUpdating = True
                Catch
                End Try

                Try
                    app.DisplayAlerts = False
                Catch
                End Try

                workbooks = app.Workbooks
                If workbooks Is Nothing Then Return Nothing

                Dim newWb As Object = Nothing

                ' Workbooks.Add is tried a second time if the first call throws. A second failure
                ' returns Nothing.
                Try
                    newWb = workbooks.Add()
                Catch
                    Try
                        newWb = workbooks.Add()
                    Catch
                        Return Nothing
                    End Try
                End Try

                ' The active window is made visible and the new workbook is activated. Failures in
                ' either step are ignored, and the workbook is still returned.
                If newWb IsNot Nothing Then
                    Try
                        Dim win = app.ActiveWindow
                        If win IsNot Nothing Then
                            win.Visible = True
                            ReleaseComObject(win)
                        End If
                    Catch
                    End Try
                    Try
                        newWb.Activate()
                    Catch
                    End Try
                End If

                Return newWb
            Catch ex As Exception
                Return Nothing
            Finally
                ' Only the Workbooks collection is released. The application is not released here,
                ' even when this method started it.
                If workbooks IsNot Nothing Then
                    ReleaseComObject(workbooks)
                End If
            End Try
        End Function

        Public Function SaveWorkbook(ByVal workbook As Object, Optional ByVal filePath As String = "", Optional ByVal fileFormat As Object = Nothing) As Boolean Implements IExcelHelper.SaveWorkbook
            If workbook Is Nothing Then Return False

            Try
                ' With no path the workbook is saved in place, and the result is True only if Save
                ' does not throw.
                If String.IsNullOrEmpty(filePath) Then
                    Try
                        workbook.Save()
                        Return True
                    Catch ex As Exception
                        Return False
                    End Try
                End If

                ' A missing parent folder is created. A bare file name has no directory part and
                ' skips this step. If CreateDirectory throws, the outer Catch returns False.
                Dim dir As String = System.IO.Path.GetDirectoryName(filePath)
                If Not String.IsNullOrEmpty(dir) AndAlso Not System.IO.Directory.Exists(dir) Then
                    System.IO.Directory.CreateDirectory(dir)
                End If

                ' An existing file is moved aside first so SaveAs does not stop on an overwrite
                ' prompt, and put back if the save fails. If the move fails, SaveAs is still attempted.
                Dim backupPath As String = ""
                If System.IO.File.Exists(filePath) Then
                    Try
                        ' The GUID in "N" format is 32 hex digits without hyphens, so
                        ' "C:\out\a.xlsx" is moved to a name like "C:\out\a.xlsx.<32 hex>.bak"
                        ' that will not clash with another backup.
                        backupPath = filePath & "." & Guid.NewGuid().ToString("N") & ".bak"
                        System.IO.File.Move(filePath, backupPath)
                    Catch ex As Exception
                        backupPath = ""
                    End Try
                End If

                Try
                    If fileFormat IsNot Nothing AndAlso Not (TypeOf fileFormat Is Missing) Then
                        workbook.SaveAs(filePath, CInt(fileFormat))
                    Else
                        workbook.SaveAs(filePath)
                    End If
                Catch ex As Exception
                    ' A format that fails, including one CInt cannot convert, returns False. With
                    ' no format requested, SaveAs is tried once more.
                    If fileFormat IsNot Nothing AndAlso Not (TypeOf fileFormat Is Missing) Then
                        RestoreReplacedFile(backupPath, filePath)
                        Return False
                    End If
                    Try
                        workbook.SaveAs(filePath)
                    Catch ex2 As Exception
                        RestoreReplacedFile(backupPath, filePath)
                        Return False
                    End Try
                End Try

                ' After a successful save the backup is deleted. If the delete fails, the .bak
                ' file is left on disk and the save still counts as a success.
                If Not String.IsNullOrEmpty(backupPath) Then
                    Try
                        System.IO.File.Delete(backupPath)
                    Catch ex As Exception
                    End Try
                End If

                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' An empty backupPath means nothing was moved aside, so there is nothing to restore.
        ''' Otherwise any file written by the failed save is deleted and the backup is moved back.
        ''' Errors are swallowed, so the backup can remain under its .bak name.
        ''' </summary>
        Private Sub RestoreReplacedFile(ByVal backupPath As String, ByVal filePath As String)
            If String.IsNullOrEmpty(backupPath) Then Return
            Try
                If System.IO.File.Exists(filePath) Then System.IO.File.Delete(filePath)
                System.IO.File.Move(backupPath, filePath)
            Catch
            End Try
        End Sub

        ''' <summary>
        ''' Returns the workbook's FullName as a string, or an empty string for Nothing or when
        ''' reading it throws.
        ''' </summary>
        Public Function GetWorkbookPath(ByVal workbook As Object) As String Implements IExcelHelper.GetWorkbookPath
            If workbook Is Nothing Then Return String.Empty

            Try
                Dim path = workbook.FullName
                Return CStr(path)
            Catch ex As Exception
                Return String.Empty
            End Try
        End Function

        ''' <summary>
        ''' Checks that the file exists before OpenWorkbookCore is called, so a bad path returns
        ''' Nothing without looking for an application.
        ''' </summary>
        Public Function OpenWorkbook(ByVal filePath As String, Optional ByVal anchorRange As Object = "excel") As Object Implements IExcelHelper.OpenWorkbook
            If anchorRange Is Nothing OrElse TypeOf anchorRange Is Missing Then
                anchorRange = "excel"
            End If

            If String.IsNullOrEmpty(filePath) Then Return Nothing
            If Not System.IO.File.Exists(filePath) Then Return Nothing

            Return OpenWorkbookCore(filePath, anchorRange)
        End Function

        Public Function OpenWorkbookByName(ByVal keyword As String, Optional ByVal anchorRange As Object = "excel", Optional ByVal searchDir As String = "") As Object Implements IExcelHelper.OpenWorkbookByName
            If anchorRange Is Nothing OrElse TypeOf anchorRange Is Missing Then
                anchorRange = "excel"
            End If

            If String.IsNullOrEmpty(keyword) Then Return Nothing

            ' The search folder defaults to the process's current directory. Trailing slashes are
            ' trimmed, so "C:\data\" becomes "C:\data", while a path made only of slashes trims to
            ' empty and returns Nothing.
            Dim dir = If(String.IsNullOrEmpty(searchDir), System.Environment.CurrentDirectory, searchDir)
            If Not String.IsNullOrEmpty(dir) Then
                dir = dir.TrimEnd("\"c, "/"c)
            End If
            If String.IsNullOrEmpty(dir) OrElse Not System.IO.Directory.Exists(dir) Then Return Nothing

            ' A keyword with no wildcard is wrapped as a substring match. For example, "report"
            ' becomes "*report*", while "*.xlsx" is used as given.
            Dim pattern As String = keyword
            If Not pattern.Contains("*") AndAlso Not pattern.Contains("?") Then
                pattern = "*" & pattern & "*"
            End If

            Dim foundFile As String = ""

            Try
                Dim fsHelper As New FileSystemCOM.FileSystemCOM()
                Dim files As ListCOM.ListCOM = fsHelper.GetFiles(dir, pattern, True, False, Nothing)

                If files IsNot Nothing Then
                    Try
                        Dim cnt = files.Count
                        If cnt > 0 Then
                            ' If reading index 0 throws, index 1 is tried instead. The first item
                            ' read either way becomes the file.
                            Try
                                foundFile = CStr(files(0))
                            Catch ex As Exception
                                Try
                                    foundFile = CStr(files(1))
                                Catch ex2 As Exception
                                End Try
                            End Try
                        End If
                    Catch ex As Exception
                        ' If Count or the indexing above throws, the list is enumerated instead
                        ' and the first non-Nothing item is taken.
                        Dim e = TryCast(files, System.Collections.IEnumerable)
                        If e IsNot Nothing Then
                            For Each item As Object In e
                                If item IsNot Nothing Then
                                    foundFile = CStr(item)
                                    Exit For
                                End If
                            Next
                        End If
                    End Try
                End If
            Catch ex As Exception
            End Try

            ' Fallback when the FileSystemCOM search finds nothing: Directory.GetFiles searches
            ' only the top folder. It takes the first path returned, and .NET does not guarantee
            ' the order of that array.
            If String.IsNullOrEmpty(foundFile) Then
                Try
                    Dim files() As String = System.IO.Directory.GetFiles(dir, pattern)
                    If files.Length > 0 Then
                        foundFile = files(0)
                    End If
                Catch ex As Exception
                End Try
            End If

            If String.IsNullOrEmpty(foundFile) Then Return Nothing
            ' The match is checked again before opening. OpenWorkbook then applies the same anchor
            ' hint.
            If Not System.IO.File.Exists(foundFile) Then Return Nothing

            Return OpenWorkbook(foundFile, anchorRange)
        End Function

    End Class
End Namespace
