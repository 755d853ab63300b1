' Drives an HTML form in the page through the owning MarionetteCOM object. Each public method
' builds a JavaScript snippet, and EvalRaw sends it as a WebDriver:ExecuteScript command with the
' form selector as arguments[0] and the method's own inputs after it. The scripts find the form,
' then find a field by its name attribute or, failing that, by its id. They report failure with
' the short codes E1 to E4, which MapErr turns into noted errors and a False result. Scripts that
' return an element go through EvalElementId, so SetField, HasField and ClickButton can pass a
' real element id to the owner's keyboard and click commands. With no owner, no script is sent,
' and results fall back to empty text, False or zero (True for IsFieldEmpty).
Imports System.Runtime.InteropServices
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Namespace MarionetteCOM
    ''' <summary>
    ''' COM clients see this class only through IFirefoxFormQuery, because ClassInterfaceType.None
    ''' exposes no class interface, so a public member meant for COM must also be declared on that
    ''' interface.
    ''' </summary>
    <ComVisible(True)>
    <Guid("B8D9E0F1-1F20-4A35-C17F-628DA4FC0E67")>
    <ClassInterface(ClassInterfaceType.None)>
    <ComDefaultInterface(GetType(IFirefoxFormQuery))>
    Public Class FirefoxFormQuery
        Implements IFirefoxFormQuery

        ''' <summary>
        ''' Every script, keyboard command, click and error note goes through this owner; it is
        ''' Nothing only when the parameterless constructor was used.
        ''' </summary>
        Friend _owner As MarionetteCOM
        ''' <summary>
        ''' Selector for the form scope, sent as arguments[0] to every script; it is trimmed and
        ''' falls back to "form" (the first form element in the document), so it is never blank.
        ''' </summary>
        Friend _selector As String

        ''' <summary>
        ''' Shared lookup used by HasField and the SendKeys path of SetField: it returns the element
        ''' itself (or null), not an error code, so the reply must be read as an element reference
        ''' by EvalElementId.
        ''' </summary>
        Private Const JS_FIND_FIELD As String =
            "var scope = document.querySelector(arguments[0]);" & vbCrLf &
            "if (scope === null) { return null; }" & vbCrLf &
            "var el = scope.querySelector('[name=""' + arguments[1] + '""]');" & vbCrLf &
            "if (el === null) { el = scope.querySelector('#' + arguments[1]); }" & vbCrLf &
            "return el;"

        ''' <summary>
        ''' Parameterless constructor for COM activation; with no owner, every method returns its
        ''' fallback value without sending anything.
        ''' </summary>
        Public Sub New()
            _owner = Nothing
            _selector = "form"
        End Sub

        Friend Sub New(owner As MarionetteCOM, formSelector As String)
            _owner = owner
            ' A null or all-blank selector becomes "form"; otherwise surrounding spaces are
            ' removed, e.g. " #login " becomes "#login".
            If formSelector Is Nothing OrElse formSelector.Trim().Length = 0 Then
                _selector = "form"
            Else
                _selector = formSelector.Trim()
            End If
        End Sub

        ''' <summary>
        ''' Returns the script's result as plain text: an empty reply or the literal "null" becomes
        ''' "", and anything else is unwrapped by the owner's PlainJsonString. The E1–E4 and "ok"
        ''' codes that callers compare against arrive through here.
        ''' </summary>
        Private Function EvalStr(js As String, argList As String()) As String
            Dim r As String = EvalRaw(js, argList)
            If r.Length = 0 OrElse r = "null" Then Return ""
            Return _owner.PlainJsonString(r)
        End Function

        ''' <summary>
        ''' Builds the ExecuteScript body {"script": js, "args": [selector, ...argList]} and returns
        ''' the owner's raw reply, or "" when there is no owner.
        ''' </summary>
        Private Function EvalRaw(js As String, argList As String()) As String
            If _owner Is Nothing Then Return ""
            ' For a selector the owner treats as jQuery-style, the scope lookup is rewritten to
            ' jQuery(...)[0] || null, so a no-match still yields null and the E1 checks keep
            ' working. This text replacement only takes effect when a script spells the lookup
            ' exactly as "document.querySelector(arguments[0])". If EnsureJQuery fails, the script
            ' is left unchanged.
            If _owner.IsJQuerySelector(_selector) Then
                If _owner.EnsureJQuery() Then
                    js = js.Replace("document.querySelector(arguments[0])", "jQuery(arguments[0])[0] || null")
                End If
            End If
            ' The order of arguments is fixed: index 0 is always the selector, so a caller's first
            ' item is arguments[1] and its second is arguments[2], matching how every script here
            ' reads them.
            Dim argsA As New JArray()
            argsA.Add(New JValue(_selector))
            If argList IsNot Nothing Then
                For Each s As String In argList
                    argsA.Add(New JValue(s))
                Next
            End If
            Dim scriptObj As New JObject()
            scriptObj.Add("script", New JValue(js))
            scriptObj.Add("args", argsA)
            Return _owner.RawCommand("WebDriver:ExecuteScript", scriptObj.ToString(Newtonsoft.Json.Formatting.None))
        End Function

        ''' <summary>
        ''' Turns a script reply that is an element reference into its id. Only a reply starting
        ''' with "{" is considered, and the value of its first property is taken as the id; "null",
        ''' non-object replies and unparsable JSON all give "".
        ''' </summary>
        Private Function EvalElementId(js As String, argList As String()) As String
            Dim raw As String = EvalRaw(js, argList)
            If raw.Length = 0 OrElse raw = "null" Then Return ""
            If raw.StartsWith("{") Then
                Try
                    Dim obj As JObject = JObject.Parse(raw)
                    ' The loop returns on its first pass, so only the first property is ever read;
                    ' an empty object falls through to the final "".
                    For Each prop As JProperty In obj.Properties()
                        Return prop.Value.ToString()
                    Next
                Catch
                    Return ""
                End Try
            End If
            Return ""
        End Function

        ''' <summary>
        ''' Maps a script result to success: only "ok" gives True. E1 to E4 each note a fixed
        ''' message, with E1 naming the selector. Any other non-empty text is noted together with
        ''' that text. An empty reply returns False without noting anything, and this is also what
        ''' keeps the owner-less case from touching _owner.
        ''' </summary>
        Private Function MapErr(r As String) As Boolean
            If r = "ok" Then Return True
            If r = "E1" Then
                _owner.NoteError("表单未找到：" & _selector)
            ElseIf r = "E2" Then
                _owner.NoteError("字段未找到")
            ElseIf r = "E3" Then
                _owner.NoteError("字段类型不符")
            ElseIf r = "E4" Then
                _owner.NoteError("选项未找到")
            ElseIf r.Length > 0 Then
                _owner.NoteError("脚本返回异常：" & r)
            End If
            Return False
        End Function

        ' ----- SetField：name→id，SendKeys 模式走 input 序列 -----
        Public Function SetField(field As String, value As String, Optional isSendKeys As Boolean = False) As Boolean Implements IFirefoxFormQuery.SetField
            If _owner Is Nothing Then Return False
            ' SendKeys mode types into the field instead of assigning its value. The element id is
            ' resolved first, the field is cleared, and then keys are sent; success means the
            ' owner's reply contains "ok":true.
            If isSendKeys Then
                Dim eid As String = EvalElementId(JS_FIND_FIELD, New String() {field})
                If eid.Length = 0 Then
                    _owner.NoteError("字段未找到：" & field)
                    Return False
                End If
                _owner.SendKeysClear(eid)
                Dim r As String = _owner.SendKeys(eid, value)
                Return r.IndexOf("""ok"":true") >= 0
            End If
            ' Direct mode runs in the page. For checkboxes and radios the value string only counts
            ' as checked when it is "true" or "1" (it arrives as a string, so the other
            ' comparisons never match); any other text unchecks. Other fields get the value as is.
            ' Bubbling input and change events follow so page listeners see the update.
            Dim js As String =
                "var scope = document.querySelector(arguments[0]);" & vbCrLf &
                "if (scope === null) { return 'E1'; }" & vbCrLf &
                "var el = scope.querySelector('[name=""' + arguments[1] + '""]');" & vbCrLf &
                "if (el === null) { el = scope.querySelector('#' + arguments[1]); }" & vbCrLf &
                "if (el === null) { return 'E2'; }" & vbCrLf &
                "var v = arguments[2];" & vbCrLf &
                "if (el.tagName === 'INPUT' && (el.type === 'checkbox' || el.type === 'radio')) {" & vbCrLf &
                "  el.checked = (v === true || v === 'true' || v === '1' || v === 1);" & vbCrLf &
                "} else { el.value = (v === null || v === undefined) ? '' : v; }" & vbCrLf &
                "el.dispatchEvent(new Event('input', {bubbles: true}));" & vbCrLf &
                "el.dispatchEvent(new Event('change', {bubbles: true}));" & vbCrLf &
                "return 'ok';"
            Return MapErr(EvalStr(js, New String() {field, value}))
        End Function

        Public Function GetField(field As String) As String Implements IFirefoxFormQuery.GetField
            Dim js As String =
                "var scope = document.querySelector(arguments[0]);" & vbCrLf &
                "if (scope === null) { return 'E1'; }" & vbCrLf &
                "var el = scope.querySelector('[name=""' + arguments[1] + '""]');" & vbCrLf &
                "if (el === null) { el = scope.querySelector('#' + arguments[1]); }" & vbCrLf &
                "if (el === null) { return 'E2'; }" & vbCrLf &
                "if (el.tagName === 'INPUT' && (el.type === 'checkbox' || el.type === 'radio')) {" & vbCrLf &
                "  return el.checked ? 'true' : 'false';" & vbCrLf &
                "}" & vbCrLf &
                "return (el.value === null || el.value === undefined) ? '' : String(el.value);"
            Dim r As String = EvalStr(js, New String() {field})
            ' Only E1 and E2 are treated as errors here; the result is otherwise the field text,
            ' or "true"/"false" for a checkbox or radio.
            If r = "E1" OrElse r = "E2" Then
                MapErr(r)
                Return ""
            End If
            Return r
        End Function

        Public Function HasField(field As String) As Boolean Implements IFirefoxFormQuery.HasField
            ' True when the name-then-id lookup inside the form yields an element; a missing form
            ' also gives False, with no error noted.
            Return EvalElementId(JS_FIND_FIELD, New String() {field}).Length > 0
        End Function

        Public Function IsFieldEmpty(field As String) As Boolean Implements IFirefoxFormQuery.IsFieldEmpty
            ' Built on GetField, so a missing form or field also counts as empty, as does an
            ' unchecked box's "false"? No: "false" is non-empty, so only the text value decides.
            Return GetField(field).Length = 0
        End Function

        Public Function GetFieldType(field As String) As String Implements IFirefoxFormQuery.GetFieldType
            ' Returns the lower-case tag name, with inputs qualified by their type; e.g. <input
            ' type="email"> gives "input-email", an input with no type property gives
            ' "input-text", and <textarea> gives "textarea".
            Dim js As String =
                "var scope = document.querySelector(arguments[0]);" & vbCrLf &
                "if (scope === null) { return 'E1'; }" & vbCrLf &
                "var el = scope.querySelector('[name=""' + arguments[1] + '""]');" & vbCrLf &
                "if (el === null) { el = scope.querySelector('#' + arguments[1]); }" & vbCrLf &
                "if (el === null) { return 'E2'; }" & vbCrLf &
                "var tag = el.tagName.toLowerCase();" & vbCrLf &
                "if (tag === 'input') { return 'input-' + (el.type || 'text'); }" & vbCrLf &
                "return tag;"
            Dim r As String = EvalStr(js, New String() {field})
            If r = "E1" OrElse r = "E2" Then
                MapErr(r)
                Return ""
            End If
            Return r
        End Function

        Public Function GetFieldNames() As String Implements IFirefoxFormQuery.GetFieldNames
            ' Collects the name, or else the id, of each input, select and textarea in document
            ' order, skipping controls with neither. The result is returned as the JSON array text
            ' the script builds. Repeated names, such as a radio group, appear once per control.
            Dim js As String =
                "var scope = document.querySelector(arguments[0]);" & vbCrLf &
                "if (scope === null) { return 'E1'; }" & vbCrLf &
                "var els = scope.querySelectorAll('input, select, textarea');" & vbCrLf &
                "var out = [];" & vbCrLf &
                "for (var i = 0; i < els.length; i++) { var n = els[i].name || els[i].id; if (n) { out.push(n); } }" & vbCrLf &
                "return JSON.stringify(out);"
            Dim r As String = EvalStr(js, Nothing)
            If r = "E1" Then
                MapErr(r)
                Return ""
            End If
            Return r
        End Function

        Public Function PickOption(field As String, optionText As String) As Boolean Implements IFirefoxFormQuery.PickOption
            ' Only a SELECT qualifies (E3 otherwise). The first option whose visible text or value
            ' equals optionText exactly is chosen, and the select is set to that option's value.
            ' Only a change event is dispatched. With no match the result is E4.
            Dim js As String =
                "var scope = document.querySelector(arguments[0]);" & vbCrLf &
                "if (scope === null) { return 'E1'; }" & vbCrLf &
                "var el = scope.querySelector('[name=""' + arguments[1] + '""]');" & vbCrLf &
                "if (el === null) { el = scope.querySelector('#' + arguments[1]); }" & vbCrLf &
                "if (el === null) { return 'E2'; }" & vbCrLf &
                "if (el.tagName !== 'SELECT') { return 'E3'; }" & vbCrLf &
                "var target = null;" & vbCrLf &
                "for (var i = 0; i < el.options.length; i++) {" & vbCrLf &
                "  if (el.options[i].text === arguments[2] || el.options[i].value === arguments[2]) { target = el.options[i].value; break; }" & vbCrLf &
                "}" & vbCrLf &
                "if (target === null) { return 'E4'; }" & vbCrLf &
                "el.value = target;" & vbCrLf &
                "el.dispatchEvent(new Event('change', {bubbles: true}));" & vbCrLf &
                "return 'ok';"
            Return MapErr(EvalStr(js, New String() {field, optionText}))
        End Function

        Public Function SetCheck(field As String, checked As Boolean) As Boolean Implements IFirefoxFormQuery.SetCheck
            ' Reuses SetField's direct path, so the "true"/"false" string drives el.checked; a
            ' field that is not a checkbox or radio would get the literal text as its value
            ' instead.
            Return SetField(field, If(checked, "true", "false"), False)
        End Function

        Public Function ClickButton(buttonText As String) As Boolean Implements IFirefoxFormQuery.ClickButton
            ' Candidates are buttons, button and submit inputs, and links inside the form, in
            ' document order. The label is the trimmed innerText, or else the value, and it must
            ' equal buttonText exactly and case-sensitively. The first match is returned as an
            ' element, and buttonText itself is not trimmed.
            Dim js As String =
                "var scope = document.querySelector(arguments[0]);" & vbCrLf &
                "if (scope === null) { return null; }" & vbCrLf &
                "var btns = scope.querySelectorAll('button, input[type=button], input[type=submit], a');" & vbCrLf &
                "for (var i = 0; i < btns.length; i++) {" & vbCrLf &
                "  var t = (btns[i].innerText || btns[i].value || '').trim();" & vbCrLf &
                "  if (t === arguments[1]) { return btns[i]; }" & vbCrLf &
                "}" & vbCrLf &
                "return null;"
            ' The element id is resolved and clicked through the owner's click command, so the
            ' browser performs a real click, not a DOM click() call; success again means "ok":true
            ' in the reply.
            If _owner Is Nothing Then Return False
            Dim eid As String = EvalElementId(js, New String() {buttonText})
            If eid.Length = 0 Then
                _owner.NoteError("按钮未找到：" & buttonText)
                Return False
            End If
            Dim r As String = _owner.ClickElement(eid)
            Return r.IndexOf("""ok"":true") >= 0
        End Function

        ''' <summary>
        ''' Returns how many controls were reset, including unrendered and disabled ones. Hidden and
        ''' button inputs keep their values and are not counted. Returns 0 when the form is missing
        ''' or the reply is not a number.
        ''' </summary>
        Public Function Clear() As Integer Implements IFirefoxFormQuery.Clear
            ' The script returns the count as text; each cleared control also receives a bubbling
            ' change event.
            Dim js As String =
                "var scope = document.querySelector(arguments[0]);" & vbCrLf &
                "if (scope === null) { return 'E1'; }" & vbCrLf &
                "var els = scope.querySelectorAll('input, select, textarea');" & vbCrLf &
                "var cnt = 0;" & vbCrLf &
                "for (var i = 0; i < els.length; i++) {" & vbCrLf &
                "  var el = els[i];" & vbCrLf &
                "  if (el.tagName === 'INPUT' && /^(hidden|submit|button|reset|image)$/.test(el.type)) { continue; }" & vbCrLf &
                "  if (el.tagName === 'INPUT' && (el.type === 'checkbox' || el.type === 'radio')) { el.checked = false; }" & vbCrLf &
                "  else { el.value = ''; }" & vbCrLf &
                "  el.dispatchEvent(new Event('change', {bubbles: true}));" & vbCrLf &
                "  cnt++;" & vbCrLf &
                "}" & vbCrLf &
                "return String(cnt);"
            Dim r As String = EvalStr(js, Nothing)
            If r = "E1" Then
                MapErr(r)
                Return 0
            End If
            Dim n As Integer = 0
            ' A reply that is not an integer leaves n at 0, which is also the owner-less result.
            Integer.TryParse(r, n)
            Return n
        End Function

        Public Function Submit() As Boolean Implements IFirefoxFormQuery.Submit
            ' form.submit() is deferred with setTimeout, so the script returns 'ok' before the
            ' page starts to navigate. In the DOM, form.submit() does not fire the submit event,
            ' so page submit handlers are bypassed.
            Dim js As String =
                "var scope = document.querySelector(arguments[0]);" & vbCrLf &
                "if (scope === null) { return 'E1'; }" & vbCrLf &
                "setTimeout(function () { scope.submit(); }, 0);" & vbCrLf &
                "return 'ok';"
            Return MapErr(EvalStr(js, Nothing))
        End Function

        Public Function ToJson() As String Implements IFirefoxFormQuery.ToJson
            ' Builds an object of name-or-id to value. It skips unnamed, hidden, unrendered
            ' (offsetParent null) and disabled controls. Checkboxes and radios become booleans,
            ' and everything else becomes its value text. When several controls share a name, the
            ' last one in document order overwrites the others, e.g. a radio group reports only
            ' its last member's state.
            Dim js As String =
                "var scope = document.querySelector(arguments[0]);" & vbCrLf &
                "if (scope === null) { return 'E1'; }" & vbCrLf &
                "var els = scope.querySelectorAll('input, select, textarea');" & vbCrLf &
                "var out = {};" & vbCrLf &
                "for (var i = 0; i < els.length; i++) {" & vbCrLf &
                "  var el = els[i];" & vbCrLf &
                "  var n = el.getAttribute('name') || el.getAttribute('id') || '';" & vbCrLf &
                "  if (!n) { continue; }" & vbCrLf &
                "  if (el.type === 'hidden' || el.offsetParent === null) { continue; }" & vbCrLf &
                "  if (el.disabled) { continue; }" & vbCrLf &
                "  if (el.tagName === 'INPUT' && (el.type === 'checkbox' || el.type === 'radio')) { out[n] = el.checked; }" & vbCrLf &
                "  else if (el.tagName === 'SELECT') { out[n] = el.value || ''; }" & vbCrLf &
                "  else { out[n] = (el.value === null || el.value === undefined) ? '' : el.value; }" & vbCrLf &
                "}" & vbCrLf &
                "return JSON.stringify(out);"
            Dim r As String = EvalStr(js, Nothing)
            If r = "E1" Then
                ' The error is noted directly rather than through MapErr, with the same
                ' form-not-found message.
                _owner.NoteError("表单未找到：" & _selector)
                Return ""
            End If
            Return r
        End Function

        ''' <summary>
        ''' Prepares JSON text for embedding inside a single-quoted JavaScript string. Backslashes
        ''' are doubled before quotes are escaped, because the reverse order would double the
        ''' backslash just added before each quote; e.g. {"a":"it's"} becomes {"a":"it\'s"}.
        ''' </summary>
        Private Shared Function EscapeJsString(str As String) As String
            If String.IsNullOrEmpty(str) Then Return str
            Return str.Replace("\", "\\").Replace("'", "\'")
        End Function

        ''' <summary>
        ''' Returns how many JSON keys were matched to a control and set. A null, blank or
        ''' unparsable string returns 0, and a parse error is noted when there is an owner.
        ''' </summary>
        Public Function FillFromJson(jsonString As String) As Integer Implements IFirefoxFormQuery.FillFromJson
            If jsonString Is Nothing OrElse jsonString.Trim().Length = 0 Then Return 0
            Dim data As JObject = Nothing
            Try
                data = JObject.Parse(jsonString)
            Catch ex As Exception
                If _owner IsNot Nothing Then _owner.NoteError("jsonString 非法：" & ex.Message)
                Return 0
            End Try
            ' The data is inlined into the script rather than passed as an argument. Each key is
            ' tried as an id (CSS-escaped), then a name, a placeholder and a data-field attribute,
            ' in that order, and keys with no match are skipped. Values are assigned as for
            ' SetField, followed by focus, input, change and blur events, plus a jQuery change
            ' trigger when the page has jQuery.
            Dim js As String =
                "var scope = document.querySelector(arguments[0]);" & vbCrLf &
                "if (scope === null) { return 'E1'; }" & vbCrLf &
                "var data = JSON.parse('" & EscapeJsString(data.ToString(Newtonsoft.Json.Formatting.None)) & "'); var cnt = 0;" & vbCrLf &
                "var fire = function(el) {" & vbCrLf &
                "  el.dispatchEvent(new Event('focus', {bubbles: true}));" & vbCrLf &
                "  el.dispatchEvent(new Event('input', {bubbles: true}));" & vbCrLf &
                "  el.dispatchEvent(new Event('change', {bubbles: true}));" & vbCrLf &
                "  el.dispatchEvent(new Event('blur', {bubbles: true}));" & vbCrLf &
                "  if (typeof jQuery === 'function') { jQuery(el).trigger('change'); }" & vbCrLf &
                "};" & vbCrLf &
                "for (var key in data) {" & vbCrLf &
                "  if (!data.hasOwnProperty(key)) { continue; }" & vbCrLf &
                "  var v = data[key];" & vbCrLf &
                "  var el = scope.querySelector('#' + CSS.escape(key)) || scope.querySelector('[name=""' + key + '""]') || scope.querySelector('input[placeholder=""' + key + '""]') || scope.querySelector('input[data-field=""' + key + '""]');" & vbCrLf &
                "  if (!el) { continue; }" & vbCrLf &
                "  if (el.tagName === 'INPUT' && (el.type === 'checkbox' || el.type === 'radio')) {" & vbCrLf &
                "    el.checked = (v === true || v === 'true' || v === '1' || v === 1);" & vbCrLf &
                "  } else {" & vbCrLf &
                "    el.value = '';" & vbCrLf &
                "    el.value = (v === null || v === undefined) ? '' : v;" & vbCrLf &
                "  }" & vbCrLf &
                "  fire(el);" & vbCrLf &
                "  cnt++;" & vbCrLf &
                "}" & vbCrLf &
                "return String(cnt);"
            Dim r As String = EvalStr(js, Nothing)
            If r = "E1" Then
                If _owner IsNot Nothing Then _owner.NoteError("表单未找到：" & _selector)
                Return 0
            End If
            Dim n As Integer = 0
            Integer.TryParse(r, n)
            Return n
        End Function

        Public Function WaitForField(field As String, Optional timeoutSeconds As Single = 10) As Boolean Implements IFirefoxFormQuery.WaitForField
            If _owner Is Nothing Then Return False
            ' Waits on a descendant selector that matches the name attribute only, with no id
            ' fallback, e.g. "form#login" and "user" give form#login [name="user"]; polling and
            ' timeout are handled by the owner's WaitForElement.
            Dim scopeSel As String = _selector & " [name=""" & field & """]"
            Return _owner.WaitForElement(scopeSel, timeoutSeconds)
        End Function

        ''' <summary>
        ''' Errors noted by any method land on the shared owner, so this reports the owner's latest
        ''' error, which may come from another object using the same owner.
        ''' </summary>
        Public Function LastError() As String Implements IFirefoxFormQuery.LastError
            If _owner Is Nothing Then Return ""
            Return _owner.GetLastError()
        End Function

    End Class
End Namespace
