' Copies a ListCOM or DictionaryCOM into a list box for editing, then builds a new collection of
' the same kind on request. The caller must pick a mode first by calling LoadListCOM or
' LoadDictionaryCOM; this sets _isDictMode, and every edit handler branches on it. In list mode
' the rows are the data. In dictionary mode the rows hold keys and _dictStorage holds their
' values, so each handler updates both. ShowModeless, CloseForm and the closing handler share
' _isClosed, so a user close only hides the form and the caller can still read the results.
Imports System.Runtime.InteropServices

<Global.Microsoft.VisualBasic.ComClass(DataEditorForm.ClassId, DataEditorForm.InterfaceId, DataEditorForm.EventsId)>
<ComVisible(True)>
<ProgId("VelreDex.DataEditorForm")>
Partial Public Class DataEditorForm
    Implements IDataEditorForm

    Public Const ClassId As String = "1FE7A429-CB55-4E3A-ACB0-EEEEC76C18C1"
    Public Const InterfaceId As String = "0265344C-469C-4AE4-8429-E70D1E8AF33D"
    Public Const EventsId As String = "A869D884-089F-4D91-825E-C396EA0D063B"

    ''' <summary>
    ''' This is false until a Load method runs, so edits made before any load follow list-mode
    ''' rules.
    ''' </summary>
    Private _isDictMode As Boolean = False
    ''' <summary>
    ''' The closing handler sets this and ShowModeless clears it; IsClosed and CloseForm read it.
    ''' </summary>
    Private _isClosed As Boolean = False
    ''' <summary>
    ''' This map is used only in dictionary mode. The list box keeps the key order, and this map
    ''' keeps each key's value.
    ''' </summary>
    Private _dictStorage As Dictionary(Of String, String) = New Dictionary(Of String, String)()

    Public Sub New()
        MyBase.New()
        Me.InitializeComponent()
    End Sub

    ''' <summary>
    ''' Null items become empty rows. Anything other than a ListCOM leaves the form empty and in
    ''' list mode.
    ''' </summary>
    Public Sub LoadListCOM(data As Object) Implements IDataEditorForm.LoadListCOM
        _isDictMode = False
        _dictStorage.Clear()
        _lstItems.Items.Clear()
        _lblKey.Text = "索引："
        _lblValue.Text = "内容："
        ' The key box shows the row index here, so it takes no typing.
        _txtKey.ReadOnly = True

        Dim oList As ListCOM.ListCOM = TryCast(data, ListCOM.ListCOM)
        If oList Is Nothing Then
            _lblStatus.Text = "传入的不是 ListCOM 对象"
            Return
        End If

        For i As Integer = 0 To oList.Count - 1
            Dim item = oList.Item(i)
            _lstItems.Items.Add(If(item IsNot Nothing, item.ToString(), ""))
        Next

        _lblStatus.Text = $"已加载 {oList.Count} 条 (ListCOM 模式)"
    End Sub


    ''' <summary>
    ''' Empty keys are skipped. A key whose lookup throws is kept with an empty value, so one bad
    ''' key does not stop the load.
    ''' </summary>
    Public Sub LoadDictionaryCOM(data As Object) Implements IDataEditorForm.LoadDictionaryCOM
        _isDictMode = True
        _dictStorage.Clear()
        _lstItems.Items.Clear()
        _lblKey.Text = "键："
        _lblValue.Text = "值："
        ' The user types a new key here for 添加新项, or a new name for 修改当前项.
        _txtKey.ReadOnly = False

        Dim oDict As DictionaryCOM.DictionaryCOM = TryCast(data, DictionaryCOM.DictionaryCOM)
        If oDict Is Nothing Then
            _lblStatus.Text = "传入的不是 DictionaryCOM 对象"
            Return
        End If

        ' If Keys returns nothing enumerable, no keys load and the status reports zero.
        Dim oKeys = oDict.Keys(False)
        Dim keyList = TryCast(oKeys, System.Collections.IEnumerable)

        If keyList IsNot Nothing Then
            For Each kObj In keyList
                Dim key As String = If(kObj IsNot Nothing, kObj.ToString(), "")
                If String.IsNullOrEmpty(key) Then Continue For

                Dim valObj = Nothing
                Try
                    valObj = oDict.Item(key)
                Catch
                    valObj = Nothing
                End Try

                _dictStorage(key) = If(valObj IsNot Nothing, valObj.ToString(), "")
                _lstItems.Items.Add(key)
            Next
        End If

        _lblStatus.Text = $"已加载 {_dictStorage.Count} 条 (Dictionary 模式)"
    End Sub


    ''' <summary>
    ''' This reads the rows in their current order, so in dictionary mode it returns the keys, not
    ''' the values.
    ''' </summary>
    Public Function GetResultListCOM() As Object Implements IDataEditorForm.GetResultListCOM
        Dim oOut As New ListCOM.ListCOM()
        For i As Integer = 0 To _lstItems.Items.Count - 1
            Dim item = _lstItems.Items(i)
            oOut.Add(If(item IsNot Nothing, item.ToString(), ""))
        Next
        Return oOut
    End Function


    ''' <summary>
    ''' Pairs come out in the map's own order, which is not tied to the list box order.
    ''' </summary>
    Public Function GetResultDictionaryCOM() As Object Implements IDataEditorForm.GetResultDictionaryCOM
        Dim oOut As New DictionaryCOM.DictionaryCOM()
        For Each pair In _dictStorage
            oOut.Add(pair.Key, pair.Value, False)
        Next
        Return oOut
    End Function


    Public Sub ShowModeless() Implements IDataEditorForm.ShowModeless
        _isClosed = False
        Me.Show()
    End Sub


    ''' <summary>
    ''' Once the flag is set, for example after a user close hid the form, this does nothing and the
    ''' form stays hidden.
    ''' </summary>
    Public Sub CloseForm() Implements IDataEditorForm.CloseForm
        If Not _isClosed Then Me.Close()
    End Sub

    Public ReadOnly Property IsClosed As Boolean
        Get
            Return _isClosed
        End Get
    End Property

    Public ReadOnly Property SelectedIndex As Integer
        Get
            Return _lstItems.SelectedIndex
        End Get
    End Property

    ''' <summary>
    ''' This is the key in dictionary mode or the item text in list mode, and empty when no row is
    ''' selected.
    ''' </summary>
    Public ReadOnly Property SelectedKey As String
        Get
            If _lstItems.SelectedIndex < 0 Then Return ""
            Dim item = _lstItems.SelectedItem
            Return If(item IsNot Nothing, item.ToString(), "")
        End Get
    End Property

    Public ReadOnly Property CurrentValue As String
        Get
            Return _txtValue.Text
        End Get
    End Property

    Public Property TagValue As String
        Get
            Return _lblStatus.Text
        End Get
        Set(value As String)
            _lblStatus.Text = value
        End Set
    End Property

    ''' <summary>
    ''' In list mode the key box shows the row index, so selecting the third row shows 2.
    ''' </summary>
    Private Sub HandleListSelected(sender As Object, e As EventArgs)
        If _lstItems.SelectedIndex < 0 Then Return

        If _isDictMode Then
            Dim selObj = _lstItems.SelectedItem
            Dim selKey As String = If(selObj IsNot Nothing, selObj.ToString(), "")
            _txtKey.Text = selKey

            If _dictStorage.ContainsKey(selKey) Then
                _txtValue.Text = _dictStorage(selKey)
            Else
                _txtValue.Text = ""
            End If
        Else
            _txtKey.Text = _lstItems.SelectedIndex.ToString()
            Dim selObj = _lstItems.SelectedItem
            _txtValue.Text = If(selObj IsNot Nothing, selObj.ToString(), "")
        End If
    End Sub

    ''' <summary>
    ''' In dictionary mode, a non-empty key that differs from the row's key renames the entry. For
    ''' example, with rows a and b, selecting b and typing a removes b, gives a the new value and
    ''' selects a. An empty or unchanged key only changes the value of the original key.
    ''' </summary>
    Private Sub HandleUpdate(sender As Object, e As EventArgs)
        If _lstItems.SelectedIndex < 0 Then
            _lblStatus.Text = "请先选中一行"
            Return
        End If

        If _isDictMode Then
            Dim selObj = _lstItems.SelectedItem
            Dim originalKey As String = If(selObj IsNot Nothing, selObj.ToString(), "")
            Dim newKey As String = _txtKey.Text.Trim()
            Dim newValue As String = _txtValue.Text

            If newKey <> originalKey AndAlso Not String.IsNullOrEmpty(newKey) Then
                If _dictStorage.ContainsKey(originalKey) Then
                    _dictStorage.Remove(originalKey)
                End If
                Dim existed As Boolean = _dictStorage.ContainsKey(newKey)
                _dictStorage(newKey) = newValue
                Dim idx As Integer = _lstItems.SelectedIndex
                ' Renaming onto another row's key merges into that row instead of repeating it.
                If existed Then _lstItems.Items.RemoveAt(idx) Else _lstItems.Items(idx) = newKey
                _lstItems.SelectedIndex = _lstItems.Items.IndexOf(newKey)
            Else
                _dictStorage(originalKey) = newValue
            End If
            _lblStatus.Text = $"已更新键 [{newKey}]"
        Else
            Dim idx As Integer = _lstItems.SelectedIndex
            _lstItems.Items(idx) = _txtValue.Text
            _lblStatus.Text = $"已更新第 {idx} 行"
        End If
    End Sub

    ''' <summary>
    ''' In dictionary mode an existing key gets its value overwritten and no second row is added. In
    ''' either mode the resulting row is selected.
    ''' </summary>
    Private Sub HandleAdd(sender As Object, e As EventArgs)
        If _isDictMode Then
            Dim newKey As String = _txtKey.Text.Trim()
            If String.IsNullOrEmpty(newKey) Then
                _lblStatus.Text = "键不能为空"
                Return
            End If
            Dim existed As Boolean = _dictStorage.ContainsKey(newKey)
            _dictStorage(newKey) = _txtValue.Text
            If Not existed Then _lstItems.Items.Add(newKey)
            _lstItems.SelectedIndex = _lstItems.Items.IndexOf(newKey)
            _lblStatus.Text = $"已添加键 [{newKey}]，共 {_lstItems.Items.Count} 行"
        Else
            _lstItems.Items.Add(_txtValue.Text)
            _lstItems.SelectedIndex = _lstItems.Items.Count - 1
            _lblStatus.Text = $"已添加，共 {_lstItems.Items.Count} 行"
        End If
    End Sub

    ''' <summary>
    ''' The status message reports the index the row had before it was removed.
    ''' </summary>
    Private Sub HandleDelete(sender As Object, e As EventArgs)
        If _lstItems.SelectedIndex < 0 Then
            _lblStatus.Text = "没有选中项"
            Return
        End If

        Dim idx As Integer = _lstItems.SelectedIndex
        If _isDictMode Then
            Dim selObj = _lstItems.SelectedItem
            Dim delKey As String = If(selObj IsNot Nothing, selObj.ToString(), "")
            If _dictStorage.ContainsKey(delKey) Then
                _dictStorage.Remove(delKey)
            End If
        End If

        _lstItems.Items.RemoveAt(idx)
        _lblStatus.Text = $"已删除第 {idx} 行，剩余 {_lstItems.Items.Count} 行"
    End Sub

    ''' <summary>
    ''' Every close reason marks the form closed, but a user close is cancelled and the form only
    ''' hidden, so the result methods still see its data.
    ''' </summary>
    Private Sub HandleFormClosing(sender As Object, e As FormClosingEventArgs)
        _isClosed = True
        If e.CloseReason = System.Windows.Forms.CloseReason.UserClosing Then
            e.Cancel = True
            Me.Hide()
        End If
    End Sub
End Class
