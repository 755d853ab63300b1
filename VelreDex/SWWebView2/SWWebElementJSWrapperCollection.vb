' Presents elements matched in a WebView2 page as a COM collection, building each member on demand
' as an SWWebElementJSWrapper from a shared selector, an optional JS expression and an optional
' index map. The caller supplies the count, except in the constructor with a searchText, which
' resolves the selector and counts matches in the page. Item, First, Last, ToArray, ToListCOM and
' the bulk actions all go through GetItem, which turns a position into the real index of a page
' match. The bulk setters and Clicks return Me for chaining, while the two filters read every
' member and return a new collection holding the real indices that matched. WaitForCountGE polls
' the page and can raise the stored count.
Imports System.Threading
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Text.RegularExpressions
Imports System.Runtime.InteropServices

Namespace SWWebView2
    <ComVisible(True)>
    <Guid("E4ACB5E0-D206-4C50-ABF5-90A3021E7E5B")>
    <ClassInterface(ClassInterfaceType.AutoDispatch)>
    Public Class SWWebElementJSWrapperCollection
        Implements IJSWebElementCollection

        ''' <summary>
        ''' Controller that runs every script and wait, and that is handed to every wrapper GetItem
        ''' builds.
        ''' </summary>
        Private _ctrl As SWWebView2Controller
        Private _selector As String
        ''' <summary>
        ''' Number of positions the collection exposes, and GetItem rejects anything outside 0 to
        ''' _count - 1. It is fixed at construction, and only WaitForCountGE changes it.
        ''' </summary>
        Private _count As Integer
        ''' <summary>
        ''' When not empty, each wrapper gets this expression and WaitForCountGE counts with it
        ''' instead of the selector. The constructors store "" for Nothing, so the &lt;&gt; ""
        ''' checks can rely on a string.
        ''' </summary>
        Private _expr As String = ""
        ''' <summary>
        ''' Maps a collection position to the real index among the page matches, and Nothing means
        ''' the two are the same. For example, with {2, 5}, Item(1) targets match 5.
        ''' </summary>
        Private _indices As List(Of Integer) = Nothing

        ''' <summary>
        ''' 建立元素集合（不含 index JS 運算式）
        ''' </summary>
        Friend Sub New(ctrl As SWWebView2Controller, selector As String, count As Integer)
            _ctrl = ctrl
            _selector = selector
            _count = count
        End Sub

        Friend Sub New(ctrl As SWWebView2Controller, selector As String, count As Integer, indices As List(Of Integer))
            Me.New(ctrl, selector, count)
            _indices = indices
        End Sub

        ''' <summary>
        ''' 建立元素集合（含 .find().filter() 等 index 的 JS 運算式，例如 (($$!==...)({sel}).find(...).filter(...))）
        ''' </summary>
        Friend Sub New(ctrl As SWWebView2Controller, selector As String, count As Integer, expr As String)
            Me.New(ctrl, selector, count)
            _expr = If(expr, "")
        End Sub

        ''' <summary>按 FEs 规则建集合：选择器换算同 SWWebElementJSWrapper；index>=0 时只含该位置的元素，否则含全部匹配。</summary>
        Friend Sub New(ctrl As SWWebView2Controller, baseSelector As String, searchText As String, index As Integer, R As Integer, C As Integer, base2 As String, Optional waitS As Single = 0, Optional mode As Integer = 0, Optional multi As String = "and或or")
            _ctrl = ctrl
            ' The value idx holds after ResolveSelector returns decides whether the collection
            ' holds one position or all matches.
            Dim idx As Integer = index
            _selector = SWWebElementJSWrapper.ResolveSelector(ctrl, baseSelector, searchText, idx, R, C, base2, mode, multi)
            ' Waits only when a positive wait was asked for and the selector resolved to something
            ' non-empty.
            If waitS > 0 AndAlso _selector <> "" Then ctrl.WaitForElement(_selector, waitS)
            ' JSON serialising produces a double-quoted JS string literal with quotes and
            ' backslashes escaped, so the selector can be placed straight into the script.
            Dim sel As String = JsonConvert.SerializeObject(_selector)
            Dim total As Integer
            ' If querySelectorAll throws, for example on jQuery-only syntax, the script counts
            ' with $() when jQuery is loaded and returns 0 otherwise. A result that does not parse
            ' leaves total at 0.
            Integer.TryParse(ctrl.ExecuteJS("(function(){ try{ return document.querySelectorAll(" & sel & ").length; }catch(e){ return (typeof $!=='undefined')?$(" & sel & ").length:0; } })()"), total)
            ' A single position is kept, with count 1 only if it exists. For example, idx 3 gives
            ' count 1 when total is 5 and count 0 when total is 2, so every GetItem then returns
            ' Nothing.
            If idx >= 0 Then
                _indices = New List(Of Integer) From {idx}
                _count = If(idx < total, 1, 0)
            Else
                _count = total
            End If
        End Sub

        ''' <summary>集合元素數量（由建立時取得，WaitForCountGE 成功後會更新）</summary>
        Public ReadOnly Property Count As Integer Implements IJSWebElementCollection.Count
            Get
                Return _count
            End Get
        End Property

        ''' <summary>取得第 index 個元素（內部使用，回傳 SWWebElementJSWrapper）</summary>
        Friend Function GetItem(index As Integer) As SWWebElementJSWrapper
            ' An out-of-range position yields Nothing instead of an error. The bulk actions and
            ' filters skip Nothing.
            If index < 0 OrElse index >= _count Then Return Nothing
            Dim realIdx = index
            If _indices IsNot Nothing Then realIdx = _indices(index)
            ' The wrapper keeps the expression only when one was given, so plain collections get
            ' the selector-only wrapper.
            If _expr <> "" Then
                Return New SWWebElementJSWrapper(_ctrl, _selector, realIdx, _expr)
            Else
                Return New SWWebElementJSWrapper(_ctrl, _selector, realIdx)
            End If
        End Function

        ''' <summary>
        ''' 取得第 index 個元素（jquery-style，對應 JS 的 collection[index]）
        ''' </summary>
        Public Function Item(index As Integer) As IJSWebElement Implements IJSWebElementCollection.Item
            Return GetItem(index)
        End Function

        ''' <summary>取得第一個元素（jquery 可連續呼叫：collection.first(),collection.last()）</summary>
        Public ReadOnly Property First As IJSWebElement Implements IJSWebElementCollection.First
            Get
                ' On an empty collection this is Item(0) with _count 0, which returns Nothing.
                Return Item(0)
            End Get
        End Property

        ''' <summary>取得最後一個元素（jquery 可連續呼叫：collection.first(),collection.last()）</summary>
        Public ReadOnly Property Last As IJSWebElement Implements IJSWebElementCollection.Last
            Get
                ' On an empty collection this asks for position -1, which GetItem turns into
                ' Nothing.
                Return Item(_count - 1)
            End Get
        End Property

        ''' <summary>將集合轉換為 Object 陣列（對應 JS 的 Array.from）- VBA 端會得到一個 Array </summary>
        Public Function ToArray() As Object Implements IJSWebElementCollection.ToArray
            ' When _count is 0 the upper bound is -1, which declares an empty array, so the COM
            ' caller receives zero elements.
            Dim arr(_count - 1) As Object
            For i = 0 To _count - 1
                arr(i) = Item(i)
            Next
            Return arr
        End Function

        ''' <summary>
        ''' 將集合轉換為 .NET ArrayList
        ''' </summary>
        Public Function ToListCOM() As Object Implements IJSWebElementCollection.ToListCOM
            ' Filled in position order through Item, so entries match what Item(i) would return.
            Dim Plist As New ArrayList()
            For i = 0 To _count - 1
                Plist.Add(Item(i))
            Next
            Return Plist
        End Function

        ''' <summary>
        ''' 依序點擊集合中所有元素。
        ''' </summary>
        Public Function Clicks(Optional wait As Boolean = False) As IJSWebElementCollection Implements IJSWebElementCollection.Clicks
            ' Clicks members one at a time in position order, passing False to each Click. Any
            ' network-idle wait happens once after the loop, not per element.
            For i = 0 To _count - 1
                Dim el = GetItem(i)
                If el IsNot Nothing Then el.Click(False)
            Next
            If wait Then _ctrl.WaitForNetworkIdle(30, 300, 200)
            Return Me
        End Function

        ''' <summary>對集合中每個元素設定 .value（JS：collection.val(new value)）。</summary>
        Public Function SetValues(value As String) As IJSWebElementCollection Implements IJSWebElementCollection.SetValues
            ' Assigns the same value to every member through the wrapper's Value property and
            ' returns this same collection.
            For i = 0 To _count - 1
                Dim el = GetItem(i)
                If el IsNot Nothing Then el.Value = value
            Next
            Return Me
        End Function

        ''' <summary>對集合中每個元素設定 innerText（JS：collection.text(new value)）。</summary>
        Public Function SetTexts(value As String, Optional wait As Boolean = False) As IJSWebElementCollection Implements IJSWebElementCollection.SetTexts
            For i = 0 To _count - 1
                Dim el = GetItem(i)
                ' Both flags are passed as False on every element, and the optional wait is done
                ' once after the loop.
                If el IsNot Nothing Then el.SetText(value, False, False)
            Next
            If wait Then _ctrl.WaitForNetworkIdle(30, 300, 200)
            Return Me
        End Function

        ''' <summary>對集合中每個元素設定屬性。</summary>
        Public Function SetAttributes(name As String, value As String) As IJSWebElementCollection Implements IJSWebElementCollection.SetAttributes
            For i = 0 To _count - 1
                Dim el = GetItem(i)
                If el IsNot Nothing Then el.SetAttribute(name, value)
            Next
            Return Me
        End Function

        ''' <summary>
        ''' 依屬性過濾集合，對應jquery 的 filter 方法。
        ''' </summary>
        Public Function FilterByAttribute(attributeName As String, filterValue As String, Optional op As String = "contains", Optional caseSensitive As Boolean = False) As IJSWebElementCollection Implements IJSWebElementCollection.FilterByAttribute
            ' Stores real page indices rather than positions, so the new collection still targets
            ' the same elements. For example, with _indices {4, 7, 9} and positions 0 and 2
            ' matching, the result holds {4, 9} with count 2.
            Dim matchedIndices As New List(Of Integer)()
            ' caseSensitive picks Ordinal, otherwise OrdinalIgnoreCase, and every comparison below
            ' uses this choice.
            Dim strComparison As StringComparison = If(caseSensitive, StringComparison.Ordinal, StringComparison.OrdinalIgnoreCase)

            For i As Integer = 0 To _count - 1
                Dim el As SWWebElementJSWrapper = GetItem(i)
                If el Is Nothing Then
                    Continue For
                End If

                Dim attrValue As String = el.GetAttribute(attributeName)
                Dim isMatch As Boolean = False

                ' The op is lower-cased, so "Equals" and "equals" match the same case. Digits 1 to
                ' 4 are aliases, and any other op falls back to contains.
                Select Case op.ToLower()
                    Case "=", "equals", "1"
                        isMatch = String.Equals(attrValue, filterValue, strComparison)


                    Case "contains", "2"
                        isMatch = attrValue.IndexOf(filterValue, strComparison) >= 0

                    Case "startswith", "3"
                        isMatch = attrValue.StartsWith(filterValue, strComparison)
                    Case "endswith", "4"
                        isMatch = attrValue.EndsWith(filterValue, strComparison)

                    Case Else
                        isMatch = attrValue.IndexOf(filterValue, strComparison) >= 0
                End Select

                If isMatch Then
                    ' Positions are translated through the current index map, so filtering an
                    ' already filtered collection stays correct.
                    matchedIndices.Add(If(_indices IsNot Nothing, _indices(i), i))
                End If
            Next

            ' 回傳一個新的集合，只包含符合條件的元素
            Return New SWWebElementJSWrapperCollection(_ctrl, _selector, matchedIndices.Count, matchedIndices, _expr)
        End Function

        ''' <summary>
        ''' 依文字過濾集合，對應 jquery 的 filter + innerText。
        ''' </summary>
        Public Function FilterByText(filterCondition As String, Optional op As String = "contains", Optional caseSensitive As Boolean = False) As IJSWebElementCollection Implements IJSWebElementCollection.FilterByText
            Dim matchedIndices As New List(Of Integer)()
            Dim strComparison As StringComparison = If(caseSensitive, StringComparison.Ordinal, StringComparison.OrdinalIgnoreCase)

            For i As Integer = 0 To _count - 1
                Dim el As SWWebElementJSWrapper = GetItem(i)
                If el Is Nothing Then
                    Continue For
                End If

                ' Uses the element's Text with the same operator table as FilterByAttribute.
                Dim attrValue As String = el.Text
                Dim isMatch As Boolean = False

                Select Case op.ToLower()
                    Case "=", "equals", "1"
                        isMatch = String.Equals(attrValue, filterCondition, strComparison)


                    Case "contains", "2"
                        isMatch = attrValue.IndexOf(filterCondition, strComparison) >= 0

                    Case "startswith", "3"
                        isMatch = attrValue.StartsWith(filterCondition, strComparison)
                    Case "endswith", "4"
                        isMatch = attrValue.EndsWith(filterCondition, strComparison)

                    Case Else
                        isMatch = attrValue.IndexOf(filterCondition, strComparison) >= 0
                End Select

                If isMatch Then
                    matchedIndices.Add(If(_indices IsNot Nothing, _indices(i), i))
                End If
            Next

            ' 回傳一個新的集合，只包含符合條件的元素
            Return New SWWebElementJSWrapperCollection(_ctrl, _selector, matchedIndices.Count, matchedIndices, _expr)
        End Function

        ''' <summary>
        ''' 建立元素集合（含 index JS 運算式 + 已過濾的索引表）
        ''' 供 FilterByAttribute / FilterByText 內部使用
        ''' </summary>
        Friend Sub New(ctrl As SWWebView2Controller, selector As String, count As Integer, indices As List(Of Integer), expr As String)
            ' Used by the filters so the new collection keeps both the index map and the
            ' expression of its parent.
            Me.New(ctrl, selector, count)
            _indices = indices
            _expr = If(expr, "")
        End Sub

        ''' <summary>等待 DOM 中元素數量增加到 expectedCount，回傳 True 若達到</summary>
        Public Function WaitForCountGE(expectedCount As Integer,
                                       Optional timeoutSeconds As Single = 10,
                                       Optional pollIntervalMs As Integer = 200) As Boolean Implements IJSWebElementCollection.WaitForCountGE
            ' The deadline is checked against wall-clock time before each poll, so at least one
            ' poll runs whenever timeoutSeconds is positive.
            Dim startTime = DateTime.Now
            While (DateTime.Now - startTime).TotalSeconds < timeoutSeconds
                ' 取得最新數量
                Dim cntStr As String
                ' Counts with the expression first, then through $() for jQuery-style selectors,
                ' otherwise with querySelectorAll on a single-quoted escaped literal.
                If _expr <> "" Then
                    cntStr = _ctrl.ExecuteJS("(" & _expr & ").length.toString()")
                ElseIf IsJQuerySelector(_selector) Then
                    Dim sel = JsonConvert.SerializeObject(_selector)
                    cntStr = _ctrl.ExecuteJS("(typeof $!=='undefined'? $(" & sel & ").length : 0).toString()")
                Else
                    cntStr = _ctrl.ExecuteJS("document.querySelectorAll('" & EscapeJS(_selector) & "').length.toString()")
                End If
                Dim cnt As Integer = 0
                ' A reply that does not parse counts as 0, so polling simply continues.
                Integer.TryParse(cntStr, cnt)

                If cnt >= expectedCount Then
                    ' Only collections without an index map adopt the new count. A filtered
                    ' collection keeps its fixed positions, even though True is returned.
                    If _indices Is Nothing Then _count = cnt
                    Return True
                End If
                ' Sleeps on the calling thread between polls, so the caller is blocked for up to
                ' timeoutSeconds.
                Thread.Sleep(pollIntervalMs)
            End While
            Return False
        End Function

        ''' <summary>
        ''' Backslashes are doubled first, so the backslashes added for quotes and line breaks are
        ''' not doubled again. For example, a'b becomes a\'b inside the single-quoted literal.
        ''' </summary>
        Private Shared Function EscapeJS(s As String) As String
            Return s.Replace("\", "\\").Replace("'", "\'").Replace(vbCr, "\r").Replace(vbLf, "\n")
        End Function

        ''' <summary>
        ''' A heuristic that returns True as soon as any pattern matches the selector.
        ''' </summary>
        Private Function IsJQuerySelector(selector As String) As Boolean
            If String.IsNullOrEmpty(selector) Then
                Return False
            End If

            ' 尋找selector中是否有jquery專有的寫法
            Dim jQueryPatterns As String() = {
                "^\$",
                ":contains\(" _
                , ":eq\(" _
                , ":gt\(" _
                , ":lt\(" _
                , ":first(?!-)" _
                , ":last(?!-)" _
                , ":even(?!-)" _
                , ":odd(?!-)" _
                , ":has\(" _
                , ":visible(?!-)" _
                , ":hidden(?!-)" _
                , ":input$",
                ":button$",
                ":checkbox$",
                ":radio$",
                ":submit$" _
                , ":file$" _
                , ":text$" _
                , ":password$" _
                , ":header$" _
                , ":parent$" _
                , ":animated$"
               }

            For Each pattern As String In jQueryPatterns
                ' Matching ignores case, so :EQ( is treated the same as :eq(.
                If Regex.IsMatch(selector, pattern, RegexOptions.IgnoreCase) Then
                    Return True
                End If
            Next
            Return False
        End Function

    End Class
End Namespace
