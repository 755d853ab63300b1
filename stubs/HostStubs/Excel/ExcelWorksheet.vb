' Stand-in for the Excel host program: Worksheet and the cell store behind Range (values, formats, merges, comments) held in memory.
Imports System.Globalization
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions

Namespace HostStubs.Excel

    Friend Class Cell
        Public Value As Object
        Public Formula As String
        Public Comment As String
        Public Fmt As Dictionary(Of String, Object)

        Public ReadOnly Property IsBlank As Boolean
            Get
                Return Value Is Nothing AndAlso String.IsNullOrEmpty(Formula)
            End Get
        End Property

        Public ReadOnly Property IsUnused As Boolean
            Get
                Return IsBlank AndAlso Comment Is Nothing AndAlso (Fmt Is Nothing OrElse Fmt.Count = 0)
            End Get
        End Property

        Public Function CloneCell() As Cell
            Dim c As New Cell With {.Value = Value, .Formula = Formula, .Comment = Comment}
            If Fmt IsNot Nothing Then c.Fmt = New Dictionary(Of String, Object)(Fmt)
            Return c
        End Function
    End Class

    ''' <summary>A worksheet: a sparse cell store plus row/column formats and merged areas.</summary>
    Public Class Worksheet
        Public Const MaxRows As Integer = 1048576
        Public Const MaxCols As Integer = 16384

        Friend ReadOnly Book As Workbook
        Private _name As String
        Friend CellMap As New Dictionary(Of Long, Cell)
        ' No stored cell lies past row MaxRow or column MaxCol (they grow as cells are stored; Remap sets them anew).
        Friend MaxRow, MaxCol As Integer
        Friend ReadOnly RowFmt As New Dictionary(Of Integer, Dictionary(Of String, Object))
        Friend ReadOnly ColFmt As New Dictionary(Of Integer, Dictionary(Of String, Object))
        Friend ReadOnly Merged As New List(Of Area)
        Friend ReadOnly FilterHidden As New HashSet(Of Integer)
        Private _autoFilter As Boolean
        Private ReadOnly _sort As Sort

        Friend Sub New(book As Workbook, name As String)
            Me.Book = book
            _name = name
            _sort = New Sort(Me)
        End Sub

        Public Property Name As String
            Get
                Return _name
            End Get
            Set(value As String)
                ' This setter only rejects a name already used by another sheet of the workbook,
                ' ignoring case. Excel also rejects names longer than 31 characters, blank names,
                ' and names containing characters such as : \ / ? * [ ].
                For Each s In Book.SheetList
                    If s IsNot Me AndAlso String.Equals(s.Name, value, StringComparison.OrdinalIgnoreCase) Then Throw New COMException("工作表名称已存在: " & value)
                Next
                _name = value
            End Set
        End Property

        Public ReadOnly Property Index As Integer
            Get
                Return Book.SheetList.IndexOf(Me) + 1
            End Get
        End Property

        Public ReadOnly Property Parent As Workbook
            Get
                Return Book
            End Get
        End Property

        Public ReadOnly Property Application As Application
            Get
                Return Application.Running
            End Get
        End Property

        Public Property Visible As Integer = -1
        ''' <summary>
        ''' In Excel, ProtectContents is read-only and only changes through Protect and Unprotect,
        ''' whereas this stub lets callers set it directly.
        ''' </summary>
        Public Property ProtectContents As Boolean

        Public Property AutoFilterMode As Boolean
            Get
                Return _autoFilter
            End Get
            Set(value As Boolean)
                _autoFilter = value
                If Not value Then
                    For Each r In FilterHidden
                        SetRowFmt(r, "Hidden", Nothing)
                    Next
                    FilterHidden.Clear()
                End If
            End Set
        End Property

        Public ReadOnly Property FilterMode As Boolean
            Get
                Return _autoFilter AndAlso FilterHidden.Count > 0
            End Get
        End Property

        Public ReadOnly Property Sort As Sort
            Get
                Return _sort
            End Get
        End Property

        Public ReadOnly Property Cells(Optional row As Object = Nothing, Optional column As Object = Nothing) As Range
            Get
                Dim all As New Range(Me, New List(Of Area) From {New Area(1, 1, MaxRows, MaxCols)})
                Return all.Cells(row, column)
            End Get
        End Property

        Public ReadOnly Property Rows(Optional index As Object = Nothing) As Range
            Get
                Dim all As New Range(Me, New List(Of Area) From {New Area(1, 1, MaxRows, MaxCols)})
                Return all.Rows(index)
            End Get
        End Property

        Public ReadOnly Property Columns(Optional index As Object = Nothing) As Range
            Get
                Dim all As New Range(Me, New List(Of Area) From {New Area(1, 1, MaxRows, MaxCols)})
                Return all.Columns(index)
            End Get
        End Property

        ''' <summary>Range("A1"), Range("A1:C3,E5"), Range("A:A"), Range("2:4"), Range(cell1, cell2), or a defined name.</summary>
        Public ReadOnly Property Range(cell1 As Object, Optional cell2 As Object = Nothing) As Range
            Get
                Dim a As Range = ToRange(cell1)
                If cell2 Is Nothing OrElse TypeOf cell2 Is Reflection.Missing Then Return a
                Dim b As Range = ToRange(cell2)
                Dim x = a.AreaList(0), y = b.AreaList(0)
                Return New Range(Me, New List(Of Area) From {New Area(Math.Min(x.R1, y.R1), Math.Min(x.C1, y.C1), Math.Max(x.R2, y.R2), Math.Max(x.C2, y.C2))})
            End Get
        End Property

        ''' <summary>Bounding box of every cell that holds a value, formula, comment or cell format; A1 on an empty sheet.</summary>
        Public ReadOnly Property UsedRange As Range
            Get
                Dim r1 = Integer.MaxValue, c1 = Integer.MaxValue, r2 = 0, c2 = 0
                For Each kv In CellMap
                    If kv.Value.IsUnused Then Continue For
                    Dim r = KeyRow(kv.Key), c = KeyCol(kv.Key)
                    r1 = Math.Min(r1, r) : c1 = Math.Min(c1, c) : r2 = Math.Max(r2, r) : c2 = Math.Max(c2, c)
                Next
                If r2 = 0 Then Return New Range(Me, New List(Of Area) From {New Area(1, 1, 1, 1)})
                Return New Range(Me, New List(Of Area) From {New Area(r1, c1, r2, c2)})
            End Get
        End Property

        Public Sub Activate()
            SyncLock Application.Lock
                Book.ActiveWs = Me
                Application.ActiveBook = Book
            End SyncLock
        End Sub

        ''' <summary>
        ''' The Replace argument is ignored here, so the call only activates this sheet. In Excel,
        ''' passing False adds the sheet to the current sheet selection instead of replacing it.
        ''' </summary>
        Public Sub [Select](Optional Replace As Object = Nothing)
            Activate()
        End Sub

        Public Sub Delete()
            ' The stub counts every sheet in the workbook and ignores Visible. Excel's rule is
            ' that at least one visible sheet must remain, so here a hidden sheet can be deleted
            ' whenever another sheet of any visibility remains.
            If Book.SheetList.Count <= 1 Then Throw New COMException("工作簿至少要含有一张可视工作表")
            Book.SheetList.Remove(Me)
            If Book.ActiveWs Is Me Then Book.ActiveWs = Nothing
        End Sub

        ''' <summary>Moves the sheet before Before (or after After) within its workbook.</summary>
        Public Sub Move(Optional Before As Object = Nothing, Optional After As Object = Nothing)
            ' With neither Before nor After, this stub moves the sheet to the end of its own
            ' workbook. Excel instead moves it into a new workbook.
            Book.SheetList.Remove(Me)
            Dim pos As Integer = Book.SheetList.Count
            If TypeOf Before Is Worksheet Then pos = Book.SheetList.IndexOf(DirectCast(Before, Worksheet))
            If TypeOf After Is Worksheet Then pos = Book.SheetList.IndexOf(DirectCast(After, Worksheet)) + 1
            Book.SheetList.Insert(Math.Max(0, pos), Me)
        End Sub

        ''' <summary>
        ''' The body is empty, so no formula on the sheet is recalculated. Excel recalculates the
        ''' sheet's formulas on this call.
        ''' </summary>
        Public Sub Calculate()
        End Sub

        ' ---------- cell store ----------
        Friend Shared Function Key(r As Integer, c As Integer) As Long
            Return CLng(r) * 20000L + c
        End Function

        Friend Shared Function KeyRow(k As Long) As Integer
            Return CInt(k \ 20000L)
        End Function

        Friend Shared Function KeyCol(k As Long) As Integer
            Return CInt(k Mod 20000L)
        End Function

        Friend Function GetCell(r As Integer, c As Integer) As Cell
            Dim cell As Cell = Nothing
            CellMap.TryGetValue(Key(r, c), cell)
            Return cell
        End Function

        Friend Function EnsureCell(r As Integer, c As Integer) As Cell
            Dim k = Key(r, c)
            Dim cell As Cell = Nothing
            If Not CellMap.TryGetValue(k, cell) Then
                cell = New Cell()
                CellMap(k) = cell
                MaxRow = Math.Max(MaxRow, r) : MaxCol = Math.Max(MaxCol, c)
            End If
            Return cell
        End Function

        ''' <summary>The stored cells inside an area: looked up cell by cell when the area is smaller than the store,
        ''' else found by walking the store (so reading a small range costs in proportion to its size).</summary>
        Friend Iterator Function CellsIn(a As Area) As IEnumerable(Of KeyValuePair(Of Long, Cell))
            If CLng(a.Rows) * a.Cols <= CellMap.Count Then
                For r = a.R1 To a.R2
                    For c = a.C1 To a.C2
                        Dim k = Key(r, c)
                        Dim cell As Cell = Nothing
                        If CellMap.TryGetValue(k, cell) Then Yield New KeyValuePair(Of Long, Cell)(k, cell)
                    Next
                Next
            Else
                For Each kv In CellMap.ToList()
                    If a.Contains(KeyRow(kv.Key), KeyCol(kv.Key)) Then Yield kv
                Next
            End If
        End Function

        Friend Function IsBlank(r As Integer, c As Integer) As Boolean
            Dim cell = GetCell(r, c)
            Return cell Is Nothing OrElse cell.IsBlank
        End Function

        ''' <summary>A format value: the cell's own, else its row's, else its column's, else the default.</summary>
        Friend Function GetFmt(r As Integer, c As Integer, name As String, defaultValue As Object) As Object
            Dim cell = GetCell(r, c)
            Dim v As Object = Nothing
            If cell IsNot Nothing AndAlso cell.Fmt IsNot Nothing AndAlso cell.Fmt.TryGetValue(name, v) Then Return v
            Dim d As Dictionary(Of String, Object) = Nothing
            If RowFmt.TryGetValue(r, d) AndAlso d.TryGetValue(name, v) Then Return v
            If ColFmt.TryGetValue(c, d) AndAlso d.TryGetValue(name, v) Then Return v
            Return defaultValue
        End Function

        Friend Sub SetRowFmt(r As Integer, name As String, value As Object)
            Dim d As Dictionary(Of String, Object) = Nothing
            If Not RowFmt.TryGetValue(r, d) Then d = New Dictionary(Of String, Object) : RowFmt(r) = d
            If value Is Nothing Then d.Remove(name) Else d(name) = value
        End Sub

        Friend Sub SetColFmt(c As Integer, name As String, value As Object)
            Dim d As Dictionary(Of String, Object) = Nothing
            If Not ColFmt.TryGetValue(c, d) Then d = New Dictionary(Of String, Object) : ColFmt(c) = d
            If value Is Nothing Then d.Remove(name) Else d(name) = value
        End Sub

        ''' <summary>Sets a format over an area: whole columns and whole rows keep it at column/row level.</summary>
        Friend Sub SetFmt(a As Area, name As String, value As Object)
            Dim wholeCols = a.R1 = 1 AndAlso a.R2 = MaxRows
            If wholeCols OrElse (a.C1 = 1 AndAlso a.C2 = MaxCols) Then
                If wholeCols Then
                    For c = a.C1 To a.C2
                        SetColFmt(c, name, value)
                    Next
                Else
                    For r = a.R1 To a.R2
                        SetRowFmt(r, name, value)
                    Next
                End If
                For Each kv In CellsIn(a)
                    If kv.Value.Fmt IsNot Nothing Then kv.Value.Fmt.Remove(name)
                Next
                Return
            End If
            For r = a.R1 To a.R2
                For c = a.C1 To a.C2
                    Dim cell = EnsureCell(r, c)
                    If cell.Fmt Is Nothing Then cell.Fmt = New Dictionary(Of String, Object)
                    cell.Fmt(name) = value
                Next
            Next
        End Sub

        ''' <summary>Moves every stored cell through map (Nothing drops it); merged areas follow their top-left cell.</summary>
        Friend Sub Remap(map As Func(Of Integer, Integer, Integer()))
            Dim nm As New Dictionary(Of Long, Cell)
            MaxRow = 0 : MaxCol = 0
            For Each kv In CellMap
                Dim p = map(KeyRow(kv.Key), KeyCol(kv.Key))
                If p IsNot Nothing AndAlso p(0) >= 1 AndAlso p(0) <= MaxRows AndAlso p(1) >= 1 AndAlso p(1) <= MaxCols Then nm(Key(p(0), p(1))) = kv.Value : MaxRow = Math.Max(MaxRow, p(0)) : MaxCol = Math.Max(MaxCol, p(1))
            Next
            CellMap = nm
            For i = Merged.Count - 1 To 0 Step -1
                Dim m = Merged(i)
                Dim p1 = map(m.R1, m.C1), p2 = map(m.R2, m.C2)
                If p1 Is Nothing OrElse p2 Is Nothing Then Merged.RemoveAt(i) Else Merged(i) = New Area(p1(0), p1(1), p2(0), p2(1))
            Next
        End Sub

        Friend Sub DeleteRows(r1 As Integer, r2 As Integer)
            Dim n = r2 - r1 + 1
            Remap(Function(r, c) If(r < r1, {r, c}, If(r > r2, {r - n, c}, Nothing)))
            ShiftKeys(RowFmt, Function(k) If(k < r1, k, If(k > r2, k - n, 0)))
        End Sub

        Friend Sub DeleteCols(c1 As Integer, c2 As Integer)
            Dim n = c2 - c1 + 1
            Remap(Function(r, c) If(c < c1, {r, c}, If(c > c2, {r, c - n}, Nothing)))
            ShiftKeys(ColFmt, Function(k) If(k < c1, k, If(k > c2, k - n, 0)))
        End Sub

        Friend Sub InsertRows(r1 As Integer, n As Integer)
            Remap(Function(r, c) If(r < r1, {r, c}, {r + n, c}))
            ShiftKeys(RowFmt, Function(k) If(k < r1, k, k + n))
        End Sub

        Friend Sub InsertCols(c1 As Integer, n As Integer)
            Remap(Function(r, c) If(c < c1, {r, c}, {r, c + n}))
            ShiftKeys(ColFmt, Function(k) If(k < c1, k, k + n))
        End Sub

        ''' <summary>Moves each row/column format to map(its number); 0 drops it.</summary>
        Private Shared Sub ShiftKeys(fmt As Dictionary(Of Integer, Dictionary(Of String, Object)), map As Func(Of Integer, Integer))
            Dim before = fmt.ToList()
            fmt.Clear()
            For Each kv In before
                If map(kv.Key) > 0 Then fmt(map(kv.Key)) = kv.Value
            Next
        End Sub

        ' ---------- addresses ----------
        Friend Shared Function ColLetter(c As Integer) As String
            Dim s = ""
            Do While c > 0
                Dim m = (c - 1) Mod 26
                s = ChrW(65 + m) & s
                c = (c - 1) \ 26
            Loop
            Return s
        End Function

        Friend Shared Function ColNumber(letters As String) As Integer
            Dim n = 0
            For Each ch In letters.ToUpperInvariant()
                If ch < "A"c OrElse ch > "Z"c Then Return 0
                n = n * 26 + (AscW(ch) - 64)
            Next
            Return n
        End Function

        Private Shared ReadOnly CellRx As New Regex("^\$?([A-Za-z]{1,3})\$?(\d+)$")
        Private Shared ReadOnly ColRx As New Regex("^\$?([A-Za-z]{1,3})$")
        Private Shared ReadOnly RowRx As New Regex("^\$?(\d+)$")

        ''' <summary>One A1-style part: "A1", "A1:C3", "A:C", "2:4" (no sheet prefix). Nothing when it is not an address.</summary>
        Friend Shared Function ParsePart(part As String) As Area
            Dim p = part.Trim()
            Dim ends = p.Split(":"c)
            If ends.Length = 1 Then
                Dim m = CellRx.Match(p)
                If Not m.Success Then Return Nothing
                Dim c = ColNumber(m.Groups(1).Value), r = CInt(m.Groups(2).Value)
                If c < 1 OrElse c > MaxCols OrElse r < 1 OrElse r > MaxRows Then Return Nothing
                Return New Area(r, c, r, c)
            End If
            If ends.Length <> 2 Then Return Nothing
            Dim a = CellRx.Match(ends(0).Trim()), b = CellRx.Match(ends(1).Trim())
            If a.Success AndAlso b.Success Then
                Return New Area(CInt(a.Groups(2).Value), ColNumber(a.Groups(1).Value), CInt(b.Groups(2).Value), ColNumber(b.Groups(1).Value))
            End If
            Dim ca = ColRx.Match(ends(0).Trim()), cb = ColRx.Match(ends(1).Trim())
            If ca.Success AndAlso cb.Success Then Return New Area(1, ColNumber(ca.Groups(1).Value), MaxRows, ColNumber(cb.Groups(1).Value))
            Dim ra = RowRx.Match(ends(0).Trim()), rb = RowRx.Match(ends(1).Trim())
            If ra.Success AndAlso rb.Success Then Return New Area(CInt(ra.Groups(1).Value), 1, CInt(rb.Groups(1).Value), MaxCols)
            Return Nothing
        End Function

        ''' <summary>Splits "[Book]Sheet!A1" / "'Sheet 1'!A1" / "Sheet1!A1" into book, sheet and address.</summary>
        Friend Shared Sub SplitRef(text As String, ByRef book As String, ByRef sheet As String, ByRef addr As String)
            book = "" : sheet = "" : addr = text.Trim()
            Dim bang = addr.LastIndexOf("!"c)
            If bang < 0 Then Return
            Dim prefix = addr.Substring(0, bang).Trim()
            addr = addr.Substring(bang + 1).Trim()
            If prefix.StartsWith("'") AndAlso prefix.EndsWith("'") AndAlso prefix.Length >= 2 Then prefix = prefix.Substring(1, prefix.Length - 2).Replace("''", "'")
            If prefix.StartsWith("[") AndAlso prefix.Contains("]") Then
                book = prefix.Substring(1, prefix.IndexOf("]"c) - 1)
                prefix = prefix.Substring(prefix.IndexOf("]"c) + 1)
            End If
            sheet = prefix
        End Sub

        ''' <summary>Resolves a possibly sheet-qualified reference or defined name relative to a workbook.</summary>
        Friend Shared Function ResolveExternal(wb As Workbook, text As String) As Range
            Dim bk = "", sh = "", addr = ""
            SplitRef(text, bk, sh, addr)
            If bk <> "" Then wb = DirectCast(New Workbooks().Item(bk), Workbook)
            Dim ws As Worksheet = If(sh <> "", DirectCast(wb.Worksheets(sh), Worksheet), wb.ActiveSheet)
            Return ws.Range(addr)
        End Function

        Private Function ToRange(o As Object) As Range
            If TypeOf o Is Range Then
                Dim r = DirectCast(o, Range)
                Return New Range(r.Sheet, New List(Of Area)(r.AreaList))
            End If
            Dim text = CStr(o).Trim()
            Dim bk = "", sh = "", addr = ""
            SplitRef(text, bk, sh, addr)
            Dim target As Worksheet = Me
            If sh <> "" AndAlso Not String.Equals(sh, _name, StringComparison.OrdinalIgnoreCase) Then
                Dim wb = If(bk <> "", DirectCast(New Workbooks().Item(bk), Workbook), Book)
                target = DirectCast(wb.Worksheets(sh), Worksheet)
            End If
            Dim areas As New List(Of Area)
            For Each part In addr.Split(","c)
                Dim a = ParsePart(part)
                If a Is Nothing Then
                    Dim refers As String = Nothing
                    If Book.NameMap.TryGetValue(part.Trim(), refers) Then Return ResolveExternal(Book, refers.TrimStart("="c))
                    Throw New COMException("方法 'Range' 作用于对象 '_Worksheet' 时失败: " & text)
                End If
                areas.Add(a)
            Next
            Return New Range(target, areas)
        End Function
    End Class

    ''' <summary>Worksheet.Sort: SortFields + SetRange + Header + Apply.</summary>
    Public Class Sort
        Private ReadOnly _ws As Worksheet
        Private _range As Range
        Friend ReadOnly FieldList As New List(Of Object())
        ''' <summary>
        ''' Apply treats only 1 as a header row. Any other value, including Excel's guess setting 0,
        ''' sorts the first row with the data, whereas Excel would try to detect a header.
        ''' </summary>
        Public Property Header As Integer = 2
        Public Property MatchCase As Boolean
        ''' <summary>
        ''' Orientation is stored but never read by Apply, which always sorts rows. A left-to-right
        ''' sort, which Excel does for value 2, is never performed.
        ''' </summary>
        Public Property Orientation As Integer = 1

        Friend Sub New(ws As Worksheet)
            _ws = ws
        End Sub

        Public ReadOnly Property SortFields As SortFields
            Get
                Return New SortFields(Me)
            End Get
        End Property

        Public ReadOnly Property Rng As Range
            Get
                Return _range
            End Get
        End Property

        Public Sub SetRange(Rng As Object)
            _range = DirectCast(Rng, Range)
        End Sub

        Public Sub Apply()
            If _range Is Nothing Then Throw New COMException("排序引用无效：未设置排序区域")
            If FieldList.Count = 0 Then Throw New COMException("排序引用无效：没有排序字段")
            Dim keys As New List(Of Integer())
            Dim area = _range.AreaList(0)
            For Each f In FieldList
                Dim k = DirectCast(f(0), Range)
                ' Only the column offset and the descending flag reach SortRows. Each key is taken
                ' from the first area of its range, which is unlike Excel, where SortOn also
                ' selects sorting by cell or font colour and a key in a left-to-right sort names a
                ' row.
                keys.Add({k.AreaList(0).C1 - area.C1, If(CInt(f(1)) = 2, 1, 0)})
            Next
            Range.SortRows(_ws, area, keys, Header = 1, MatchCase)
        End Sub
    End Class

    Public Class SortFields
        Private ReadOnly _sort As Sort

        Friend Sub New(s As Sort)
            _sort = s
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _sort.FieldList.Count
            End Get
        End Property

        Public Sub Clear()
            _sort.FieldList.Clear()
        End Sub

        ''' <summary>Key (a range inside the sort range), SortOn (0 = values), Order (1 ascending, 2 descending).</summary>
        Public Function Add(Key As Object, Optional SortOn As Object = Nothing, Optional Order As Object = Nothing,
                            Optional CustomOrder As Object = Nothing, Optional DataOption As Object = Nothing) As Object
            ' SortOn, CustomOrder and DataOption are accepted but dropped, so custom lists and
            ' text-as-number options have no effect. This also returns a plain array, where Excel
            ' returns a SortField object.
            Dim ord As Integer = If(Order Is Nothing OrElse TypeOf Order Is Reflection.Missing, 1, CInt(Order))
            Dim f As Object() = {Key, ord}
            _sort.FieldList.Add(f)
            Return f
        End Function
    End Class

End Namespace
