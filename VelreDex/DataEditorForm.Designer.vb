Partial Class DataEditorForm
    Inherits Form

    Private _lstItems As ListBox
    Private _txtKey As TextBox
    Private _txtValue As TextBox
    Private _btnUpdate As Button
    Private _btnAdd As Button
    Private _btnDelete As Button
    Private _btnClose As Button
    Private _lblKey As Label
    Private _lblValue As Label
    Private _lblStatus As Label

    Private Sub InitializeComponent()
        Me.Text = "数据编辑器 (无模式)"
        Me.Size = New Size(600, 450)
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.FormBorderStyle = FormBorderStyle.Sizable
        Me.MinimizeBox = True
        Me.MaximizeBox = False

        _lstItems = New ListBox()
        _lstItems.Location = New Point(12, 12)
        _lstItems.Size = New Size(280, 340)
        _lstItems.Font = New Font("Microsoft YaHei UI", 9.0F)
        AddHandler _lstItems.SelectedIndexChanged, AddressOf HandleListSelected
        Me.Controls.Add(_lstItems)

        _lblKey = New Label()
        _lblKey.Text = "键 / 索引："
        _lblKey.Location = New Point(310, 15)
        _lblKey.Size = New Size(260, 20)
        Me.Controls.Add(_lblKey)

        _txtKey = New TextBox()
        _txtKey.Location = New Point(310, 38)
        _txtKey.Size = New Size(260, 25)
        _txtKey.ReadOnly = True
        _txtKey.BackColor = Color.WhiteSmoke
        Me.Controls.Add(_txtKey)

        _lblValue = New Label()
        _lblValue.Text = "值 / 内容："
        _lblValue.Location = New Point(310, 75)
        _lblValue.Size = New Size(260, 20)
        Me.Controls.Add(_lblValue)

        _txtValue = New TextBox()
        _txtValue.Location = New Point(310, 98)
        _txtValue.Size = New Size(260, 25)
        _txtValue.Font = New Font("Microsoft YaHei UI", 9.0F)
        Me.Controls.Add(_txtValue)

        _btnUpdate = New Button()
        _btnUpdate.Text = "修改当前项"
        _btnUpdate.Location = New Point(310, 140)
        _btnUpdate.Size = New Size(120, 30)
        AddHandler _btnUpdate.Click, AddressOf HandleUpdate
        Me.Controls.Add(_btnUpdate)

        _btnAdd = New Button()
        _btnAdd.Text = "添加新项"
        _btnAdd.Location = New Point(450, 140)
        _btnAdd.Size = New Size(120, 30)
        AddHandler _btnAdd.Click, AddressOf HandleAdd
        Me.Controls.Add(_btnAdd)

        _btnDelete = New Button()
        _btnDelete.Text = "删除选中"
        _btnDelete.Location = New Point(310, 180)
        _btnDelete.Size = New Size(120, 30)
        AddHandler _btnDelete.Click, AddressOf HandleDelete
        Me.Controls.Add(_btnDelete)

        _btnClose = New Button()
        _btnClose.Text = "关闭窗体"
        _btnClose.Location = New Point(450, 180)
        _btnClose.Size = New Size(120, 30)
        AddHandler _btnClose.Click, Sub(s, e) Me.Close()
        Me.Controls.Add(_btnClose)

        _lblStatus = New Label()
        _lblStatus.Text = "就绪"
        _lblStatus.Location = New Point(12, 365)
        _lblStatus.Size = New Size(560, 20)
        _lblStatus.ForeColor = Color.Gray
        Me.Controls.Add(_lblStatus)

        AddHandler Me.FormClosing, AddressOf HandleFormClosing
    End Sub
End Class
