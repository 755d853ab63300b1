' Holds a list of WebDriver element ids that share one MarionetteCOM owner, and lets COM callers
' count, index, act on all of them, or serialize them. Item wraps an id in a new FirefoxWebElement
' on each call. Clicks and SetTexts issue the owner's commands one id at a time, in list order.
' Add and Clear change only the local list and send nothing to the browser.
Imports System.Runtime.InteropServices
Imports Newtonsoft.Json.Linq

Namespace MarionetteCOM
    <ComVisible(True)>
    <Guid("F6B7C8D9-9D0E-4E13-AF5D-406B82DAEC45")>
    <ClassInterface(ClassInterfaceType.None)>
    <ComDefaultInterface(GetType(IFirefoxWebElementCollection))>
    Public Class FirefoxWebElementCollection
        Implements IFirefoxWebElementCollection

        Friend _owner As MarionetteCOM
        Friend _ids As List(Of String)

        Public Sub New()
            _owner = Nothing
            _ids = New List(Of String)
        End Sub

        Friend Sub New(owner As MarionetteCOM, ids As List(Of String))
            _owner = owner
            ' A Nothing list becomes an empty one; otherwise the caller's list is used directly,
            ' so later changes through Add or Clear affect that list.
            _ids = If(ids, New List(Of String)())
        End Sub

        Public Function Count() As Integer Implements IFirefoxWebElementCollection.Count
            Return If(_ids Is Nothing, 0, _ids.Count)
        End Function

        ''' <summary>
        ''' Returns Nothing for an index outside 0 to Count-1, or when there is no owner.
        ''' </summary>
        Public Function Item(index As Integer) As IFirefoxWebElement Implements IFirefoxWebElementCollection.Item
            If _owner Is Nothing OrElse _ids Is Nothing Then Return Nothing
            If index < 0 OrElse index >= _ids.Count Then Return Nothing
            Return New FirefoxWebElement(_owner, _ids(index))
        End Function

        Public Function Clicks() As IFirefoxWebElementCollection Implements IFirefoxWebElementCollection.Clicks
            If _owner IsNot Nothing AndAlso _ids IsNot Nothing Then
                For Each eid As String In _ids
                    _owner.ClickElement(eid)
                Next
            End If
            Return Me
        End Function

        Public Function SetTexts(value As String) As IFirefoxWebElementCollection Implements IFirefoxWebElementCollection.SetTexts
            If _owner IsNot Nothing AndAlso _ids IsNot Nothing Then
                Dim txt As String = If(value, "")
                For Each eid As String In _ids
                    ' Each element is cleared before typing, so every element ends with exactly
                    ' the same text; a null value clears them all.
                    _owner.SendKeysClear(eid)
                    _owner.SendKeys(eid, txt)
                Next
            End If
            Return Me
        End Function

        ''' <summary>
        ''' Produces a compact JSON array of the ids, e.g. ["a1","b2"]; works without an owner and
        ''' gives "[]" when empty.
        ''' </summary>
        Public Function ToJson() As String Implements IFirefoxWebElementCollection.ToJson
            Dim arr As New JArray()
            If _ids IsNot Nothing Then
                For Each eid As String In _ids
                    arr.Add(New JValue(eid))
                Next
            End If
            Return arr.ToString(Newtonsoft.Json.Formatting.None)
        End Function

        Public Sub Add(element As IFirefoxWebElement) Implements IFirefoxWebElementCollection.Add
            If _ids Is Nothing Then _ids = New List(Of String)()
            ' Only FirefoxWebElement instances with a non-empty id are added; other
            ' IFirefoxWebElement implementations and Nothing are ignored without error, and
            ' duplicates are kept.
            Dim fe As FirefoxWebElement = TryCast(element, FirefoxWebElement)
            If fe IsNot Nothing AndAlso fe._elId IsNot Nothing AndAlso fe._elId.Length > 0 Then
                _ids.Add(fe._elId)
            End If
        End Sub

        Public Sub Clear() Implements IFirefoxWebElementCollection.Clear
            If _ids IsNot Nothing Then _ids.Clear()
        End Sub

    End Class
End Namespace
