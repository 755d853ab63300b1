Namespace Forms.Customs
Partial Class CustomsFilterForm
    Inherits Form

    ' ========== 控件 ==========
    Private _txtWorkbook As TextBox, _txtWorksheet As TextBox
    Private _dtpStart As DateTimePicker, _txtInterval As TextBox
    Private _txtTakeLast As TextBox, _btnRefresh As Button
    Private _cmbDateField As ComboBox, _cmbMatchMode As ComboBox
    Private _cmbFields(4) As ComboBox, _txtCriterias(4) As TextBox
    Private _btnFilter As Button, _btnKeepRegex As Button
    Private _txtFieldRecord As TextBox
    Private _txtGroupFields As TextBox, _txtSumFields As TextBox
    Private _txtSeparator As TextBox, _chkByMonth As CheckBox, _chkByYear As CheckBox
    Private _btnStatistics As Button, _btnDetail As Button
    Private _btnSortAsc As Button, _btnSortDesc As Button
    Private _chkNumeric As CheckBox, _chkMultiSelect As CheckBox, _chkTitle As CheckBox
    Private _btnExport As Button, _btnClear As Button
    Private _lv As ListView
    Private _lblStatus As Label

    Private Sub InitializeComponent()
        Dim sa = Windows.Forms.Screen.PrimaryScreen.WorkingArea
        Dim winW = CInt(sa.Width * 0.6)
        Dim winH = CInt(sa.Height * 0.6)
        Me.Size = New Size(Math.Min(winW, 1600), Math.Min(winH, 1000))
        Me.MinimumSize = New Size(1024, 600)
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.FormBorderStyle = FormBorderStyle.Sizable
        Me.Font = New Font("Microsoft YaHei UI", 9)

        ' ========== Top Panel ==========
        Dim topPanel = New Panel() With {.Dock = DockStyle.Top, .Height = 72}
        Me.Controls.Add(topPanel)

        Dim addLabel = Function(txt As String, x As Integer, yy As Integer, w As Integer)
                           Dim l = New Label() With {.Text = txt, .Location = New Point(x, yy), .Size = New Size(w, 20)}
                           topPanel.Controls.Add(l)
                           Return l
                       End Function

        addLabel("工作簿名", 12, 12, 64)
        _txtWorkbook = New TextBox() With {.Location = New Point(80, 10), .Size = New Size(180, 22)}
        topPanel.Controls.Add(_txtWorkbook)

        addLabel("工作表名", 274, 12, 64)
        _txtWorksheet = New TextBox() With {.Location = New Point(342, 10), .Size = New Size(140, 22)}
        topPanel.Controls.Add(_txtWorksheet)

        addLabel("起始日期", 500, 12, 60)
        _dtpStart = New DateTimePicker() With {.Format = DateTimePickerFormat.Short, .Location = New Point(564, 10), .Size = New Size(110, 22)}
        topPanel.Controls.Add(_dtpStart)

        addLabel("间隔(天)", 688, 12, 60)
        _txtInterval = New TextBox() With {.Text = "30", .Location = New Point(752, 10), .Size = New Size(50, 22)}
        topPanel.Controls.Add(_txtInterval)

        addLabel("日期字段", 816, 12, 60)
        _cmbDateField = New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDown, .Location = New Point(880, 10), .Size = New Size(120, 22)}
        topPanel.Controls.Add(_cmbDateField)

        addLabel("从后取项", 1016, 12, 60)
        _txtTakeLast = New TextBox() With {.Text = "0", .Location = New Point(1080, 10), .Size = New Size(60, 22)}
        topPanel.Controls.Add(_txtTakeLast)

        _btnRefresh = New Button() With {.Text = "刷新数据", .Location = New Point(1156, 8), .Size = New Size(90, 28)}
        AddHandler _btnRefresh.Click, Sub(s, e) ApplyFilter()
        topPanel.Controls.Add(_btnRefresh)

        ' ========== Left Panel ==========
        Dim leftPanel = New Panel() With {.Dock = DockStyle.Left, .Width = 320, .AutoScroll = True, .Padding = New Padding(8)}
        Me.Controls.Add(leftPanel)

        Dim fy = 12
        Dim addLL = Function(txt As String, x As Integer, yy As Integer, w As Integer)
                        Dim l = New Label() With {.Text = txt, .Location = New Point(x, yy), .Size = New Size(w, 20)}
                        leftPanel.Controls.Add(l)
                        Return l
                    End Function

        addLL("匹配模式", 12, fy, 60)
        _cmbMatchMode = New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList}
        _cmbMatchMode.Items.AddRange(New String() {"精确匹配", "模糊匹配", "正则匹配", "大于字符数", "小于字符数",
                                                  "大于数值", "小于数值", "首匹配", "尾匹配", "大于日期", "小于日期"})
        _cmbMatchMode.SelectedIndex = 1
        _cmbMatchMode.Location = New Point(78, fy - 2)
        _cmbMatchMode.Size = New Size(120, 24)
        AddHandler _cmbMatchMode.SelectedIndexChanged, Sub(s, e)
                                                           _matchMode = _cmbMatchMode.Text
                                                       End Sub
        leftPanel.Controls.Add(_cmbMatchMode)
        fy += 36

        For i = 0 To 4
            addLL("字段" & (i + 1), 12, fy, 44)
            _cmbFields(i) = New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDown, .Location = New Point(58, fy - 2), .Size = New Size(110, 24)}
            leftPanel.Controls.Add(_cmbFields(i))
            _txtCriterias(i) = New TextBox() With {.Location = New Point(174, fy - 2), .Size = New Size(120, 22)}
            leftPanel.Controls.Add(_txtCriterias(i))
            fy += 36
        Next

        _btnFilter = New Button() With {.Text = "筛选数据", .Location = New Point(58, fy), .Size = New Size(90, 30)}
        AddHandler _btnFilter.Click, Sub(s, e) ApplyFilter()
        leftPanel.Controls.Add(_btnFilter)
        _btnKeepRegex = New Button() With {.Text = "保留正则", .Location = New Point(174, fy), .Size = New Size(90, 30)}
        AddHandler _btnKeepRegex.Click, AddressOf HandleKeepRegex
        leftPanel.Controls.Add(_btnKeepRegex)
        fy += 42

        _lblStatus = New Label() With {.Location = New Point(12, fy), .Size = New Size(280, 22), .ForeColor = Color.Gray}
        leftPanel.Controls.Add(_lblStatus)

        ' ========== Right Panel ==========
        Dim rightPanel = New Panel() With {.Dock = DockStyle.Right, .Width = 280, .AutoScroll = True}
        Me.Controls.Add(rightPanel)

        Dim ty = 12
        Dim addRL = Function(txt As String, x As Integer, yy As Integer, w As Integer)
                        Dim l = New Label() With {.Text = txt, .Location = New Point(x, yy), .Size = New Size(w, 20)}
                        rightPanel.Controls.Add(l)
                        Return l
                    End Function

        addRL("筛选字段记录", 12, ty, 100)
        _txtFieldRecord = New TextBox() With {.Multiline = True, .ScrollBars = ScrollBars.Vertical, .Location = New Point(12, ty + 22), .Size = New Size(250, 70)}
        rightPanel.Controls.Add(_txtFieldRecord)
        ty += 100

        addRL("分类字段", 12, ty, 60)
        _txtGroupFields = New TextBox() With {.Text = "1,2", .Location = New Point(78, ty - 2), .Size = New Size(100, 22)}
        rightPanel.Controls.Add(_txtGroupFields)
        ty += 30

        addRL("求和字段", 12, ty, 60)
        _txtSumFields = New TextBox() With {.Text = "4", .Location = New Point(78, ty - 2), .Size = New Size(100, 22)}
        rightPanel.Controls.Add(_txtSumFields)
        ty += 30

        _chkByMonth = New CheckBox() With {.Text = "按月", .Location = New Point(12, ty)}
        rightPanel.Controls.Add(_chkByMonth)
        _chkByYear = New CheckBox() With {.Text = "按年", .Location = New Point(80, ty)}
        rightPanel.Controls.Add(_chkByYear)
        addRL("分隔符", 150, ty, 44)
        _txtSeparator = New TextBox() With {.Text = "tab", .Location = New Point(200, ty - 2), .Size = New Size(50, 22)}
        rightPanel.Controls.Add(_txtSeparator)
        ty += 34

        _btnStatistics = New Button() With {.Text = "列表数据统计", .Location = New Point(12, ty), .Size = New Size(110, 30)}
        AddHandler _btnStatistics.Click, AddressOf HandleStatistics
        rightPanel.Controls.Add(_btnStatistics)
        _btnDetail = New Button() With {.Text = "查看明细", .Location = New Point(132, ty), .Size = New Size(110, 30)}
        AddHandler _btnDetail.Click, AddressOf HandleToggleDetail
        rightPanel.Controls.Add(_btnDetail)
        ty += 40

        _chkNumeric = New CheckBox() With {.Text = "数字", .Location = New Point(12, ty)}
        rightPanel.Controls.Add(_chkNumeric)
        _btnSortAsc = New Button() With {.Text = "▲", .Location = New Point(70, ty), .Size = New Size(32, 26)}
        AddHandler _btnSortAsc.Click, Sub(s, e) HandleSort(True)
        rightPanel.Controls.Add(_btnSortAsc)
        _btnSortDesc = New Button() With {.Text = "▼", .Location = New Point(106, ty), .Size = New Size(32, 26)}
        AddHandler _btnSortDesc.Click, Sub(s, e) HandleSort(False)
        rightPanel.Controls.Add(_btnSortDesc)
        _chkMultiSelect = New CheckBox() With {.Text = "多选", .Location = New Point(150, ty)}
        rightPanel.Controls.Add(_chkMultiSelect)
        AddHandler _chkMultiSelect.CheckedChanged, Sub(s, e) _lv.MultiSelect = _chkMultiSelect.Checked
        ty += 34

        _btnClear = New Button() With {.Text = "清空条件", .Location = New Point(12, ty), .Size = New Size(80, 28)}
        AddHandler _btnClear.Click, AddressOf HandleClear
        rightPanel.Controls.Add(_btnClear)
        _chkTitle = New CheckBox() With {.Text = "标题", .Location = New Point(100, ty + 2)}
        rightPanel.Controls.Add(_chkTitle)
        _btnExport = New Button() With {.Text = "导出列表", .Location = New Point(160, ty), .Size = New Size(90, 28)}
        AddHandler _btnExport.Click, AddressOf HandleExport
        rightPanel.Controls.Add(_btnExport)

        ' ========== ListView ==========
        _lv = New ListView() With {
            .Dock = DockStyle.Fill,
            .View = View.Details,
            .FullRowSelect = True,
            .GridLines = True,
            .VirtualMode = True,
            .HideSelection = False
        }
        AddHandler _lv.RetrieveVirtualItem, AddressOf HandleRetrieveVirtualItem
        AddHandler _lv.ColumnWidthChanged, AddressOf HandleColumnWidthChanged
        Me.Controls.Add(_lv)
        _lv.BringToFront()
        SetListViewRowHeight(28)

        AddHandler Me.Load, Sub(s, e)
                                If Me.Width > 0 AndAlso Me.Height > 0 Then
                                    Me.MaximumSize = New Size(Me.Width, Me.Height)
                                End If
                            End Sub

        AddHandler Me.FormClosing, AddressOf HandleFormClosing
    End Sub

End Class
End Namespace
