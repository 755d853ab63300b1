' Drives a jQuery autocompleter widget on a page through an ICDPWebSocket connection by building
' short jQuery scripts and running them with ExecuteScript. Every public method first turns its
' selector argument into a selector string with NormalizeSelector. It returns False, an empty
' string, zero or an empty array when that string is empty or when anything throws. The list is
' located as the div placed directly after the input whose id contains "autocompleter-", so every
' list read depends on that page layout. EnsureActivated runs ahead of item reads and index
' selection so the list has items before it is read.
#Region "imports"

Imports System.Drawing

Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Net.Http
Imports System.Net.Http.Headers

Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms
Imports System.ComponentModel
Imports System.Runtime.InteropServices.Expando

Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports iTextSharp.text.error_messages

Imports System.Net.WebRequestMethods

#End Region

Namespace CDPWebSocket


#Region "输入框autocompleter"

    ''' <summary>
    ''' Exposes the class to COM under a fixed GUID with no generated class interface, so COM
    ''' callers reach it only through the IAutocompleter members.
    ''' </summary>
    <ComVisible(True)>
    <Guid("C8DF6A44-DDE4-4273-AD81-D4ACE747D185")>
    <ClassInterface(ClassInterfaceType.None)>
    <ComDefaultInterface(GetType(IAutocompleter))>
    Public Class Autocompleter
        Implements IAutocompleter

        ''' <summary>
        ''' Set once in the constructor; every selector normalization and script run in this class
        ''' goes through this connection.
        ''' </summary>
        Private ReadOnly _cdp As ICDPWebSocket

        Public Sub New(cdp As ICDPWebSocket)
            _cdp = cdp
        End Sub

        ''' <summary>
        ''' 获取下拉列表容器选择器
        ''' </summary>
        Private Function GetListContainerSelector(inputSelector As String) As String
            ' Uses the CSS adjacent-sibling combinator. For example "#city" becomes "#city
            ' +div[id*='autocompleter-']", which matches only a div that immediately follows the
            ' input and whose id contains that text.
            Return $"{inputSelector} +div[id*='autocompleter-']"
        End Function

        ''' <summary>
        ''' 打开下拉列表
        ''' </summary>
        Public Function Open(Optional selector As String = "当前") As Boolean Implements IAutocompleter.Open
            Try
                ' The default "当前" is handed to NormalizeSelector like any other selector, and
                ' that method decides which element it resolves to.
                Dim selString As String = _cdp.NormalizeSelector(selector, "")
                If String.IsNullOrEmpty(selString) Then Return False

                ' Tries to fill the list with a 100 ms wait before opening. Its result is ignored,
                ' so the open is still attempted when no items appear.
                EnsureActivated(selString, 100)

                ' The trailing `true;` makes the script's value "true" whenever the widget call
                ' does not throw, and that is the only value the check below accepts.
                Dim script As String = $"$(`{selString}`).autocompleter('open'); true;"
                Dim result As String = _cdp.ExecuteScript(script, Nothing, 15000, False)
                Return result = "true"
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' 关闭下拉列表
        ''' </summary>
        Public Function Close(Optional selector As String = "当前") As Boolean Implements IAutocompleter.Close
            Try
                Dim selString As String = _cdp.NormalizeSelector(selector, "")
                If String.IsNullOrEmpty(selString) Then Return False

                ' Unlike Open, this does not activate the list first.
                Dim script As String = $"$(`{selString}`).autocompleter('close'); true;"
                Dim result As String = _cdp.ExecuteScript(script, Nothing, 15000, False)
                Return result = "true"
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' 获取下拉列表的ID
        ''' </summary>
        Public Function GetListId(Optional selector As String = "当前") As String Implements IAutocompleter.GetListId
            Try
                Dim selString As String = _cdp.NormalizeSelector(selector, "")
                If String.IsNullOrEmpty(selString) Then Return ""

                Dim listContainer As String = GetListContainerSelector(selString)
                ' The `|| ''` makes the script return an empty string instead of undefined when no
                ' container matches.
                Dim script As String = $"return $(`{listContainer}`).attr('id') || '';"
                Return _cdp.ExecuteScript(script, Nothing, 15000, False)
            Catch ex As Exception
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' 获取已选中项的文本
        ''' </summary>
        Public Function GetSelectedText(Optional selector As String = "") As String Implements IAutocompleter.GetSelectedText
            Try
                Dim selString As String = _cdp.NormalizeSelector(selector, "")
                If String.IsNullOrEmpty(selString) Then Return ""

                Dim listContainer As String = GetListContainerSelector(selString)
                ' `class*="selected"` is a substring match, so any li whose class contains
                ' "selected" counts. If several match, jQuery's text() joins their texts together.
                Dim script As String = $"return $(`{listContainer} li[class*=""selected""]`).text() || '';"
                Return _cdp.ExecuteScript(script, Nothing, 15000, False)
            Catch ex As Exception
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' 检查下拉列表是否可见
        ''' </summary>
        Public Function IsVisible(Optional selector As String = "当前") As Boolean Implements IAutocompleter.IsVisible
            Try
                Dim selString As String = _cdp.NormalizeSelector(selector, "")
                If String.IsNullOrEmpty(selString) Then Return False

                Dim listContainer As String = GetListContainerSelector(selString)
                ' "Visible" means the container carries a class containing "show". `length > 0`
                ' yields a JavaScript boolean, which is compared against "true" below.
                Dim script As String = $"return $(`{listContainer}[class*=""show""]`).length > 0;"
                Dim result As String = _cdp.ExecuteScript(script, Nothing, 15000, False)
                Return result = "true"
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' 获取所有可见项的文本（用指定分隔符连接）
        ''' </summary>
        Public Function GetAllItemsText(Optional selector As String = "当前", Optional delimiter As String = "|") As String Implements IAutocompleter.GetAllItemsText
            Try
                Dim selString As String = _cdp.NormalizeSelector(selector, "")
                If String.IsNullOrEmpty(selString) Then Return ""

                ' EnsureActivated normalizes the selector again on its own, so it is given the raw
                ' argument here.
                EnsureActivated(selector, 200)

                Dim listContainer As String = GetListContainerSelector(selString)
                Dim script As String =
                $"var items = []; $(""{listContainer} li"").each(function(){{ items.push($(this).text()); }}); return items.join('{delimiter}');"
                Console.WriteLine(script)
                Return _cdp.ExecuteScript(script, Nothing, 15000, False)
            Catch ex As Exception
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' 获取所有项的文本（数组）
        ''' </summary>
        Public Function GetAllItemsArray(Optional selector As String = "当前") As Object Implements IAutocompleter.GetAllItemsArray
            Try
                Dim selString As String = _cdp.NormalizeSelector(selector, "")
                ' `New String(-1) {}` is a zero-length array. It is returned on every early exit,
                ' so callers get an empty array rather than Nothing.
                If String.IsNullOrEmpty(selString) Then Return New String(-1) {}

                EnsureActivated(selector, 200)

                Dim listContainer As String = GetListContainerSelector(selString)
                Dim script As String =
                $"var items = []; $(`{listContainer} li`).each(function(){{ items.push($(this).text()); }}); return JSON.stringify(items);"

                Dim json As String = _cdp.ExecuteScript(script, Nothing, 15000, False)
                ' Skips parsing when the script returned nothing or an empty JSON array.
                If String.IsNullOrEmpty(json) OrElse json = "[]" Then
                    Return New String(-1) {}
                End If

                Dim jsonArray = JArray.Parse(json)
                ' Builds an Object array holding each token's string form. For example, ["A","B"]
                ' gives {"A","B"}, and the length is taken from the parsed JSON.
                Dim result(jsonArray.Count - 1) As Object
                For i As Integer = 0 To jsonArray.Count - 1
                    result(i) = jsonArray(i).ToString()
                Next
                Return result
            Catch ex As Exception
                Return New String(-1) {}
            End Try
        End Function

        ''' <summary>
        ''' 获取下拉项总数
        ''' </summary>
        Public Function GetItemCount(Optional selector As String = "当前") As Integer Implements IAutocompleter.GetItemCount
            Try
                Dim selString As String = _cdp.NormalizeSelector(selector, "")
                If String.IsNullOrEmpty(selString) Then Return 0

                Dim listContainer As String = GetListContainerSelector(selString)
                ' Counts only li elements that carry a data-value attribute, while the text and
                ' array reads take every li. The count can therefore differ from their length.
                Dim script As String = $"return $(`{listContainer} li[data-value]`).length;"
                Dim result As String = _cdp.ExecuteScript(script, Nothing, 15000, False)

                Dim count As Integer = 0
                ' A result that is not a number leaves count at 0.
                Integer.TryParse(result, count)
                Return count
            Catch ex As Exception
                Return 0
            End Try
        End Function

        ''' <summary>
        ''' 按文本选择下拉项
        ''' </summary>
        Public Function SelectByText(text As String, Optional selector As String = "当前", Optional partialMatch As Boolean = True) As Boolean Implements IAutocompleter.SelectByText
            Try
                Dim selString As String = _cdp.NormalizeSelector(selector, "")
                If String.IsNullOrEmpty(selString) Then Return False


                ' Selection works by typing the text into the input. The method returns True once
                ' SendKeys returns without throwing, whether or not any list item matched.
                _cdp.SendKeys(selString, text, 5, False)


                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' 按序号选择下拉项（1-based）
        ''' </summary>
        Public Function SelectByIndex(Optional index As Integer = 1, Optional selector As String = "当前") As Boolean Implements IAutocompleter.SelectByIndex
            Try

                Dim selString As String = _cdp.NormalizeSelector(selector, "")
                If String.IsNullOrEmpty(selString) Then Return False
                ' Empties the input before EnsureActivated types its space, so the list is built
                ' from that space and not from earlier text.
                _cdp.SendKeysClear(selString, False)
                EnsureActivated(selString, 200)
                Dim listContainer As String = GetListContainerSelector(selString)
                ' CSS nth-child is 1-based, so index 1 is the first li. An index of 0 or one past
                ' the end matches nothing, and text() then yields "".
                Dim getTextScript As String = $"return $(`{listContainer} li:nth-child({index})`).text()"
                Dim text As String = _cdp.Exec(getTextScript, Nothing, 15000, False)
                ' Closes the list and pauses 30 ms before typing the item text into the input.
                Close(selString)
                Thread.Sleep(30)
                _cdp.SendKeys(selString, text, 5, False)
                Return text = "true"
            Catch ex As Exception
                Return False
            End Try
        End Function


        ''' <summary>
        ''' 获取已选中的序号
        ''' </summary>
        Public Function GetSelectedIndex(Optional selector As String = "当前") As Integer Implements IAutocompleter.GetSelectedIndex
            Try
                Dim selString As String = _cdp.NormalizeSelector(selector, "")
                If String.IsNullOrEmpty(selString) Then Return 0

                Dim listContainer As String = GetListContainerSelector(selString)
                Dim script As String =
                $"var items = $(`{listContainer} li`); var idx = 0; items.each(function(i){{ if($(this).hasClass('autocompleter-item-selected')){{ idx = i + 1; return false; }} }}); return idx;"

                Dim result As String = _cdp.ExecuteScript(script, Nothing, 15000, False)
                Dim idx As Integer = 0
                Integer.TryParse(result, idx)
                Return idx
            Catch ex As Exception
                Return 0
            End Try
        End Function

        ''' <summary>
        ''' 确保下拉列表被激活
        ''' </summary>
        Public Function EnsureActivated(Optional selector As String = "当前", Optional waitMs As Integer = 200) As Boolean Implements IAutocompleter.EnsureActivated
            Try
                Dim selString As String = _cdp.NormalizeSelector(selector, "")

                If String.IsNullOrEmpty(selString) Then Return False


                ' When items with data-value already exist, the input is left untouched and no
                ' wait happens.
                Dim count As Integer = GetItemCount(selString)
                If count > 0 Then Return True

                ' Focuses the input and pauses 50 ms. It then overwrites the value with a single
                ' space and fires input and keyup, so handlers bound to those events run.
                _cdp.ExecuteScript($"$(`{selString}`).focus();", Nothing, 15000, False)
                Thread.Sleep(50)
                _cdp.ExecuteScript($"$(`{selString}`).val(' ').trigger('input').trigger('keyup');", Nothing, 15000, False)
                ' waitMs is the only time allowed for the list to fill. If it is too short, the
                ' recount below sees 0 and the method returns False.
                Thread.Sleep(waitMs)


                count = GetItemCount(selString)

                ' True only when items with data-value are present after triggering.
                Return count > 0
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' 清除所有选中状态
        ''' </summary>
        Public Function ClearSelection(Optional selector As String = "当前") As Boolean Implements IAutocompleter.ClearSelection
            Try
                Dim selString As String = _cdp.NormalizeSelector(selector, "")
                If String.IsNullOrEmpty(selString) Then Return False

                Dim listContainer As String = GetListContainerSelector(selString)
                ' Removes the selected class from every li without touching the input's value.
                Dim script As String = $"$(`{listContainer} li`).removeClass('autocompleter-item-selected'); true;"
                Dim result As String = _cdp.ExecuteScript(script, Nothing, 15000, False)
                Return result = "true"
            Catch ex As Exception
                Return False
            End Try
        End Function
    End Class

#End Region

End Namespace
