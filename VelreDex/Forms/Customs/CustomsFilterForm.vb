' A Windows Forms window exposed to COM takes a table from a 2-D array, nested ListCOM lists, a
' JSON array or an Excel cell's current region, and keeps it as headers plus string rows.
' ApplyFilter builds the displayed rows from the loaded rows, and a virtual ListView draws them on
' demand through the visible-column list. ApplyStatistics replaces the displayed rows and headers
' with grouped counts and sums, and HandleToggleDetail switches between those totals and one
' group's source rows. All of this shares the display rows, the display-to-source index map and
' the header list, which each mode swaps out. Column choices, widths and window size are saved to
' a settings file on close and read back when the form is constructed.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json.Linq

Namespace Forms.Customs
''' <summary>
''' 海关关单数据筛选展示窗体
''' 供企业 VBA 调用的 COM 组件，承接单元格/ListCOM/JSON 数据，
''' 提供筛选、统计、排序、列配置等能力
''' </summary>
<ComClass(CustomsFilterForm.ClassId, CustomsFilterForm.InterfaceId, CustomsFilterForm.EventsId)>
<ProgId("VelreDex.Forms.Customs.CustomsFilterForm")>
<ComVisible(True)>
Partial Public Class CustomsFilterForm
    Implements ICustomsFilterForm

    ''' <summary>
    ''' These three identities are passed to the ComClass attribute above as the class, interface
    ''' and events identities.
    ''' </summary>
    Public Const ClassId As String = "405DA7FB-DB9B-47F7-B446-11AC671870C0"
    Public Const InterfaceId As String = "454B9BB5-DE2D-4DA8-91FC-E414FA92CADC"
    Public Const EventsId As String = "59E7DA47-858E-441E-9B4E-A16BF8154507"

    ' ========== 数据 ==========
    Private _sourceHeaders As New List(Of String)
    ''' <summary>
    ''' Every loaded row is a string array, and rows need not all have the same length, so each
    ''' reader checks an index against row.Length before using it.
    ''' </summary>
    Private _sourceRows As New List(Of String())
    ''' <summary>
    ''' The rows currently shown, in display order. After filtering, these are the same array
    ''' objects held in _sourceRows, not copies.
    ''' </summary>
    Private _displayRows As New List(Of String())
    ''' <summary>
    ''' Runs parallel to _displayRows and holds each shown row's index in _sourceRows. Statistics
    ''' rows map to -1 because they have no source row.
    ''' </summary>
    Private _displayToSource As New List(Of Integer)
    ''' <summary>
    ''' Zero-based source column indices, in the order they are shown. When the list is empty, every
    ''' loaded column is shown.
    ''' </summary>
    Private _visibleColumnIndices As New List(Of Integer)
    ''' <summary>
    ''' Widths are keyed by source column index rather than by view position, so a width still
    ''' belongs to its column after the column choice changes.
    ''' </summary>
    Private _columnWidths As New Dictionary(Of Integer, Integer)
    ''' <summary>
    ''' The mode text is matched against the cases in MatchSingle, and any text not listed there
    ''' falls back to substring matching.
    ''' </summary>
    Private _matchMode As String = "模糊匹配"
    ' ========== 统计状态 ==========
    Private _isStatisticsView As Boolean = False
    ''' <summary>
    ''' Maps each statistics group key to the _sourceRows indices of the rows counted in that group,
    ''' which lets a group's details be rebuilt later.
    ''' </summary>
    Private _statGroups As New Dictionary(Of String, List(Of Integer))
    ''' <summary>
    ''' This holds the loaded headers as they were when statistics were built. It is Nothing until
    ''' then.
    ''' </summary>
    Private _preStatHeaders As List(Of String) = Nothing
    ''' <summary>
    ''' These hold the statistics rows, mapping and headers while one group's details are shown, so
    ''' the second press returns to them.
    ''' </summary>
    Private _statRows As List(Of String()) = Nothing
    Private _statMap As List(Of Integer) = Nothing
    Private _statHeaders As List(Of String) = Nothing
    Private _isDetailMode As Boolean = False

    ' ========== 关闭状态 ==========
    Private _isClosed As Boolean = False

    ''' <summary>
    ''' Each read creates the settings folder under the user's application data if it is missing, so
    ''' SaveConfig can write without creating it first.
    ''' </summary>
    Private ReadOnly Property ConfigPath As String
        Get
            Dim dir = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "VelreDex")
            If Not Directory.Exists(dir) Then Directory.CreateDirectory(dir)
            Return Path.Combine(dir, "CustomsFilterForm.cfg")
        End Get
    End Property

    Public Sub New()
        InitializeComponent()
        LoadConfig()
    End Sub

    ''' <summary>
    ''' The ListView sizes its rows to fit its small images, so a transparent image one pixel wide
    ''' and height pixels tall raises the row height without drawing anything visible.
    ''' </summary>
    Private Sub SetListViewRowHeight(height As Integer)
        Try
            ' 设置隐形的 SmallImageList 来强制增加行高
            Dim imgList As New ImageList()
            imgList.ImageSize = New Size(1, height)
            Dim bmp As New Bitmap(1, height)
            Using g As Graphics = Graphics.FromImage(bmp)
                g.Clear(Color.Transparent)
            End Using
            imgList.Images.Add(bmp)
            _lv.SmallImageList = imgList
        Catch
            ' 忽略失败，使用默认行高
        End Try
    End Sub

    ' ==================== 配置保存 ====================

    Private Sub SaveConfig()
        ' The settings are written as one key=value line each, which is the format LoadConfig
        ' splits on '='. Any write error is swallowed, so closing the form never fails because of
        ' the file.
        Try
            Dim sb As New StringBuilder()
            ' The key is left out when no columns are chosen, so the next LoadConfig leaves the
            ' list empty and all columns are shown.
            If _visibleColumnIndices.Count > 0 Then
                sb.AppendLine("VisibleColumns=" & String.Join(",", _visibleColumnIndices))
            End If
            For Each kv As KeyValuePair(Of Integer, Integer) In _columnWidths
                sb.AppendLine("ColWidth_" & kv.Key & "=" & kv.Value)
            Next
            sb.AppendLine("WindowWidth=" & Me.Width)
            sb.AppendLine("WindowHeight=" & Me.Height)
            File.WriteAllText(ConfigPath, sb.ToString(), Encoding.UTF8)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' The try block wraps the whole loop, so the first value that fails to parse stops reading
    ''' every line after it, while settings already applied are kept.
    ''' </summary>
    Private Sub LoadConfig()
        Try
            If Not File.Exists(ConfigPath) Then Return
            For Each line In File.ReadAllLines(ConfigPath, Encoding.UTF8)
                Dim parts = line.Split("="c)
                If parts.Length < 2 Then Continue For
                Dim key = parts(0).Trim()
                Dim val = parts(1).Trim()
                If key = "VisibleColumns" AndAlso Not String.IsNullOrEmpty(val) Then
                    ' Stored indices are zero-based because SaveConfig writes
                    ' _visibleColumnIndices directly, unlike the one-based input to
                    ' SetDefaultColumns.
                    _visibleColumnIndices = val.Split(","c).Select(Function(s) Integer.Parse(s.Trim())).ToList()
                ElseIf key.StartsWith("ColWidth_") Then
                    ' The value 9 is the length of the prefix "ColWidth_", so a key such as
                    ' ColWidth_3 sets the width for source column 3.
                    Dim idx = Integer.Parse(key.Substring(9))
                    _columnWidths(idx) = Integer.Parse(val)
                ElseIf key = "WindowWidth" Then
                    Dim w = Integer.Parse(val)
                    ' A saved size smaller than the form's minimum is ignored, and the size set by
                    ' the designer stays.
                    If w >= Me.MinimumSize.Width Then Me.Width = w
                ElseIf key = "WindowHeight" Then
                    Dim h = Integer.Parse(val)
                    If h >= Me.MinimumSize.Height Then Me.Height = h
                End If
            Next
        Catch
        End Try
    End Sub

    ' ==================== 虚拟模式 ====================

    Private Sub HandleRetrieveVirtualItem(sender As Object, e As RetrieveVirtualItemEventArgs)
        ' The ListView can ask for an index that is outside the current rows while the row list is
        ' being swapped, so a placeholder item is returned in that case instead of throwing.
        If e.ItemIndex < 0 OrElse e.ItemIndex >= _displayRows.Count Then
            e.Item = New ListViewItem("?")
            Return
        End If

        Dim row = _displayRows(e.ItemIndex)
        Dim visCols = GetVisibleColumns()
        Dim firstVal As String = If(visCols.Count > 0 AndAlso visCols(0) < row.Length,
                                    row(visCols(0)), "")
        ' Image index 0 refers to the row-height image from SetListViewRowHeight. Each cell is
        ' taken from a source column in the order of the visible columns, and a short row yields
        ' empty cells.
        Dim item = New ListViewItem(firstVal, 0)
        For i = 1 To visCols.Count - 1
            Dim ci = visCols(i)
            item.SubItems.Add(If(ci < row.Length, row(ci), ""))
        Next
        e.Item = item
    End Sub

    Private Sub HandleColumnWidthChanged(sender As Object, e As ColumnWidthChangedEventArgs)
        ' In the statistics view, view columns are statistics columns and do not match source
        ' indices, so their widths are not recorded.
        If _isStatisticsView Then Return
        Dim visCols = GetVisibleColumns()
        If e.ColumnIndex >= 0 AndAlso e.ColumnIndex < visCols.Count Then
            ' e.ColumnIndex is the position in the view. It is turned into a source index through
            ' the same visible-column list that BindDisplay used to build the columns.
            _columnWidths(visCols(e.ColumnIndex)) = _lv.Columns(e.ColumnIndex).Width
        End If
    End Sub

    Private Function GetVisibleColumns() As List(Of Integer)
        ' A statistics view shows all of its own columns, as BindDisplay lists them.
        If _visibleColumnIndices.Count > 0 AndAlso Not _isStatisticsView Then
            ' Chosen columns past the loaded headers are skipped, as BindDisplay gives them no
            ' column.
            Return _visibleColumnIndices.Where(Function(ci) ci < _sourceHeaders.Count).ToList()
        End If
        ' With no headers loaded this still returns column 0, so a virtual item always has a first
        ' cell.
        Return Enumerable.Range(0, Math.Max(1, _sourceHeaders.Count)).ToList()
    End Function

    ' ==================== 数据导入 ====================

    Public Sub LoadFromArray(data As Object) Implements ICustomsFilterForm.LoadFromArray
        ' Any earlier data and statistics state is cleared before the input is checked, so a
        ' rejected input leaves the form empty.
        ClearAll()
        Dim arr As Array = TryCast(data, Array)
        If arr Is Nothing OrElse arr.Rank <> 2 Then
            SetStatus("传入的不是二维数组")
            Return
        End If

        Dim rLb = arr.GetLowerBound(0), rUb = arr.GetUpperBound(0)
        Dim cLb = arr.GetLowerBound(1), cUb = arr.GetUpperBound(1)

        For c = cLb To cUb
            ' The first row of the array is read as the header row. An empty header cell becomes
            ' "Col" plus its real index, so an array whose bounds start at 1, as Excel returns,
            ' gives names from Col1 upward.
            _sourceHeaders.Add(If(arr.GetValue(rLb, c) IsNot Nothing, arr.GetValue(rLb, c).ToString(), "Col" & c))
        Next

        For r = rLb + 1 To rUb
            ' Each row array is zero-based and sized to the column count, whatever the lower
            ' bounds of the input array are.
            Dim rowArr As String() = New String(cUb - cLb) {}
            For c = cLb To cUb
                rowArr(c - cLb) = If(arr.GetValue(r, c) IsNot Nothing, arr.GetValue(r, c).ToString(), "")
            Next
            _sourceRows.Add(rowArr)
        Next

        AfterLoad()
    End Sub

    Public Sub LoadFromListCOM(data As Object) Implements ICustomsFilterForm.LoadFromListCOM
        ClearAll()
        Dim list As ListCOM.ListCOM = TryCast(data, ListCOM.ListCOM)
        If list Is Nothing OrElse list.Count = 0 Then
            SetStatus("传入的不是 ListCOM 嵌套对象")
            Return
        End If

        ' The first element is treated as the header row only when it is itself a ListCOM.
        ' Otherwise it is read as data, and headers are generated from the length of the first
        ' row.
        Dim headerRow = TryCast(list(0), ListCOM.ListCOM)
        Dim startRow = 0
        If headerRow IsNot Nothing Then
            For i = 0 To headerRow.Count - 1
                _sourceHeaders.Add(If(headerRow(i) IsNot Nothing, headerRow(i).ToString(), "Col" & i))
            Next
            startRow = 1
        End If

        For r = startRow To list.Count - 1
            Dim rowCOM = TryCast(list(r), ListCOM.ListCOM)
            ' Any element that is not a ListCOM is skipped, so it takes no row and no source
            ' index.
            If rowCOM Is Nothing Then Continue For
            Dim rowArr(rowCOM.Count - 1) As String
            For c = 0 To rowCOM.Count - 1
                rowArr(c) = If(rowCOM(c) IsNot Nothing, rowCOM(c).ToString(), "")
            Next
            _sourceRows.Add(rowArr)
        Next

        If _sourceHeaders.Count = 0 AndAlso _sourceRows.Count > 0 Then
            For c = 0 To _sourceRows(0).Length - 1
                _sourceHeaders.Add("Col" & (c + 1))
            Next
        End If

        AfterLoad()
    End Sub

    Public Sub LoadFromJson(json As String) Implements ICustomsFilterForm.LoadFromJson
        ClearAll()
        If String.IsNullOrWhiteSpace(json) Then
            SetStatus("JSON 为空")
            Return
        End If

        Try
            Dim token = Newtonsoft.Json.Linq.JToken.Parse(json)
            Dim arr = TryCast(token, Newtonsoft.Json.Linq.JArray)
            ' A single JSON object is wrapped into a one-element array, so it loads as one row.
            If arr Is Nothing AndAlso token.Type = Newtonsoft.Json.Linq.JTokenType.Object Then
                arr = New Newtonsoft.Json.Linq.JArray(CObj(token))
            End If
            If arr Is Nothing OrElse arr.Count = 0 Then
                SetStatus("JSON 无数据")
                Return
            End If

            ' The headers come only from the first object's properties. Properties seen only in
            ' later objects are ignored, and properties missing from a row give empty cells. When
            ' the first element is not an object there are no headers, so every row has no cells.
            Dim first = TryCast(arr(0), Newtonsoft.Json.Linq.JObject)
            If first IsNot Nothing Then
                For Each prop In first.Properties()
                    _sourceHeaders.Add(prop.Name)
                Next
            End If

            For Each item In arr
                Dim row = TryCast(item, Newtonsoft.Json.Linq.JObject)
                If row Is Nothing Then Continue For
                Dim rowArr(_sourceHeaders.Count - 1) As String
                For c = 0 To _sourceHeaders.Count - 1
                    Dim val As Newtonsoft.Json.Linq.JToken = Nothing
                    ' val.ToString() on a nested object or array gives its JSON text, so such a
                    ' value appears as text in a single cell.
                    rowArr(c) = If(row.TryGetValue(_sourceHeaders(c), val) AndAlso val IsNot Nothing,
                                   val.ToString(), "")
                Next
                _sourceRows.Add(rowArr)
            Next
            AfterLoad()
        Catch ex As Exception
            SetStatus("JSON 异常: " & ex.Message)
        End Try
    End Sub

    Public Sub LoadFromCell(cell As Object) Implements ICustomsFilterForm.LoadFromCell
        If cell Is Nothing Then
            SetStatus("单元格对象为空")
            Return
        End If
        Try
            ' The Excel objects are reached through late-bound reflection. CurrentRegion widens
            ' the given cell to the block of filled cells around it, and that block's Value is
            ' passed to LoadFromArray.
            Dim rng = cell.GetType().InvokeMember("CurrentRegion", Reflection.BindingFlags.GetProperty, Nothing, cell, Nothing)
            Dim val = rng.GetType().InvokeMember("Value", Reflection.BindingFlags.GetProperty, Nothing, rng, Nothing)
            If val IsNot Nothing Then
                LoadFromArray(val)
                ' This replaces the record-count status set by BindDisplay with one that also
                ' names the source.
                SetStatus("已加载 " & _sourceRows.Count & " 条 [来源: Excel]")
            End If
        Catch ex As Exception
            SetStatus("读取 Excel 异常: " & ex.Message)
        End Try
    End Sub

    Private Sub AfterLoad()
        ' Each of the five filter slots lists every header, in header order, and initially selects
        ' the header at its own position, so a slot's SelectedIndex is also the source column
        ' index that MatchField reads.
        For i = 0 To 4
            _cmbFields(i).Items.Clear()
            For Each h In _sourceHeaders
                _cmbFields(i).Items.Add(h)
            Next
            If i < _sourceHeaders.Count Then _cmbFields(i).SelectedIndex = i
        Next

        _cmbDateField.Items.Clear()
        ' The sentinel entry at index 0 means that the header index is SelectedIndex minus 1, and
        ' the initial selection turns date filtering off.
        _cmbDateField.Items.Add("无日期条件")
        For Each h In _sourceHeaders
            _cmbDateField.Items.Add(h)
        Next
        _cmbDateField.SelectedIndex = 0

        ApplyFilter()
    End Sub

    ''' <summary>
    ''' Column choices and widths are not cleared here, so they carry over to the next load. The
    ''' headers saved before statistics belong to the old data and are dropped.
    ''' </summary>
    Private Sub ClearAll()
        ' The header list is cleared in place here. Elsewhere it is replaced with a new list, so
        ' the lists saved for statistics and details are not changed by this clear.
        _sourceHeaders.Clear()
        _preStatHeaders = Nothing
        _sourceRows.Clear()
        _displayRows.Clear()
        _displayToSource.Clear()
        _statGroups.Clear()
        _isStatisticsView = False
        _isDetailMode = False
        _lv.Columns.Clear()
        _lv.VirtualListSize = 0
    End Sub

    ' ==================== 列配置 ====================

    Public Sub SetDefaultColumns(indices As String) Implements ICustomsFilterForm.SetDefaultColumns
        ' The input is one-based and comma-separated. For example "3,1" shows source columns 2 and
        ' then 0, in that order. Entries that are not numbers or are below 1 are dropped, and a
        ' repeated number adds that column again.
        _visibleColumnIndices.Clear()
        If String.IsNullOrWhiteSpace(indices) Then Return
        Dim arr = indices.Split(","c)
        For Each s In arr
            Dim idx As Integer
            If Integer.TryParse(s.Trim(), idx) AndAlso idx > 0 Then
                _visibleColumnIndices.Add(idx - 1)
            End If
        Next
        ' The display is rebuilt only when data is loaded. Otherwise the columns take effect on
        ' the next load through AfterLoad.
        If _sourceRows.Count > 0 Then ApplyFilter()
    End Sub

    Public Sub ResetColumns() Implements ICustomsFilterForm.ResetColumns
        _visibleColumnIndices.Clear()
        If _sourceRows.Count > 0 Then ApplyFilter()
    End Sub

    ' ==================== 绑定 & 状态 ====================

    Private Sub BindDisplay()
        ' Rebuilding the columns and setting the virtual size between BeginUpdate and EndUpdate
        ' avoids redrawing for each column added.
        _lv.BeginUpdate()
        Try
            _lv.Columns.Clear()
            Dim visCols = GetVisibleColumns()
            If _isStatisticsView Then
                ' Statistics columns all use a fixed width of 120 and ignore saved widths, because
                ' _columnWidths is keyed by source column.
                For i = 0 To _sourceHeaders.Count - 1
                    _lv.Columns.Add(_sourceHeaders(i), 120)
                Next
            Else
                For Each ci In visCols
                    If ci < _sourceHeaders.Count Then
                        Dim w = 120
                        If _columnWidths.ContainsKey(ci) Then w = _columnWidths(ci)
                        _lv.Columns.Add(_sourceHeaders(ci), w)
                    End If
                Next
            End If
            ' Setting the virtual size last makes the ListView request items only once the columns
            ' for those items exist.
            _lv.VirtualListSize = _displayRows.Count
        Finally
            _lv.EndUpdate()
        End Try
        SetStatus($"共 {_displayRows.Count} 条记录")
    End Sub

    Private Sub SetStatus(msg As String)
        _lblStatus.Text = msg
    End Sub

    ' ==================== 筛选 ====================

    Public Sub ApplyFilter() Implements ICustomsFilterForm.ApplyFilter
        ' Filtering always starts again from the loaded rows, so it also leaves the statistics or
        ' detail view.
        If _sourceRows.Count = 0 Then Return
        ' Source rows are shown again, so the loaded headers replace the statistics headers.
        If _isStatisticsView Then _sourceHeaders = New List(Of String)(_preStatHeaders)

        Dim dateFieldIdx As Integer = -1
        If _cmbDateField.SelectedIndex > 0 Then
            ' The date combo starts with its "no date" entry, so entry n maps to source column
            ' n-1.
            dateFieldIdx = _cmbDateField.SelectedIndex - 1
        End If
        Dim startDate = _dtpStart.Value.Date
        Dim interval As Integer
        If Not Integer.TryParse(_txtInterval.Text, interval) Then interval = 30
        ' The window runs from the start day to that day plus the interval, both ends included.
        ' When the interval box does not hold an integer, 30 days are used.
        Dim endDate = startDate.AddDays(interval)

        Dim takeLast As Integer
        Integer.TryParse(_txtTakeLast.Text, takeLast)
        Dim rows = _sourceRows
        ' A positive take-last count keeps only the final rows. For example, with 100 rows and a
        ' count of 10, rows 90 to 99 are filtered.
        If takeLast > 0 AndAlso takeLast < rows.Count Then
            rows = rows.Skip(rows.Count - takeLast).ToList()
        End If

        _displayRows.Clear()
        _displayToSource.Clear()
        ' sourceIdx starts at the first kept row's position in _sourceRows, so _displayToSource
        ' stays correct when take-last is used. In the example above it starts at 90.
        Dim sourceIdx = _sourceRows.Count - rows.Count
        For Each row In rows
            Dim pass = True

            If dateFieldIdx >= 0 AndAlso dateFieldIdx < row.Length Then
                Dim dateVal = ParseDateValue(row(dateFieldIdx))
                ' A value that does not parse as a date is not excluded by the date window. Only a
                ' parsed date outside the window removes the row.
                If dateVal.HasValue AndAlso (dateVal.Value < startDate OrElse dateVal.Value > endDate) Then
                    pass = False
                End If
            End If

            If pass Then
                ' All five slots must match, and the first slot that fails rejects the row.
                For i = 0 To 4
                    If Not MatchField(row, i) Then
                        pass = False
                        Exit For
                    End If
                Next
            End If

            If pass Then
                _displayRows.Add(row)
                _displayToSource.Add(sourceIdx)
            End If
            sourceIdx += 1
        Next

        _isStatisticsView = False
        _statGroups.Clear()
        _isDetailMode = False
        ' The button is reset because any detail or statistics view has just been left.
        _btnDetail.Text = "查看明细"
        UpdateFieldRecord()
        BindDisplay()
    End Sub

    Private Function MatchField(row As String(), slot As Integer) As Boolean
        Dim cmb = _cmbFields(slot)
        Dim txt = _txtCriterias(slot)
        ' A slot with no field selected or with blank criteria places no restriction on the row.
        If cmb.SelectedIndex < 0 OrElse String.IsNullOrWhiteSpace(txt.Text) Then Return True
        Dim fieldIdx = cmb.SelectedIndex
        If fieldIdx >= row.Length Then Return True
        Dim val = row(fieldIdx)
        Dim criteria = txt.Text.Trim()
        ' Semicolons separate groups that must all match, and commas separate alternatives within
        ' a group. For example "a,b;c" requires the value to contain a or b, and also c.
        Dim andGroups = criteria.Split(";"c)
        For Each andGroup In andGroups
            Dim orItems = andGroup.Split(","c)
            Dim anyMatch = False
            For Each item In orItems
                If MatchSingle(val, item.Trim(), _matchMode) Then
                    anyMatch = True
                    Exit For
                End If
            Next
            If Not anyMatch Then Return False
        Next
        Return True
    End Function

    Private Function MatchSingle(value As String, criteria As String, mode As String) As Boolean
        ' An empty alternative matches anything, so a criterion such as "a," lets every value pass
        ' that group.
        If String.IsNullOrEmpty(criteria) Then Return True
        Select Case mode
            ' Comparisons are ordinal, so they are case-sensitive and ignore culture.
            Case "精确匹配" : Return String.Equals(value, criteria, StringComparison.Ordinal)
            Case "模糊匹配" : Return value.IndexOf(criteria, StringComparison.Ordinal) >= 0
            Case "正则匹配" : Return Regex.IsMatch(value, criteria)
            ' These two modes read the criterion as a character count, for example "大于字符数" with 5
            ' keeps values longer than 5 characters.
            Case "大于字符数" : Return value.Length > Integer.Parse(criteria)
            Case "小于字符数" : Return value.Length < Integer.Parse(criteria)
            Case "大于数值"
                Dim a As Decimal, b As Decimal
                ' When either side does not parse as a decimal, the value is treated as not
                ' matching, not as zero.
                Return Decimal.TryParse(value, a) AndAlso Decimal.TryParse(criteria, b) AndAlso a > b
            Case "小于数值"
                Dim a As Decimal, b As Decimal
                Return Decimal.TryParse(value, a) AndAlso Decimal.TryParse(criteria, b) AndAlso a < b
            Case "首匹配" : Return value.StartsWith(criteria, StringComparison.Ordinal)
            Case "尾匹配" : Return value.EndsWith(criteria, StringComparison.Ordinal)
            Case "大于日期"
                Dim a = ParseDateValue(value), b = ParseDateValue(criteria)
                Return a.HasValue AndAlso b.HasValue AndAlso a.Value > b.Value
            Case "小于日期"
                Dim a = ParseDateValue(value), b = ParseDateValue(criteria)
                Return a.HasValue AndAlso b.HasValue AndAlso a.Value < b.Value
            Case Else : Return value.IndexOf(criteria, StringComparison.Ordinal) >= 0
        End Select
    End Function

    Private Function ParseDateValue(val As String) As Date?
        Dim d As Date
        ' Text dates are tried first with the current culture's parsing rules.
        If Date.TryParse(val, d) Then Return d
        Dim oa As Double
        ' A bare number strictly between 30000 and 60000 is read as an OLE Automation date serial,
        ' which is how Excel stores dates. Numbers outside that range are not treated as dates.
        If Double.TryParse(val, oa) AndAlso oa > 30000 AndAlso oa < 60000 Then
            Try
                Return Date.FromOADate(oa)
            Catch
                Return Nothing
            End Try
        End If
        Return Nothing
    End Function

    Public Sub SetMatchMode(mode As String) Implements ICustomsFilterForm.SetMatchMode
        ' The mode is stored even when no combo item matches, and in that case filtering uses
        ' substring matching. The filter is not run again until ApplyFilter is called.
        _matchMode = mode
        For i = 0 To _cmbMatchMode.Items.Count - 1
            If _cmbMatchMode.Items(i).ToString() = mode Then
                _cmbMatchMode.SelectedIndex = i
                Exit For
            End If
        Next
    End Sub

    Public Sub SetFilterCriteria(fieldIndex As Integer, criteria As String) Implements ICustomsFilterForm.SetFilterCriteria
        ' Slots are numbered 1 to 5, and other numbers are ignored. Only the text is set, so the
        ' caller must call ApplyFilter to apply it.
        If fieldIndex >= 1 AndAlso fieldIndex <= 5 Then
            _txtCriterias(fieldIndex - 1).Text = criteria
        End If
    End Sub

    Private Sub UpdateFieldRecord()
        Dim parts As New List(Of String)
        For i = 0 To 4
            If _cmbFields(i).SelectedIndex >= 0 AndAlso Not String.IsNullOrWhiteSpace(_txtCriterias(i).Text) Then
                ' Each active slot is recorded as header:criteria, and the entries are joined with
                ' " // " so the box shows every active filter in one line.
                parts.Add(_cmbFields(i).Text & ":" & _txtCriterias(i).Text)
            End If
        Next
        _txtFieldRecord.Text = String.Join(" // ", parts)
    End Sub

    Public Sub KeepRegex(fieldIndex As Integer, pattern As String, separator As String) Implements ICustomsFilterForm.KeepRegex
        ' fieldIndex is one-based and checked against the current header list, which in the
        ' statistics view is the statistics headers.
        If fieldIndex < 1 OrElse fieldIndex > _sourceHeaders.Count OrElse String.IsNullOrEmpty(pattern) Then Return
        ' The word "tab" stands for a tab character, because a real tab is hard to type in a text
        ' box or pass from VBA.
        If separator = "tab" Then separator = vbTab

        Dim colIdx = fieldIndex - 1
        Dim regex = New Regex(pattern)

        For Each row In _displayRows
            If colIdx < row.Length Then
                ' Each cell is replaced by all of its matches joined with the separator. For
                ' example, the pattern \d+ on "ab12cd345" with "," gives "12,345", and a cell with
                ' no match becomes empty.
                Dim matches = regex.Matches(row(colIdx))
                If matches.Count > 0 Then
                    Dim parts As New List(Of String)
                    For Each m As Match In matches
                        If m.Success Then parts.Add(m.Value)
                    Next
                    ' Shown rows are the same arrays as the loaded rows, so the new value stays in
                    ' _sourceRows and is still there after a later ApplyFilter.
                    row(colIdx) = String.Join(separator, parts)
                Else
                    row(colIdx) = ""
                End If
            End If
        Next
        ' Virtual items are built on demand, so invalidating the list is enough to redraw the
        ' changed cells.
        _lv.Invalidate()
    End Sub

    Private Sub HandleKeepRegex(sender As Object, e As EventArgs)
        For i = 0 To 4
            ' Only the first slot that has both a field and text is used, and its criteria text is
            ' used as the pattern.
            If _cmbFields(i).SelectedIndex >= 0 AndAlso Not String.IsNullOrWhiteSpace(_txtCriterias(i).Text) Then
                KeepRegex(_cmbFields(i).SelectedIndex + 1, _txtCriterias(i).Text, _txtSeparator.Text)
                Exit For
            End If
        Next
    End Sub

    ' ==================== 统计 ====================

    Public Sub ApplyStatistics(groupFields As String, sumFields As String, separator As String, byMonth As Boolean, byYear As Boolean) Implements ICustomsFilterForm.ApplyStatistics
        If _displayRows.Count = 0 Then Return
        ' Both field lists are required, because a statistics row always holds a key, a count and
        ' at least one sum.
        If String.IsNullOrWhiteSpace(groupFields) OrElse String.IsNullOrWhiteSpace(sumFields) Then Return
        If separator = "tab" Then separator = vbTab

        ' The field lists are one-based, comma-separated source column numbers. For example "1,3"
        ' groups by columns 0 and 2.
        Dim groupCols = groupFields.Split(","c).Select(Function(s) Integer.Parse(s.Trim()) - 1).ToArray()
        Dim sumCols = sumFields.Split(","c).Select(Function(s) Integer.Parse(s.Trim()) - 1).ToArray()

        ' 保存统计前表头，用于查看明细
        If Not _isStatisticsView Then _preStatHeaders = New List(Of String)(_sourceHeaders)

        _statGroups.Clear()
        Dim groups As New Dictionary(Of String, Decimal())
        For i = 0 To _displayRows.Count - 1
            Dim row = _displayRows(i)
            Dim keys As New List(Of String)
            For Each gc In groupCols
                If gc < row.Length Then
                    Dim fval = row(gc)
                    ' Month or year grouping applies to each key part taken from the first group
                    ' column, and a year setting takes precedence over a month setting. A value
                    ' that is not a date keeps its text.
                    If (byMonth OrElse byYear) AndAlso gc = groupCols(0) Then
                        Dim dv = ParseDateValue(fval)
                        If dv.HasValue Then
                            fval = If(byYear, dv.Value.ToString("yyyy"), dv.Value.ToString("yyyy-MM"))
                        End If
                    End If
                    keys.Add(fval)
                Else
                    keys.Add("")
                End If
            Next
            ' The key parts are joined with the separator, so with separator "|" a row whose group
            ' cells are A and B falls under the key "A|B".
            Dim gk = String.Join(separator, keys)

            If Not _statGroups.ContainsKey(gk) Then
                _statGroups(gk) = New List(Of Integer)
                ' Slot 0 of the array counts the rows, and slot j+1 holds the total for the j-th
                ' sum column.
                groups(gk) = New Decimal(sumCols.Length + 1) {}
            End If
            ' The group keeps source indices, not display positions, so its details can be rebuilt
            ' from _sourceRows after the display rows are replaced.
            _statGroups(gk).Add(_displayToSource(i))

            groups(gk)(0) += 1
            For j = 0 To sumCols.Length - 1
                Dim sc = sumCols(j)
                Dim vv As Decimal = 0
                ' A missing or non-numeric cell adds 0 to the total.
                If sc < row.Length Then Decimal.TryParse(row(sc), vv)
                groups(gk)(j + 1) += vv
            Next
        Next

        Dim statHeaders As New List(Of String) From {"分类Key", "记录数"}
        For Each sc In sumCols
            ' A sum column past the headers is given the generic header "求和".
            statHeaders.Add(If(sc < _sourceHeaders.Count, _sourceHeaders(sc), "求和"))
        Next

        Dim statRows As New List(Of String())
        Dim statMap As New List(Of Integer)
        For Each kv In groups
            Dim gk = kv.Key
            Dim vals = kv.Value
            Dim row(statHeaders.Count - 1) As String
            row(0) = gk
            row(1) = vals(0).ToString()
            For j = 0 To sumCols.Length - 1
                ' Sums are shown with up to four decimals and no trailing zeros. For example,
                ' cells 1.5 and 2 give a count of 2 and a sum of "3.5".
                row(j + 2) = vals(j + 1).ToString("0.####")
            Next
            statRows.Add(row)
            ' Statistics rows have no source row, so GetSelectedRawRow returns Nothing for them.
            statMap.Add(-1)
        Next

        _sourceHeaders = statHeaders
        _displayRows = statRows
        _displayToSource = statMap
        _isStatisticsView = True
        _isDetailMode = False
        _btnDetail.Text = "查看明细"
        BindDisplay()
    End Sub

    Private Sub HandleStatistics(sender As Object, e As EventArgs)
        ApplyStatistics(_txtGroupFields.Text, _txtSumFields.Text, _txtSeparator.Text, _chkByMonth.Checked, _chkByYear.Checked)
    End Sub

    ' ==================== 查看明细 ====================

    ''' <summary>VBA 接口：切换统计/明细视图</summary>
    Public Sub ToggleDetail() Implements ICustomsFilterForm.ToggleDetail
        ' Passing Nothing is enough because HandleToggleDetail does not use its arguments.
        HandleToggleDetail(Nothing, Nothing)
    End Sub

    Private Sub HandleToggleDetail(sender As Object, e As EventArgs)
        ' A second press returns to the statistics the details were opened from.
        If _isDetailMode Then
            ' If no statistics were saved, the second press does nothing and the view stays in
            ' detail mode.
            If _statRows IsNot Nothing Then
                _displayRows = _statRows
                _displayToSource = _statMap
                _sourceHeaders = _statHeaders
                _isStatisticsView = True
                _isDetailMode = False
                _btnDetail.Text = "查看明细"
                BindDisplay()
            End If
            Return
        End If

        If _lv.SelectedIndices.Count = 0 Then Return

        ' Column 0 of a statistics row holds its group key, and that key is looked up in
        ' _statGroups.
        Dim selRow = _displayRows(_lv.SelectedIndices(0))
        Dim groupKey = selRow(0)

        ' A selection outside the statistics view, such as a filtered row whose first cell is not
        ' a group key, finds no group and does nothing.
        If Not _statGroups.ContainsKey(groupKey) Then Return

        Dim detailRows As New List(Of String())
        Dim detailMap As New List(Of Integer)
        For Each idx In _statGroups(groupKey)
            If idx >= 0 AndAlso idx < _sourceRows.Count Then
                detailRows.Add(_sourceRows(idx))
                detailMap.Add(idx)
            End If
        Next

        ' The current statistics rows, map and headers are saved so the next press can restore
        ' them without grouping again.
        _statRows = _displayRows
        _statMap = _displayToSource
        _statHeaders = _sourceHeaders
        _displayRows = detailRows
        _displayToSource = detailMap
        ' A copy of the saved loaded headers is used, so later changes to the detail headers
        ' cannot alter the saved list.
        _sourceHeaders = New List(Of String)(_preStatHeaders)
        _isStatisticsView = False
        _isDetailMode = True
        _btnDetail.Text = "返回统计"
        BindDisplay()
    End Sub

    ' ==================== 排序 ====================

    Public Sub Sort(columnIndex As Integer, ascending As Boolean, numeric As Boolean) Implements ICustomsFilterForm.Sort
        ' columnIndex is a zero-based index into the row arrays, so it selects a source column, or
        ' a statistics column in that view, rather than a view position.
        If _displayRows.Count = 0 OrElse columnIndex < 0 Then Return

        Dim cmp As Comparison(Of String()) =
            Function(a, b)
                ' Rows too short for the column compare as equal to every other row.
                If columnIndex >= a.Length OrElse columnIndex >= b.Length Then Return 0
                If numeric Then
                    Dim av As Decimal, bv As Decimal
                    ' A value that does not parse counts as 0 in numeric order.
                    Decimal.TryParse(a(columnIndex), av)
                    Decimal.TryParse(b(columnIndex), bv)
                    Return av.CompareTo(bv)
                End If
                Return String.Compare(a(columnIndex), b(columnIndex), StringComparison.Ordinal)
            End Function

        ' 行与来源索引一起排序，保持映射一致
        Dim pairs = Enumerable.Range(0, _displayRows.Count).Select(Function(idx) New KeyValuePair(Of String(), Integer)(_displayRows(idx), If(idx < _displayToSource.Count, _displayToSource(idx), -1))).ToList()
        If ascending Then
            pairs.Sort(Function(x, y) cmp(x.Key, y.Key))
        Else
            ' Descending order negates the comparison. List.Sort is not stable, so rows with equal
            ' keys may change order.
            pairs.Sort(Function(x, y) -cmp(x.Key, y.Key))
        End If
        For k = 0 To pairs.Count - 1
            _displayRows(k) = pairs(k).Key
            ' Rows and their source indices are written back together, so GetSelectedRawRow and
            ' details still find the right source row after sorting.
            If k < _displayToSource.Count Then _displayToSource(k) = pairs(k).Value
        Next
        _lv.Invalidate()
    End Sub

    Private Sub HandleSort(ascending As Boolean)
        ' The sort buttons always sort on row column 0, which is the first loaded column or the
        ' statistics key.
        Sort(0, ascending, _chkNumeric.Checked)
    End Sub

    ' ==================== 导出 ====================

    Public Function ExportToArray(includeHeaders As Boolean) As Object Implements ICustomsFilterForm.ExportToArray
        Dim visCols = GetVisibleColumns()
        Dim totalRows = _displayRows.Count + If(includeHeaders, 1, 0)
        ' Nothing is returned only when there are no rows and no header row was requested. An
        ' empty filter result with headers still returns a one-row array.
        If totalRows = 0 Then Return Nothing

        ' The result is a zero-based 2-D array that has one column for each visible column, in
        ' display order.
        Dim result(totalRows - 1, visCols.Count - 1) As String
        Dim r = 0

        If includeHeaders Then
            For c = 0 To visCols.Count - 1
                result(r, c) = _sourceHeaders(visCols(c))
            Next
            r += 1
        End If

        For Each row In _displayRows
            For c = 0 To visCols.Count - 1
                Dim ci = visCols(c)
                result(r, c) = If(ci < row.Length, row(ci), "")
            Next
            r += 1
        Next

        Return result
    End Function

    Public Function ExportToListCOM(includeHeaders As Boolean) As Object Implements ICustomsFilterForm.ExportToListCOM
        ' The export follows the current view and visible columns, just like ExportToArray, but
        ' builds nested ListCOM rows in the same shape that LoadFromListCOM reads.
        Dim visCols = GetVisibleColumns()
        Dim res = New ListCOM.ListCOM()

        If includeHeaders Then
            Dim headerList = New ListCOM.ListCOM()
            For Each ci In visCols
                headerList.Add(_sourceHeaders(ci))
            Next
            res.Add(headerList)
        End If

        For Each row In _displayRows
            Dim rowList = New ListCOM.ListCOM()
            For Each ci In visCols
                rowList.Add(If(ci < row.Length, row(ci), ""))
            Next
            res.Add(rowList)
        Next

        Return res
    End Function

    Public Function GetSelectedRowDictionary() As Object Implements ICustomsFilterForm.GetSelectedRowDictionary
        If _lv.SelectedIndices.Count = 0 Then Return Nothing
        Dim idx = _lv.SelectedIndices(0)
        If idx < 0 OrElse idx >= _displayRows.Count Then Return Nothing
        Dim dict = New DictionaryCOM.DictionaryCOM()
        Dim row = _displayRows(idx)
        Dim visCols = GetVisibleColumns()
        For Each ci In visCols
            ' The keys are the headers of the current view, so in the statistics view they are the
            ' statistics headers.
            If ci < row.Length Then dict.Add(_sourceHeaders(ci), row(ci), False)
        Next
        Return dict
    End Function

    Public Function GetSelectedRawRow() As Object Implements ICustomsFilterForm.GetSelectedRawRow
        If _lv.SelectedIndices.Count = 0 Then Return Nothing
        Dim viewIdx = _lv.SelectedIndices(0)
        ' Statistics rows map to -1 and are rejected by the next check, so only loaded rows are
        ' returned.
        If viewIdx < 0 OrElse viewIdx >= _displayToSource.Count Then Return Nothing
        Dim srcIdx = _displayToSource(viewIdx)
        If srcIdx < 0 OrElse srcIdx >= _sourceRows.Count Then Return Nothing

        Dim dict = New DictionaryCOM.DictionaryCOM()
        Dim row = _sourceRows(srcIdx)
        ' The loaded headers are _preStatHeaders once statistics have run, else _sourceHeaders.
        Dim headers = If(_preStatHeaders, _sourceHeaders)
        ' All loaded columns are returned, whatever the visible-column choice is.
        For i = 0 To headers.Count - 1
            If i < row.Length Then dict.Add(headers(i), row(i), False)
        Next
        Return dict
    End Function

    Private Sub HandleExport(sender As Object, e As EventArgs)
        ' The button only points to the COM export methods, which return data to the caller.
        SetStatus("请通过 VBA 调用 ExportToArray 或 ExportToListCOM 获取结果")
    End Sub

    Private Sub HandleClear(sender As Object, e As EventArgs)
        For i = 0 To 4
            _txtCriterias(i).Clear()
        Next
        ' The field choices stay as they are. Refiltering with empty criteria shows every loaded
        ' row that passes the date and take-last settings.
        ApplyFilter()
    End Sub

    ' ==================== 窗体操作 ====================

    Public Sub ShowModeless() Implements ICustomsFilterForm.ShowModeless
        ' The flag is reset here because a form closed by the user was only hidden and can be
        ' shown again.
        _isClosed = False
        Me.Show()
    End Sub

    Public Sub CloseForm() Implements ICustomsFilterForm.CloseForm
        ' The flag lets a caller call this more than once and skip Close once the form has been
        ' closed.
        If Not _isClosed Then
            Me.Close()
        End If
    End Sub

    Public ReadOnly Property IsClosed As Boolean
        Get
            Return _isClosed
        End Get
    End Property

    Public Property Title As String
        Get
            Return Me.Text
        End Get
        Set(value As String)
            Me.Text = value
        End Set
    End Property

    Private Sub HandleFormClosing(sender As Object, e As FormClosingEventArgs)
        ' The flag and settings are updated on every close attempt, including one that is turned
        ' into a hide below.
        _isClosed = True
        SaveConfig()
        If e.CloseReason = System.Windows.Forms.CloseReason.UserClosing Then
            ' When the user closes the window, the close is cancelled and the form is hidden, so
            ' the COM object and its data stay usable by the caller.
            e.Cancel = True
            Me.Hide()
        End If
    End Sub

End Class
End Namespace
