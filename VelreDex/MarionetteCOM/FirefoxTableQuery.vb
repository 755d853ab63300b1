' Wraps one table on a Firefox page, found by a CSS or jQuery selector, and queries it by running
' JavaScript through the owner's WebDriver:ExecuteScript command. Every script gets the selector
' as arguments[0], with any extra values after it. EvalStr returns a script's scalar result as a
' string, and EvalCollection turns a returned array of element references into an element
' collection. ToJSON scrapes the rows into a JSON array of objects, and ToArray converts that JSON
' with the shared parser. Without an owner, every query returns an empty string, zero, Nothing or
' an empty collection.
Imports System.Net.Sockets
Imports System.Runtime.InteropServices
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json

Namespace MarionetteCOM

    ' ============================================================
    ' FirefoxTableQuery 实现类
    ' ============================================================
    <ComVisible(True)>
    <Guid("D0F1A2B3-3142-4B57-E39A-84AFC61E2F89")>
    <ClassInterface(ClassInterfaceType.None)>
    <ComDefaultInterface(GetType(IFirefoxTableQuery))>
    Public Class FirefoxTableQuery
        Implements IFirefoxTableQuery

        ''' <summary>
        ''' The session that runs scripts and records errors; it is Nothing when the object is built
        ''' with the parameterless constructor.
        ''' </summary>
        Friend _owner As MarionetteCOM
        Friend _selector As String

        ''' <summary>
        ''' One parser instance is shared by all FirefoxTableQuery objects and is used only by
        ''' ToArray.
        ''' </summary>
        Private Shared ReadOnly jsonParser As New JsonCOM.JsonCOM()

        ''' <summary>
        ''' The public constructor leaves the object without an owner, so its queries produce only
        ''' empty results until _owner is set.
        ''' </summary>
        Public Sub New()
            _owner = Nothing
            _selector = "table"
        End Sub

        ''' <summary>
        ''' A null or blank selector falls back to "table", and other selectors are trimmed, so "
        ''' #t1 " becomes "#t1".
        ''' </summary>
        Friend Sub New(owner As MarionetteCOM, tableSelector As String)
            _owner = owner
            If tableSelector Is Nothing OrElse tableSelector.Trim.Length = 0 Then
                _selector = "table"
            Else
                _selector = tableSelector.Trim
            End If
        End Sub

        ''' <summary>
        ''' Wraps the script and arguments as {"script":...,"args":[selector,...]}, sends it, and
        ''' maps an empty or "null" response to "".
        ''' </summary>
        Private Function EvalStr(js As String, argList As String()) As String
            If _owner Is Nothing Then Return ""
            ' Only the exact text "document.querySelector(arguments[0])" is rewritten to a jQuery
            ' lookup, so scripts must keep that spelling for jQuery selectors to work.
            If _owner.IsJQuerySelector(_selector) Then
                If _owner.EnsureJQuery() Then
                    js = js.Replace("document.querySelector(arguments[0])", "jQuery(arguments[0])[0] || null")
                End If
            End If
            Dim args As New JArray()
            ' The selector always comes first, and argList values follow as JSON strings, not
            ' numbers.
            args.Add(New JValue(_selector))
            If argList IsNot Nothing Then
                For Each a As String In argList
                    args.Add(New JValue(a))
                Next
            End If
            Dim jObj As New JObject()
            jObj.Add("script", New JValue(js))
            jObj.Add("args", args)
            Dim resp As String = _owner.RawCommand("WebDriver:ExecuteScript", jObj.ToString(Formatting.None))
            If resp.Length = 0 OrElse resp = "null" Then Return ""
            Return _owner.PlainJsonString(resp)
        End Function

        ''' <summary>
        ''' Sends the request the same way as EvalStr and always returns a collection. Each object
        ''' in the returned array contributes the value of its first property, which is taken as the
        ''' element id; items that are not objects are skipped.
        ''' </summary>
        Private Function EvalCollection(js As String, argList As String()) As IFirefoxWebElementCollection
            Dim col As New List(Of String)()
            If _owner IsNot Nothing Then
                If _owner.IsJQuerySelector(_selector) Then
                    If _owner.EnsureJQuery() Then
                        js = js.Replace("document.querySelector(arguments[0])", "jQuery(arguments[0])[0] || null")
                    End If
                End If

                Dim args As New JArray()
                args.Add(New JValue(_selector))
                If argList IsNot Nothing Then
                    For Each a As String In argList
                        args.Add(New JValue(a))
                    Next
                End If

                Dim jObj As New JObject()
                jObj.Add("script", New JValue(js))
                jObj.Add("args", args)
                Dim resp As String = _owner.RawCommand("WebDriver:ExecuteScript", jObj.ToString(Formatting.None))

                ' A response that is not an array, or that fails to parse, leaves the collection
                ' empty.
                If resp.StartsWith("[") Then
                    Try
                        Dim jArr As JArray = JArray.Parse(resp)
                        For Each tok As JToken In jArr
                            If TypeOf tok Is JObject Then
                                Dim o As JObject = CType(tok, JObject)
                                For Each prop As JProperty In o.Properties()
                                    col.Add(prop.Value.ToString())
                                    Exit For
                                Next
                            End If
                        Next
                    Catch
                    End Try
                End If
            End If
            Return New FirefoxWebElementCollection(_owner, col)
        End Function

        Public Function ToArray() As Object Implements IFirefoxTableQuery.ToArray
            Dim json As String = ToJSON()
            If json.Length = 0 Then
                ' With no JSON, the result is an empty two-dimensional Object array with both
                ' lower bounds set to 1.
                Return Array.CreateInstance(GetType(Object), New Integer(1) {}, New Integer() {1, 1})
            End If

            Return jsonParser.ParseJson(json, "", 2, False, vbTab, vbCrLf, "")
        End Function

        Public Function ToJSON() As String Implements IFirefoxTableQuery.ToJSON
            ' The script takes the first match. If jQuery is present and the table carries
            ' bootstrap.table data, it uses that data. Otherwise it reads the headers from the
            ' first thead row, skips hidden ones, and maps each tbody row's td text by header
            ' position. For example, visible headers data-field="name" at index 0 and an unnamed
            ' header at index 2 produce the keys name and col_2. Rows that produce no keys are
            ' dropped.
            Dim js As String =
        "var _sel = arguments[0];" & vbCrLf &
        "var tbl = (typeof jQuery === 'function') ? jQuery(_sel).eq(0)[0] : document.querySelector(_sel);" & vbCrLf &
        "if (!tbl) { return 'E1'; }" & vbCrLf &
        "var rows = null;" & vbCrLf &
        "if (typeof jQuery === 'function') {" & vbCrLf &
        "  var jT = jQuery(tbl);" & vbCrLf &
        "  if (jT.data('bootstrap.table')) { rows = jT.bootstrapTable('getData'); }" & vbCrLf &
        "}" & vbCrLf &
        "if (rows === null || rows === undefined) {" & vbCrLf &
        "  var ths = Array.from(tbl.querySelectorAll('thead tr:first-child th'));" & vbCrLf &
        "  var hdrs = [];" & vbCrLf &
        "  ths.forEach(function(th, i) {" & vbCrLf &
        "    if (th.offsetParent === null || document.defaultView.getComputedStyle(th).display === 'none') { return; }" & vbCrLf &
        "    hdrs.push({ field: th.getAttribute('data-field') || ('col_' + i), idx: i });" & vbCrLf &
        "  });" & vbCrLf &
        "  rows = [];" & vbCrLf &
        "  var trs = Array.from(tbl.querySelectorAll('tbody tr'));" & vbCrLf &
        "  trs.forEach(function(tr) {" & vbCrLf &
        "    var tds = Array.from(tr.querySelectorAll('td'));" & vbCrLf &
        "    var row = {};" & vbCrLf &
        "    hdrs.forEach(function(h) { var td = tds[h.idx]; if (td) { row[h.field] = td.textContent.trim(); } });" & vbCrLf &
        "    if (Object.keys(row).length > 0) { rows.push(row); }" & vbCrLf &
        "  });" & vbCrLf &
        "}" & vbCrLf &
        "return JSON.stringify(rows);"

            Dim result As String = EvalStr(js, Nothing)
            ' 'E1' marks a missing table, as distinct from an empty result. It can only come back
            ' when an owner exists, so NoteError is reached only with a non-null _owner.
            If result = "E1" Then
                _owner.NoteError("表格未找到：" + _selector)
                Return ""
            End If
            If result.Length = 0 Then Return ""
            Return result
        End Function

        ''' <summary>
        ''' The row index is zero-based over every tr under the table, header rows included; a
        ''' missing table or an out-of-range index returns Nothing.
        ''' </summary>
        Public Function GetRow(rowIndex As Integer) As IFirefoxWebElement Implements IFirefoxTableQuery.GetRow
            Dim js As String =
        "var tb = document.querySelector(arguments[0]);" & vbCrLf &
        "if (tb === null) { return null; }" & vbCrLf &
        "var rows = tb.querySelectorAll('tr');" & vbCrLf &
        "var i = arguments[1];" & vbCrLf &
        "if (i < 0 || i >= rows.length) { return null; }" & vbCrLf &
        "return rows[i];"
            Dim result As String = ""
            If _owner IsNot Nothing Then
                If _owner.IsJQuerySelector(_selector) AndAlso _owner.EnsureJQuery() Then js = js.Replace("document.querySelector(arguments[0])", "jQuery(arguments[0])[0] || null")
                Dim args As New JArray()
                args.Add(New JValue(_selector))
                ' Sent as a number, so the script's range checks compare numerically.
                args.Add(New JValue(CLng(rowIndex)))

                Dim jObj As New JObject()
                jObj.Add("script", New JValue(js))
                jObj.Add("args", args)
                Dim resp As String = _owner.RawCommand("WebDriver:ExecuteScript", jObj.ToString(Formatting.None))

                ' An element reference comes back as an object whose first property value is used
                ' as the element id.
                If resp.StartsWith("{") Then
                    Try
                        Dim jc As JObject = JObject.Parse(resp)
                        For Each prop As JProperty In jc.Properties()
                            result = prop.Value.ToString()
                            Exit For
                        Next
                    Catch
                    End Try
                End If
            End If
            If result.Length = 0 Then Return Nothing
            Return New FirefoxWebElement(_owner, result)
        End Function

        Public Function GetRows() As IFirefoxWebElementCollection Implements IFirefoxTableQuery.GetRows
            ' Collects every descendant tr in document order, including header rows and the rows
            ' of any nested tables.
            Dim js As String =
        "var tb = document.querySelector(arguments[0]);" & vbCrLf &
        "if (tb === null) { return []; }" & vbCrLf &
        "var rows = tb.querySelectorAll('tr');" & vbCrLf &
        "var out = [];" & vbCrLf &
        "for (var r = 0; r < rows.length; r++) { out.push(rows[r]); }" & vbCrLf &
        "return out;"
            Return EvalCollection(js, Nothing)
        End Function

        Public Function GetCol(colIndex As Integer) As IFirefoxWebElementCollection Implements IFirefoxTableQuery.GetCol
            ' Counts td and th together within each row; rows with too few cells are skipped
            ' rather than padded.
            Dim js As String =
        "var tb = document.querySelector(arguments[0]);" & vbCrLf &
        "if (tb === null) { return []; }" & vbCrLf &
        "var rows = tb.querySelectorAll('tr');" & vbCrLf &
        "var out = [];" & vbCrLf &
        "for (var r = 0; r < rows.length; r++) {" & vbCrLf &
        "  var cells = rows[r].querySelectorAll('td, th');" & vbCrLf &
        "  var c = arguments[1];" & vbCrLf &
        "  if (c >= 0 && c < cells.length) { out.push(cells[c]); }" & vbCrLf &
        "}" & vbCrLf &
        "return out;"
            ' The index travels as text, and JavaScript's comparison and indexing convert "2" to
            ' the number 2.
            Return EvalCollection(js, New String() {CStr(colIndex)})
        End Function

        Public Function RowCount() As Integer Implements IFirefoxTableQuery.RowCount
            ' A missing table yields -1, which the code below turns into 0 plus a recorded error.
            Dim js As String =
        "var tb = document.querySelector(arguments[0]);" & vbCrLf &
        "if (tb === null) { return -1; }" & vbCrLf &
        "return tb.querySelectorAll('tr').length;"
            Dim result As String = EvalStr(js, Nothing)
            If result.Length = 0 OrElse result = "-1" Then
                If _owner IsNot Nothing Then _owner.NoteError("表格未找到：" + _selector)
                Return 0
            End If
            Dim cnt As Integer = 0
            ' A result that does not parse as an integer leaves cnt at 0.
            Integer.TryParse(result, cnt)
            Return cnt
        End Function

        Public Function LastError() As String Implements IFirefoxTableQuery.LastError
            ' Errors are held by the owner, so a query with no owner has none to report.
            If _owner Is Nothing Then Return ""
            Return _owner.GetLastError()
        End Function

    End Class

End Namespace
