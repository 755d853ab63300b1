' Stand-in for the Excel host program (COM ProgId "Excel.Application"): the object-model members the library calls late-bound, with workbooks held in memory
' and read from / written to .xlsx files by Workbooks.Open and Save/SaveAs.
Imports System.Globalization
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports Ox = DocumentFormat.OpenXml
Imports Xl = DocumentFormat.OpenXml.Spreadsheet

Namespace HostStubs.Excel

    ''' <summary>
    ''' Excel.Application. Excel runs once per process here: every instance (VB CreateObject makes a new
    ''' one each call) is a handle onto the same shared state, as every attach reaches the one running Excel.
    ''' </summary>
    <ComVisible(True)>
    <ProgId("Excel.Application")>
    Public Class Application
        Friend Shared ReadOnly Lock As New Object()
        Friend Shared ReadOnly Books As New List(Of Workbook)
        Friend Shared ActiveBook As Workbook
        Friend Shared SelectionRange As Range
        Friend Shared ActiveCellRange As Range
        Friend Shared ClipboardRange As Range
        Friend Shared ClipboardCut As Boolean
        Friend Shared BookCounter As Integer

        Public Shared ReadOnly Property Running As New Application()

        ''' <summary>As Excel opens the files named on its command line, the stand-in opens at start the workbooks named in
        ''' EXCEL_WORKBOOKS (paths separated as in PATH); one it cannot open is reported and skipped, as Excel does.</summary>
        Shared Sub New()
            For Each f In If(Environment.GetEnvironmentVariable("EXCEL_WORKBOOKS"), "").Split({IO.Path.PathSeparator}, StringSplitOptions.RemoveEmptyEntries)
                Try
                    Call New Workbooks().Open(f)
                Catch ex As Exception
                    Console.Error.WriteLine("Excel: " & ex.Message)
                End Try
            Next
        End Sub

        Public ReadOnly Property Name As String = "Microsoft Excel"
        Public ReadOnly Property Version As String = "16.0"
        ''' <summary>
        ''' These settings are only stored and read back: changing Calculation, ScreenUpdating,
        ''' Visible or the others has no further effect here, whereas in Excel they control
        ''' recalculation, screen redrawing and the application window.
        ''' </summary>
        Private Shared ReadOnly Settings As New Dictionary(Of String, Object) From {
            {"ScreenUpdating", True}, {"DisplayAlerts", True}, {"EnableEvents", True}, {"Calculation", -4105},
            {"Visible", True}, {"WindowState", -4143}, {"ReferenceStyle", 1}}

        Public Property ScreenUpdating As Boolean
            Get
                Return CBool(Settings("ScreenUpdating"))
            End Get
            Set(value As Boolean)
                Settings("ScreenUpdating") = value
            End Set
        End Property

        Public Property DisplayAlerts As Boolean
            Get
                Return CBool(Settings("DisplayAlerts"))
            End Get
            Set(value As Boolean)
                Settings("DisplayAlerts") = value
            End Set
        End Property

        Public Property EnableEvents As Boolean
            Get
                Return CBool(Settings("EnableEvents"))
            End Get
            Set(value As Boolean)
                Settings("EnableEvents") = value
            End Set
        End Property

        Public Property Calculation As Integer
            Get
                Return CInt(Settings("Calculation"))
            End Get
            Set(value As Integer)
                Settings("Calculation") = value
            End Set
        End Property

        Public Property Visible As Boolean
            Get
                Return CBool(Settings("Visible"))
            End Get
            Set(value As Boolean)
                Settings("Visible") = value
            End Set
        End Property

        Public Property WindowState As Integer
            Get
                Return CInt(Settings("WindowState"))
            End Get
            Set(value As Integer)
                Settings("WindowState") = value
            End Set
        End Property

        ''' <summary>Never busy: there is no cell-edit mode here.</summary>
        Public ReadOnly Property Ready As Boolean = True

        ''' <summary>1 = xlA1, -4150 = xlR1C1.</summary>
        Public Property ReferenceStyle As Integer
            Get
                Return CInt(Settings("ReferenceStyle"))
            End Get
            Set(value As Integer)
                Settings("ReferenceStyle") = value
            End Set
        End Property

        Public ReadOnly Property Application As Application
            Get
                Return Running
            End Get
        End Property

        Public ReadOnly Property Parent As Application
            Get
                Return Running
            End Get
        End Property

        Public ReadOnly Property Workbooks(Optional index As Object = Nothing) As Object
            Get
                Dim c As New Workbooks()
                If index Is Nothing Then Return c
                Return c.Item(index)
            End Get
        End Property

        Public ReadOnly Property ActiveWorkbook As Workbook
            Get
                SyncLock Lock
                    If ActiveBook IsNot Nothing AndAlso Books.Contains(ActiveBook) Then Return ActiveBook
                    Return If(Books.Count > 0, Books(Books.Count - 1), Nothing)
                End SyncLock
            End Get
        End Property

        Public ReadOnly Property ActiveSheet As Worksheet
            Get
                Dim wb = ActiveWorkbook
                Return If(wb Is Nothing, Nothing, wb.ActiveSheet)
            End Get
        End Property

        Public ReadOnly Property Worksheets(Optional index As Object = Nothing) As Object
            Get
                Dim wb = ActiveWorkbook
                If wb Is Nothing Then Throw New COMException("没有活动工作簿")
                Return wb.Worksheets(index)
            End Get
        End Property

        ''' <summary>The selection of the active sheet (its A1 when nothing was selected there).</summary>
        Public ReadOnly Property Selection As Object
            Get
                Dim ws = ActiveSheet
                If ws Is Nothing Then Return Nothing
                If SelectionRange IsNot Nothing AndAlso SelectionRange.Sheet Is ws Then Return SelectionRange
                Return ws.Range("A1")
            End Get
        End Property

        Public ReadOnly Property ActiveCell As Range
            Get
                Dim ws = ActiveSheet
                If ws Is Nothing Then Return Nothing
                If ActiveCellRange IsNot Nothing AndAlso ActiveCellRange.Sheet Is ws Then Return ActiveCellRange
                Dim sel = TryCast(Selection, Range)
                Return If(sel Is Nothing, Nothing, sel.Cells(1, 1))
            End Get
        End Property

        Public ReadOnly Property Range(cell1 As Object, Optional cell2 As Object = Nothing) As Range
            Get
                Dim ws = ActiveSheet
                If ws Is Nothing Then Throw New COMException("没有活动工作表")
                Return ws.Range(cell1, cell2)
            End Get
        End Property

        Public ReadOnly Property Cells(Optional row As Object = Nothing, Optional column As Object = Nothing) As Range
            Get
                Return ActiveSheet.Cells(row, column)
            End Get
        End Property

        ''' <summary>
        ''' Here Union accepts a single range and silently skips any argument that is not a Range,
        ''' whereas Excel's Union requires at least two range arguments.
        ''' </summary>
        Public Function Union(ParamArray ranges As Object()) As Range
            Dim first As Range = Nothing
            Dim areas As New List(Of Area)
            For Each o In ranges
                Dim r = TryCast(o, Range)
                If r Is Nothing Then Continue For
                If first Is Nothing Then first = r
                If r.Sheet IsNot first.Sheet Then Throw New COMException("Union 的区域必须在同一工作表")
                areas.AddRange(r.AreaList)
            Next
            If first Is Nothing Then Throw New COMException("Union 需要区域参数")
            Return New Range(first.Sheet, areas)
        End Function

        ''' <summary>
        ''' No check is made that the ranges lie on one sheet, so areas on different sheets are
        ''' intersected by position and the result is placed on the first range's sheet, whereas
        ''' Excel raises an error for ranges on different sheets.
        ''' </summary>
        Public Function Intersect(ParamArray ranges As Object()) As Range
            Dim cur As List(Of Area) = Nothing
            Dim sheet As Worksheet = Nothing
            For Each o In ranges
                Dim r = TryCast(o, Range)
                If r Is Nothing Then Continue For
                If cur Is Nothing Then
                    cur = New List(Of Area)(r.AreaList) : sheet = r.Sheet
                    Continue For
                End If
                Dim nxt As New List(Of Area)
                For Each a In cur
                    For Each b In r.AreaList
                        Dim x = a.Intersect(b)
                        If x IsNot Nothing Then nxt.Add(x)
                    Next
                Next
                cur = nxt
            Next
            If cur Is Nothing OrElse cur.Count = 0 Then Return Nothing
            Return New Range(sheet, cur)
        End Function

        ''' <summary>Selects Reference (a Range, or an address on the active sheet), activating its sheet.</summary>
        Public Sub [Goto](Optional Reference As Object = Nothing, Optional Scroll As Object = Nothing)
            Dim r As Range = If(TypeOf Reference Is Range, DirectCast(Reference, Range), ActiveSheet.Range(CStr(Reference)))
            r.Select()
        End Sub

        ''' <summary>
        ''' The body is empty: nothing is recalculated, because formulas are held only as text and
        ''' never evaluated here, unlike Excel's Calculate.
        ''' </summary>
        Public Sub Calculate()
        End Sub

        Public Function Run(ParamArray args As Object()) As Object
            ' This always fails, whereas Excel runs the named macro with the given arguments.
            Throw New COMException("无法运行宏：此宿主没有 VBA 工程")
        End Function

        Friend Shared Function NewBookName() As String
            BookCounter += 1
            Return "Book" & BookCounter
        End Function
    End Class

    ''' <summary>Application.Workbooks.</summary>
    Public Class Workbooks
        Implements IEnumerable

        Public ReadOnly Property Application As Application
            Get
                Return Application.Running
            End Get
        End Property

        Public ReadOnly Property Parent As Application
            Get
                Return Application.Running
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                SyncLock Application.Lock
                    Return Application.Books.Count
                End SyncLock
            End Get
        End Property

        Default Public ReadOnly Property Item(index As Object) As Workbook
            Get
                SyncLock Application.Lock
                    If TypeOf index Is String Then
                        Dim n = CStr(index)
                        For Each b In Application.Books
                            If String.Equals(b.Name, n, StringComparison.OrdinalIgnoreCase) OrElse
                               String.Equals(IO.Path.GetFileNameWithoutExtension(b.Name), n, StringComparison.OrdinalIgnoreCase) Then Return b
                        Next
                        Throw New COMException("下标越界：没有工作簿 " & n)
                    End If
                    Dim i = CInt(index)
                    If i < 1 OrElse i > Application.Books.Count Then Throw New COMException("下标越界")
                    Return Application.Books(i - 1)
                End SyncLock
            End Get
        End Property

        ''' <summary>A new workbook (BookN, one sheet "Sheet1") that becomes the active workbook. The optional Template is
        ''' taken as a parameter array so that callers passing no argument list at all (reflection) also reach it.</summary>
        Public Function Add(ParamArray Template As Object()) As Workbook
            ' Template is ignored and the new workbook always gets the single sheet Sheet1,
            ' whereas Excel builds the workbook from a template file or a sheet-type constant when
            ' Template is given.
            SyncLock Application.Lock
                Dim wb As New Workbook(Application.NewBookName())
                wb.AddSheet("Sheet1", Nothing, Nothing)
                Application.Books.Add(wb)
                Application.ActiveBook = wb
                Return wb
            End SyncLock
        End Function

        ''' <summary>
        ''' A path that names an open workbook (by full name or file name) activates it; else the .xlsx file is read
        ''' into a new workbook that becomes the active one; a missing file fails as in Excel.
        ''' </summary>
        Public Function Open(Filename As String, Optional UpdateLinks As Object = Nothing, Optional [ReadOnly] As Object = Nothing,
                             Optional Format As Object = Nothing, Optional Password As Object = Nothing) As Workbook
            ' UpdateLinks, ReadOnly, Format and Password are ignored, and Workbook.ReadOnly is
            ' always False, whereas Excel honours them, for example opening the file read-only
            ' when ReadOnly is True.
            SyncLock Application.Lock
                Dim shortName As String = IO.Path.GetFileName(Filename.Replace("\"c, "/"c))
                For Each b In Application.Books
                    If String.Equals(b.FullName, Filename, StringComparison.OrdinalIgnoreCase) OrElse
                       String.Equals(b.Name, shortName, StringComparison.OrdinalIgnoreCase) Then
                        Application.ActiveBook = b
                        Return b
                    End If
                Next
            End SyncLock
            If Not IO.File.Exists(Filename) Then Throw New COMException("找不到文件 " & Filename)
            Dim wb = Workbook.ReadFile(IO.Path.GetFullPath(Filename))
            SyncLock Application.Lock
                Application.Books.Add(wb)
                Application.ActiveBook = wb
            End SyncLock
            Return wb
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            SyncLock Application.Lock
                Return New List(Of Workbook)(Application.Books).GetEnumerator()
            End SyncLock
        End Function
    End Class

    ''' <summary>A workbook held in memory.</summary>
    Public Class Workbook
        Private _name As String
        Friend ReadOnly SheetList As New List(Of Worksheet)
        Friend ActiveWs As Worksheet
        Friend ReadOnly NameMap As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Private _path As String = ""

        Friend Sub New(name As String)
            _name = name
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return _name
            End Get
        End Property

        Public ReadOnly Property FullName As String
            Get
                Return If(_path = "", _name, IO.Path.Combine(_path, _name))
            End Get
        End Property

        Public ReadOnly Property [ReadOnly] As Boolean = False

        Public ReadOnly Property Application As Application
            Get
                Return Application.Running
            End Get
        End Property

        Public ReadOnly Property Parent As Application
            Get
                Return Application.Running
            End Get
        End Property

        Public ReadOnly Property Worksheets(Optional index As Object = Nothing) As Object
            Get
                Dim c As New Sheets(Me)
                If index Is Nothing Then Return c
                Return c.Item(index)
            End Get
        End Property

        Public ReadOnly Property ActiveSheet As Worksheet
            Get
                If ActiveWs IsNot Nothing AndAlso SheetList.Contains(ActiveWs) Then Return ActiveWs
                Return If(SheetList.Count > 0, SheetList(0), Nothing)
            End Get
        End Property

        Public ReadOnly Property Names As Names
            Get
                Return New Names(Me)
            End Get
        End Property

        Public Sub Activate()
            SyncLock Application.Lock
                Application.ActiveBook = Me
            End SyncLock
        End Sub

        ''' <summary>Writes the workbook to its file (a workbook never saved has none yet).</summary>
        Public Sub Save()
            If _path <> "" Then WriteFile()
        End Sub

        ''' <summary>Renames the workbook after the file name (relative to the current folder) and writes it there as .xlsx.</summary>
        Public Sub SaveAs(Optional Filename As Object = Nothing, Optional FileFormat As Object = Nothing, Optional Password As Object = Nothing,
                          Optional WriteResPassword As Object = Nothing, Optional ReadOnlyRecommended As Object = Nothing, Optional CreateBackup As Object = Nothing)
            If Filename Is Nothing OrElse TypeOf Filename Is Reflection.Missing Then Return
            ' FileFormat, Password and the other options are ignored, so the file is always
            ' written as .xlsx whatever its extension, whereas Excel writes the format that
            ' FileFormat names.
            Dim f As String = IO.Path.GetFullPath(CStr(Filename).Replace("\"c, "/"c))
            _name = IO.Path.GetFileName(f)
            _path = IO.Path.GetDirectoryName(f)
            WriteFile()
        End Sub

        ''' <summary>Reads an .xlsx file into a new workbook: its sheets, cell values, active sheet and the selection on it.
        ''' The file format is left to the DocumentFormat.OpenXml package.</summary>
        Friend Shared Function ReadFile(fullPath As String) As Workbook
            Dim wb As New Workbook(IO.Path.GetFileName(fullPath)) With {._path = IO.Path.GetDirectoryName(fullPath)}
            Using doc = Ox.Packaging.SpreadsheetDocument.Open(fullPath, False)
                Dim wbPart = doc.WorkbookPart
                Dim strings As New List(Of String)
                If wbPart.SharedStringTablePart IsNot Nothing Then strings.AddRange(wbPart.SharedStringTablePart.SharedStringTable.Elements(Of Xl.SharedStringItem)().Select(Function(i) i.InnerText))
                Dim parts As New List(Of Ox.Packaging.WorksheetPart)
                For Each sh In wbPart.Workbook.Sheets.Elements(Of Xl.Sheet)()
                    Dim ws = wb.AddSheet(sh.Name.Value, Nothing, Nothing)
                    Dim part = CType(wbPart.GetPartById(sh.Id.Value), Ox.Packaging.WorksheetPart)
                    parts.Add(part)
                    For Each c In part.Worksheet.Descendants(Of Xl.Cell)()
                        If c.CellValue Is Nothing AndAlso c.InlineString Is Nothing Then Continue For
                        Dim a = Worksheet.ParsePart(c.CellReference.Value)
                        ' Only the cached value of a formula cell is read, not the formula itself.
                        ' Number formats, column widths, merges, comments and defined names in the
                        ' file are not read either, unlike Excel.
                        Dim text = If(c.CellValue Is Nothing, "", c.CellValue.Text)
                        Dim v As Object
                        Select Case If(c.DataType Is Nothing, "n", c.DataType.InnerText)
                            Case "s" : v = strings(CInt(text))
                            Case "inlineStr" : v = c.InlineString.InnerText
                            Case "b" : v = text = "1"
                            ' Number formats are not read, so a date cell comes back as its serial
                            ' number (a Double) rather than as a Date, as Excel would return it.
                            Case "n" : v = Double.Parse(text, CultureInfo.InvariantCulture)
                            Case Else : v = text
                        End Select
                        ws.EnsureCell(a.R1, a.C1).Value = v
                    Next
                Next
                Dim view = If(wbPart.Workbook.BookViews Is Nothing, Nothing, wbPart.Workbook.BookViews.GetFirstChild(Of Xl.WorkbookView)())
                Dim tab = If(view Is Nothing OrElse view.ActiveTab Is Nothing, 0, CInt(view.ActiveTab.Value))
                wb.ActiveWs = wb.SheetList(Math.Min(tab, wb.SheetList.Count - 1))
                Dim sel = parts(wb.SheetList.IndexOf(wb.ActiveWs)).Worksheet.Descendants(Of Xl.Selection)().LastOrDefault()
                If sel IsNot Nothing AndAlso sel.SequenceOfReferences IsNot Nothing Then
                    Application.SelectionRange = wb.ActiveWs.Range(sel.SequenceOfReferences.InnerText.Replace(" ", ","))
                    Application.ActiveCellRange = If(sel.ActiveCell Is Nothing, Application.SelectionRange.Cells(1, 1), wb.ActiveWs.Range(sel.ActiveCell.Value))
                End If
            End Using
            Return wb
        End Function

        ''' <summary>Writes the workbook to FullName as .xlsx: its sheets, cell values, active sheet and the selection on it.
        ''' The file format is left to the DocumentFormat.OpenXml package.</summary>
        Private Sub WriteFile()
            Using doc = Ox.Packaging.SpreadsheetDocument.Create(FullName, Ox.SpreadsheetDocumentType.Workbook)
                Dim wbPart = doc.AddWorkbookPart()
                Dim sheets As New Xl.Sheets()
                wbPart.Workbook = New Xl.Workbook(New Xl.BookViews(New Xl.WorkbookView() With {.ActiveTab = CUInt(SheetList.IndexOf(ActiveSheet))}), sheets)
                For i = 0 To SheetList.Count - 1
                    Dim ws = SheetList(i)
                    Dim data As New Xl.SheetData()
                    ' Only cell values are written. Formula cells, which hold no value here, are
                    ' left out, as are formats, widths, merges, comments and defined names, all of
                    ' which Excel saves.
                    For Each g In ws.CellMap.Where(Function(kv) kv.Value.Value IsNot Nothing).GroupBy(Function(kv) Worksheet.KeyRow(kv.Key)).OrderBy(Function(x) x.Key)
                        Dim row As New Xl.Row() With {.RowIndex = CUInt(g.Key)}
                        For Each kv In g.OrderBy(Function(x) x.Key)
                            row.Append(NewCell(Worksheet.ColLetter(Worksheet.KeyCol(kv.Key)) & g.Key, kv.Value.Value))
                        Next
                        data.Append(row)
                    Next
                    Dim sv As New Xl.SheetView() With {.WorkbookViewId = 0UI, .TabSelected = ws Is ActiveSheet}
                    Dim sel = Application.SelectionRange
                    If sel IsNot Nothing AndAlso sel.Sheet Is ws Then
                        Dim act = If(Application.ActiveCellRange IsNot Nothing AndAlso Application.ActiveCellRange.Sheet Is ws, Application.ActiveCellRange, sel.Cells(1, 1))
                        sv.Append(New Xl.Selection() With {.ActiveCell = act.Address(False, False), .SequenceOfReferences = New Ox.ListValue(Of Ox.StringValue) With {.InnerText = sel.Address(False, False).Replace(",", " ")}})
                    End If
                    Dim part = wbPart.AddNewPart(Of Ox.Packaging.WorksheetPart)()
                    part.Worksheet = New Xl.Worksheet(New Xl.SheetViews(sv), data)
                    sheets.Append(New Xl.Sheet() With {.Name = ws.Name, .SheetId = CUInt(i + 1), .Id = wbPart.GetIdOfPart(part)})
                Next
            End Using
        End Sub

        ''' <summary>A cell of the file: numbers, dates (as serial numbers) and booleans as such, anything else as text.</summary>
        Private Shared Function NewCell(ref As String, v As Object) As Xl.Cell
            If TypeOf v Is Boolean Then Return New Xl.Cell(New Xl.CellValue(If(CBool(v), "1", "0"))) With {.CellReference = ref, .DataType = Xl.CellValues.Boolean}
            If TypeOf v Is Date Then v = CDate(v).ToOADate()
            If TypeOf v Is Double OrElse TypeOf v Is Single OrElse TypeOf v Is Decimal OrElse TypeOf v Is Integer OrElse TypeOf v Is Long OrElse TypeOf v Is Short OrElse TypeOf v Is Byte Then
                Return New Xl.Cell(New Xl.CellValue(Convert.ToDouble(v).ToString("R", CultureInfo.InvariantCulture))) With {.CellReference = ref}
            End If
            Return New Xl.Cell(New Xl.InlineString(New Xl.Text(CStr(v)) With {.Space = Ox.SpaceProcessingModeValues.Preserve})) With {.CellReference = ref, .DataType = Xl.CellValues.InlineString}
        End Function

        ''' <summary>
        ''' SaveChanges and Filename are ignored and nothing is written, whereas Excel first saves
        ''' the workbook when SaveChanges is True (to Filename when one is given).
        ''' </summary>
        Public Sub Close(Optional SaveChanges As Object = Nothing, Optional Filename As Object = Nothing)
            SyncLock Application.Lock
                Application.Books.Remove(Me)
                If Application.ActiveBook Is Me Then Application.ActiveBook = Nothing
                If Application.SelectionRange IsNot Nothing AndAlso Application.SelectionRange.Sheet.Book Is Me Then Application.SelectionRange = Nothing
                If Application.ActiveCellRange IsNot Nothing AndAlso Application.ActiveCellRange.Sheet.Book Is Me Then Application.ActiveCellRange = Nothing
            End SyncLock
        End Sub

        ''' <summary>
        ''' The body is empty because formulas are never evaluated here, unlike Excel's
        ''' Workbook.Calculate.
        ''' </summary>
        Public Sub Calculate()
        End Sub

        Friend Function AddSheet(name As String, before As Worksheet, after As Worksheet) As Worksheet
            If name Is Nothing Then
                Dim n As Integer = 1
                Do While SheetList.Exists(Function(s) String.Equals(s.Name, "Sheet" & n, StringComparison.OrdinalIgnoreCase))
                    n += 1
                Loop
                name = "Sheet" & n
            End If
            Dim ws As New Worksheet(Me, name)
            Dim pos As Integer = SheetList.Count
            If before IsNot Nothing Then pos = SheetList.IndexOf(before)
            If after IsNot Nothing Then pos = SheetList.IndexOf(after) + 1
            SheetList.Insert(pos, ws)
            ActiveWs = ws
            Return ws
        End Function
    End Class

    ''' <summary>Workbook.Worksheets / Workbook.Sheets.</summary>
    Public Class Sheets
        Implements IEnumerable
        Private ReadOnly _wb As Workbook

        Friend Sub New(wb As Workbook)
            _wb = wb
        End Sub

        Public ReadOnly Property Parent As Workbook
            Get
                Return _wb
            End Get
        End Property

        Public ReadOnly Property Application As Application
            Get
                Return Application.Running
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return _wb.SheetList.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(index As Object) As Worksheet
            Get
                If TypeOf index Is String Then
                    Dim n = CStr(index)
                    For Each s In _wb.SheetList
                        If String.Equals(s.Name, n, StringComparison.OrdinalIgnoreCase) Then Return s
                    Next
                    Throw New COMException("下标越界：没有工作表 " & n)
                End If
                Dim i = CInt(index)
                If i < 1 OrElse i > _wb.SheetList.Count Then Throw New COMException("下标越界")
                Return _wb.SheetList(i - 1)
            End Get
        End Property

        ''' <summary>Add(Before, After, Count, Type): new sheets before Before / after After (at the end when neither is
        ''' given). A parameter array, so callers passing no argument list at all (reflection) also reach it.</summary>
        Public Function Add(ParamArray args As Object()) As Worksheet
            Dim arg = Function(i As Integer) If(args IsNot Nothing AndAlso i < args.Length, args(i), Nothing)
            ' The fourth argument, Type, is ignored, so only worksheets are added, whereas Excel
            ' can add other sheet types such as chart sheets.
            Dim Before = arg(0), After = arg(1), Count = arg(2)
            Dim n As Integer = If(Count Is Nothing OrElse TypeOf Count Is Reflection.Missing, 1, CInt(Count))
            Dim ws As Worksheet = Nothing
            For i = 1 To n
                ws = _wb.AddSheet(Nothing, TryCast(Before, Worksheet), TryCast(After, Worksheet))
            Next
            Return ws
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return New List(Of Worksheet)(_wb.SheetList).GetEnumerator()
        End Function
    End Class

    ''' <summary>Workbook.Names: defined names that refer to ranges.</summary>
    Public Class Names
        Private ReadOnly _wb As Workbook

        Friend Sub New(wb As Workbook)
            _wb = wb
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _wb.NameMap.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(index As Object) As Name
            Get
                ' A numeric index is read as name text, so Names(1) fails here, whereas Excel also
                ' accepts a 1-based position.
                Dim n = CStr(index)
                If Not _wb.NameMap.ContainsKey(n) Then Throw New COMException("没有名称 " & n)
                Return New Name(_wb, n)
            End Get
        End Property

        Public Function Add(Optional Name As Object = Nothing, Optional RefersTo As Object = Nothing) As Name
            Dim refers As String
            If TypeOf RefersTo Is Range Then
                refers = "=" & DirectCast(RefersTo, Range).Address(True, True, 1, True)
            Else
                refers = CStr(RefersTo)
            End If
            _wb.NameMap(CStr(Name)) = refers
            Return New Name(_wb, CStr(Name))
        End Function
    End Class

    Public Class Name
        Private ReadOnly _wb As Workbook
        Private ReadOnly _n As String

        Friend Sub New(wb As Workbook, n As String)
            _wb = wb : _n = n
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return _n
            End Get
        End Property

        Public Sub Delete()
            _wb.NameMap.Remove(_n)
        End Sub
    End Class

    ''' <summary>Range.Comment.</summary>
    Public Class Comment
        Private ReadOnly _text As String

        Friend Sub New(t As String)
            _text = t
        End Sub

        Public Function Text(Optional Start As Object = Nothing, Optional Overwrite As Object = Nothing) As String
            ' Start and Overwrite are ignored and the text never changes, whereas Excel's
            ' Comment.Text can replace or insert comment text.
            Return _text
        End Function
    End Class

    ''' <summary>A rectangle of cells (1-based, inclusive).</summary>
    Friend Class Area
        Public R1 As Integer, C1 As Integer, R2 As Integer, C2 As Integer

        Public Sub New(r1 As Integer, c1 As Integer, r2 As Integer, c2 As Integer)
            Me.R1 = Math.Min(r1, r2) : Me.R2 = Math.Max(r1, r2)
            Me.C1 = Math.Min(c1, c2) : Me.C2 = Math.Max(c1, c2)
        End Sub

        Public ReadOnly Property Rows As Integer
            Get
                Return R2 - R1 + 1
            End Get
        End Property

        Public ReadOnly Property Cols As Integer
            Get
                Return C2 - C1 + 1
            End Get
        End Property

        Public Function Contains(r As Integer, c As Integer) As Boolean
            Return r >= R1 AndAlso r <= R2 AndAlso c >= C1 AndAlso c <= C2
        End Function

        Public Function Intersect(b As Area) As Area
            Dim r1 = Math.Max(Me.R1, b.R1), r2 = Math.Min(Me.R2, b.R2)
            Dim c1 = Math.Max(Me.C1, b.C1), c2 = Math.Min(Me.C2, b.C2)
            If r1 > r2 OrElse c1 > c2 Then Return Nothing
            Return New Area(r1, c1, r2, c2)
        End Function
    End Class

End Namespace
