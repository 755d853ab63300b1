' Wraps one WebDriver element id together with the MarionetteCOM owner that issued it, and
' forwards clicks, typing, text and attribute reads and visibility waits to that owner. The action
' methods return Me so calls can be chained from COM, and each does nothing when there is no owner
' or the id is empty. Reads go through the owner's RawCommand with a {"id", "name"} body and are
' unwrapped by PlainJsonString. Instances made by the parameterless constructor have neither owner
' nor id, so every call on them returns its fallback.
Imports System.Runtime.InteropServices
Imports Newtonsoft.Json.Linq

Namespace MarionetteCOM
    <ComVisible(True)>
    <Guid("D4A5C6E7-7B8A-4C91-AD3B-2E4F608BCA23")>
    <ClassInterface(ClassInterfaceType.None)>
    <ComDefaultInterface(GetType(IFirefoxWebElement))>
    Public Class FirefoxWebElement
        Implements IFirefoxWebElement

        Friend _owner As MarionetteCOM  ' 指向父类（用于回调 RawCommand / PlainJsonString / GetLastError）
        ''' <summary>
        ''' WebDriver element id sent in every command; never Nothing after construction, because
        ''' null becomes "".
        ''' </summary>
        Friend _elId As String

        Public Sub New()
            _owner = Nothing
            _elId = ""
        End Sub

        Friend Sub New(owner As MarionetteCOM, elId As String)
            _owner = owner
            _elId = If(elId, "")
        End Sub

        ' ----- Click -----
        Public Function Click(Optional wait As Boolean = False) As IFirefoxWebElement Implements IFirefoxWebElement.Click
            If _owner Is Nothing OrElse _elId.Length = 0 Then Return Me
            _owner.ClickElement(_elId)
            Return Me
        End Function

        ' ----- SendKeysClear -----
        Public Function SendKeysClear(Optional wait As Boolean = False) As IFirefoxWebElement Implements IFirefoxWebElement.SendKeysClear
            If _owner Is Nothing OrElse _elId.Length = 0 Then Return Me
            _owner.SendKeysClear(_elId)
            Return Me
        End Function

        ' ----- 设置文本 -----
        Public Function SetText(value As String, Optional IsSendkeys As Boolean = False) As IFirefoxWebElement Implements IFirefoxWebElement.SetText
            ' Always clears first, then types; a null value types nothing, leaving the field
            ' empty.
            If _owner Is Nothing OrElse _elId.Length = 0 Then Return Me
            Dim txt As String = If(value, "")
            _owner.SendKeysClear(_elId)
            _owner.SendKeys(_elId, txt)
            Return Me
        End Function

        ' ----- SendKeys -----
        Public Function SendKeys(text As String, Optional clearBeforeInput As Boolean = True) As IFirefoxWebElement Implements IFirefoxWebElement.SendKeys
            ' Unlike SetText, clearing is optional; with clearBeforeInput False the keys are
            ' appended to the existing content.
            If _owner Is Nothing OrElse _elId.Length = 0 Then Return Me
            Dim payload As String = If(text, "")
            If clearBeforeInput Then _owner.SendKeysClear(_elId)
            _owner.SendKeys(_elId, payload)
            Return Me
        End Function

        ' ----- Text: GetElementText，空走 GetElementProperty("value") -----
        Public Function Text() As String Implements IFirefoxWebElement.Text
            ' Rendered text comes first. When it is empty, as for input controls, the value
            ' property is read instead, and a reply of "null" or an empty reply keeps the empty
            ' text.
            If _owner Is Nothing OrElse _elId.Length = 0 Then Return ""
            Dim t As String = _owner.GetElementText(_elId)
            If t.Length = 0 Then
                Dim p As New JObject()
                p.Add("id", New JValue(_elId))
                p.Add("name", New JValue("value"))
                Dim rawProp As String = _owner.RawCommand("WebDriver:GetElementProperty",
                                                          p.ToString(Newtonsoft.Json.Formatting.None))
                If rawProp.Length > 0 AndAlso rawProp <> "null" Then
                    Return _owner.PlainJsonString(rawProp)
                End If
            End If
            Return t
        End Function

        ' ----- GetAttribute: GetElementAttribute -----
        Public Function GetAttribute(Optional name As String = "id") As String Implements IFirefoxWebElement.GetAttribute
            If _owner Is Nothing OrElse _elId.Length = 0 Then Return ""
            Dim attrName As String = "id"
            ' A null or blank name reads the "id" attribute; otherwise the trimmed name is used,
            ' e.g. " href " reads href.
            If name IsNot Nothing AndAlso name.Trim().Length > 0 Then attrName = name.Trim()
            Dim p As New JObject()
            p.Add("id", New JValue(_elId))
            p.Add("name", New JValue(attrName))
            Dim raw As String = _owner.RawCommand("WebDriver:GetElementAttribute",
                                                  p.ToString(Newtonsoft.Json.Formatting.None))
            If raw.Length = 0 Then Return ""
            Return _owner.PlainJsonString(raw)
        End Function

        ' ----- GetValue: GetElementProperty("value") -----
        Public Function GetValue() As String Implements IFirefoxWebElement.GetValue
            If _owner Is Nothing OrElse _elId.Length = 0 Then Return ""
            Dim p As New JObject()
            p.Add("id", New JValue(_elId))
            p.Add("name", New JValue("value"))
            Dim raw As String = _owner.RawCommand("WebDriver:GetElementProperty",
                                                  p.ToString(Newtonsoft.Json.Formatting.None))
            If raw.Length = 0 Then Return ""
            Return _owner.PlainJsonString(raw)
        End Function

        ' ----- WaitForVisible -----
        Public Function WaitForVisible(Optional timeoutSeconds As Single = 10, Optional pollIntervalMs As Integer = 200) As Boolean Implements IFirefoxWebElement.WaitForVisible
            If _owner Is Nothing OrElse _elId.Length = 0 Then Return False
            ' The script returns 1 when the element's bounding box has positive width and height,
            ' 2 when it does not, and 0 for a null element; only a reply of exactly "1" ends the
            ' wait with True.
            Dim js As String = "var el = arguments[0]; if (el === null) return 0;" & vbCrLf &
                               "var r = el.getBoundingClientRect(); if (r.width > 0 && r.height > 0) return 1; return 2;"
            Dim p As New JObject()
            p.Add("script", New JValue(js))
            Dim arr As New JArray()
            Dim jo As New JObject()
            ' The element is passed as a WebDriver element reference object, keyed by the standard
            ' element identifier, so the page receives the live element as arguments[0].
            jo.Add("element-6066-11e4-a52e-4f735466cecf", New JValue(_elId))
            arr.Add(jo)
            p.Add("args", arr)
            Dim body As String = p.ToString(Newtonsoft.Json.Formatting.None)
            ' The deadline is wall-clock time. With the defaults (10 s, 200 ms), that is at most
            ' about 50 attempts, fewer when the script itself takes time.
            Dim deadline As Date = Date.Now.AddSeconds(timeoutSeconds)
            While Date.Now <= deadline
                Dim r As String = _owner.RawCommand("WebDriver:ExecuteScript", body)
                If r = "1" Then Return True
                ' An empty reply while the owner holds an error ends polling early, e.g. for an
                ' element that no longer exists; other replies keep polling until the deadline.
                If r.Length = 0 AndAlso _owner.GetLastError().Length > 0 Then Exit While
                Threading.Thread.Sleep(pollIntervalMs)
            End While
            Return False
        End Function

        ' ----- ElementId -----
        Public Function ElementId() As String Implements IFirefoxWebElement.ElementId
            Return If(_elId, "")
        End Function

    End Class
End Namespace
