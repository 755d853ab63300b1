' Builds and drives WinForms controls on a SWWebView2Form for a COM client, and turns user actions
' on those controls into named events. Each call that touches the form passes a lambda to the
' controller's SafeInvokeOnForm. Control handlers push strings such as "btnOK_Click" into a locked
' queue, which the client drains with PollEvent or PollEventWait. An event name bound with
' BindEventMacro also makes EnqueueEvent run that macro through the spreadsheet application that
' GetExcelApp finds. Combo boxes can carry a display/value separator, kept in a map keyed by
' control name, which GetControlValue and GetControlText use to split the selected item's text.
Imports System.Drawing
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Windows.Forms

Namespace SWWebView2
    ''' <summary>
    ''' COM registration uses a fixed class GUID and the ProgId "VelreDex.SWWebView2UIManager".
    ''' ClassInterfaceType.None means no class interface is generated, so COM callers reach members
    ''' only through ISWWebView2UIManager. DequeueEvent has no Implements clause, so it is reachable
    ''' from .NET code but not through that interface.
    ''' </summary>
    <ComVisible(True)>
    <Guid("4EA8A98E-8576-486D-BAA8-BFAD705784E3")>
    <ClassInterface(ClassInterfaceType.None)>
    <ProgId("VelreDex.SWWebView2UIManager")>
    Public Class SWWebView2UIManager
        Implements ISWWebView2UIManager

        ''' <summary>
        ''' Controller that owns the form. Each UI method hands its lambda to _ctrl.SafeInvokeOnForm
        ''' together with a second value of the lambda's result type (False, "", -1 or 0 in this
        ''' class).
        ''' </summary>
        Private _ctrl As SWWebView2Controller
        ''' <summary>
        ''' Pending event names in arrival order. It is read and written only under _eventLock,
        ''' because handlers add to it while the client drains it through the polling methods.
        ''' </summary>
        Private _eventQueue As Queue(Of String) = New Queue(Of String)()
        ''' <summary>
        ''' Guards both _eventQueue and _comboBoxSeparatorMap. No method holds it while taking
        ''' _mapLock, so the two locks are never acquired in opposite orders by different threads.
        ''' </summary>
        Private _eventLock As Object = New Object()
        ''' <summary>
        ''' Names of controls created by the Add methods and CopyControl, in creation order. The
        ''' same name appears twice if a name is reused. The list is touched only inside
        ''' SafeInvokeOnForm lambdas and is not locked.
        ''' </summary>
        Private _dynamicControlNames As List(Of String) = New List(Of String)()
        ''' <summary>
        ''' Late-bound application object whose Run method executes macros. It is Nothing until
        ''' SetExcelApplication or BindEventMacro finds one. While it is Nothing, bound events are
        ''' still queued, but no macro runs.
        ''' </summary>
        Private _excelApp As Object
        ''' <summary>
        ''' Maps an event name to a macro name. Each event has at most one macro, and a later bind
        ''' for the same event replaces the earlier one. Guarded by _mapLock.
        ''' </summary>
        Private _eventMacroMap As Dictionary(Of String, String) = New Dictionary(Of String, String)()
        Private _mapLock As Object = New Object()
        ''' <summary>
        ''' Maps a combo name to the separator between display text and value inside each item.
        ''' AddComboBox, SetComboBoxSeparator and the three-argument SetControlItems set entries.
        ''' RemoveControl, RemoveAllControls and SetControlItems called without a separator remove
        ''' them.
        ''' </summary>
        Private _comboBoxSeparatorMap As Dictionary(Of String, String) = New Dictionary(Of String, String)()
        ''' <summary>
        ''' A single ToolTip shared by all controls on the form, created lazily by SetControlToolTip
        ''' and released when the form is disposed.
        ''' </summary>
        Private _toolTip As ToolTip

        ''' <summary>
        ''' Only stores the controller. No form lookup happens and no application object is bound
        ''' until a method needs one.
        ''' </summary>
        Public Sub New(ctrl As SWWebView2Controller)
            _ctrl = ctrl
        End Sub

        ''' <summary>
        ''' Queues the event before looking up a macro. A polling client therefore sees every event,
        ''' whether or not a macro is bound and whether or not that macro succeeds. Each lock is
        ''' held only for its own step and released before the next one is taken.
        ''' </summary>
        Public Sub EnqueueEvent(eventName As String) Implements ISWWebView2UIManager.EnqueueEvent
            SyncLock _eventLock
                _eventQueue.Enqueue(eventName)
            End SyncLock

            ' The empty string stands for "no macro". An event bound to "" behaves exactly like an
            ' unbound event.
            Dim macroName As String = ""
            SyncLock _mapLock
                If _eventMacroMap.ContainsKey(eventName) Then
                    macroName = _eventMacroMap(eventName)
                End If
            End SyncLock

            ' A macro runs only when both a binding and an application exist. Binding before any
            ' application has been found leaves the event queue-only.
            If macroName <> "" AndAlso _excelApp IsNot Nothing Then
                ' The field and the mapping are copied into locals for the closure. A later
                ' SetExcelApplication, rebind or unbind therefore cannot change which application
                ' or macro this dispatch uses.
                Dim appObj = _excelApp
                Dim macroToRun = macroName
                ' Task.Run puts the call on a thread-pool thread, so the handler that raised the
                ' event returns without waiting for the macro. Macros for events raised in quick
                ' succession are not serialized against each other here.
                Task.Run(Sub()
                             Try
                                 ' Calls Run(macroName) late-bound through reflection, which goes
                                 ' through IDispatch for a COM object. Any exception, for example
                                 ' for an unknown macro name, is caught and dropped, so the
                                 ' event's sender receives no report of it.
                                 appObj.GetType().InvokeMember("Run", Reflection.BindingFlags.InvokeMethod, Nothing, appObj, New Object() {macroToRun})
                             Catch ex As Exception
                             End Try
                         End Sub)
            End If
        End Sub

        ''' <summary>
        ''' Non-blocking read. It returns "" when the queue is empty, which is the "no event" result
        ''' across the polling API. The lock spans both the count check and the dequeue, so two
        ''' concurrent pollers cannot both see one item and both try to take it.
        ''' </summary>
        Public Function DequeueEvent() As String
            SyncLock _eventLock
                If _eventQueue.Count > 0 Then
                    Return _eventQueue.Dequeue()
                End If
            End SyncLock
            Return ""
        End Function

        ''' <summary>
        ''' Resolves containerName to the control that receives a new control, in this order: a deep
        ''' search under the root, then a deep search from the root's parent, then the root itself.
        ''' A match that is not a GroupBox, Panel, ContainerControl or TabPage is passed over. An
        ''' unknown name silently places the control in the root instead of failing.
        ''' </summary>
        Private Function FindContainer(rootContainer As Control, containerName As String) As Control
            ' Controls.Find throws on a null or empty key, so the empty default has to be handled
            ' before any search. An empty name simply means "place it directly in the root".
            If String.IsNullOrEmpty(containerName) Then
                Return rootContainer
            End If

            ' Support multiple level child containers by searching in depth.
            Dim foundContainer As Control = rootContainer.Controls.Find(containerName, True).FirstOrDefault()

            If foundContainer IsNot Nothing Then
                If TypeOf foundContainer Is GroupBox OrElse TypeOf foundContainer Is Panel OrElse TypeOf foundContainer Is ContainerControl OrElse TypeOf foundContainer Is TabPage Then
                    Return foundContainer
                End If
            End If

            ' Searching from the root's parent reaches containers that sit beside the root, such
            ' as tab pages elsewhere on the form. A root with no parent skips this step.
            If rootContainer.Parent IsNot Nothing Then
                Dim siblingContainer = rootContainer.Parent.Controls.Find(containerName, True).FirstOrDefault()
                If siblingContainer IsNot Nothing Then
                    If TypeOf siblingContainer Is GroupBox OrElse TypeOf siblingContainer Is Panel OrElse TypeOf siblingContainer Is ContainerControl OrElse TypeOf siblingContainer Is TabPage Then
                        Return siblingContainer
                    End If
                End If
            End If

            Return rootContainer
        End Function

        ''' <summary>
        ''' Finds the button anywhere on the form. PerformClick raises Click only when the button
        ''' can be selected, that is, when it is enabled and visible. If the button was created
        ''' here, its Click handler then queues "name_Click" and may run the bound macro. The result
        ''' is False for a missing name or a non-button.
        ''' </summary>
        Public Function ClickButton(name As String) As Boolean Implements ISWWebView2UIManager.ClickButton
            Return _ctrl.SafeInvokeOnForm(Function(f As SWWebView2Form) As Boolean
                                              Dim c = f.Controls.Find(name, True).FirstOrDefault()
                                              If c Is Nothing Then Return False
                                              If TypeOf c Is Button Then
                                                  DirectCast(c, Button).PerformClick()
                                                  Return True
                                              End If
                                              Return False
                                          End Function, False)
        End Function

        ''' <summary>
        ''' Location is relative to the chosen container's client area. The Click handler queues
        ''' name &amp; "_Click", so name "btnOK" yields "btnOK_Click", the string used by
        ''' BindEventMacro and PollEvent. Calling this again with the same name adds a second
        ''' button, and later lookups by name reach only the first match that Find returns.
        ''' </summary>
        Public Function AddButton(name As String, text As String, x As Integer, y As Integer, width As Integer, height As Integer, Optional containerName As String = "") As Boolean Implements ISWWebView2UIManager.AddButton
            Return _ctrl.SafeInvokeOnForm(Function(f As SWWebView2Form) As Boolean
                                              Dim target As Control = FindContainer(f.topPanel, containerName)

                                              Dim btn As New Button()
                                              btn.Name = name
                                              btn.Text = text
                                              btn.Location = New Point(x, y)
                                              btn.Size = New Size(width, height)

                                              ' The handler captures the name as passed here. The
                                              ' event name stays the same even if the control is
                                              ' renamed or looked up under another spelling later.
                                              AddHandler btn.Click, Sub(s As Object, ev As EventArgs)
                                                                        EnqueueEvent(name & "_Click")
                                                                    End Sub

                                              target.Controls.Add(btn)
                                              _dynamicControlNames.Add(name)
                                              Return True
                                          End Function, False)
        End Function

        ''' <summary>
        ''' Text is set before the handlers are attached, so the initial text queues nothing. Each
        ''' later change, including one made through SetControlValue or SetControlText, queues
        ''' "name_TextChanged". Pressing Enter queues "name_Enter", and no other key queues anything
        ''' from KeyDown.
        ''' </summary>
        Public Function AddTextBox(name As String, text As String, x As Integer, y As Integer, width As Integer, height As Integer, Optional containerName As String = "") As Boolean Implements ISWWebView2UIManager.AddTextBox
            Return _ctrl.SafeInvokeOnForm(Function(f As SWWebView2Form) As Boolean
                                              Dim target As Control = FindContainer(f.topPanel, containerName)

                                              Dim txt As New TextBox()
                                              txt.Name = name
                                              txt.Text = text
                                              txt.Location = New Point(x, y)
                                              txt.Size = New Size(width, height)

                                              AddHandler txt.TextChanged, Sub(s As Object, ev As EventArgs)
                                                                              EnqueueEvent(name & "_TextChanged")
                                                                          End Sub

                                              AddHandler txt.KeyDown, Sub(s As Object, ev As KeyEventArgs)
                                                                          If ev.KeyCode = Keys.Enter Then
                                                                              EnqueueEvent(name & "_Enter")
                                                                          End If
                                                                      End Sub

                                              target.Controls.Add(txt)
                                              _dynamicControlNames.Add(name)
                                              Return True
                                          End Function, False)
        End Function

        ''' <summary>
        ''' DropDownList style limits the user to listed items. Items is a comma list with each
        ''' entry trimmed: "A, B ,C" gives A, B and C, while "A,,B" keeps an empty middle item. An
        ''' item therefore cannot contain a comma. A non-empty prompt goes in front at index 0.
        ''' </summary>
        Public Function AddComboBox(name As String, items As String, x As Integer, y As Integer, width As Integer, height As Integer, Optional promptText As String = "", Optional displayValueSeparator As String = "", Optional containerName As String = "") As Boolean Implements ISWWebView2UIManager.AddComboBox
            Return _ctrl.SafeInvokeOnForm(Function(f As SWWebView2Form) As Boolean
                                              Dim target As Control = FindContainer(f.topPanel, containerName)

                                              Dim cmb As New ComboBox()
                                              cmb.Name = name
                                              cmb.DropDownStyle = ComboBoxStyle.DropDownList
                                              cmb.Location = New Point(x, y)
                                              cmb.Size = New Size(width, height)

                                              ' Worked example: height 30 gives ItemHeight 22.
                                              ' Heights of 20 or less keep the default item
                                              ' height.
                                              If height > 20 Then
                                                  cmb.ItemHeight = height - 8
                                              End If

                                              Dim hasPrompt As Boolean = Not String.IsNullOrEmpty(promptText)
                                              If hasPrompt Then
                                                  cmb.Items.Add(promptText)
                                              End If

                                              If Not String.IsNullOrEmpty(items) Then
                                                  Dim arr As String() = items.Split(","c)
                                                  For Each item As String In arr
                                                      cmb.Items.Add(item.Trim())
                                                  Next
                                              End If

                                              ' The separator is stored under _eventLock because
                                              ' GetControlValue and GetControlText read the same
                                              ' map. An empty separator writes nothing, so an
                                              ' entry left over from an earlier control with this
                                              ' name is kept.
                                              If Not String.IsNullOrEmpty(displayValueSeparator) Then
                                                  SyncLock _eventLock
                                                      _comboBoxSeparatorMap(name) = displayValueSeparator
                                                  End SyncLock
                                              End If

                                              ' Both branches select index 0. That index holds the
                                              ' prompt when there is one and the first item
                                              ' otherwise. With no prompt and no items,
                                              ' SelectedIndex stays -1. This runs before the
                                              ' SelectedIndexChanged handler is attached, so
                                              ' creating the combo queues no event.
                                              If hasPrompt Then
                                                  cmb.SelectedIndex = 0
                                              ElseIf cmb.Items.Count > 0 Then
                                                  cmb.SelectedIndex = 0
                                              End If

                                              AddHandler cmb.SelectedIndexChanged, Sub(s As Object, ev As EventArgs)
                                                                                       ' hasPrompt is captured when the combo is created.
                                                                                       ' Selecting index 0 queues no event while index 0
                                                                                       ' still holds the prompt text, so real items put
                                                                                       ' there by SetControlItems or SetControlData do.
                                                                                       If hasPrompt AndAlso cmb.SelectedIndex = 0 AndAlso cmb.Items(0).ToString() = promptText Then
                                                                                           Return
                                                                                       End If
                                                                                       ' Any other selection change, by the user or through
                                                                                       ' SetControlSelectedIndex or SetControlValue, queues
                                                                                       ' the event. Example: with prompt "Choose" and items
                                                                                       ' "X,Y", picking Y queues
                                                                                       ' "name_SelectedIndexChanged", but going back to
                                                                                       ' "Choose" does not.
                                                                                       EnqueueEvent(name & "_SelectedIndexChanged")
                                                                                   End Sub

                                              target.Controls.Add(cmb)
                                              _dynamicControlNames.Add(name)
                                              Return True
                                          End Function, False)
        End Function

        ''' <summary>
        ''' Opens or closes the list of a combo found anywhere on the form. The result is False for
        ''' a missing name or any other control type.
        ''' </summary>
        Public Function SetControlDroppedDown(name As String, dropped As Boolean) As Boolean Implements ISWWebView2UIManager.SetControlDroppedDown
            Return _ctrl.SafeInvokeOnForm(Function(f As SWWebView2Form) As Boolean
                                              Dim c = f.Controls.Find(name, True).FirstOrDefault()
                                              If c Is Nothing Then Return False
                                              If TypeOf c Is ComboBox Then
                                                  DirectCast(c, ComboBox).DroppedDown = dropped
                                                  Return True
                                              End If
                                              Return False
                                          End Function, False)
        End Function

        ''' <summary>
        ''' Shorthand for SetControlDroppedDown(name, True); its result is passed through.
        ''' </summary>
        Public Function DropDownComboBox(name As String) As Boolean Implements ISWWebView2UIManager.DropDownComboBox
            Return SetControlDroppedDown(name, True)
        End Function

        ''' <summary>
        ''' Searches only under topPanel, while most lookups here search the whole form. An empty
        ''' separator is rejected, so this method can set or change a separator but never clear one.
        ''' The key is target.Name, the same key that GetControlValue and GetControlText read
        ''' through c.Name.
        ''' </summary>
        Public Function SetComboBoxSeparator(name As String, separator As String) As Boolean Implements ISWWebView2UIManager.SetComboBoxSeparator
            Return _ctrl.SafeInvokeOnForm(Function(f As SWWebView2Form) As Boolean
                                              Dim target As Control = f.topPanel.Controls.Find(name, True).FirstOrDefault()
                                              If target Is Nothing OrElse Not TypeOf target Is ComboBox Then
                                                  Return False
                                              End If

                                              If String.IsNullOrEmpty(separator) Then
                                                  Return False
                                              End If

                                              SyncLock _eventLock
                                                  _comboBoxSeparatorMap(target.Name) = separator
                                              End SyncLock

                                              Return True
                                          End Function, False)
        End Function

        ''' <summary>
        ''' Refills a combo or list box from a comma list, searching only under topPanel. For a
        ''' combo, the separator entry follows this call: a non-empty separator replaces it, and an
        ''' empty one removes it, so a refill without a separator turns splitting off. The separator
        ''' is ignored for a list box. Empty or Nothing items clear the list and leave nothing
        ''' selected. Other control types return False.
        ''' </summary>
        Public Function SetControlItems(name As String, items As String, Optional displayValueSeparator As String = "") As Boolean Implements ISWWebView2UIManager.SetControlItems
            Return _ctrl.SafeInvokeOnForm(Function(f As SWWebView2Form) As Boolean
                                              Dim target As Control = f.topPanel.Controls.Find(name, True).FirstOrDefault()
                                              If target Is Nothing Then Return False

                                              If TypeOf target Is ComboBox Then
                                                  Dim cb As ComboBox = DirectCast(target, ComboBox)
                                                  cb.Items.Clear()

                                                  If Not String.IsNullOrEmpty(items) Then
                                                      Dim arr As String() = items.Split(","c)
                                                      For Each item As String In arr
                                                          cb.Items.Add(item.Trim())
                                                      Next

                                                      If cb.Items.Count > 0 Then
                                                          ' Changing SelectedIndex raises
                                                          ' SelectedIndexChanged. Refilling a list therefore
                                                          ' queues a "_SelectedIndexChanged" event and may run
                                                          ' its macro, unless the new first item has the same
                                                          ' text as the combo's prompt.
                                                          cb.SelectedIndex = 0
                                                      End If
                                                  End If

                                                  If Not String.IsNullOrEmpty(displayValueSeparator) Then
                                                      SyncLock _eventLock
                                                          _comboBoxSeparatorMap(target.Name) = displayValueSeparator
                                                      End SyncLock
                                                  Else
                                                      SyncLock _eventLock
                                                          _comboBoxSeparatorMap.Remove(target.Name)
                                                      End SyncLock
                                                  End If

                                                  Return True
                                              ElseIf TypeOf target Is ListBox Then
                                                  Dim lb As ListBox = DirectCast(target, ListBox)
                                                  lb.Items.Clear()

                                                  If Not String.IsNullOrEmpty(items) Then
                                                      Dim arr As String() = items.Split(","c)
                                                      For Each item As String In arr
                                                          lb.Items.Add(item.Trim())
                                                      Next

                                                      If lb.Items.Count > 0 Then
                                                          ' Selecting index 0 raises SelectedIndexChanged. For
                                                          ' a list box created by AddListBox or CopyControl, a
                                                          ' non-empty refill therefore queues
                                                          ' "name_SelectedIndexChanged".
                                                          lb.SelectedIndex = 0
                                                      End If
                                                  End If

                                                  Return True
                                              End If

                                              Return False
                                          End Function, False)
        End Function

        ''' <summary>
        ''' Checked is set before the handler is attached, so creation queues nothing. Later changes
        ''' by the user, SetControlChecked or SetControlValue queue "name_CheckedChanged". Setting
        ''' the state it already has raises no CheckedChanged.
        ''' </summary>
        Public Function AddCheckBox(name As String, text As String, x As Integer, y As Integer, width As Integer, height As Integer, Optional checked As Boolean = False, Optional containerName As String = "") As Boolean Implements ISWWebView2UIManager.AddCheckBox
            Return _ctrl.SafeInvokeOnForm(Function(f As SWWebView2Form) As Boolean
                                              Dim target As Control = FindContainer(f.topPanel, containerName)

                                              Dim cb As New CheckBox()
                                              cb.Name = name
                                              cb.Text = text
                                              cb.Checked = checked
                                              cb.Location = New Point(x, y)
                                              cb.Size = New Size(width, height)

                                              AddHandler cb.CheckedChanged, Sub(s As Object, ev As EventArgs)
                                                                                EnqueueEvent(name & "_CheckedChanged")
                                                                            End Sub

                                              target.Controls.Add(cb)
                                              _dynamicControlNames.Add(name)
                                              Return True
                                          End Function, False)
        End Function

        ''' <summary>
        ''' A label gets no handler and never queues events. Its name is still recorded so that
        ''' RemoveAllControls removes it.
        ''' </summary>
        Public Function AddLabel(name As String, text As String, x As Integer, y As Integer, width As Integer, height As Integer, Optional containerName As String = "") As Boolean Implements ISWWebView2UIManager.AddLabel
            Return _ctrl.SafeInvokeOnForm(Function(f As SWWebView2Form) As Boolean
                                              Dim target As Control = FindContainer(f.topPanel, containerName)

                                              Dim lbl As New Label()
                                              lbl.Name = name
                                              lbl.Text = text
                                              lbl.Location = New Point(x, y)
                                              lbl.Size = New Size(width, height)

                                              target.Controls.Add(lbl)
                                              _dynamicControlNames.Add(name)
                                              Return True
                                          End Function, False)
        End Function

        ''' <summary>
        ''' Items are parsed with the same comma-and-trim rule as AddComboBox, without a prompt. The
        ''' first item is selected before the handler is attached, so only later selection changes
        ''' queue "name_SelectedIndexChanged".
        ''' </summary>
        Public Function AddListBox(name As String, items As String, x As Integer, y As Integer, width As Integer, height As Integer, Optional containerName As String = "") As Boolean Implements ISWWebView2UIManager.AddListBox
            Return _ctrl.SafeInvokeOnForm(Function(f As SWWebView2Form) As Boolean
                                              Dim target As Control = FindContainer(f.topPanel, containerName)

                                              Dim lb As New ListBox()
                                              lb.Name = name
                                              lb.Location = New Point(x, y)
                                              lb.Size = New Size(width, height)

                                              If Not String.IsNullOrEmpty(items) Then
                                                  Dim arr As String() = items.Split(","c)
                                                  For Each item As String In arr
                                                      lb.Items.Add(item.Trim())
                                                  Next
                                                  If lb.Items.Count > 0 Then lb.SelectedIndex = 0
                                              End If

                                              AddHandler lb.SelectedIndexChanged, Sub(s As Object, ev As EventArgs)
                                                                                      EnqueueEvent(name & "_SelectedIndexChanged")
                                                                                  End Sub

                                              target.Controls.Add(lb)
                                              _dynamicControlNames.Add(name)
                                              Return True
                                          End Function, False)
        End Function

        ''' <summary>
        ''' GroupBox is one of the types FindContainer accepts. Its name can be passed as
        ''' containerName to later Add calls to nest controls inside it. It raises no events itself.
        ''' </summary>
        Public Function AddGroupBox(name As String, text As String, x As Integer, y As Integer, width As Integer, height As Integer, Optional containerName As String = "") As Boolean Implements ISWWebView2UIManager.AddGroupBox
            Return _ctrl.SafeInvokeOnForm(Function(f As SWWebView2Form) As Boolean
                                              Dim target As Control = FindContainer(f.topPanel, containerName)

                                              Dim gb As New GroupBox()
                                              gb.Name = name
                                              gb.Text = text
                                              gb.Location = New Point(x, y)
                                              gb.Size = New Size(width, height)

                                              target.Controls.Add(gb)
                                              _dynamicControlNames.Add(name)
                                              Return True
                                          End Function, False)
        End Function

        ''' <summary>
        ''' The returned value depends on the control type. A combo gives the part after its
        ''' separator, or its full text. A TextBox gives its text. A CheckBox gives "True" or
        ''' "False". A ListBox gives the selected item's text, or "" when nothing is selected. A
        ''' missing name or any other type also gives "", so "" alone does not show whether the
        ''' control exists.
        ''' </summary>
        Public Function GetControlValue(name As String) As String Implements ISWWebView2UIManager.GetControlValue
            Return _ctrl.SafeInvokeOnForm(Function(f As SWWebView2Form) As String
                                              Dim c = f.Controls.Find(name, True).FirstOrDefault()
                                              If c Is Nothing Then Return ""

                                              If TypeOf c Is ComboBox Then
                                                  Dim cb = DirectCast(c, ComboBox)
                                                  Dim fullText = cb.Text
                                                  Dim separator As String = ""
                                                  SyncLock _eventLock
                                                      If _comboBoxSeparatorMap.ContainsKey(c.Name) Then
                                                          separator = _comboBoxSeparatorMap(c.Name)
                                                      End If
                                                  End SyncLock

                                                  ' Worked example: the item "Apple|A1" with separator
                                                  ' "|" splits with count 2 into {"Apple","A1"},
                                                  ' giving "A1". The count keeps later separators
                                                  ' inside the value, so "a|b|c" gives "b|c". Text
                                                  ' that lacks the separator, such as a prompt, is
                                                  ' returned whole.
                                                  If Not String.IsNullOrEmpty(separator) AndAlso fullText.Contains(separator) Then
                                                      Dim parts = fullText.Split({separator}, 2, StringSplitOptions.None)
                                                      Return parts(1)
                                                  End If
                                                  Return fullText
                                              ElseIf TypeOf c Is TextBox Then
                                                  Return DirectCast(c, TextBox).Text
                                              ElseIf TypeOf c Is CheckBox Then
                                                  Return DirectCast(c, CheckBox).Checked.ToString()
                                              ElseIf TypeOf c Is ListBox Then
                                                  Dim lb = DirectCast(c, ListBox)
                                                  Return If(lb.SelectedItem Is Nothing, "", lb.SelectedItem.ToString())
                                              End If
                                              Return ""
                                          End Function, "")
        End Function

        ''' <summary>
        ''' Returns True whenever a TextBox, ComboBox, CheckBox or ListBox is found, even if no item
        ''' matched. Each change goes through the control's handler, so it queues the same event a
        ''' user action would. Other control types return False.
        ''' </summary>
        Public Function SetControlValue(name As String, value As String) As Boolean Implements ISWWebView2UIManager.SetControlValue
            Return _ctrl.SafeInvokeOnForm(Function(f As SWWebView2Form) As Boolean
                                              Dim c = f.Controls.Find(name, True).FirstOrDefault()
                                              If c Is Nothing Then Return False

                                              If TypeOf c Is TextBox Then
                                                  DirectCast(c, TextBox).Text = value
                                                  Return True
                                              ElseIf TypeOf c Is ComboBox Then
                                                  Dim cb = DirectCast(c, ComboBox)
                                                  ' FindStringExact compares without regard to case,
                                                  ' so "apple" selects the item "Apple". Only text
                                                  ' that matches no item falls through to assigning
                                                  ' Text.
                                                  Dim idx = cb.FindStringExact(value)
                                                  If idx >= 0 Then
                                                      cb.SelectedIndex = idx
                                                  Else
                                                      cb.Text = value
                                                  End If
                                                  Return True
                                              ElseIf TypeOf c Is CheckBox Then
                                                  ' Any casing of "true" checks the box, and every
                                                  ' other string, such as "yes" or "1", unchecks it.
                                                  ' This accepts the "True"/"False" strings that
                                                  ' GetControlValue returns, so a value read back can
                                                  ' be written again unchanged.
                                                  DirectCast(c, CheckBox).Checked = (value.ToLower() = "true")
                                                  Return True
                                              ElseIf TypeOf c Is ListBox Then
                                                  Dim lb = DirectCast(c, ListBox)
                                                  Dim idx = lb.FindStringExact(value)
                                                  ' A value that matches no item leaves the current
                                                  ' selection as it is.
                                                  If idx >= 0 Then lb.SelectedIndex = idx
                                                  Return True
                                              End If
                                              Return False
                                          End Function, False)
        End Function

        ''' <summary>
        ''' Display counterpart of GetControlValue. A combo gives the part before the first
        ''' separator, so "Apple|A1" with "|" gives "Apple". Any other control gives its Text, which
        ''' for a CheckBox is its caption, not its state.
        ''' </summary>
        Public Function GetControlText(name As String) As String Implements ISWWebView2UIManager.GetControlText
            Return _ctrl.SafeInvokeOnForm(Function(f As SWWebView2Form) As String
                                              Dim c = f.Controls.Find(name, True).FirstOrDefault()
                                              If c Is Nothing Then Return ""

                                              If TypeOf c Is ComboBox Then
                                                  Dim cb = DirectCast(c, ComboBox)
                                                  Dim fullText = cb.Text
                                                  Dim separator As String = ""
                                                  SyncLock _eventLock
                                                      If _comboBoxSeparatorMap.ContainsKey(c.Name) Then
                                                          separator = _comboBoxSeparatorMap(c.Name)
                                                      End If
                                                  End SyncLock

                                                  If Not String.IsNullOrEmpty(separator) AndAlso fullText.Contains(separator) Then
                                                      Dim parts = fullText.Split({separator}, 2, StringSplitOptions.None)
                                                      Return parts(0)
                                                  End If
                                                  Return fullText
                                              End If
                                              Return c.Text
                                          End Function, "")
        End Function

        ''' <summary>
        ''' Sets Text on whatever control the name finds on the form and returns True when one is
        ''' found. On a TextBox created here, a change queues "name_TextChanged".
        ''' </summary>
        Public Function SetControlText(name As String, text As String) As Boolean Implements ISWWebView2UIManager.SetControlText
            Return _ctrl.SafeInvokeOnForm(Function(f As SWWebView2Form) As Boolean
                                              Dim c = f.Controls.Find(name, True).FirstOrDefault()
                                              If c Is Nothing Then Return False

                                              c.Text = text
                                              Return True
                                          End Function, False)
        End Function

        ''' <summary>
        ''' False covers both an unchecked box and a missing or non-CheckBox control.
        ''' </summary>
        Public Function GetControlChecked(name As String) As Boolean Implements ISWWebView2UIManager.GetControlChecked
            Return _ctrl.SafeInvokeOnForm(Function(f As SWWebView2Form) As Boolean
                                              Dim c = f.Controls.Find(name, True).FirstOrDefault()
                                              If c Is Nothing Then Return False
                                              If TypeOf c Is CheckBox Then
                                                  Return DirectCast(c, CheckBox).Checked
                                              End If
                                              Return False
                                          End Function, False)
        End Function

        ''' <summary>
        ''' Only a CheckBox is changed. Changing its state queues "name_CheckedChanged" for boxes
        ''' created here.
        ''' </summary>
        Public Function SetControlChecked(name As String, checked As Boolean) As Boolean Implements ISWWebView2UIManager.SetControlChecked
            Return _ctrl.SafeInvokeOnForm(Function(f As SWWebView2Form) As Boolean
                                              Dim c = f.Controls.Find(name, True).FirstOrDefault()
                                              If c Is Nothing Then Return False
                                              If TypeOf c Is CheckBox Then
                                                  DirectCast(c, CheckBox).Checked = checked
                                                  Return True
                                              End If
                                              Return False
                                          End Function, False)
        End Function

        ''' <summary>
        ''' -1 stands for a missing name, a control of another type, and a list with nothing
        ''' selected alike.
        ''' </summary>
        Public Function GetControlSelectedIndex(name As String) As Integer Implements ISWWebView2UIManager.GetControlSelectedIndex
            Return _ctrl.SafeInvokeOnForm(Function(f As SWWebView2Form) As Integer
                                              Dim c = f.Controls.Find(name, True).FirstOrDefault()
                                              If c Is Nothing Then Return -1
                                              If TypeOf c Is ComboBox Then
                                                  Return DirectCast(c, ComboBox).SelectedIndex
                                              ElseIf TypeOf c Is ListBox Then
                                                  Return DirectCast(c, ListBox).SelectedIndex
                                              End If
                                              Return -1
                                          End Function, -1)
        End Function

        ''' <summary>
        ''' The index goes straight to SelectedIndex. -1 clears the selection, and values outside -1
        ''' to Count-1 make the setter throw. A change queues "name_SelectedIndexChanged", except
        ''' for a combo whose prompt is shown again at index 0.
        ''' </summary>
        Public Function SetControlSelectedIndex(name As String, index As Integer) As Boolean Implements ISWWebView2UIManager.SetControlSelectedIndex
            Return _ctrl.SafeInvokeOnForm(Function(f As SWWebView2Form) As Boolean
                                              Dim c = f.Controls.Find(name, True).FirstOrDefault()
                                              If c Is Nothing Then Return False
                                              If TypeOf c Is ComboBox Then
                                                  DirectCast(c, ComboBox).SelectedIndex = index
                                                  Return True
                                              ElseIf TypeOf c Is ListBox Then
                                                  DirectCast(c, ListBox).SelectedIndex = index
                                                  Return True
                                              End If
                                              Return False
                                          End Function, False)
        End Function

        ''' <summary>
        ''' Two-argument overload. It searches the whole form instead of only topPanel and never
        ''' touches the separator map, so a separator set earlier still applies to the new items.
        ''' Parsing and index-0 selection are the same as in the three-argument overload.
        ''' </summary>
        Public Function SetControlItems(name As String, items As String) As Boolean Implements ISWWebView2UIManager.SetControlItems
            Return _ctrl.SafeInvokeOnForm(Function(f As SWWebView2Form) As Boolean
                                              Dim c = f.Controls.Find(name, True).FirstOrDefault()
                                              If c Is Nothing Then Return False

                                              If TypeOf c Is ComboBox Then
                                                  Dim cb As ComboBox = DirectCast(c, ComboBox)
                                                  cb.Items.Clear()

                                                  If Not String.IsNullOrEmpty(items) Then
                                                      Dim arr As String() = items.Split(","c)
                                                      For Each item As String In arr
                                                          cb.Items.Add(item.Trim())
                                                      Next

                                                      If cb.Items.Count > 0 Then
                                                          cb.SelectedIndex = 0
                                                      End If
                                                  End If

                                                  Return True
                                              ElseIf TypeOf c Is ListBox Then
                                                  Dim lb As ListBox = DirectCast(c, ListBox)
                                                  lb.Items.Clear()

                                                  If Not String.IsNullOrEmpty(items) Then
                                                      Dim arr As String() = items.Split(","c)
                                                      For Each item As String In arr
                                                          lb.Items.Add(item.Trim())
                                                      Next

                                                      If lb.Items.Count > 0 Then
                                                          lb.SelectedIndex = 0
                                                      End If
                                                  End If

                                                  Return True
                                              End If

                                              Return False
                                          End Function, False)
        End Function

        ''' <summary>
        ''' Hiding a container also hides every control inside it.
        ''' </summary>
        Public Function SetControlVisible(name As String, visible As Boolean) As Boolean Implements ISWWebView2UIManager.SetControlVisible
            Return _ctrl.SafeInvokeOnForm(Function(f As SWWebView2Form) As Boolean
                                              Dim c = f.Controls.Find(name, True).FirstOrDefault()
                                              If c Is Nothing Then Return False
                                              c.Visible = visible
                                              Return True
                                          End Function, False)
        End Function

        ''' <summary>
        ''' First turns values of several shapes into a list of strings, then fills the control. A
        ''' ListCOM is read through Count and its indexer, and an Array is walked with For Each.
        ''' Nothing elements become "". Unlike SetControlItems, strings are neither split at commas
        ''' nor trimmed, so "A, B" becomes one item.
        ''' </summary>
        Public Function SetControlData(name As String, value As Object) As Boolean Implements ISWWebView2UIManager.SetControlData
            Return _ctrl.SafeInvokeOnForm(Function(f As SWWebView2Form) As Boolean
                                              Dim c = f.Controls.Find(name, True).FirstOrDefault()
                                              If c Is Nothing Then Return False

                                              Dim values As New List(Of String)()
                                              ' Nothing becomes one empty string. A combo or list
                                              ' box then gets a single blank item, selected, and a
                                              ' text control gets "".
                                              If value Is Nothing Then
                                                  values.Add("")
                                              ElseIf TypeOf value Is String Then
                                                  values.Add(CStr(value))
                                              ElseIf TypeOf value Is Global.VelreDex.ListCOM.ListCOM Then
                                                  Dim listObj = DirectCast(value, Global.VelreDex.ListCOM.ListCOM)
                                                  For i As Integer = 0 To listObj.Count - 1
                                                      Dim item As Object = listObj(i)
                                                      values.Add(If(item Is Nothing, "", item.ToString()))
                                                  Next
                                              ElseIf TypeOf value Is Array Then
                                                  ' For Each visits every element whatever the rank
                                                  ' and lower bounds of the array. Nothing
                                                  ' elements become empty strings.
                                                  Dim arr = DirectCast(value, Array)
                                                  For Each item As Object In arr
                                                      values.Add(If(item Is Nothing, "", item.ToString()))
                                                  Next
                                              Else
                                                  values.Add(value.ToString())
                                              End If

                                              ' Refilling selects index 0 when there is any item,
                                              ' which raises SelectedIndexChanged just as
                                              ' SetControlItems does. The separator map is left
                                              ' unchanged.
                                              If TypeOf c Is ComboBox Then
                                                  Dim cb As ComboBox = DirectCast(c, ComboBox)
                                                  cb.Items.Clear()
                                                  For Each item As String In values
                                                      cb.Items.Add(item)
                                                  Next
                                                  If cb.Items.Count > 0 Then cb.SelectedIndex = 0
                                                  Return True
                                              ElseIf TypeOf c Is ListBox Then
                                                  Dim lb As ListBox = DirectCast(c, ListBox)
                                                  lb.Items.Clear()
                                                  For Each item As String In values
                                                      lb.Items.Add(item)
                                                  Next
                                                  If lb.Items.Count > 0 Then lb.SelectedIndex = 0
                                                  Return True
                                              ElseIf TypeOf c Is TextBox OrElse TypeOf c Is Label OrElse TypeOf c Is Button Then
                                                  c.Text = values(0)
                                                  Return True
                                              End If

                                              Return False
                                          End Function, False)
        End Function

        ''' <summary>
        ''' Disabling a container also disables its children, and a disabled button ignores
        ''' ClickButton.
        ''' </summary>
        Public Function SetControlEnabled(name As String, enabled As Boolean) As Boolean Implements ISWWebView2UIManager.SetControlEnabled
            Return _ctrl.SafeInvokeOnForm(Function(f As SWWebView2Form) As Boolean
                                              Dim c = f.Controls.Find(name, True).FirstOrDefault()
                                              If c Is Nothing Then Return False
                                              c.Enabled = enabled
                                              Return True
                                          End Function, False)
        End Function

        ''' <summary>
        ''' Removes any control the name finds, not only one created here. It detaches and disposes
        ''' the control, drops one recorded occurrence of the name, and drops its separator.
        ''' Disposing a GroupBox or Panel also disposes its children, but their names stay recorded.
        ''' A control without a parent is left alone, yet True is returned.
        ''' </summary>
        Public Function RemoveControl(name As String) As Boolean Implements ISWWebView2UIManager.RemoveControl
            Return _ctrl.SafeInvokeOnForm(Function(f As SWWebView2Form) As Boolean
                                              Dim c = f.Controls.Find(name, True).FirstOrDefault()
                                              If c Is Nothing Then Return False

                                              If c.Parent IsNot Nothing Then
                                                  c.Parent.Controls.Remove(c)
                                                  c.Dispose()
                                                  _dynamicControlNames.Remove(name)
                                                  SyncLock _eventLock
                                                      _comboBoxSeparatorMap.Remove(name)
                                                  End SyncLock
                                              End If
                                              Return True
                                          End Function, False)
        End Function

        Public Function RemoveAllControls() As Boolean Implements ISWWebView2UIManager.RemoveAllControls
            Return _ctrl.SafeInvokeOnForm(Function(f As SWWebView2Form) As Boolean
                                              ' Iterates a snapshot of the recorded names. When a
                                              ' name was recorded twice, each pass removes the
                                              ' first control Find still returns, so both
                                              ' same-named controls go. Names whose controls were
                                              ' already disposed find nothing and are skipped.
                                              For Each controlName In _dynamicControlNames.ToList()
                                                  Dim c = f.Controls.Find(controlName, True).FirstOrDefault()
                                                  If c IsNot Nothing Then
                                                      If c.Parent IsNot Nothing Then
                                                          c.Parent.Controls.Remove(c)
                                                      End If
                                                      c.Dispose()
                                                  End If
                                              Next
                                              ' All separator entries are cleared, including ones
                                              ' SetComboBoxSeparator set on combos not created
                                              ' here. Pending events and macro bindings are left
                                              ' as they are.
                                              _dynamicControlNames.Clear()
                                              SyncLock _eventLock
                                                  _comboBoxSeparatorMap.Clear()
                                              End SyncLock
                                              Return True
                                          End Function, False)
        End Function

        ''' <summary>
        ''' Coordinates are relative to the control's parent, which may be a group box or tab page
        ''' rather than the form.
        ''' </summary>
        Public Function SetControlLocation(name As String, x As Integer, y As Integer) As Boolean Implements ISWWebView2UIManager.SetControlLocation
            Return _ctrl.SafeInvokeOnForm(Function(f As SWWebView2Form) As Boolean
                                              Dim c = f.Controls.Find(name, True).FirstOrDefault()
                                              If c Is Nothing Then Return False
                                              c.Location = New Point(x, y)
                                              Return True
                                          End Function, False)
        End Function

        ''' <summary>
        ''' Width and height are in pixels and replace the current size outright.
        ''' </summary>
        Public Function SetControlSize(name As String, width As Integer, height As Integer) As Boolean Implements ISWWebView2UIManager.SetControlSize
            Return _ctrl.SafeInvokeOnForm(Function(f As SWWebView2Form) As Boolean
                                              Dim c = f.Controls.Find(name, True).FirstOrDefault()
                                              If c Is Nothing Then Return False
                                              c.Size = New Size(width, height)
                                              Return True
                                          End Function, False)
        End Function

        ''' <summary>
        ''' Returns "x,y" relative to the parent, for example "10,20" or "-5,20", and "" for a
        ''' missing name. Integer CStr adds no group separators, so splitting on the comma always
        ''' yields two parts.
        ''' </summary>
        Public Function GetControlLocation(name As String) As String Implements ISWWebView2UIManager.GetControlLocation
            Return _ctrl.SafeInvokeOnForm(Function(f As SWWebView2Form) As String
                                              Dim c = f.Controls.Find(name, True).FirstOrDefault()
                                              If c Is Nothing Then Return ""
                                              Return CStr(c.Location.X) & "," & CStr(c.Location.Y)
                                          End Function, "")
        End Function

        ''' <summary>
        ''' Returns "width,height", for example "80,25", and "" for a missing name.
        ''' </summary>
        Public Function GetControlSize(name As String) As String Implements ISWWebView2UIManager.GetControlSize
            Return _ctrl.SafeInvokeOnForm(Function(f As SWWebView2Form) As String
                                              Dim c = f.Controls.Find(name, True).FirstOrDefault()
                                              If c Is Nothing Then Return ""
                                              Return CStr(c.Size.Width) & "," & CStr(c.Size.Height)
                                          End Function, "")
        End Function

        Public Function SetControlToolTip(name As String, tipText As String) As Boolean Implements ISWWebView2UIManager.SetControlToolTip
            Return _ctrl.SafeInvokeOnForm(Function(f As SWWebView2Form) As Boolean
                                              Dim c = f.Controls.Find(name, True).FirstOrDefault()
                                              If c Is Nothing Then Return False

                                              If _toolTip Is Nothing Then
                                                  ' One tip component serves the form's controls and
                                                  ' goes with the form.
                                                  Dim tip As New ToolTip()
                                                  _toolTip = tip
                                                  ' The Disposed handler captures the local tip, so it
                                                  ' disposes the tip made for that form. The Is check
                                                  ' leaves _toolTip alone if it already refers to a
                                                  ' newer one. After the form is gone, the next call
                                                  ' creates a fresh tip hooked to the current form.
                                                  AddHandler f.Disposed, Sub()
                                                                             tip.Dispose()
                                                                             If _toolTip Is tip Then _toolTip = Nothing
                                                                         End Sub
                                              End If
                                              _toolTip.SetToolTip(c, tipText)
                                              Return True
                                          End Function, False)
        End Function

        ''' <summary>
        ''' A value starting with "#" goes through ColorTranslator.FromHtml, so "#FF8000" gives red
        ''' 255, green 128 and blue 0. Any other value is treated as a color name through
        ''' Color.FromName, for example "Red". Exceptions are turned into False, including malformed
        ''' hex and a Nothing color, which fails at StartsWith.
        ''' </summary>
        Public Function SetControlBackColor(name As String, color As String) As Boolean Implements ISWWebView2UIManager.SetControlBackColor
            Return _ctrl.SafeInvokeOnForm(Function(f As SWWebView2Form) As Boolean
                                              Dim c = f.Controls.Find(name, True).FirstOrDefault()
                                              If c Is Nothing Then Return False
                                              Try
                                                  If color.StartsWith("#") Then
                                                      c.BackColor = ColorTranslator.FromHtml(color)
                                                  Else
                                                      c.BackColor = System.Drawing.Color.FromName(color)
                                                  End If
                                                  Return True
                                              Catch
                                                  Return False
                                              End Try
                                          End Function, False)
        End Function

        ''' <summary>
        ''' Parses the color the same way as SetControlBackColor and applies it to ForeColor.
        ''' </summary>
        Public Function SetControlForeColor(name As String, color As String) As Boolean Implements ISWWebView2UIManager.SetControlForeColor
            Return _ctrl.SafeInvokeOnForm(Function(f As SWWebView2Form) As Boolean
                                              Dim c = f.Controls.Find(name, True).FirstOrDefault()
                                              If c Is Nothing Then Return False
                                              Try
                                                  If color.StartsWith("#") Then
                                                      c.ForeColor = ColorTranslator.FromHtml(color)
                                                  Else
                                                      c.ForeColor = System.Drawing.Color.FromName(color)
                                                  End If
                                                  Return True
                                              Catch
                                                  Return False
                                              End Try
                                          End Function, False)
        End Function

        ''' <summary>
        ''' Only Regular or Bold is chosen. This Font constructor takes the size in points, so 9
        ''' means nine points. Unlike the color setters, this method has no Try, so an exception
        ''' from the Font constructor is not caught here.
        ''' </summary>
        Public Function SetControlFont(name As String, fontName As String, fontSize As Single, Optional bold As Boolean = False) As Boolean Implements ISWWebView2UIManager.SetControlFont
            Return _ctrl.SafeInvokeOnForm(Function(f As SWWebView2Form) As Boolean
                                              Dim c = f.Controls.Find(name, True).FirstOrDefault()
                                              If c Is Nothing Then Return False
                                              Dim style As FontStyle = FontStyle.Regular
                                              If bold Then style = FontStyle.Bold
                                              c.Font = New Font(fontName, fontSize, style)
                                              Return True
                                          End Function, False)
        End Function

        ''' <summary>
        ''' Creates a new control of the source's type; the source is looked up only under topPanel.
        ''' Offsets are added to its position and size: a source at (10,20), 80x25, with offsetY 30
        ''' and offsetWidth -20 gives a copy at (10,50), 60x25. A newText of Nothing keeps the
        ''' source text, and "" gives empty text. The type checks run in order, so a subclass of a
        ''' listed type is copied as that base type.
        ''' </summary>
        Public Function CopyControl(sourceName As String, newName As String,
                                  Optional newText As String = Nothing,
                                  Optional offsetX As Integer = 0, Optional offsetY As Integer = 0,
                                  Optional offsetWidth As Integer = 0, Optional offsetHeight As Integer = 0) As Boolean Implements ISWWebView2UIManager.CopyControl
            Return _ctrl.SafeInvokeOnForm(Function(f As SWWebView2Form) As Boolean
                                              Dim source As Control = f.topPanel.Controls.Find(sourceName, True).FirstOrDefault()
                                              If source Is Nothing Then Return False

                                              Dim x As Integer = source.Location.X + offsetX
                                              Dim y As Integer = source.Location.Y + offsetY
                                              Dim w As Integer = source.Size.Width + offsetWidth
                                              Dim h As Integer = source.Size.Height + offsetHeight
                                              Dim text As String = If(newText Is Nothing, source.Text, newText)

                                              Dim newControl As Control = Nothing

                                              If TypeOf source Is Button Then
                                                  Dim btn As New Button()
                                                  btn.Name = newName
                                                  btn.Text = text
                                                  btn.Location = New Point(x, y)
                                                  btn.Size = New Size(w, h)
                                                  AddHandler btn.Click, Sub(s As Object, ev As EventArgs)
                                                                            EnqueueEvent(newName & "_Click")
                                                                        End Sub
                                                  newControl = btn
                                              ElseIf TypeOf source Is TextBox Then
                                                  Dim txt As New TextBox()
                                                  txt.Name = newName
                                                  txt.Text = text
                                                  txt.Location = New Point(x, y)
                                                  txt.Size = New Size(w, h)
                                                  AddHandler txt.TextChanged, Sub(s As Object, ev As EventArgs)
                                                                                  EnqueueEvent(newName & "_TextChanged")
                                                                              End Sub
                                                  AddHandler txt.KeyDown, Sub(s As Object, ev As KeyEventArgs)
                                                                              If ev.KeyCode = Keys.Enter Then
                                                                                  EnqueueEvent(newName & "_Enter")
                                                                              End If
                                                                          End Sub
                                                  newControl = txt
                                              ElseIf TypeOf source Is ComboBox Then
                                                  Dim cmbSrc As ComboBox = DirectCast(source, ComboBox)
                                                  Dim cmb As New ComboBox()
                                                  cmb.Name = newName
                                                  cmb.DropDownStyle = cmbSrc.DropDownStyle
                                                  cmb.Location = New Point(x, y)
                                                  cmb.Size = New Size(w, h)
                                                  For Each item As Object In cmbSrc.Items
                                                      cmb.Items.Add(item.ToString())
                                                  Next
                                                  If cmbSrc.SelectedIndex >= 0 Then
                                                      cmb.SelectedIndex = cmbSrc.SelectedIndex
                                                  End If
                                                  AddHandler cmb.SelectedIndexChanged, Sub(s As Object, ev As EventArgs)
                                                                                           EnqueueEvent(newName & "_SelectedIndexChanged")
                                                                                       End Sub
                                                  newControl = cmb
                                              ElseIf TypeOf source Is CheckBox Then
                                                  Dim cbxSrc As CheckBox = DirectCast(source, CheckBox)
                                                  Dim cb As New CheckBox()
                                                  cb.Name = newName
                                                  cb.Text = text
                                                  cb.Checked = cbxSrc.Checked
                                                  cb.Location = New Point(x, y)
                                                  cb.Size = New Size(w, h)
                                                  AddHandler cb.CheckedChanged, Sub(s As Object, ev As EventArgs)
                                                                                    EnqueueEvent(newName & "_CheckedChanged")
                                                                                End Sub
                                                  newControl = cb
                                              ElseIf TypeOf source Is Label Then
                                                  Dim lbl As New Label()
                                                  lbl.Name = newName
                                                  lbl.Text = text
                                                  lbl.Location = New Point(x, y)
                                                  lbl.Size = New Size(w, h)
                                                  newControl = lbl
                                              ElseIf TypeOf source Is ListBox Then
                                                  Dim lbSrc As ListBox = DirectCast(source, ListBox)
                                                  Dim lb As New ListBox()
                                                  lb.Name = newName
                                                  lb.Location = New Point(x, y)
                                                  lb.Size = New Size(w, h)
                                                  For Each item As Object In lbSrc.Items
                                                      lb.Items.Add(item.ToString())
                                                  Next
                                                  If lbSrc.SelectedIndex >= 0 Then
                                                      lb.SelectedIndex = lbSrc.SelectedIndex
                                                  End If
                                                  AddHandler lb.SelectedIndexChanged, Sub(s As Object, ev As EventArgs)
                                                                                          EnqueueEvent(newName & "_SelectedIndexChanged")
                                                                                      End Sub
                                                  newControl = lb
                                              ElseIf TypeOf source Is GroupBox Then
                                                  Dim gb As New GroupBox()
                                                  gb.Name = newName
                                                  gb.Text = text
                                                  gb.Location = New Point(x, y)
                                                  gb.Size = New Size(w, h)
                                                  newControl = gb
                                              Else
                                                  Return False
                                              End If

                                              If newControl IsNot Nothing Then
                                                  ' Font and colors are copied after the type branch
                                                  ' so every supported type gets them. The copy goes
                                                  ' into the source's own parent and ends up in the
                                                  ' same container; topPanel is used only for a
                                                  ' parentless source.
                                                  newControl.Font = source.Font
                                                  newControl.BackColor = source.BackColor
                                                  newControl.ForeColor = source.ForeColor
                                                  Dim target As Control = If(source.Parent IsNot Nothing, source.Parent, f.topPanel)
                                                  target.Controls.Add(newControl)
                                                  _dynamicControlNames.Add(newName)
                                                  Return True
                                              End If
                                              Return False
                                          End Function, False)
        End Function

        ''' <summary>
        ''' Non-blocking: returns the oldest pending event, or "" at once when there is none.
        ''' </summary>
        Public Function PollEvent() As String Implements ISWWebView2UIManager.PollEvent
            Return DequeueEvent()
        End Function

        ''' <summary>
        ''' Blocks the calling thread and checks every 50 ms until an event arrives or timeoutMs
        ''' passes. With the default of 5000, that is about 100 checks before "" is returned. A
        ''' timeout of 0 or less returns "" without checking even once. An event queued during the
        ''' last sleep stays queued for the next poll.
        ''' </summary>
        Public Function PollEventWait(Optional timeoutMs As Integer = 5000) As String Implements ISWWebView2UIManager.PollEventWait
            Dim sw = Stopwatch.StartNew()
            While sw.ElapsedMilliseconds < timeoutMs
                Dim evt = DequeueEvent()
                If evt <> "" Then Return evt
                Thread.Sleep(50)
            End While
            Return ""
        End Function

        ''' <summary>
        ''' A snapshot count that may change as soon as the lock is released.
        ''' </summary>
        Public Function GetEventCount() As Integer Implements ISWWebView2UIManager.GetEventCount
            SyncLock _eventLock
                Return _eventQueue.Count
            End SyncLock
        End Function

        ''' <summary>
        ''' Drops pending events only. Macros already dispatched keep running, and bindings stay in
        ''' place. Always returns True.
        ''' </summary>
        Public Function ClearEvents() As Boolean Implements ISWWebView2UIManager.ClearEvents
            SyncLock _eventLock
                _eventQueue.Clear()
            End SyncLock
            Return True
        End Function

        ''' <summary>
        ''' Sets the title bar text of the form.
        ''' </summary>
        Public Function SetFormTitle(title As String) As Boolean Implements ISWWebView2UIManager.SetFormTitle
            Return _ctrl.SafeInvokeOnForm(Function(f As SWWebView2Form) As Boolean
                                              f.Text = title
                                              Return True
                                          End Function, False)
        End Function

        ''' <summary>
        ''' ClientSize excludes borders and the title bar, so the outer window ends up larger than
        ''' width by height.
        ''' </summary>
        Public Function SetFormSize(width As Integer, height As Integer) As Boolean Implements ISWWebView2UIManager.SetFormSize
            Return _ctrl.SafeInvokeOnForm(Function(f As SWWebView2Form) As Boolean
                                              f.ClientSize = New Size(width, height)
                                              Return True
                                          End Function, False)
        End Function

        ''' <summary>
        ''' PerformLayout makes the form re-arrange its docked and anchored controls at once, so the
        ''' remaining controls take up or give back the panel's space immediately.
        ''' </summary>
        Public Function SetTopPanelVisible(visible As Boolean) As Boolean Implements ISWWebView2UIManager.SetTopPanelVisible
            Return _ctrl.SafeInvokeOnForm(Function(f As SWWebView2Form) As Boolean
                                              f.topPanel.Visible = visible
                                              f.PerformLayout()
                                              Return True
                                          End Function, False)
        End Function

        ''' <summary>
        ''' Forwards to the form's own method and returns True when the call runs.
        ''' </summary>
        Public Function HideDebugButtons() As Boolean Implements ISWWebView2UIManager.HideDebugButtons
            Return _ctrl.SafeInvokeOnForm(Function(f As SWWebView2Form) As Boolean
                                              f.HideDebugButtons()
                                              Return True
                                          End Function, False)
        End Function

        ''' <summary>
        ''' Forwards to the form's own method and returns True when the call runs.
        ''' </summary>
        Public Function ShowDebugButtons() As Boolean Implements ISWWebView2UIManager.ShowDebugButtons
            Return _ctrl.SafeInvokeOnForm(Function(f As SWWebView2Form) As Boolean
                                              f.ShowDebugButtons()
                                              Return True
                                          End Function, False)
        End Function

        ''' <summary>
        ''' Replaces the current application with whatever GetExcelApp finds, even Nothing, so a
        ''' failed lookup stops bound macros from running. The default string "excel" selects the
        ''' search order that starts with "Excel.Application".
        ''' </summary>
        Public Function SetExcelApplication(Optional anchorRange As Object = "excel") As Boolean Implements ISWWebView2UIManager.SetExcelApplication
            _excelApp = GetExcelApp(anchorRange)
            Return _excelApp IsNot Nothing
        End Function

        ''' <summary>
        ''' Tries two ways in turn. First, from an object such as a range, sheet or workbook, it
        ''' reads the object's Application property. An object without that property but with a
        ''' Workbooks property is taken to be the application itself. Otherwise, or when a string is
        ''' given, it attaches to an already running instance by ProgID and returns Nothing if none
        ''' is running.
        ''' </summary>
        Private Function GetExcelApp(anchorRange As Object) As Object
            If anchorRange IsNot Nothing AndAlso Not TypeOf anchorRange Is String Then
                Try
                    ' A late-bound property read through reflection; for a Range it returns the
                    ' hosting application. A missing member throws, which is caught so the next
                    ' test runs.
                    Dim app = anchorRange.GetType().InvokeMember("Application", Reflection.BindingFlags.GetProperty, Nothing, anchorRange, Nothing)
                    If app IsNot Nothing Then Return app
                Catch
                End Try
                Try
                    Dim wbsObj = anchorRange.GetType().InvokeMember("Workbooks", Reflection.BindingFlags.GetProperty, Nothing, anchorRange, Nothing)
                    If wbsObj IsNot Nothing Then
                        ' Workbooks is only a probe, so its runtime callable wrapper is released
                        ' right away instead of waiting for garbage collection.
                        Marshal.ReleaseComObject(wbsObj)
                        Return anchorRange
                    End If
                Catch
                End Try
            End If

            ' Only a string chooses the search order. A non-string object that failed both probes
            ' arrives here with prefStr "" and uses the default order.
            Dim prefStr As String = ""
            If TypeOf anchorRange Is String Then
                prefStr = CStr(anchorRange).Trim().ToLower()
            End If

            Dim progIds As New List(Of String)()
            ' "wps" in any case and with surrounding spaces, for example " WPS ", tries
            ' "ET.Application" and "Ket.Application" first. Any other string, including "excel"
            ' and "", starts with "Excel.Application". The first running instance found wins.
            If prefStr = "wps" Then
                progIds.AddRange(New String() {"ET.Application", "Ket.Application", "Excel.Application"})
            Else
                progIds.AddRange(New String() {"Excel.Application", "ET.Application", "Ket.Application"})
            End If

            ' Records the ProgIDs already tried, so each one is queried at most once.
            Dim triedSet As New HashSet(Of String)()

            For Each progId In progIds
                If triedSet.Contains(progId) Then Continue For
                triedSet.Add(progId)

                Try
                    ' GetActiveObject attaches only to an instance registered as running and never
                    ' starts one. It throws when none is running; the exception is caught and the
                    ' next ProgID is tried.
                    Dim app = Marshal.GetActiveObject(progId)
                    If app IsNot Nothing Then Return app
                Catch
                End Try
            Next

            Return Nothing
        End Function

        ''' <summary>
        ''' Stores the binding even when no application can be found, and always returns True. The
        ''' application is looked up only when none is set yet, so anchorRange is ignored once one
        ''' is bound; SetExcelApplication switches applications. Example: after
        ''' BindEventMacro("btnOK_Click", "OnOK"), each click queues the event and runs OnOK.
        ''' </summary>
        Public Function BindEventMacro(eventName As String, macroName As String, Optional anchorRange As Object = "excel") As Boolean Implements ISWWebView2UIManager.BindEventMacro
            If _excelApp Is Nothing Then
                SetExcelApplication(anchorRange)
            End If

            SyncLock _mapLock
                _eventMacroMap(eventName) = macroName
            End SyncLock
            Return True
        End Function

        ''' <summary>
        ''' Unbinding a name that has no binding changes nothing. Runs already dispatched are not
        ''' stopped, and the result is always True.
        ''' </summary>
        Public Function UnbindEventMacro(eventName As String) As Boolean Implements ISWWebView2UIManager.UnbindEventMacro
            SyncLock _mapLock
                If _eventMacroMap.ContainsKey(eventName) Then
                    _eventMacroMap.Remove(eventName)
                End If
            End SyncLock
            Return True
        End Function

        ''' <summary>
        ''' This and the tab methods below forward to the form's methods of the same name and pass
        ''' arguments and results through unchanged. The second value follows the result type: -1
        ''' for indexes, 0 for the count, "" for strings and False for flags. A TabPage is a type
        ''' FindContainer accepts, so a tab page found by name can host controls from the Add
        ''' methods.
        ''' </summary>
        Public Function AddTabPage(name As String, text As String) As Integer Implements ISWWebView2UIManager.AddTabPage
            Return _ctrl.SafeInvokeOnForm(Function(f As SWWebView2Form) f.AddTabPage(name, text), -1)
        End Function

        ''' <summary>
        ''' The plain variants identify a page by its control Name. The ByText variants identify it
        ''' by the caption shown on its header.
        ''' </summary>
        Public Function RemoveTabPage(name As String) As Boolean Implements ISWWebView2UIManager.RemoveTabPage
            Return _ctrl.SafeInvokeOnForm(Function(f As SWWebView2Form) f.RemoveTabPage(name), False)
        End Function

        Public Function RemoveTabPageByText(text As String) As Boolean Implements ISWWebView2UIManager.RemoveTabPageByText
            Return _ctrl.SafeInvokeOnForm(Function(f As SWWebView2Form) f.RemoveTabPageByText(text), False)
        End Function

        Public Function SwitchToTabPage(name As String) As Boolean Implements ISWWebView2UIManager.SwitchToTabPage
            Return _ctrl.SafeInvokeOnForm(Function(f As SWWebView2Form) f.SwitchToTabPage(name), False)
        End Function

        Public Function SwitchToTabPageByText(text As String) As Boolean Implements ISWWebView2UIManager.SwitchToTabPageByText
            Return _ctrl.SafeInvokeOnForm(Function(f As SWWebView2Form) f.SwitchToTabPageByText(text), False)
        End Function

        Public Function GetActiveTabPage() As String Implements ISWWebView2UIManager.GetActiveTabPage
            Return _ctrl.SafeInvokeOnForm(Function(f As SWWebView2Form) f.GetActiveTabPage(), "")
        End Function

        Public Function GetActiveTabPageText() As String Implements ISWWebView2UIManager.GetActiveTabPageText
            Return _ctrl.SafeInvokeOnForm(Function(f As SWWebView2Form) f.GetActiveTabPageText(), "")
        End Function

        ''' <summary>
        ''' The layout of the returned string is decided by the form's GetTabPageNames; it is
        ''' returned here unchanged.
        ''' </summary>
        Public Function GetTabPageNames() As String Implements ISWWebView2UIManager.GetTabPageNames
            Return _ctrl.SafeInvokeOnForm(Function(f As SWWebView2Form) f.GetTabPageNames(), "")
        End Function

        Public Function GetTabPageTexts() As String Implements ISWWebView2UIManager.GetTabPageTexts
            Return _ctrl.SafeInvokeOnForm(Function(f As SWWebView2Form) f.GetTabPageTexts(), "")
        End Function

        Public Function SetTabPageText(name As String, text As String) As Boolean Implements ISWWebView2UIManager.SetTabPageText
            Return _ctrl.SafeInvokeOnForm(Function(f As SWWebView2Form) f.SetTabPageText(name, text), False)
        End Function

        Public Function SetTabPageTextByText(currentText As String, newText As String) As Boolean Implements ISWWebView2UIManager.SetTabPageTextByText
            Return _ctrl.SafeInvokeOnForm(Function(f As SWWebView2Form) f.SetTabPageTextByText(currentText, newText), False)
        End Function

        Public Function SetTabPageVisible(name As String, visible As Boolean) As Boolean Implements ISWWebView2UIManager.SetTabPageVisible
            Return _ctrl.SafeInvokeOnForm(Function(f As SWWebView2Form) f.SetTabPageVisible(name, visible), False)
        End Function

        Public Function SetTabPageVisibleByText(text As String, visible As Boolean) As Boolean Implements ISWWebView2UIManager.SetTabPageVisibleByText
            Return _ctrl.SafeInvokeOnForm(Function(f As SWWebView2Form) f.SetTabPageVisibleByText(text, visible), False)
        End Function

        ''' <summary>
        ''' The count uses 0, not -1, as its second value, matching "no pages".
        ''' </summary>
        Public Function GetTabPageCount() As Integer Implements ISWWebView2UIManager.GetTabPageCount
            Return _ctrl.SafeInvokeOnForm(Function(f As SWWebView2Form) f.GetTabPageCount(), 0)
        End Function

        Public Function GetTabPageIndex(name As String) As Integer Implements ISWWebView2UIManager.GetTabPageIndex
            Return _ctrl.SafeInvokeOnForm(Function(f As SWWebView2Form) f.GetTabPageIndex(name), -1)
        End Function

        Public Function GetTabPageIndexByText(text As String) As Integer Implements ISWWebView2UIManager.GetTabPageIndexByText
            Return _ctrl.SafeInvokeOnForm(Function(f As SWWebView2Form) f.GetTabPageIndexByText(text), -1)
        End Function

        ''' <summary>
        ''' The font applies to the tab headers as a whole, not to one page; bold chooses the style,
        ''' as in SetControlFont.
        ''' </summary>
        Public Function SetTabHeaderFont(fontName As String, fontSize As Single, Optional bold As Boolean = False) As Boolean Implements ISWWebView2UIManager.SetTabHeaderFont
            Return _ctrl.SafeInvokeOnForm(Function(f As SWWebView2Form) f.SetTabHeaderFont(fontName, fontSize, bold), False)
        End Function

        Public Function SetTabHeaderSize(width As Integer, height As Integer) As Boolean Implements ISWWebView2UIManager.SetTabHeaderSize
            Return _ctrl.SafeInvokeOnForm(Function(f As SWWebView2Form) f.SetTabHeaderSize(width, height), False)
        End Function

        Public Function SetTabPageForeColor(name As String, color As String) As Boolean Implements ISWWebView2UIManager.SetTabPageForeColor
            Return _ctrl.SafeInvokeOnForm(Function(f As SWWebView2Form) f.SetTabPageForeColor(name, color), False)
        End Function

        Public Function SetTabPageBackColor(name As String, color As String) As Boolean Implements ISWWebView2UIManager.SetTabPageBackColor
            Return _ctrl.SafeInvokeOnForm(Function(f As SWWebView2Form) f.SetTabPageBackColor(name, color), False)
        End Function

        Public Function SetTabPageForeColorByText(text As String, color As String) As Boolean Implements ISWWebView2UIManager.SetTabPageForeColorByText
            Return _ctrl.SafeInvokeOnForm(Function(f As SWWebView2Form) f.SetTabPageForeColorByText(text, color), False)
        End Function

        Public Function SetTabPageBackColorByText(text As String, color As String) As Boolean Implements ISWWebView2UIManager.SetTabPageBackColorByText
            Return _ctrl.SafeInvokeOnForm(Function(f As SWWebView2Form) f.SetTabPageBackColorByText(text, color), False)
        End Function

        ''' <summary>
        ''' Takes a page name only; there is no ByText variant for resetting colors here.
        ''' </summary>
        Public Function ResetTabPageColor(name As String) As Boolean Implements ISWWebView2UIManager.ResetTabPageColor
            Return _ctrl.SafeInvokeOnForm(Function(f As SWWebView2Form) f.ResetTabPageColor(name), False)
        End Function

    End Class
End Namespace
