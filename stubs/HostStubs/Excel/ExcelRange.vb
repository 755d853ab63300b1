' Stand-in for the Excel host program: Range (one or more areas of a worksheet) with the members the library calls.
Imports System.Globalization
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions

Namespace HostStubs.Excel

    ''' <summary>
    ''' A range: one or more rectangular areas of one sheet. Mode says what Count/Item/For Each walk:
    ''' 0 = cells, 1 = rows (Range.Rows), 2 = columns (Range.Columns).
    ''' </summary>
    Public Class Range
        Implements IEnumerable

        Friend ReadOnly Sheet As Worksheet
        Friend ReadOnly AreaList As List(Of Area)
        Friend ReadOnly Mode As Integer

        Friend Sub New(sheet As Worksheet, areas As List(Of Area), Optional mode As Integer = 0)
            Me.Sheet = sheet
            AreaList = areas
            Me.Mode = mode
        End Sub

        Private ReadOnly Property A As Area
            Get
                Return AreaList(0)
            End Get
        End Property

        Private Function Make(a As Area, Optional mode As Integer = 0) As Range
            Return New Range(Sheet, New List(Of Area) From {a}, mode)
        End Function

        Private Shared Function Given(o As Object) As Boolean
            Return o IsNot Nothing AndAlso Not TypeOf o Is Reflection.Missing
        End Function

        ' ---------- identity ----------
        Public ReadOnly Property Application As Application
            Get
                Return Application.Running
            End Get
        End Property

        Public ReadOnly Property Parent As Worksheet
            Get
                Return Sheet
            End Get
        End Property

        Public ReadOnly Property Worksheet As Worksheet
            Get
                Return Sheet
            End Get
        End Property

        Public ReadOnly Property Row As Integer
            Get
                Return A.R1
            End Get
        End Property

        Public ReadOnly Property Column As Integer
            Get
                Return A.C1
            End Get
        End Property

        Public ReadOnly Property Count As Long
            Get
                If Mode = 1 Then Return A.Rows
                If Mode = 2 Then Return A.Cols
                Dim n As Long = 0
                For Each x In AreaList
                    n += CLng(x.Rows) * x.Cols
                Next
                Return n
            End Get
        End Property

        ' ---------- sub-ranges ----------
        Public ReadOnly Property Cells(Optional row As Object = Nothing, Optional column As Object = Nothing) As Range
            Get
                If Not Given(row) Then Return New Range(Sheet, AreaList, 0)
                If Not Given(column) Then
                    Dim i = CLng(row) - 1
                    Return CellAt(CInt(i \ A.Cols) + 1, CInt(i Mod A.Cols) + 1)
                End If
                Dim c As Integer = If(TypeOf column Is String, Worksheet.ColNumber(CStr(column)), CInt(column))
                Return CellAt(CInt(row), c)
            End Get
        End Property

        Private Function CellAt(r As Integer, c As Integer) As Range
            Dim rr = A.R1 + r - 1, cc = A.C1 + c - 1
            If rr < 1 OrElse rr > Worksheet.MaxRows OrElse cc < 1 OrElse cc > Worksheet.MaxCols Then Throw New COMException("应用程序定义或对象定义的错误")
            Return Make(New Area(rr, cc, rr, cc))
        End Function

        Default Public ReadOnly Property Item(row As Object, Optional column As Object = Nothing) As Range
            Get
                If Mode = 1 AndAlso Not Given(column) Then Return Rows(row)
                If Mode = 2 AndAlso Not Given(column) Then Return Columns(row)
                Return Cells(row, column)
            End Get
        End Property

        ' Rows, Columns, Areas, Value and Address take their optional arguments as a parameter array: IDispatch lets a caller
        ' leave them out, as the program's Type.InvokeMember calls do, and InvokeMember binds such a call only to a parameter array.
        ''' <summary>The i-th argument a caller gave to a parameter array, or Nothing where it left it out.</summary>
        Private Shared Function ArgAt(args As Object(), i As Integer) As Object
            Return If(args IsNot Nothing AndAlso i < args.Length, args(i), Nothing)
        End Function

        ''' <summary>Rows of the first area; Rows(i) is its i-th row, Rows("2:4") rows 2 to 4 of it.</summary>
        Public ReadOnly Property Rows(ParamArray args As Object()) As Range
            Get
                Dim index = ArgAt(args, 0)
                If Not Given(index) Then Return New Range(Sheet, AreaList, 1)
                If TypeOf index Is String AndAlso CStr(index).Contains(":") Then
                    Dim p = CStr(index).Split(":"c)
                    Return Make(New Area(A.R1 + CInt(p(0)) - 1, A.C1, A.R1 + CInt(p(1)) - 1, A.C2), 1)
                End If
                Dim r = A.R1 + CInt(index) - 1
                Return Make(New Area(r, A.C1, r, A.C2), 1)
            End Get
        End Property

        ''' <summary>Columns of the first area; Columns(i) / Columns("B") / Columns("B:D") relative to it.</summary>
        Public ReadOnly Property Columns(ParamArray args As Object()) As Range
            Get
                Dim index = ArgAt(args, 0)
                If Not Given(index) Then Return New Range(Sheet, AreaList, 2)
                If TypeOf index Is String Then
                    Dim p = CStr(index).Replace("$", "").Split(":"c)
                    Dim c1 = Worksheet.ColNumber(p(0).Trim()), c2 = Worksheet.ColNumber(p(p.Length - 1).Trim())
                    If c1 = 0 OrElse c2 = 0 Then
                        If Integer.TryParse(p(0), c1) AndAlso Integer.TryParse(p(p.Length - 1), c2) Then
                        Else
                            Throw New COMException("Columns 参数无效: " & CStr(index))
                        End If
                    End If
                    Return Make(New Area(A.R1, A.C1 + c1 - 1, A.R2, A.C1 + c2 - 1), 2)
                End If
                Dim c = A.C1 + CInt(index) - 1
                Return Make(New Area(A.R1, c, A.R2, c), 2)
            End Get
        End Property

        Public ReadOnly Property Range(cell1 As Object, Optional cell2 As Object = Nothing) As Range
            Get
                Dim r = Sheet.Range(cell1, cell2)
                Dim x = r.AreaList(0)
                Return Make(New Area(A.R1 + x.R1 - 1, A.C1 + x.C1 - 1, A.R1 + x.R2 - 1, A.C1 + x.C2 - 1))
            End Get
        End Property

        Public ReadOnly Property Areas(ParamArray args As Object()) As Object
            Get
                Dim index = ArgAt(args, 0)
                Dim c As New Areas(Me)
                If Not Given(index) Then Return c
                Return c.Item(CInt(index))
            End Get
        End Property

        Public ReadOnly Property EntireRow As Range
            Get
                Return New Range(Sheet, AreaList.Select(Function(x) New Area(x.R1, 1, x.R2, Worksheet.MaxCols)).ToList(), 1)
            End Get
        End Property

        Public ReadOnly Property EntireColumn As Range
            Get
                Return New Range(Sheet, AreaList.Select(Function(x) New Area(1, x.C1, Worksheet.MaxRows, x.C2)).ToList(), 2)
            End Get
        End Property

        Public Function Offset(Optional RowOffset As Object = Nothing, Optional ColumnOffset As Object = Nothing) As Range
            Dim dr = If(Given(RowOffset), CInt(RowOffset), 0), dc = If(Given(ColumnOffset), CInt(ColumnOffset), 0)
            Dim list As New List(Of Area)
            For Each x In AreaList
                If x.R1 + dr < 1 OrElse x.R2 + dr > Worksheet.MaxRows OrElse x.C1 + dc < 1 OrElse x.C2 + dc > Worksheet.MaxCols Then Throw New COMException("应用程序定义或对象定义的错误")
                list.Add(New Area(x.R1 + dr, x.C1 + dc, x.R2 + dr, x.C2 + dc))
            Next
            Return New Range(Sheet, list)
        End Function

        Public Function Resize(Optional RowSize As Object = Nothing, Optional ColumnSize As Object = Nothing) As Range
            Dim rs = If(Given(RowSize), CInt(RowSize), A.Rows), cs = If(Given(ColumnSize), CInt(ColumnSize), A.Cols)
            If rs < 1 OrElse cs < 1 OrElse A.R1 + rs - 1 > Worksheet.MaxRows OrElse A.C1 + cs - 1 > Worksheet.MaxCols Then Throw New COMException("应用程序定义或对象定义的错误")
            Return Make(New Area(A.R1, A.C1, A.R1 + rs - 1, A.C1 + cs - 1))
        End Function

        ''' <summary>Ctrl+arrow from the first cell: xlUp -4162, xlDown -4121, xlToLeft -4159, xlToRight -4161.</summary>
        Public ReadOnly Property [End](Direction As Integer) As Range
            Get
                Dim dr = 0, dc = 0
                Select Case Direction
                    Case -4162 : dr = -1
                    Case -4121 : dr = 1
                    Case -4159 : dc = -1
                    Case -4161 : dc = 1
                    Case Else : Throw New COMException("End 方向无效")
                End Select
                Dim r = A.R1, c = A.C1
                Dim inside = Function(rr As Integer, cc As Integer) rr >= 1 AndAlso rr <= Worksheet.MaxRows AndAlso cc >= 1 AndAlso cc <= Worksheet.MaxCols
                If Not inside(r + dr, c + dc) Then Return Make(New Area(r, c, r, c))
                If Not Sheet.IsBlank(r, c) AndAlso Not Sheet.IsBlank(r + dr, c + dc) Then
                    Do While inside(r + dr, c + dc) AndAlso Not Sheet.IsBlank(r + dr, c + dc)
                        r += dr : c += dc
                    Loop
                    Return Make(New Area(r, c, r, c))
                End If
                ' Jump to the next filled cell in that direction, or to the sheet's edge when there is none.
                Dim best As Integer = -1
                For Each kv In Sheet.CellMap
                    If kv.Value.IsBlank Then Continue For
                    Dim kr = Worksheet.KeyRow(kv.Key), kc = Worksheet.KeyCol(kv.Key)
                    If dr <> 0 AndAlso kc = c AndAlso (kr - r) * dr > 0 Then
                        If best = -1 OrElse Math.Abs(kr - r) < Math.Abs(best - r) Then best = kr
                    ElseIf dc <> 0 AndAlso kr = r AndAlso (kc - c) * dc > 0 Then
                        If best = -1 OrElse Math.Abs(kc - c) < Math.Abs(best - c) Then best = kc
                    End If
                Next
                If dr <> 0 Then
                    r = If(best = -1, If(dr > 0, Worksheet.MaxRows, 1), best)
                Else
                    c = If(best = -1, If(dc > 0, Worksheet.MaxCols, 1), best)
                End If
                Return Make(New Area(r, c, r, c))
            End Get
        End Property

        ''' <summary>The block around the first cell bounded by empty rows and columns.</summary>
        Public ReadOnly Property CurrentRegion As Range
            Get
                Dim reg = New Area(A.R1, A.C1, A.R1, A.C1)
                Dim grown = True
                Do While grown
                    grown = False
                    For Each kv In Sheet.CellMap
                        If kv.Value.IsBlank Then Continue For
                        Dim kr = Worksheet.KeyRow(kv.Key), kc = Worksheet.KeyCol(kv.Key)
                        If kr >= reg.R1 - 1 AndAlso kr <= reg.R2 + 1 AndAlso kc >= reg.C1 - 1 AndAlso kc <= reg.C2 + 1 AndAlso Not reg.Contains(kr, kc) Then
                            reg = New Area(Math.Min(reg.R1, kr), Math.Min(reg.C1, kc), Math.Max(reg.R2, kr), Math.Max(reg.C2, kc))
                            grown = True
                        End If
                    Next
                Loop
                Return Make(reg)
            End Get
        End Property

        ' ---------- values ----------
        Private Function ReadCell(r As Integer, c As Integer, asValue2 As Boolean) As Object
            Dim cell = Sheet.GetCell(r, c)
            If cell Is Nothing OrElse cell.Value Is Nothing Then Return Nothing
            Dim v = cell.Value
            If asValue2 AndAlso TypeOf v Is Date Then Return DirectCast(v, Date).ToOADate()
            Return v
        End Function

        Private Function ReadArea(asValue2 As Boolean) As Object
            If A.Rows = 1 AndAlso A.Cols = 1 Then Return ReadCell(A.R1, A.C1, asValue2)
            If CLng(A.Rows) * A.Cols > 20000000L Then Throw New COMException("内存不足：区域过大")
            Dim arr = Array.CreateInstance(GetType(Object), {A.Rows, A.Cols}, {1, 1})
            For Each kv In Sheet.CellsIn(A)
                Dim kr = Worksheet.KeyRow(kv.Key), kc = Worksheet.KeyCol(kv.Key)
                If kv.Value.Value IsNot Nothing Then arr.SetValue(ReadCell(kr, kc, asValue2), kr - A.R1 + 1, kc - A.C1 + 1)
            Next
            Return arr
        End Function

        ''' <summary>What a cell stores for an assigned value: numbers as Double; text that reads as a number or
        ''' TRUE/FALSE is converted as typed input would be, unless the cell is formatted as text ("@").</summary>
        Private Function Coerce(v As Object, r As Integer, c As Integer) As Object
            If v Is Nothing OrElse v Is DBNull.Value OrElse TypeOf v Is Reflection.Missing Then Return Nothing
            If TypeOf v Is String Then
                Dim s = CStr(v)
                If s = "" Then Return Nothing
                If CStr(Sheet.GetFmt(r, c, "NumberFormat", "General")) = "@" Then Return s
                Dim d As Double
                ' Only plain numbers written in invariant form and TRUE/FALSE are converted. Text
                ' that Excel would take as typed input, such as a date, time, percentage or
                ' currency amount, stays text here, and so does text starting with "=", which
                ' Excel would enter as a formula.
                If Double.TryParse(s, NumberStyles.Float, CultureInfo.InvariantCulture, d) Then Return d
                If String.Equals(s, "TRUE", StringComparison.OrdinalIgnoreCase) Then Return True
                If String.Equals(s, "FALSE", StringComparison.OrdinalIgnoreCase) Then Return False
                Return s
            End If
            If TypeOf v Is Boolean OrElse TypeOf v Is Date Then Return v
            If TypeOf v Is Byte OrElse TypeOf v Is Short OrElse TypeOf v Is Integer OrElse TypeOf v Is Long OrElse
               TypeOf v Is Single OrElse TypeOf v Is Double OrElse TypeOf v Is Decimal OrElse TypeOf v Is UShort OrElse
               TypeOf v Is UInteger OrElse TypeOf v Is ULong OrElse TypeOf v Is SByte Then Return Convert.ToDouble(v, CultureInfo.InvariantCulture)
            Return v.ToString()
        End Function

        Private Sub WriteCell(r As Integer, c As Integer, v As Object)
            Dim stored = Coerce(v, r, c)
            Dim cell = Sheet.GetCell(r, c)
            If stored Is Nothing Then
                If cell IsNot Nothing Then cell.Value = Nothing : cell.Formula = Nothing
                Return
            End If
            cell = Sheet.EnsureCell(r, c)
            cell.Value = stored
            cell.Formula = Nothing
        End Sub

        ''' <summary>
        ''' Assigning: a 2-D array fills from the top-left (a one-row or one-column array repeats across the
        ''' range, cells beyond a larger array get #N/A); a 1-D array is one row; a scalar fills every cell.
        ''' </summary>
        Private Sub WriteAreas(value As Object)
            For Each x In AreaList
                If TypeOf value Is Array AndAlso DirectCast(value, Array).Rank = 2 Then
                    Dim arr = DirectCast(value, Array)
                    Dim nr = arr.GetLength(0), nc = arr.GetLength(1), lb0 = arr.GetLowerBound(0), lb1 = arr.GetLowerBound(1)
                    For r = 0 To x.Rows - 1
                        For c = 0 To x.Cols - 1
                            Dim ri = If(nr = 1, 0, r), ci = If(nc = 1, 0, c)
                            ' Excel puts the #N/A error value in cells beyond the array. Here they
                            ' get the text "#N/A", which SpecialCells and the sort order treat as
                            ' an error only because it starts with "#".
                            WriteCell(x.R1 + r, x.C1 + c, If(ri < nr AndAlso ci < nc, arr.GetValue(lb0 + ri, lb1 + ci), "#N/A"))
                        Next
                    Next
                ElseIf TypeOf value Is Array Then
                    Dim arr = DirectCast(value, Array)
                    Dim n = arr.Length, lb = arr.GetLowerBound(0)
                    For r = 0 To x.Rows - 1
                        For c = 0 To x.Cols - 1
                            WriteCell(x.R1 + r, x.C1 + c, If(c < n, arr.GetValue(lb + c), "#N/A"))
                        Next
                    Next
                Else
                    If x.Rows = Worksheet.MaxRows OrElse x.Cols = Worksheet.MaxCols Then
                        If value Is Nothing Then ClearContents() : Return
                    End If
                    For r = x.R1 To x.R2
                        For c = x.C1 To x.C2
                            WriteCell(r, c, value)
                        Next
                    Next
                End If
            Next
        End Sub

        Public Property Value(ParamArray RangeValueDataType As Object()) As Object
            Get
                ' RangeValueDataType is ignored here: the default kind of value is always
                ' returned.
                Return ReadArea(False)
            End Get
            Set(v As Object)
                WriteAreas(v)
            End Set
        End Property

        Public Property Value2 As Object
            Get
                Return ReadArea(True)
            End Get
            Set(v As Object)
                WriteAreas(v)
            End Set
        End Property

        Friend Shared Function DisplayText(ws As Worksheet, r As Integer, c As Integer) As String
            Dim cell = ws.GetCell(r, c)
            If cell Is Nothing OrElse cell.Value Is Nothing Then Return ""
            Dim v = cell.Value
            Dim fmt = CStr(ws.GetFmt(r, c, "NumberFormat", "General"))
            If TypeOf v Is Boolean Then Return If(CBool(v), "TRUE", "FALSE")
            ' Number formats are applied as .NET format strings, not Excel format codes, so
            ' letters can differ in meaning: in "yyyy/m/d" Excel reads m as the month, but .NET
            ' reads it as the minute. A number format that .NET rejects falls back to G15.
            If TypeOf v Is Date Then Return DirectCast(v, Date).ToString(If(fmt = "General" OrElse fmt = "@", "yyyy/M/d", fmt), CultureInfo.InvariantCulture)
            If TypeOf v Is Double Then
                Dim d = CDbl(v)
                If fmt <> "General" AndAlso fmt <> "@" Then
                    Try
                        Return d.ToString(fmt, CultureInfo.InvariantCulture)
                    Catch
                    End Try
                End If
                Return d.ToString("G15", CultureInfo.InvariantCulture)
            End If
            Return CStr(v)
        End Function

        Public ReadOnly Property Text As Object
            Get
                If A.Rows = 1 AndAlso A.Cols = 1 Then Return DisplayText(Sheet, A.R1, A.C1)
                Dim first = DisplayText(Sheet, A.R1, A.C1)
                For r = A.R1 To A.R2
                    For c = A.C1 To A.C2
                        If DisplayText(Sheet, r, c) <> first Then Return Nothing
                    Next
                Next
                Return first
            End Get
        End Property

        Public Property Formula As Object
            Get
                Dim cell = Sheet.GetCell(A.R1, A.C1)
                If cell Is Nothing Then Return ""
                If Not String.IsNullOrEmpty(cell.Formula) Then Return cell.Formula
                ' For a constant, Excel's Formula returns the value as entered, unformatted. Here
                ' it returns the displayed text, so 1.5 under format "0.00" reads "1.50".
                Return If(cell.Value Is Nothing, "", DisplayText(Sheet, A.R1, A.C1))
            End Get
            Set(v As Object)
                Dim s = If(v Is Nothing, "", CStr(v))
                For Each x In AreaList
                    For r = x.R1 To x.R2
                        For c = x.C1 To x.C2
                            If s.StartsWith("=") Then
                                Dim cell = Sheet.EnsureCell(r, c)
                                ' The formula is never evaluated and the cell's value is cleared,
                                ' so Value and Text read empty, whereas Excel returns the computed
                                ' result.
                                cell.Formula = s : cell.Value = Nothing
                            Else
                                WriteCell(r, c, s)
                            End If
                        Next
                    Next
                Next
            End Set
        End Property

        Public ReadOnly Property HasFormula As Object
            Get
                Dim any = False, all = True
                ' Only the first area, and within it at most the first 10001 rows and 1001
                ' columns, is checked, whereas Excel considers every cell.
                For r = A.R1 To Math.Min(A.R2, A.R1 + 10000)
                    For c = A.C1 To Math.Min(A.C2, A.C1 + 1000)
                        Dim cell = Sheet.GetCell(r, c)
                        If cell IsNot Nothing AndAlso Not String.IsNullOrEmpty(cell.Formula) Then any = True Else all = False
                    Next
                Next
                If all Then Return True
                If Not any Then Return False
                Return Nothing
            End Get
        End Property

        ' ---------- formats ----------
        Friend Function GetFormat(name As String, defaultValue As Object) As Object
            ' Only the first cell of the first area is read, whereas Excel returns Null when the
            ' cells of the range differ in that format.
            Return Sheet.GetFmt(A.R1, A.C1, name, defaultValue)
        End Function

        Friend Sub SetFormat(name As String, value As Object)
            For Each x In AreaList
                Sheet.SetFmt(x, name, value)
            Next
        End Sub

        Public Property NumberFormat As Object
            Get
                Return GetFormat("NumberFormat", "General")
            End Get
            Set(v As Object)
                SetFormat("NumberFormat", CStr(v))
            End Set
        End Property

        Public Property NumberFormatLocal As Object
            Get
                Return GetFormat("NumberFormat", "G/通用格式")
            End Get
            Set(v As Object)
                Dim s = CStr(v)
                SetFormat("NumberFormat", If(s = "G/通用格式", "General", s))
            End Set
        End Property

        Public Property HorizontalAlignment As Object
            Get
                Return GetFormat("HorizontalAlignment", 1)
            End Get
            Set(v As Object)
                SetFormat("HorizontalAlignment", v)
            End Set
        End Property

        Public Property VerticalAlignment As Object
            Get
                Return GetFormat("VerticalAlignment", -4107)
            End Get
            Set(v As Object)
                SetFormat("VerticalAlignment", v)
            End Set
        End Property

        Public Property WrapText As Object
            Get
                Return GetFormat("WrapText", False)
            End Get
            Set(v As Object)
                SetFormat("WrapText", CBool(v))
            End Set
        End Property

        Public ReadOnly Property Interior As CellFormat
            Get
                Return New CellFormat(Me, "Interior.")
            End Get
        End Property

        Public ReadOnly Property Font As CellFormat
            Get
                Return New CellFormat(Me, "Font.")
            End Get
        End Property

        Public ReadOnly Property Borders(Optional index As Object = Nothing) As CellFormat
            Get
                If Given(index) Then Return New CellFormat(Me, "Border" & CInt(index) & ".")
                ' A setting made through Borders without an index is stored under its own prefix
                ' and is not seen through Borders(i) for any edge, whereas in Excel it sets every
                ' edge.
                Return New CellFormat(Me, "Border.")
            End Get
        End Property

        Public Property ColumnWidth As Object
            Get
                Dim d As Dictionary(Of String, Object) = Nothing
                Dim v As Object = Nothing
                ' Only the first column's width is returned, whereas Excel gives Null when the
                ' columns of the range differ in width.
                If Sheet.ColFmt.TryGetValue(A.C1, d) AndAlso d.TryGetValue("ColumnWidth", v) Then Return v
                Return 8.38
            End Get
            Set(v As Object)
                For c = A.C1 To A.C2
                    Sheet.SetColFmt(c, "ColumnWidth", CDbl(v))
                Next
            End Set
        End Property

        Public Property RowHeight As Object
            Get
                Dim d As Dictionary(Of String, Object) = Nothing
                Dim v As Object = Nothing
                ' Only the first row's height is returned, whereas Excel gives Null when the rows
                ' of the range differ in height.
                If Sheet.RowFmt.TryGetValue(A.R1, d) AndAlso d.TryGetValue("RowHeight", v) Then Return v
                Return 14.25
            End Get
            Set(v As Object)
                For r = A.R1 To A.R2
                    Sheet.SetRowFmt(r, "RowHeight", CDbl(v))
                Next
            End Set
        End Property

        ''' <summary>Hidden of whole rows (a Rows/EntireRow range) or whole columns (a Columns/EntireColumn range).</summary>
        Public Property Hidden As Object
            Get
                If Mode = 2 OrElse (A.R1 = 1 AndAlso A.R2 = Worksheet.MaxRows) Then
                    Dim d As Dictionary(Of String, Object) = Nothing
                    Return Sheet.ColFmt.TryGetValue(A.C1, d) AndAlso d.ContainsKey("Hidden")
                End If
                Dim rd As Dictionary(Of String, Object) = Nothing
                Return Sheet.RowFmt.TryGetValue(A.R1, rd) AndAlso rd.ContainsKey("Hidden")
            End Get
            Set(v As Object)
                Dim h As Object = If(CBool(v), CObj(True), Nothing)
                If Mode = 2 OrElse (A.R1 = 1 AndAlso A.R2 = Worksheet.MaxRows) Then
                    For c = A.C1 To A.C2
                        Sheet.SetColFmt(c, "Hidden", h)
                    Next
                ElseIf Mode = 1 OrElse (A.C1 = 1 AndAlso A.C2 = Worksheet.MaxCols) Then
                    For r = A.R1 To A.R2
                        Sheet.SetRowFmt(r, "Hidden", h)
                    Next
                Else
                    Throw New COMException("不能设置类 Range 的 Hidden 属性：只能隐藏整行或整列")
                End If
            End Set
        End Property

        ''' <summary>Widths from the longest text in each column (rows are left at their height).</summary>
        Public Function AutoFit() As Object
            ' Row heights are never changed. Widths count characters rather than measuring the
            ' font, and only up to the first 501 columns are sized, whereas Excel also fits row
            ' heights and measures the rendered text.
            If Mode = 1 Then Return True
            For c = A.C1 To Math.Min(A.C2, A.C1 + 500)
                Dim longest = 0
                For Each kv In Sheet.CellsIn(New Area(A.R1, c, A.R2, c))
                    longest = Math.Max(longest, DisplayText(Sheet, Worksheet.KeyRow(kv.Key), c).Length)
                Next
                Sheet.SetColFmt(c, "ColumnWidth", Math.Max(8.38, longest + 1.0))
            Next
            Return True
        End Function

        ' ---------- merges ----------
        Public Property MergeCells As Object
            Get
                Dim inside = 0, touching = 0
                For Each m In Sheet.Merged
                    If m.Intersect(A) Is Nothing Then Continue For
                    touching += 1
                    If m.Intersect(A) IsNot Nothing AndAlso A.Contains(m.R1, m.C1) AndAlso A.Contains(m.R2, m.C2) Then inside += 1
                Next
                If touching = 0 Then Return False
                Dim covered As Long = 0
                For Each m In Sheet.Merged
                    Dim x = m.Intersect(A)
                    If x IsNot Nothing Then covered += CLng(x.Rows) * x.Cols
                Next
                If inside = touching AndAlso covered = CLng(A.Rows) * A.Cols Then Return True
                Return Nothing
            End Get
            Set(v As Object)
                If CBool(v) Then Merge() Else UnMerge()
            End Set
        End Property

        Public ReadOnly Property MergeArea As Range
            Get
                For Each m In Sheet.Merged
                    If m.Contains(A.R1, A.C1) Then Return Make(New Area(m.R1, m.C1, m.R2, m.C2))
                Next
                Return Make(New Area(A.R1, A.C1, A.R1, A.C1))
            End Get
        End Property

        ''' <summary>Merges each area; the top-left value is kept and the other cells are cleared.</summary>
        Public Sub Merge(Optional Across As Object = Nothing)
            ' Across is ignored, so each area is merged as one block, whereas Excel with Across
            ' True merges each row of the area separately.
            For Each x In AreaList
                Sheet.Merged.RemoveAll(Function(m) m.Intersect(x) IsNot Nothing)
                For r = x.R1 To x.R2
                    For c = x.C1 To x.C2
                        If r <> x.R1 OrElse c <> x.C1 Then
                            Dim cell = Sheet.GetCell(r, c)
                            If cell IsNot Nothing Then cell.Value = Nothing : cell.Formula = Nothing
                        End If
                    Next
                Next
                If x.Rows > 1 OrElse x.Cols > 1 Then Sheet.Merged.Add(New Area(x.R1, x.C1, x.R2, x.C2))
            Next
        End Sub

        Public Sub UnMerge()
            For Each x In AreaList
                Sheet.Merged.RemoveAll(Function(m) m.Intersect(x) IsNot Nothing)
            Next
        End Sub

        ' ---------- find / replace ----------
        Private Shared _lastWhat As String = ""
        Private Shared _lastLookIn As Integer = -4123, _lastLookAt As Integer = 2, _lastOrder As Integer = 1
        Private Shared _lastMatchCase As Boolean = False

        ''' <summary>Cells of this range that hold something (value, formula or comment), optionally only those
        ''' keep accepts, in search order (by rows, or by columns), area by area.</summary>
        Private Function OrderedCandidates(byColumns As Boolean, Optional keep As Func(Of Integer, Integer, Boolean) = Nothing) As List(Of Integer())
            Dim list As New List(Of Integer())
            For Each x In AreaList
                Dim part As New List(Of Integer())
                For Each kv In Sheet.CellsIn(x)
                    Dim kr = Worksheet.KeyRow(kv.Key), kc = Worksheet.KeyCol(kv.Key)
                    If (Not kv.Value.IsBlank OrElse kv.Value.Comment IsNot Nothing) AndAlso (keep Is Nothing OrElse keep(kr, kc)) Then part.Add({kr, kc})
                Next
                If byColumns Then
                    part.Sort(Function(p, q) If(p(1) <> q(1), p(1).CompareTo(q(1)), p(0).CompareTo(q(0))))
                Else
                    part.Sort(Function(p, q) If(p(0) <> q(0), p(0).CompareTo(q(0)), p(1).CompareTo(q(1))))
                End If
                list.AddRange(part)
            Next
            Return list
        End Function

        Private Shared Function WildcardRegex(what As String, whole As Boolean, matchCase As Boolean) As Regex
            Dim sb As New Text.StringBuilder()
            Dim i = 0
            Do While i < what.Length
                Dim ch = what(i)
                If ch = "~"c AndAlso i + 1 < what.Length AndAlso "*?~".IndexOf(what(i + 1)) >= 0 Then
                    sb.Append(Regex.Escape(what(i + 1).ToString())) : i += 2 : Continue Do
                End If
                If ch = "*"c Then
                    sb.Append(".*")
                ElseIf ch = "?"c Then
                    sb.Append(".")
                Else
                    sb.Append(Regex.Escape(ch.ToString()))
                End If
                i += 1
            Loop
            Dim pat = If(whole, "^" & sb.ToString() & "$", sb.ToString())
            Return New Regex(pat, If(matchCase, RegexOptions.Singleline, RegexOptions.Singleline Or RegexOptions.IgnoreCase))
        End Function

        Private Function SearchText(r As Integer, c As Integer, lookIn As Integer) As String
            Dim cell = Sheet.GetCell(r, c)
            If cell Is Nothing Then Return Nothing
            If lookIn = -4144 Then Return cell.Comment
            If lookIn = -4123 AndAlso Not String.IsNullOrEmpty(cell.Formula) Then Return cell.Formula
            If cell.Value Is Nothing Then Return Nothing
            Return DisplayText(Sheet, r, c)
        End Function

        Private Function Search(what As String, after As Object, lookIn As Integer, lookAt As Integer, order As Integer, direction As Integer, matchCase As Boolean) As Range
            Dim rx = WildcardRegex(what, lookAt = 1, matchCase)
            Dim ar As Integer = A.R1, ac As Integer = A.C1
            If TypeOf after Is Range Then ar = DirectCast(after, Range).Row : ac = DirectCast(after, Range).Column
            ' Search order within an area as one number: row then column (by rows) or column then row (by columns).
            Dim keyOf = Function(r As Integer, c As Integer) As Long
                            Return If(order = 2, CLng(c) * (1L << 21) + r, CLng(r) * (1L << 15) + c)
                        End Function
            Dim afterArea = AreaList.FindIndex(Function(x) x.Contains(ar, ac))
            Dim kAfter = keyOf(ar, ac)
            Dim prev = direction = 2, n = AreaList.Count
            Dim stored As New Area(1, 1, Math.Max(Sheet.MaxRow, 1), Math.Max(Sheet.MaxCol, 1))
            ' Cells are walked in search order from After's area on, wrapping round to it (pass n), up to the first match:
            ' in After's area the cells past After come first (pass 0), those before it later (pass n), After itself last.
            For i = 0 To n
                Dim ai = ((Math.Max(afterArea, 0) + If(prev, -i, i)) Mod n + n) Mod n
                Dim x = AreaList(ai).Intersect(stored)
                Dim ends = i = 0 OrElse i = n, fromAfter = (i = 0) <> prev
                If x IsNot Nothing AndAlso ends Then
                    Dim ao = If(order = 2, ac, ar)
                    x = x.Intersect(If(order = 2, New Area(1, ao, Worksheet.MaxRows, If(fromAfter, Worksheet.MaxCols, 1)), New Area(ao, 1, If(fromAfter, Worksheet.MaxRows, 1), Worksheet.MaxCols)))
                End If
                If x Is Nothing Then Continue For
                For Each p In InSearchOrder(x, order = 2, prev)
                    Dim k = keyOf(p(0), p(1))
                    If ends AndAlso (k = kAfter OrElse (k > kAfter) <> fromAfter) Then Continue For
                    Dim t = SearchText(p(0), p(1), lookIn)
                    If t IsNot Nothing AndAlso rx.IsMatch(t) Then Return Make(New Area(p(0), p(1), p(0), p(1)))
                Next
            Next
            Dim ta = If(afterArea < 0, Nothing, SearchText(ar, ac, lookIn))
            If ta Is Nothing OrElse Not rx.IsMatch(ta) Then Return Nothing
            Return Make(New Area(ar, ac, ar, ac))
        End Function

        ''' <summary>Positions of area x in search order (backwards when back): every cell of x when x is no larger than
        ''' a few times the store, else only the stored cells, sorted.</summary>
        Private Iterator Function InSearchOrder(x As Area, byColumns As Boolean, back As Boolean) As IEnumerable(Of Integer())
            If CLng(x.Rows) * x.Cols > 4L * Sheet.CellMap.Count Then
                Dim list = Make(x).OrderedCandidates(byColumns)
                If back Then list.Reverse()
                For Each p In list
                    Yield p
                Next
                Return
            End If
            Dim st = If(back, -1, 1)
            Dim o1 = If(byColumns, x.C1, x.R1), o2 = If(byColumns, x.C2, x.R2), i1 = If(byColumns, x.R1, x.C1), i2 = If(byColumns, x.R2, x.C2)
            For o = If(back, o2, o1) To If(back, o1, o2) Step st
                For i = If(back, i2, i1) To If(back, i1, i2) Step st
                    Yield If(byColumns, New Integer() {i, o}, New Integer() {o, i})
                Next
            Next
        End Function

        ''' <summary>
        ''' Range.Find: LookIn -4163 values / -4123 formulas / -4144 comments, LookAt 1 whole / 2 part,
        ''' SearchOrder 1 by rows / 2 by columns, SearchDirection 1 next / 2 previous; * ? ~ wildcards.
        ''' Omitted settings keep the ones of the previous Find, as Excel does. Nothing when no cell matches.
        ''' </summary>
        Public Function Find(What As Object, Optional After As Object = Nothing, Optional LookIn As Object = Nothing, Optional LookAt As Object = Nothing,
                             Optional SearchOrder As Object = Nothing, Optional SearchDirection As Object = Nothing, Optional MatchCase As Object = Nothing,
                             Optional MatchByte As Object = Nothing, Optional SearchFormat As Object = Nothing) As Range
            _lastWhat = If(What Is Nothing, "", Convert.ToString(What, CultureInfo.InvariantCulture))
            If Given(LookIn) Then _lastLookIn = CInt(LookIn)
            If Given(LookAt) Then _lastLookAt = CInt(LookAt)
            If Given(SearchOrder) Then _lastOrder = CInt(SearchOrder)
            If Given(MatchCase) Then _lastMatchCase = CBool(MatchCase)
            Dim dir = If(Given(SearchDirection), CInt(SearchDirection), 1)
            If _lastWhat = "" Then Return Nothing
            Return Search(_lastWhat, After, _lastLookIn, _lastLookAt, _lastOrder, dir, _lastMatchCase)
        End Function

        Public Function FindNext(Optional After As Object = Nothing) As Range
            If _lastWhat = "" Then Return Nothing
            Return Search(_lastWhat, After, _lastLookIn, _lastLookAt, _lastOrder, 1, _lastMatchCase)
        End Function

        Public Function FindPrevious(Optional After As Object = Nothing) As Range
            If _lastWhat = "" Then Return Nothing
            Return Search(_lastWhat, After, _lastLookIn, _lastLookAt, _lastOrder, 2, _lastMatchCase)
        End Function

        ''' <summary>Replaces text in the values of the range's text cells; True when done.</summary>
        Public Function Replace(What As Object, Replacement As Object, Optional LookAt As Object = Nothing, Optional SearchOrder As Object = Nothing,
                                Optional MatchCase As Object = Nothing, Optional MatchByte As Object = Nothing, Optional SearchFormat As Object = Nothing,
                                Optional ReplaceFormat As Object = Nothing) As Boolean
            Dim whole = Given(LookAt) AndAlso CInt(LookAt) = 1
            ' Only values are searched and formula cells are skipped. LookAt, SearchOrder and
            ' MatchCase are neither saved for the next Find nor taken from the last one (LookAt
            ' defaults to part), whereas Excel also searches formulas and saves these settings.
            Dim rx = WildcardRegex(CStr(What), whole, Given(MatchCase) AndAlso CBool(MatchCase))
            For Each p In OrderedCandidates(False)
                Dim cell = Sheet.GetCell(p(0), p(1))
                If cell.Value Is Nothing Then Continue For
                Dim t = DisplayText(Sheet, p(0), p(1))
                If rx.IsMatch(t) Then WriteCell(p(0), p(1), rx.Replace(t, CStr(Replacement).Replace("$", "$$")))
            Next
            Return True
        End Function

        ' ---------- clearing / deleting / inserting ----------
        Public Function ClearContents() As Object
            For Each x In AreaList
                For Each kv In Sheet.CellsIn(x)
                    kv.Value.Value = Nothing : kv.Value.Formula = Nothing
                Next
            Next
            Return True
        End Function

        Public Function ClearFormats() As Object
            For Each x In AreaList
                For Each kv In Sheet.CellsIn(x)
                    kv.Value.Fmt = Nothing
                Next
                If x.R1 = 1 AndAlso x.R2 = Worksheet.MaxRows Then
                    For c = x.C1 To x.C2
                        Sheet.ColFmt.Remove(c)
                    Next
                End If
                If x.C1 = 1 AndAlso x.C2 = Worksheet.MaxCols Then
                    For r = x.R1 To x.R2
                        Sheet.RowFmt.Remove(r)
                    Next
                End If
            Next
            Return True
        End Function

        Public Function Clear() As Object
            ClearContents()
            ClearFormats()
            Return True
        End Function

        Public Function ClearComments() As Object
            For Each x In AreaList
                For Each kv In Sheet.CellsIn(x)
                    kv.Value.Comment = Nothing
                Next
            Next
            Return True
        End Function

        ''' <summary>Deletes the cells: whole rows/columns, or shifts the rest up (xlShiftUp -4162) or left
        ''' (xlShiftToLeft -4159); when omitted, a range wider than tall shifts up, otherwise left.</summary>
        Public Function Delete(Optional Shift As Object = Nothing) As Object
            ' Cells are moved by position only: formulas and defined names that refer to moved or
            ' deleted cells are not adjusted, whereas Excel updates their references.
            For Each x In AreaList.OrderByDescending(Function(q) q.R1).ThenByDescending(Function(q) q.C1).ToList()
                If x.C1 = 1 AndAlso x.C2 = Worksheet.MaxCols Then
                    Sheet.DeleteRows(x.R1, x.R2)
                ElseIf x.R1 = 1 AndAlso x.R2 = Worksheet.MaxRows Then
                    Sheet.DeleteCols(x.C1, x.C2)
                Else
                    Dim up = If(Given(Shift), CInt(Shift) = -4162, x.Cols >= x.Rows)
                    Dim n = If(up, x.Rows, x.Cols)
                    Dim ax = x
                    If up Then
                        Sheet.Remap(Function(r, c) If(c < ax.C1 OrElse c > ax.C2 OrElse r < ax.R1, {r, c}, If(r > ax.R2, {r - n, c}, Nothing)))
                    Else
                        Sheet.Remap(Function(r, c) If(r < ax.R1 OrElse r > ax.R2 OrElse c < ax.C1, {r, c}, If(c > ax.C2, {r, c - n}, Nothing)))
                    End If
                End If
            Next
            Return True
        End Function

        ''' <summary>Inserts cells: whole rows/columns, or shifts down (xlShiftDown -4121) or right (xlShiftToRight -4161).</summary>
        Public Function Insert(Optional Shift As Object = Nothing, Optional CopyOrigin As Object = Nothing) As Object
            ' Only the first area is used and CopyOrigin is ignored, so inserted cells get no
            ' formatting, whereas Excel by default takes the format from above or to the left. As
            ' with Delete, formulas and names are not adjusted.
            Dim x = A
            If x.C1 = 1 AndAlso x.C2 = Worksheet.MaxCols Then
                Sheet.InsertRows(x.R1, x.Rows)
            ElseIf x.R1 = 1 AndAlso x.R2 = Worksheet.MaxRows Then
                Sheet.InsertCols(x.C1, x.Cols)
            Else
                Dim down = If(Given(Shift), CInt(Shift) = -4121, x.Cols >= x.Rows)
                If down Then
                    Sheet.Remap(Function(r, c) If(c < x.C1 OrElse c > x.C2 OrElse r < x.R1, {r, c}, {r + x.Rows, c}))
                Else
                    Sheet.Remap(Function(r, c) If(r < x.R1 OrElse r > x.R2 OrElse c < x.C1, {r, c}, {r, c + x.Cols}))
                End If
            End If
            Return True
        End Function

        ' ---------- copy / paste ----------
        Private Sub CopyTo(dest As Range, values As Boolean, formats As Boolean, transpose As Boolean, skipBlanks As Boolean)
            ' Only the first source area is copied, once, to the top-left corner of the
            ' destination's first area. Formulas are copied verbatim without shifting relative
            ' references, and comments are not copied, unlike Excel.
            Dim src = A
            ' copies of the source cells by their offset in the source (the source may be the destination)
            Dim snapshot As New Dictionary(Of Long, Cell)
            For Each kv In Sheet.CellsIn(src)
                snapshot(Worksheet.Key(Worksheet.KeyRow(kv.Key) - src.R1, Worksheet.KeyCol(kv.Key) - src.C1)) = kv.Value.CloneCell()
            Next
            Dim d = dest.AreaList(0)
            For r = 0 To src.Rows - 1
                For c = 0 To src.Cols - 1
                    Dim tr = d.R1 + If(transpose, c, r), tc = d.C1 + If(transpose, r, c)
                    Dim sc As Cell = Nothing
                    snapshot.TryGetValue(Worksheet.Key(r, c), sc)
                    If skipBlanks AndAlso (sc Is Nothing OrElse sc.IsBlank) Then Continue For
                    Dim target = dest.Sheet.EnsureCell(tr, tc)
                    If values Then
                        target.Value = If(sc Is Nothing, Nothing, sc.Value)
                        target.Formula = If(sc Is Nothing, Nothing, sc.Formula)
                    End If
                    If formats Then target.Fmt = If(sc Is Nothing OrElse sc.Fmt Is Nothing, Nothing, New Dictionary(Of String, Object)(sc.Fmt))
                Next
            Next
        End Sub

        Public Function Copy(Optional Destination As Object = Nothing) As Object
            If Given(Destination) Then
                CopyTo(DirectCast(Destination, Range), True, True, False, False)
            Else
                Application.ClipboardRange = Make(New Area(A.R1, A.C1, A.R2, A.C2))
                Application.ClipboardCut = False
            End If
            Return True
        End Function

        Public Function Cut(Optional Destination As Object = Nothing) As Object
            If Given(Destination) Then
                CopyTo(DirectCast(Destination, Range), True, True, False, False)
                Clear()
            Else
                Application.ClipboardRange = Make(New Area(A.R1, A.C1, A.R2, A.C2))
                Application.ClipboardCut = True
            End If
            Return True
        End Function

        ''' <summary>Pastes the copied range here: xlPasteAll -4104, xlPasteValues -4163, xlPasteFormats -4122.</summary>
        Public Function PasteSpecial(Optional Paste As Object = Nothing, Optional Operation As Object = Nothing, Optional SkipBlanks As Object = Nothing,
                                     Optional Transpose As Object = Nothing) As Object
            Dim src = Application.ClipboardRange
            If src Is Nothing Then Throw New COMException("Range 类的 PasteSpecial 方法无效：剪贴板为空")
            ' Operation is ignored, and xlPasteValues also copies formulas as formulas, whereas
            ' Excel combines values by Operation and pastes formula results for xlPasteValues. Any
            ' other Paste code pastes values and formulas without formats.
            Dim p = If(Given(Paste), CInt(Paste), -4104)
            src.CopyTo(Me, p <> -4122, p = -4104 OrElse p = -4122, Given(Transpose) AndAlso CBool(Transpose), Given(SkipBlanks) AndAlso CBool(SkipBlanks))
            If Application.ClipboardCut Then src.Clear() : Application.ClipboardRange = Nothing
            Return True
        End Function

        ' ---------- selection ----------
        Public Function [Select]() As Object
            Sheet.Activate()
            SyncLock Application.Lock
                Application.SelectionRange = New Range(Sheet, New List(Of Area)(AreaList))
                Application.ActiveCellRange = Make(New Area(A.R1, A.C1, A.R1, A.C1))
            End SyncLock
            Return True
        End Function

        Public Function Activate() As Object
            Sheet.Activate()
            SyncLock Application.Lock
                Dim sel = Application.SelectionRange
                Dim inside = sel IsNot Nothing AndAlso sel.Sheet Is Sheet AndAlso sel.AreaList.Any(Function(x) x.Contains(A.R1, A.C1))
                If Not inside Then Application.SelectionRange = Make(New Area(A.R1, A.C1, A.R1, A.C1))
                Application.ActiveCellRange = Make(New Area(A.R1, A.C1, A.R1, A.C1))
            End SyncLock
            Return True
        End Function

        ' ---------- addresses / names / comments ----------
        Private Shared Function NeedsQuote(s As String) As Boolean
            Return s.IndexOfAny(" -+()&,;'!#$%^{}=~`".ToCharArray()) >= 0
        End Function

        ''' <summary>Address(RowAbsolute, ColumnAbsolute, ReferenceStyle (1 = A1), External, RelativeTo): "$A$1", "A1:C3", "$A:$A", "[Book1]Sheet1!$A$1".</summary>
        Public ReadOnly Property Address(ParamArray args As Object()) As String
            Get
                ' ReferenceStyle and RelativeTo are ignored, so the address is always in A1 style,
                ' whereas Excel gives R1C1 notation for xlR1C1 (-4150).
                Dim RowAbsolute = ArgAt(args, 0), ColumnAbsolute = ArgAt(args, 1), External = ArgAt(args, 3)
                Dim ra = Not Given(RowAbsolute) OrElse CBool(RowAbsolute)
                Dim ca = Not Given(ColumnAbsolute) OrElse CBool(ColumnAbsolute)
                Dim rs = If(ra, "$", ""), cs = If(ca, "$", "")
                Dim parts As New List(Of String)
                For Each x In AreaList
                    If x.R1 = 1 AndAlso x.R2 = Worksheet.MaxRows Then
                        parts.Add(cs & Worksheet.ColLetter(x.C1) & ":" & cs & Worksheet.ColLetter(x.C2))
                    ElseIf x.C1 = 1 AndAlso x.C2 = Worksheet.MaxCols Then
                        parts.Add(rs & x.R1 & ":" & rs & x.R2)
                    ElseIf x.Rows = 1 AndAlso x.Cols = 1 Then
                        parts.Add(cs & Worksheet.ColLetter(x.C1) & rs & x.R1)
                    Else
                        parts.Add(cs & Worksheet.ColLetter(x.C1) & rs & x.R1 & ":" & cs & Worksheet.ColLetter(x.C2) & rs & x.R2)
                    End If
                Next
                Dim addr = String.Join(",", parts)
                If Given(External) AndAlso CBool(External) Then
                    Dim prefix = "[" & Sheet.Book.Name & "]" & Sheet.Name
                    If NeedsQuote(prefix) Then prefix = "'" & prefix.Replace("'", "''") & "'"
                    addr = prefix & "!" & addr
                End If
                Return addr
            End Get
        End Property

        Public ReadOnly Property AddressLocal(Optional RowAbsolute As Object = Nothing, Optional ColumnAbsolute As Object = Nothing, Optional ReferenceStyle As Object = Nothing,
                                              Optional External As Object = Nothing, Optional RelativeTo As Object = Nothing) As String
            Get
                Return Address(RowAbsolute, ColumnAbsolute, ReferenceStyle, External, RelativeTo)
            End Get
        End Property

        Public Property Name As Object
            Get
                Dim mine = "=" & Address(True, True, 1, True)
                For Each kv In Sheet.Book.NameMap
                    If String.Equals(kv.Value, mine, StringComparison.OrdinalIgnoreCase) Then Return New Name(Sheet.Book, kv.Key)
                Next
                Throw New COMException("该区域没有定义名称")
            End Get
            Set(v As Object)
                Sheet.Book.NameMap(CStr(v)) = "=" & Address(True, True, 1, True)
            End Set
        End Property

        Public ReadOnly Property Comment As Comment
            Get
                Dim cell = Sheet.GetCell(A.R1, A.C1)
                If cell Is Nothing OrElse cell.Comment Is Nothing Then Return Nothing
                Return New Comment(cell.Comment)
            End Get
        End Property

        Public Function AddComment(Optional Text As Object = Nothing) As Comment
            Dim cell = Sheet.EnsureCell(A.R1, A.C1)
            If cell.Comment IsNot Nothing Then Throw New COMException("该单元格已有批注")
            cell.Comment = If(Given(Text), CStr(Text), "")
            Return New Comment(cell.Comment)
        End Function

        ''' <summary>
        ''' The body is empty because formulas are never evaluated here.
        ''' </summary>
        Public Sub Calculate()
        End Sub

        ' ---------- special cells ----------
        ''' <summary>
        ''' SpecialCells: 2 constants (Value: 1 numbers, 2 text, 4 logical, 16 errors), -4123 formulas, 4 blanks,
        ''' 11 last cell, 12 visible, -4144 comments. A single-cell range searches the used range. Runs of cells in a
        ''' row become areas, and equal runs in consecutive rows join. Fails when no cell qualifies, as Excel does.
        ''' </summary>
        Public Function SpecialCells(Type As Integer, Optional Value As Object = Nothing) As Range
            Dim scope As List(Of Area) = AreaList
            If Count = 1 Then scope = Sheet.UsedRange.AreaList
            If Type = 11 Then
                Dim u = Sheet.UsedRange.AreaList(0)
                Return Make(New Area(u.R2, u.C2, u.R2, u.C2))
            End If
            Dim used = Sheet.UsedRange.AreaList(0)
            Dim valMask = If(Given(Value), CInt(Value), 23)
            Dim pick = Function(r As Integer, c As Integer) As Boolean
                           Dim cell = Sheet.GetCell(r, c)
                           Select Case Type
                               Case 2
                                   If cell Is Nothing OrElse cell.Value Is Nothing OrElse Not String.IsNullOrEmpty(cell.Formula) Then Return False
                                   Dim v = cell.Value
                                   ' Errors are recognised only as text starting with "#", so a
                                   ' text constant such as "#1" counts as an error, not as text.
                                   Dim kind = If(TypeOf v Is Double OrElse TypeOf v Is Date, 1, If(TypeOf v Is Boolean, 4, If(CStr(v).StartsWith("#"), 16, 2)))
                                   Return (valMask And kind) <> 0
                               Case -4123
                                   ' The Value mask is ignored for formulas, whereas Excel applies
                                   ' it to formula results as well.
                                   Return cell IsNot Nothing AndAlso Not String.IsNullOrEmpty(cell.Formula)
                               Case 4
                                   Return used.Contains(r, c) AndAlso (cell Is Nothing OrElse cell.IsBlank)
                               Case -4144
                                   Return cell IsNot Nothing AndAlso cell.Comment IsNot Nothing
                               Case 12
                                   Return Not (Sheet.RowFmt.ContainsKey(r) AndAlso Sheet.RowFmt(r).ContainsKey("Hidden")) AndAlso
                                          Not (Sheet.ColFmt.ContainsKey(c) AndAlso Sheet.ColFmt(c).ContainsKey("Hidden"))
                           End Select
                           ' Types not handled above select nothing and so end in the "no cells"
                           ' failure, whereas Excel supports further types such as data
                           ' validation.
                           Return False
                       End Function
            Dim runs As New List(Of Area)
            For Each x0 In scope
                Dim x = If(Type = 4 OrElse Type = 12, x0.Intersect(used), x0)
                If x Is Nothing Then Continue For
                If Type = 12 AndAlso x0.Intersect(used) IsNot Nothing Then x = x0
                For r = x.R1 To Math.Min(x.R2, If(Type = 12, used.R2, x.R2))
                    Dim start = -1
                    For c = x.C1 To Math.Min(x.C2, If(Type = 12, used.C2, x.C2)) + 1
                        Dim ok = c <= Math.Min(x.C2, If(Type = 12, used.C2, x.C2)) AndAlso pick(r, c)
                        If ok AndAlso start = -1 Then start = c
                        If Not ok AndAlso start <> -1 Then
                            Dim last = runs.LastOrDefault(Function(q) q.R2 = r - 1 AndAlso q.C1 = start AndAlso q.C2 = c - 1)
                            If last IsNot Nothing Then last.R2 = r Else runs.Add(New Area(r, start, r, c - 1))
                            start = -1
                        End If
                    Next
                Next
            Next
            If runs.Count = 0 Then Throw New COMException("未找到单元格。")
            Return New Range(Sheet, runs)
        End Function

        ' ---------- sort / filter ----------
        Private Shared Function SortRank(v As Object) As Integer
            If v Is Nothing Then Return 4
            If TypeOf v Is Double OrElse TypeOf v Is Date Then Return 0
            If TypeOf v Is Boolean Then Return 2
            If TypeOf v Is String AndAlso CStr(v).StartsWith("#") Then Return 3
            Return 1
        End Function

        ''' <summary>
        ''' Sorts the rows of an area (the header row stays) by keys {column offset, 1 = descending}: numbers,
        ''' then text, then logical values, then errors; blank keys always last; stable. Cells move with their formats.
        ''' </summary>
        Friend Shared Sub SortRows(ws As Worksheet, area As Area, keys As List(Of Integer()), hasHeader As Boolean, matchCase As Boolean)
            Dim r1 = area.R1 + If(hasHeader, 1, 0)
            If r1 >= area.R2 Then Return
            Dim rows As New List(Of Integer)
            For r = r1 To area.R2
                rows.Add(r)
            Next
            Dim cmpOpt = If(matchCase, CompareOptions.None, CompareOptions.IgnoreCase)
            Dim keyOf = Function(r As Integer, k As Integer) As Object
                            Dim cell = ws.GetCell(r, area.C1 + k)
                            Return If(cell Is Nothing, Nothing, cell.Value)
                        End Function
            Dim comparison As Comparison(Of Integer) =
                Function(p, q)
                    For Each k In keys
                        Dim a = keyOf(p, k(0)), b = keyOf(q, k(0))
                        Dim ra = SortRank(a), rb = SortRank(b)
                        If ra = 4 OrElse rb = 4 Then
                            If ra <> rb Then Return If(ra = 4, 1, -1)
                            Continue For
                        End If
                        Dim res As Integer
                        If ra <> rb Then
                            res = ra.CompareTo(rb)
                        ElseIf ra = 0 Then
                            res = Convert.ToDouble(If(TypeOf a Is Date, DirectCast(a, Date).ToOADate(), a)).CompareTo(Convert.ToDouble(If(TypeOf b Is Date, DirectCast(b, Date).ToOADate(), b)))
                        ElseIf ra = 2 Then
                            res = CBool(a).CompareTo(CBool(b))
                        Else
                            res = String.Compare(CStr(a), CStr(b), CultureInfo.InvariantCulture, cmpOpt)
                        End If
                        If k(1) = 1 Then res = -res
                        If res <> 0 Then Return res
                    Next
                    Return p.CompareTo(q)
                End Function
            Dim sorted = rows.ToList()
            sorted.Sort(comparison)
            Dim moved As New Dictionary(Of Long, Cell)
            For i = 0 To sorted.Count - 1
                Dim fromRow = sorted(i), toRow = rows(i)
                For c = area.C1 To area.C2
                    Dim cell = ws.GetCell(fromRow, c)
                    If cell IsNot Nothing Then moved(Worksheet.Key(toRow, c)) = cell
                Next
            Next
            For r = r1 To area.R2
                For c = area.C1 To area.C2
                    ws.CellMap.Remove(Worksheet.Key(r, c))
                Next
            Next
            For Each kv In moved
                ws.CellMap(kv.Key) = kv.Value
                ws.MaxRow = Math.Max(ws.MaxRow, Worksheet.KeyRow(kv.Key))
            Next
        End Sub

        ''' <summary>Range.Sort(Key1, Order1, Key2, Type, Order2, Key3, Order3, Header (1 yes, 2 no), OrderCustom, MatchCase, Orientation (1 rows)).</summary>
        Public Function Sort(Optional Key1 As Object = Nothing, Optional Order1 As Object = Nothing, Optional Key2 As Object = Nothing, Optional Type As Object = Nothing,
                             Optional Order2 As Object = Nothing, Optional Key3 As Object = Nothing, Optional Order3 As Object = Nothing, Optional Header As Object = Nothing,
                             Optional OrderCustom As Object = Nothing, Optional MatchCase As Object = Nothing, Optional Orientation As Object = Nothing,
                             Optional SortMethod As Object = Nothing, Optional DataOption1 As Object = Nothing, Optional DataOption2 As Object = Nothing,
                             Optional DataOption3 As Object = Nothing) As Object
            Dim keys As New List(Of Integer())
            Dim add = Sub(k As Object, o As Object)
                          If Not Given(k) Then Return
                          Dim kr As Range = If(TypeOf k Is Range, DirectCast(k, Range), Sheet.Range(CStr(k)))
                          keys.Add({kr.Column - A.C1, If(Given(o) AndAlso CInt(o) = 2, 1, 0)})
                      End Sub
            add(Key1, Order1) : add(Key2, Order2) : add(Key3, Order3)
            If keys.Count = 0 Then Throw New COMException("排序引用无效")
            ' Type, OrderCustom, Orientation, SortMethod and the DataOption arguments are ignored,
            ' so rows are always reordered by column keys, whereas Excel can also sort columns
            ' left to right and by custom lists.
            SortRows(Sheet, A, keys, Given(Header) AndAlso CInt(Header) = 1, Given(MatchCase) AndAlso CBool(MatchCase))
            Return True
        End Function

        ''' <summary>AutoFilter with no arguments toggles the filter; with Field and Criteria1 ("=x" or "x") it hides the
        ''' data rows whose cell in that field differs.</summary>
        Public Function AutoFilter(Optional Field As Object = Nothing, Optional Criteria1 As Object = Nothing, Optional [Operator] As Object = Nothing,
                                   Optional Criteria2 As Object = Nothing, Optional VisibleDropDown As Object = Nothing) As Object
            If Not Given(Field) Then
                ' Turning the filter off here leaves the rows it hid still hidden, whereas Excel
                ' shows all rows again when the AutoFilter is removed.
                Sheet.AutoFilterMode = Not Sheet.AutoFilterMode
                Return True
            End If
            Sheet.AutoFilterMode = True
            Dim col = A.C1 + CInt(Field) - 1
            ' Only equality with Criteria1 on the displayed text is tested; Operator, Criteria2,
            ' wildcards and comparisons such as ">10" are not applied, unlike Excel.
            Dim crit = If(Given(Criteria1), CStr(Criteria1).TrimStart("="c), Nothing)
            For r = A.R1 + 1 To A.R2
                Dim hide = crit IsNot Nothing AndAlso Not String.Equals(DisplayText(Sheet, r, col), crit, StringComparison.OrdinalIgnoreCase)
                If hide Then
                    Sheet.FilterHidden.Add(r) : Sheet.SetRowFmt(r, "Hidden", True)
                ElseIf Sheet.FilterHidden.Remove(r) Then
                    Sheet.SetRowFmt(r, "Hidden", Nothing)
                End If
            Next
            Return True
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Dim items As New List(Of Range)
            For Each x In AreaList
                If Mode = 1 Then
                    For r = x.R1 To x.R2
                        items.Add(Make(New Area(r, x.C1, r, x.C2), 1))
                    Next
                ElseIf Mode = 2 Then
                    For c = x.C1 To x.C2
                        items.Add(Make(New Area(x.R1, c, x.R2, c), 2))
                    Next
                Else
                    ' Enumerating an area of more than five million cells fails here, whereas
                    ' Excel imposes no such limit.
                    If CLng(x.Rows) * x.Cols > 5000000L Then Throw New COMException("区域过大，无法逐格枚举")
                    For r = x.R1 To x.R2
                        For c = x.C1 To x.C2
                            items.Add(Make(New Area(r, c, r, c)))
                        Next
                    Next
                End If
            Next
            Return items.GetEnumerator()
        End Function
    End Class

    ''' <summary>Range.Areas.</summary>
    Public Class Areas
        Implements IEnumerable
        Private ReadOnly _r As Range

        Friend Sub New(r As Range)
            _r = r
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _r.AreaList.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(index As Integer) As Range
            Get
                If index < 1 OrElse index > _r.AreaList.Count Then Throw New COMException("下标越界")
                Dim x = _r.AreaList(index - 1)
                Return New Range(_r.Sheet, New List(Of Area) From {New Area(x.R1, x.C1, x.R2, x.C2)})
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Enumerable.Range(1, Count).Select(Function(i) Item(i)).ToList().GetEnumerator()
        End Function
    End Class

    ''' <summary>Range.Interior / Range.Font / Range.Borders(i): format values stored on the cells under a name prefix.</summary>
    Public Class CellFormat
        Private ReadOnly _r As Range
        Private ReadOnly _prefix As String

        Friend Sub New(r As Range, prefix As String)
            _r = r : _prefix = prefix
        End Sub

        Private Function GetV(n As String, d As Object) As Object
            Return _r.GetFormat(_prefix & n, d)
        End Function

        Private Sub SetV(n As String, v As Object)
            _r.SetFormat(_prefix & n, v)
        End Sub

        Default Public ReadOnly Property Item(index As Object) As CellFormat
            Get
                Return New CellFormat(_r, "Border" & CInt(index) & ".")
            End Get
        End Property

        Public ReadOnly Property Count As Integer = 6

        Public Property Color As Object
            Get
                Return GetV("Color", If(_prefix = "Interior.", 16777215, 0))
            End Get
            Set(v As Object)
                SetV("Color", CInt(v))
            End Set
        End Property

        Public Property ColorIndex As Object
            Get
                Return GetV("ColorIndex", -4142)
            End Get
            Set(v As Object)
                SetV("ColorIndex", CInt(v))
            End Set
        End Property

        Public Property Pattern As Object
            Get
                Return GetV("Pattern", -4142)
            End Get
            Set(v As Object)
                SetV("Pattern", CInt(v))
                If CInt(v) = -4142 Then SetV("Color", Nothing) : SetV("ColorIndex", Nothing)
            End Set
        End Property

        Public Property Bold As Object
            Get
                Return GetV("Bold", False)
            End Get
            Set(v As Object)
                SetV("Bold", CBool(v))
            End Set
        End Property

        Public Property Name As Object
            Get
                Return GetV("Name", "等线")
            End Get
            Set(v As Object)
                SetV("Name", CStr(v))
            End Set
        End Property

        Public Property Size As Object
            Get
                Return GetV("Size", 11.0)
            End Get
            Set(v As Object)
                SetV("Size", CDbl(v))
            End Set
        End Property

        Public Property LineStyle As Object
            Get
                Return GetV("LineStyle", -4142)
            End Get
            Set(v As Object)
                SetV("LineStyle", CInt(v))
            End Set
        End Property

        Public Property Weight As Object
            Get
                Return GetV("Weight", 2)
            End Get
            Set(v As Object)
                SetV("Weight", CInt(v))
            End Set
        End Property
    End Class

End Namespace
