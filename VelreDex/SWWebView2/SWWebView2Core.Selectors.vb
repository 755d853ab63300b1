' Builds CSS and jQuery-style selector strings for tables, forms, menu tabs, layui popup layers
' and fixed-id data fields from numeric modes. It also runs small JavaScript snippets in the page
' to resolve ids, column numbers and text-matched elements. GetDefaultSelector is the hub: it
' normalises the mode and the row and column arguments, fills a default base from
' GetBaseSelectorFast, may swap that base for an '#id' found in the page, may switch document or
' frame, then hands off to BuildMultiSelector or RouteByTemplate. GetSel and FindTextForCells are
' thin wrappers over it. The page-query functions each build one self-contained script, run it
' through ExecuteJS and post-process the string it returns; exceptions are logged and turned into
' empty, zero or Nothing results.
Imports System
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Windows.Forms
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json
Imports System.Text.RegularExpressions
Imports System.Security.Cryptography

Namespace SWWebView2

Partial Public Class SWWebView2Core

    ''' <summary>
    ''' 查找表格中包含指定文本的 td 单元格
    ''' 简化版：单一 CSS 选择器，特定于 td、id、table、style 的情况
    ''' </summary>
    Public Function FindTextForCells(Optional searchText As String = "", Optional R As Integer = -1, Optional C As Integer = -1, Optional index As Integer = -1, Optional baseSelector As String = "table[id][style]", Optional multi As String = "and或or") As ISWWebElementCollection
        ' 简化：只用一个基础选择器，在单次 CSS 查询中完成所有操作
        Dim cssSelector As String = GetDefaultSelector(baseSelector, searchText, index, R, C, "", 11, multi)

        ' 直接按 CSS 查询，不迭代
        Return FindElementsByCss(cssSelector, "", -1, 1, 2, "", 0F, 0, "and或or")
    End Function

    ''' <summary>
    ''' Finds the n-th element matching labelTag inside baseSelector whose trimmed text contains
    ''' optionText, then returns the nearest checkbox or radio. It tries a preceding sibling first,
    ''' then a following sibling, then any inside the element's parent, then any inside the closest
    ''' div, label, td, li, tr or form. The script uses the page's jQuery ($); without it the
    ''' script's own catch returns null.
    ''' </summary>
    Public Function FindTextForOption(
        Optional optionText As String = "月",
        Optional baseSelector As String = "form[id]",
        Optional index As Integer = -1,
        Optional labelTag As String = "i"
    ) As ISWWebElement

        Try
            ' Both -1 and 0 pick the first text match; any other value is a zero-based position
            ' among the matches.
            Dim targetIdx As Integer = If(index = -1, 0, index)

            ' The backslash is escaped before the quotes so that the backslashes added for the
            ' quotes are not doubled again; the result is embedded in a single-quoted JS literal.
            Dim jsSel As String = baseSelector.Replace("\", "\\").Replace("'", "\'").Replace("`", "\`")
            Dim jsText As String = optionText.Replace("\", "\\").Replace("""", "\""").Replace("'", "\'")
            ' An empty labelTag widens the search to a fixed comma list of common text tags, which
            ' jQuery's find accepts as one selector.
            Dim tag As String = If(String.IsNullOrEmpty(labelTag), "span,label,i,em,strong,a,p,div,td,th,li", labelTag.ToLower())

            Dim js As String = $"(function(){{ try{{ var baseSel='{jsSel}'; var text='{jsText}'; var targetIdx={targetIdx}; var tagName='{tag}'; var $container=$(baseSel); if($container.length===0) return null; var $candidates=$container.find(tagName).filter(function(){{ return $(this).text().trim().indexOf(text)!==-1; }}); if($candidates.length===0) return null; var $target=$candidates.eq(targetIdx); if($target.length===0) return null; var $input=null; $input=$target.prevAll('input[type=""checkbox""], input[type=""radio""]').first(); if($input.length>0) return $input[0]; $input=$target.nextAll('input[type=""radio""], input[type=""checkbox""]').first(); if($input.length>0) return $input[0]; var $parent=$target.parent(); $input=$parent.find('input[type=""radio""], input[type=""checkbox""]').first(); if($input.length>0) return $input[0]; $input=$target.closest('div, label, td, li, tr, form').find('input[type=""radio""], input[type=""checkbox""]').first(); if($input.length>0) return $input[0]; return null; }}catch(e){{ return null; }} }})()"

            Return ExecuteScriptToElement(js, Nothing, False)
        Catch ex As Exception
            ' Failures on the VB side, such as a Nothing baseSelector or optionText making Replace
            ' throw, are logged here and give Nothing instead of propagating.
            Log("[Phase2a-Catch] " & ex.GetType().Name & ": " & ex.Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' 【加强版】查询所有匹配元素，返回ID数组
    ''' </summary>
    Public Function QuerySelectorAll(selector As String) As String()
        Try
            ' JsonConvert.ToString turns the selector into a quoted JS string literal, so quotes
            ' inside it cannot break the script. Each element contributes its id, else its name,
            ' else its className, else 'tag_' plus its tag name. A <div class="row"> without an id
            ' therefore yields "row", and the entries need not be unique or usable as selectors.
            Dim js As String = $"(function(){{ var arr=[]; var els=document.querySelectorAll({JsonConvert.ToString(selector)}); for(var i=0;i<els.length;i++){{ arr.push(els[i].id||els[i].name||els[i].className||('tag_'+els[i].tagName)); }} return JSON.stringify(arr); }})()"
            Dim result As String = ExecuteJS(js)
            ' A result that does not parse as a JSON array throws and ends in the catch, which
            ' gives an empty array.
            Dim jarr As JArray = JArray.Parse(result)
            Return jarr.Select(Function(t) t.ToString()).ToArray()
        Catch ex As Exception
            Log("[Phase2a-Catch] " & ex.GetType().Name & ": " & ex.Message)
            Return New String() {}
        End Try
    End Function

    ''' <summary>
    ''' 选择器简写（调用GetDefaultSelector）
    ''' </summary>
    Public Function GetSel(Optional baseSelector As String = "", Optional searchText As String = "", Optional index As Integer = -1, Optional R As Integer = 1, Optional C As Integer = 2, Optional base2 As String = "", Optional mode As Integer = 0, Optional multi As String = "and或or") As String
        ' Same parameter order and defaults as GetDefaultSelector, so positional calls map one to
        ' one.
        Return GetDefaultSelector(baseSelector, searchText, index, R, C, base2, mode, multi)
    End Function

    ''' <summary>
    ''' 【模板化优化】通过模式和搜索文本获取默认选择器
    ''' </summary>
    Public Function GetDefaultSelector(Optional baseSelector As String = "", Optional searchText As String = "", Optional index As Integer = -1, Optional R As Integer = 1, Optional C As Integer = 2, Optional base2 As String = "", Optional mode As Integer = 0, Optional multi As String = "and或or") As String
        Try
            ' A numeric baseSelector is read as the mode. For example, GetDefaultSelector("11",
            ' "Paid") behaves like mode 11 with an empty base, and that base is later filled from
            ' the mode's default.
            If IsNumeric(baseSelector) Then
                mode = CInt(baseSelector)
                baseSelector = ""
            End If

            Select Case mode
                ' Mode 110 turns header text into a 1-based column number. If the third header
                ' cell reads "Qty", C becomes 3 and the template later emits td:nth-child(3). The
                ' text is not also used as a :contains filter, because template 110 leaves cont
                ' out.
                Case 110
                    ' 预处理：searchText非空且mode=110则用searchText获取C
                    If Not String.IsNullOrEmpty(searchText) Then
                        Dim tempBaseSelector As String = If(String.IsNullOrEmpty(baseSelector), "table[id][style]", baseSelector)
                        C = GetColumnIndex(tempBaseSelector, searchText)
                    End If
                ' Mode 16 is mode 11 over every row and cell: clearing R and C removes both
                ' nth-child filters before routing as 11.
                Case 16
                    R = -1
                    C = -1
                    mode = 11
            End Select

            ' -------- 参数准备 --------
            ' 构建通用的参数片段
            Dim eq As String = If(index = -1, "", $":eq({index})")
            ' R and C are 1-based nth-child positions, and -1 drops the filter. The defaults R=1
            ' and C=2 give tr:nth-child(1) > td:nth-child(2).
            Dim tr As String = If(R = -1, "tr", $"tr:nth-child({R})")
            Dim td As String = If(C = -1, "td", $"td:nth-child({C})")
            ' Only single quotes are escaped, because the text sits inside :contains('...'). An
            ' empty searchText adds no text filter.
            Dim cont As String = If(String.IsNullOrEmpty(searchText), "", $":contains('{searchText.Replace("'", "\'")}')")

            ' 默认 baseSelector（根据模式快速推断）
            If String.IsNullOrEmpty(baseSelector) Then
                ' Unknown modes map to an empty base, so their selectors start directly with the
                ' template text.
                baseSelector = GetBaseSelectorFast(mode)
            End If

            ' 如果 baseSelector 不是 ID 选择器，用 querySelector 获取该元素的 ID
            If Not String.IsNullOrEmpty(baseSelector) AndAlso Not baseSelector.StartsWith("#") AndAlso Not base2.StartsWith(":eq(") AndAlso (mode < 51 OrElse mode > 56) Then
                ' The script uses native querySelector, so a jQuery-only base throws inside it and
                ' the original selector comes back. It returns '#'+id only when the first match
                ' has an id that is not all digits and has no run of eight or more hex characters.
                ' <table id="orders"> gives "#orders"; ids such as "12345" or "a1b2c3d4e5" keep
                ' the original selector.
                Dim sql As String = $"(function(){{ try{{ var el=document.querySelector('{baseSelector.Replace("'", "\'")}'); if(el&&el.id&&!/^\d+$/.test(el.id)&&!el.id.match(/[a-f0-9]{{8,}}/i)) return '#'+el.id; return '{baseSelector.Replace("'", "\'")}'; }}catch(e){{ return '{baseSelector.Replace("'", "\'")}'; }} }})()"
                Dim jsr As String = ExecuteJS(sql)
                ' Only results starting with '#' replace the base; an echoed original or an empty
                ' result leaves it unchanged.
                If Not String.IsNullOrEmpty(jsr) AndAlso jsr.StartsWith("#") Then baseSelector = jsr
            End If

            ' -------- 模式路由优化 --------
            Select Case mode
                ' Menu/tab modes and modes 61–63 switch to the top document before the selector is
                ' returned, so it is meant to be used in that context.
                Case 31, 32, 33, 34, 35, 36, 61, 62, 63
                    SwitchToDocument()
                ' Data-field modes switch into the first named iframe whose inline style does not
                ' contain "display: none", and their templates then address ids inside it.
                Case 51 To 56
                    SwitchToFrame(False, "iframe[name]:not([style*=""display: none""])", Nothing)
            End Select
            ' 数据源选择器（数字）
            ' - 51颈部: #cusCiqNo
            ' - 52表头: #entryId
            ' - 53提运单LBTG: #billNo
            ' - 54成品名称 #gName
            ' - 55商品归类 #codeTs
            ' - 56列表 #gModel

            ' -------- 多值搜索支持 --------
            ' 如果有多值搜索参数且 searchText 是多个值，用 BuildMultiSelector
            If Not String.IsNullOrEmpty(multi) AndAlso multi <> "and或or" AndAlso (searchText.Contains(",") OrElse searchText.Contains("|")) Then
                ' The multi path is taken only when multi is set to something other than the
                ' placeholder "and或or" and the text contains a half-width comma or a vertical bar.
                ' A full-width comma alone does not trigger it, though BuildMultiSelector does
                ' split on it.
                Return BuildMultiSelector(mode, baseSelector, base2, eq, tr, td, searchText, multi)
            End If

            ' -------- 模板调度 --------
            Return RouteByTemplate(mode, baseSelector, base2, eq, cont, tr, td, searchText)

        Catch ex As Exception
            ' Any exception gives an empty selector, which callers receive in place of a usable
            ' one.
            Log("[Phase2a-Catch] " & ex.GetType().Name & ": " & ex.Message)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Static default bases per mode; the dictionary is rebuilt on each call. Modes without an
    ''' entry, such as 31, 41 or 61, get "". Modes 51–56 deliberately map to "", because their
    ''' templates already supply " #id".
    ''' </summary>
    Private Shared Function GetBaseSelectorFast(mode As Integer) As String
        ' 快速查表（不需要JS往返）
        ' 注意：51-56颈部mode的基础选择器应该是空字符串（在各自iframe内部查询），而不是 form[id]
        ' 不应该在这里添加iframe前缀，RouteByTemplate才会正确拼接
        Dim modeDefaults As New Dictionary(Of Integer, String) From {
            {1, "table[id][style]"},
            {11, "table[id][style]"},
            {110, "table[id][style]"},
            {12, "table[id][style]"},
            {13, "table[id][style]"},
            {14, "table[id][style]"},
            {15, "table[id][style]"},
            {17, "div[class*='active'] table[id][style]"},
            {2, "form[id]"},
            {21, "form[id]"},
            {24, "form[id]"},
            {25, "div[class*='active'] div[class*='row']"},
            {27, "form[id]"},
            {28, "form[id]:eq(1)"},
            {51, ""},
            {52, ""},
            {53, ""},
            {54, ""},
            {55, ""},
            {56, ""}
        }

        Dim result As String = Nothing
        If modeDefaults.TryGetValue(mode, result) Then
            Return result
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Assembles the final selector from the fragments. base and b2 are concatenated with no space,
    ''' so b2 acts as a suffix on the base, and eq is appended last. For example, mode 11 with base
    ''' "#orders", R=2, C=3, text "Paid" and index 0 gives "#orders tbody &gt; tr:nth-child(2) &gt;
    ''' td:nth-child(3):contains('Paid'):eq(0)".
    ''' </summary>
    Private Function RouteByTemplate(mode As Integer, base As String, b2 As String, eq As String, cont As String, tr As String, td As String, rawText As String) As String

        Select Case mode
            ' ============ Mode 1-28: 表格/表单模式 ============
            Case 1
                Return $"{base}{b2}{cont}{eq}"
            ' Modes 10 and 20 return fixed selectors and ignore every argument.
            Case 10
                Return $"table[id][style]"
            Case 11
                Return $"{base}{b2} tbody > {tr} > {td}{cont}{eq}"
            ' No cont here, because in mode 110 the text was already spent choosing the column.
            Case 110
                Return $"{base}{b2} tbody > {tr} > {td}{eq}"
            Case 12
                Return $"{base}{b2} tbody > {tr} > {td}{cont} > a{eq}"

            Case 13
                Return $"{base}{b2} thead > tr > th{cont}{eq}"

            ' Matches either links containing the text or cells containing it with no link inside.
            ' The :eq applies to each alternative separately, not to their union.
            Case 14
                Return $"{base}{b2} a{cont}{eq}, {base}{b2} td{cont}:not(:has(a)){eq}"

            Case 15
                ' Unlike the other table modes, mode 15 ignores b2.
                Return $"{base} a{cont}{eq},{base} td{cont}{eq}"

            Case 2
                Return $"{base}{b2}{cont}{eq}"

            Case 20
                Return $"form[id]"

            Case 21
                Return $"{base}{b2} input[id][type='text']{eq}"

            ' Three alternatives: a text input in the div that follows a div.itswLable with the
            ' text, a radio immediately followed by an <i> with the text, or a button with the
            ' text.
            Case 24
                Return $"{base}{b2} div.itswLable{cont} + div[class] input[type='text']{eq}, {base}{b2} input[type='radio']:has(+ i{cont}){eq}, {base}{b2} button{cont}{eq}"

            Case 25
                Return $"{base}{b2} label[class]{cont} + input[type='text']{eq},{base}{b2} button{cont}{eq}"

            ' Targets the text input in the cell right after the cell holding the label text;
            ' modes 27 and 28 differ only in their default base.
            Case 27, 28
                Return $"{base}{b2} tbody>tr>td{cont} + td input[type='text']{eq}"

            ' ============ Mode 31-36: 菜单/标签页模式 ============
            Case 31
                ' Matches the menu link's title attribute against the raw text, not :contains, and
                ' the text is inserted without escaping. b2 is applied both after the base and
                ' after the link.
                Return $"{base}{b2} #menu_li li > a[class*=""J_menuItem""][title*=""{rawText}""]{b2}{eq}"

            Case 32
                Return $"{base} .page-tabs-content a{cont}{b2}{eq}"

            Case 33
                Return $"{base} .page-tabs-content a{cont} > i{b2}{eq}"

            Case 34
                Return $"{base} .page-tabs-content a[class*='active']{b2}{eq}"

            Case 35
                Return $"{base}{b2} #menu_li > a{b2}{eq}"

            Case 36
                Return $"{base} .page-tabs-content a[class*='active']{cont} > i{b2}{eq}"

            ' ============ Mode 41-44: 弹出窗口模式 (layui) ============
            Case 41
                ' Each layer mode yields a pair of selectors, one for type="page" and one for
                ' type="dialog" layers, joined by a comma so that either kind matches.
                Return GetLayerSelector("page", base, cont, b2, eq) & ", " & GetLayerSelector("dialog", base, cont, b2, eq)
            Case 42
                Return GetLayerSelector("page", base, cont, b2, eq, "title", "") & ", " & GetLayerSelector("dialog", base, cont, b2, eq, "title", "")
            Case 43
                Return GetLayerSelector("page", base, cont, b2, eq, "content", "") & ", " & GetLayerSelector("dialog", base, cont, b2, eq, "content", "")
            Case 44
                Return GetLayerSelector("page", base, cont, b2, eq, "", "a") & ", " & GetLayerSelector("dialog", base, cont, b2, eq, "", "a")

            ' ============ Mode 51-56: 数据源选择器 ============
            Case 51
                ' With the default empty base, these give a leading space plus a fixed element id
                ' inside the iframe selected earlier.
                Return $"{base} #cusCiqNo"
            Case 52
                Return $"{base} #entryId"
            Case 53
                Return $"{base} #billNo"
            Case 54
                Return $"{base} #gName"
            Case 55
                Return $"{base} #codeTs"
            Case 56
                Return $"{base} #gModel"

            ' ============ Mode 61-63: 文档数据源/iframe模式 ============
            Case 61
                Return $"{base} #userInfo"
            Case 62
                Return $"{base} #applyDate"
            Case 63
                ' Mode 63 ignores every argument and returns the visible named iframe itself.
                Return "iframe[name]:not([style*=""display: none;""])"

            ' ============ 其他模式 ============
            Case Else
        End Select

        ' Fallback for unlisted modes, including the default mode 0: base, b2 and eq are kept and
        ' the text filter is dropped, so GetSel("#x") returns "#x".
        Return $"{base}{b2}{eq}"
    End Function

    ''' <summary>
    ''' layui弹出窗口选择器生成 - 使用indexof匹配id
    ''' </summary>
    Private Function GetLayerSelector(typeName As String, base As String, cont As String, b2 As String, eq As String, Optional childClass As String = "", Optional childTag As String = "") As String
        ' 子元素的class属性 [class*="..."]
        Dim childClassSelector As String = If(String.IsNullOrEmpty(childClass), "", $">[class*=""{childClass}""]")
        ' 子元素的标签名（如 td）
        Dim childTagSelector As String = If(String.IsNullOrEmpty(childTag), "", childTag)
        ' Starting from an empty base, ("page", ":contains('OK')", childClass "title") gives '
        ' div[id*="layui-layer"][type="page"]:contains('OK')>[class*="title"]'. childTag is
        ' appended with no combinator.
        Return $"{base} div[id*=""layui-layer""][type=""{typeName}""]{cont}{b2}{childClassSelector}{childTagSelector}{eq}"
    End Function

    ''' <summary>
    ''' 多值搜索支持 - 支持半角逗号、全角逗号、竖线分割的搜索
    ''' </summary>
    Private Function BuildMultiSelector(mode As Integer, base As String, b2 As String, eq As String, tr As String, td As String, searchText As String, logic As String) As String
        ' 分割搜索词：按半角逗号、全角逗号和竖线分割
        Dim searchArr = searchText.Split({","c, "，"c, "|"c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(t) t.Trim().Replace("'", "\'")).Where(Function(t) Not String.IsNullOrEmpty(t)).Distinct().ToList()

        ' 如果没有多个搜索词，使用单个搜索词
        If searchArr.Count <= 1 Then
            ' A single remaining term, for example from "A,A", builds the same selector as the
            ' non-multi path.
            Dim singleCont = If(searchArr.Count = 0, "", $":contains('{searchArr(0)}')")
            ' rawText is passed through unsplit; only mode 31 reads it.
            Return RouteByTemplate(mode, base, b2, eq, singleCont, tr, td, searchText)
        End If

        ' 多个搜索词时，根据逻辑生成不同的选择器
        If logic.ToUpper() = "AND" Then
            ' AND逻辑：元素必须包含所有搜索词（链式contains）
            Dim combinedCont = String.Join("", searchArr.Select(Function(t) $":contains('{t}')"))
            ' The chained :contains('A'):contains('B') requires one element to contain every term.
            Return RouteByTemplate(mode, base, b2, eq, combinedCont, tr, td, searchText)
        Else
            ' OR逻辑：元素包含任意一个搜索词（多选择器）
            Dim selectors = searchArr.Select(Function(text) RouteByTemplate(mode, base, b2, eq, $":contains('{text}')", tr, td, searchText))
            ' Each term runs through its own template and the results are comma-joined. Any :eq
            ' index therefore picks within each term's matches, not within the combined set.
            Return String.Join(", ", selectors)
        End If
    End Function

    ''' <summary>
    ''' 【新增】通用表格列数查询函数
    ''' 根据表头文本查询对应的列号
    ''' </summary>
    Public Function GetColumnIndex(Optional tableSelector As String = "table[id][style]", Optional headerText As String = "") As Integer
        ' Returns the 1-based position of the first header cell whose trimmed text contains
        ' headerText, case-sensitively. Headers come from the first thead row, or from the first
        ' tbody row when there is no thead. With headers "No.", "Order Date" and "Ship Date",
        ' searching "Date" gives 2. Position counts cells, not colspan. Empty arguments, a missing
        ' table or no match give 0.
        Try
            If String.IsNullOrEmpty(tableSelector) OrElse String.IsNullOrEmpty(headerText) Then
                Return 0
            End If

            Dim jsTable As String = tableSelector.Replace("'", "\'")
            Dim jsSearchText As String = JsonConvert.ToString(headerText)

            Dim js As String = $"(function(){{ var table=document.querySelector('{jsTable}'); if(!table) return 0; var headers=table.querySelectorAll('thead tr:first-child th, thead tr:first-child td'); if(headers.length===0){{ headers=table.querySelectorAll('tbody tr:first-child th, tbody tr:first-child td'); }} for(var i=0;i<headers.length;i++){{ var text=(headers[i].textContent||'').trim(); if(text.indexOf({jsSearchText})!==-1) return i+1; }} return 0; }})()"

            Dim result As String = ExecuteJS(js)
            Dim colIndex As Integer = 0
            ' A non-numeric script result leaves colIndex at 0, the same as "not found".
            Integer.TryParse(result, colIndex)
            Return colIndex
        Catch ex As Exception
            Log("[Phase2a-Catch] " & ex.GetType().Name & ": " & ex.Message)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' 【新增】检测是否包含jQuery选择器特殊语法
    ''' </summary>
    Public Function IsJQuerySelector(selector As String) As Boolean
        ' Returns True as soon as any pattern matches, or when the selector contains a comma.
        ' Patterns ending in $ match only at the end of the selector, and (?!-) keeps :first-child
        ' or :last-of-type from counting. :has( and :not( are flagged even though they also exist
        ' in CSS.
        If String.IsNullOrEmpty(selector) Then Return False

        ' 检测jQuery特有语法：:contains(), :eq(), :first, :last, :even, :odd等
        ' 检测方法：含有'$'前缀，或含有逗号（jQuery风格的多选择器）
        Dim jqueryPatterns As String() = {
        "^\$",                    ' 开头为$
        ":contains\(",           ' jQuery文本包含伪类
        ":eq\(",                 ' jQuery索引伪类
        ":gt\(",                 ' jQuery大于
        ":lt\(",                 ' jQuery小于
        ":first(?!-)",           ' jQuery第一个
        ":last(?!-)",            ' jQuery最后一个
        ":even(?!-)",            ' jQuery偶数
        ":odd(?!-)",             ' jQuery奇数
        ":has\(",                ' jQuery包含子元素
        ":visible(?!-)",         ' jQuery可见
        ":hidden(?!-)",          ' jQuery隐藏
        ":input$",               ' jQuery输入元素
        ":button$",              ' jQuery按钮
        ":checkbox$",            ' jQuery复选框
        ":radio$",               ' jQuery单选框
        ":submit$",              ' jQuery提交按钮
        ":file$",                ' jQuery文件输入
        ":text$",                ' jQuery文本输入
        ":password$",            ' jQuery密码框
        ":header$",              ' jQuery标题（h1-h6）
        ":parent$",              ' jQuery有子元素
        ":animated$",            ' jQuery正在动画
        ":selected$",            ' jQuery选中选项
        ":not\("                 ' jQuery否定伪类
    }

        ' Patterns are tested in array order with the first hit returning, so the order affects
        ' only speed, not the result.
        For Each pattern As String In jqueryPatterns
            If System.Text.RegularExpressions.Regex.IsMatch(selector, pattern) Then
                Return True
            End If
        Next

        ' 检测逗号：jQuery多选择器标志
        If selector.Contains(",") AndAlso selector.Split(","c).Length > 1 Then
            ' Any comma counts, including one inside an attribute value such as [title*='a,b'].
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' 规范化选择器，自动检测和转换前缀
    ''' 例如：193.html → #193.html, 或 abc → #abc
    ''' 已有前缀前的保持不变
    ''' </summary>
    Public Function NormalizeSelector(Optional selector As String = "当前", Optional 标准化id选择器 As String = "") As String
        ' The check runs before trimming, so "当前" with surrounding spaces is not read as the
        ' current element. Because VB's = treats Nothing as equal to "", a Nothing selector also
        ' takes this branch. It yields the id or path of LastFoundElement when that is an
        ' SWWebElement, and "" otherwise.
        If selector = "当前" OrElse selector = "" Then
            ' 使用当前焦点元素
            If LastFoundElement IsNot Nothing Then
                Dim swwe = TryCast(LastFoundElement, SWWebElement)
                If swwe IsNot Nothing Then
                    Return swwe.GetIdOrPath()
                End If
            End If
            ' No usable current element gives "", not an exception.
            Return ""
        End If

        ' 移除前后空格
        selector = selector.Trim()

        ' 检查是否已有前缀
        If selector.StartsWith("#") OrElse selector.StartsWith(".") OrElse selector.StartsWith("[") OrElse selector.StartsWith(">") Then
            ' 已有前缀，保持不变
            Return selector
        End If

        ' 没有前缀，根据内容自动添加 #
        ' 规则：
        ' - 如果有空格或结构特征 → 保持不变（不是普通ID）
        ' - 否则 → #字符串

        If selector.Contains(" ") OrElse selector.Contains(">") OrElse selector.Contains("+") OrElse selector.Contains("~") Then
            ' 包含结构符号，说明是复合选择器，保持不变
            Return selector
        End If

        ' 简单选择器，添加 # 前缀
        Return "#" & selector
    End Function
    ''' <summary>
    ''' 【通用型-返回BaseSelector】根据searchText查找第一个匹配的baseSelector元素
    ''' 在baseSelector对应的所有元素中搜索，遍历每个元素的内部所有文本（input的value和textContent）
    ''' 返回遇到的第一个满足searchText条件的元素对应的baseSelector生成的选择器路径
    ''' 搜索策略按优先级：
    '''   1. 元素自身的value或textContent包含searchText（最相关）
    '''   2. 元素内部子元素的value包含searchText（input值，貌似最不相关但常见）
    ''' 适用于需要返回baseSelector对应的直接祖先元素的场景
    ''' </summary>
    ''' <param name="baseSelector">用于定位搜索范围的基础选择器（通过它获取所有候选元素）</param>
    ''' <param name="searchText">搜索文本，可以是input的值或元素的文本内容；为空时搜索所有元素</param>
    ''' <param name="returnIdOnly">是否只返回ID（不含#前缀）；false返回完整选择器路径，true只返回id</param>
    ''' <param name="返回baseSelector对应元素">可选参数，保留用于向后兼容（当前未使用）</param>
    ''' <returns>第一个匹配元素的baseSelector路径或ID；如果找不到返回Nothing</returns>
    ''' <example>
    ''' ' 根据id="table1"内入库日期为2025-6-29的input，返回对应的<abbr>元素选择器
    ''' Dim selector = FindSelectorBaseByText(baseSelector:="abbr[pattern]", searchText:="2025-6-29", returnIdOnly:=False)
    ''' 
    ''' ' 只返回ID
    ''' Dim id = FindSelectorBaseByText(baseSelector:="tr", searchText:="admin", returnIdOnly:=True)
    ''' </example>
    Public Function FindSelectorBaseByText(baseSelector As String, Optional searchText As String = "", Optional returnIdOnly As Boolean = False, Optional 返回baseSelector对应元素 As String = "") As String
        ' Blank searchText becomes the "*" sentinel, which returns the first candidate's path; a
        ' literal search for "*" behaves the same way.
        If String.IsNullOrWhiteSpace(baseSelector) Then Return Nothing

        ' 转义searchText中的特殊字符
        Dim jsSearch As String = JsonConvert.ToString(If(String.IsNullOrWhiteSpace(searchText), "*", searchText))

        ' Candidates come from jQuery when the page has it, so jQuery pseudo-selectors work, and
        ' from querySelectorAll otherwise. Matching is case-insensitive in document order: first
        ' the candidate's own value plus textContent, then the values of its input, textarea or
        ' select descendants. The path walks up from the element using the tag plus
        ' :nth-of-type(n) when n > 1 and stops at the first ancestor with an id, for example
        ' "div#main > table > tbody > tr:nth-of-type(3)". With idOnly and an id, it returns '#id'
        ' instead.
        Dim js As String = $"(function(){{ function generateSelectorPath(el,idOnly){{ if(!(el instanceof Element)) return null; if(idOnly&&el.id) return '#'+el.id; const path=[]; while(el.nodeType===Node.ELEMENT_NODE){{ let selector=el.nodeName.toLowerCase(); if(el.id){{ selector+='#'+CSS.escape(el.id); path.unshift(selector); break; }} let sibling=el,nth=1; while(sibling=sibling.previousElementSibling) if(sibling.nodeName.toLowerCase()===selector) nth++; if(nth!==1) selector+=':nth-of-type('+nth+')'; path.unshift(selector); el=el.parentNode; }} return path.join(' > '); }} const baseSelector={JsonConvert.ToString(baseSelector)}; const searchText={jsSearch}.toLowerCase(); const candidates=(typeof $!=='undefined'&&$.fn&&$.fn.jquery) ? $(baseSelector) : document.querySelectorAll(baseSelector); if(!candidates||candidates.length===0) return null; if(searchText==='*') return generateSelectorPath(candidates[0],{returnIdOnly.ToString().ToLower()}); for(let i=0;i<candidates.length;i++){{ const c=candidates[i]; const selfText=(c.value!==undefined?c.value:'')+(c.textContent||''); if(selfText.toLowerCase().includes(searchText)) return generateSelectorPath(c,{returnIdOnly.ToString().ToLower()}); let found=false; c.querySelectorAll('input,textarea,select').forEach(function(inp){{ if(inp.value&&inp.value.toLowerCase().includes(searchText)) found=true; }}); if(found) return generateSelectorPath(c,{returnIdOnly.ToString().ToLower()}); if(c.textContent&&c.textContent.toLowerCase().includes(searchText)) return generateSelectorPath(c,{returnIdOnly.ToString().ToLower()}); }} return null; }})()"

        Try
            Dim result As Object = ExecuteJS(js)
            ' Empty or whitespace results count as not found and fall through to Nothing.
            If result IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(result.ToString()) Then
                Dim r As String = result.ToString()
                ' Only the '#' form is stripped; in id-only mode, an element without an id still
                ' returns its full path.
                If returnIdOnly AndAlso r.StartsWith("#") Then r = r.Substring(1)
                Return r
            End If
        Catch ex As Exception
            Log("[Phase2a-Catch] " & ex.GetType().Name & ": " & ex.Message)
        End Try

        Return Nothing
    End Function


    ''' <summary>
    ''' 【通用型-返回多个BaseSelector】根据searchText查找所有匹配的baseSelector元素
    ''' 在baseSelector对应的所有元素中搜索，遍历每个元素的内部所有文本（input的value和textContent）
    ''' 返回所有满足searchText条件的元素对应的baseSelector生成的选择器路径
    ''' 搜索策略按优先级：
    '''   1. 元素自身的value或innerText包含searchText（最相关）
    '''   2. 元素内部子元素的value包含searchText（input值，貌似最不相关但常见）
    ''' 适用于需要返回所有符合条件的<abbr>等直接祖先元素的场景
    ''' </summary>
    ''' <param name="baseSelector">用于定位搜索范围的基础选择器（通过它获取所有候选元素）</param>
    ''' <param name="searchText">搜索文本，可以是input的值或元素的文本内容</param>
    ''' <param name="returnIdOnly">是否只返回ID（不含#前缀）；false返回完整选择器路径，true只返回id</param>
    ''' <param name="maxResults">最多返回的结果数（0表示无限制）</param>
    ''' <param name="返回baseSelector对应元素">可选参数，保留用于向后兼容（当前未使用）</param>
    ''' <returns>所有匹配元素的baseSelector路径数组或ID数组</returns>
    ''' <example>
    ''' ' 返回所有table的，内入库日期为2025-6-29的input，对应的<abbr>元素选择器
    ''' Dim selectors = FindSelectorsBaseByText(baseSelector:="abbr[pattern]", searchText:="2025-6-29", returnIdOnly:=False)
    ''' 
    ''' ' 最多只返回3个根据文本找到的选择器排列
    ''' Dim selectors3 = FindSelectorsBaseByText(baseSelector:=".row", searchText:="admin", returnIdOnly:=True, maxResults:=3, 返回baseSelector对应元素:="0")
    ''' </example>
    Public Function FindSelectorsBaseByText(baseSelector As String, searchText As String, Optional returnIdOnly As Boolean = False, Optional maxResults As Integer = 0, Optional 返回baseSelector对应元素 As String = "") As String()
        ' Same search as FindSelectorBaseByText, but it collects every match. The first check uses
        ' innerText, the rendered text, rather than textContent. A Set keeps an element from being
        ' listed twice, and blank text returns every candidate.
        If String.IsNullOrWhiteSpace(baseSelector) Then Return {}

        ' 转义searchText中的特殊字符
        Dim jsSearch As String = JsonConvert.ToString(If(String.IsNullOrWhiteSpace(searchText), "*", searchText))

        ' Paths are joined with '\n' because a selector path contains no line breaks, so the VB
        ' side can split them back apart.
        Dim js As String = $"(function(){{ function generateSelectorPath(el,idOnly){{ if(!(el instanceof Element)) return null; if(idOnly&&el.id) return '#'+el.id; const path=[]; while(el.nodeType===Node.ELEMENT_NODE){{ let selector=el.nodeName.toLowerCase(); if(el.id){{ selector+='#'+CSS.escape(el.id); path.unshift(selector); break; }} let sibling=el,nth=1; while(sibling=sibling.previousElementSibling) if(sibling.nodeName.toLowerCase()===selector) nth++; if(nth!==1) selector+=':nth-of-type('+nth+')'; path.unshift(selector); el=el.parentNode; }} return path.join(' > '); }} const baseSelector={JsonConvert.ToString(baseSelector)}; const searchText={jsSearch}.toLowerCase(); const candidates=(typeof $!=='undefined'&&$.fn&&$.fn.jquery) ? $(baseSelector) : document.querySelectorAll(baseSelector); if(!candidates||candidates.length===0) return []; const matchedSelectors=[]; const seen=new Set(); if(searchText==='*'){{ for(let i=0;i<candidates.length;i++){{ const c=candidates[i]; if(!seen.has(c)){{ seen.add(c); matchedSelectors.push(generateSelectorPath(c,{returnIdOnly.ToString().ToLower()})); }} }} }} else {{ for(let i=0;i<candidates.length;i++){{ const c=candidates[i]; const selfText=(c.value!==undefined?c.value:'')+(c.innerText||''); if(selfText.toLowerCase().includes(searchText)){{ if(!seen.has(c)){{ seen.add(c); matchedSelectors.push(generateSelectorPath(c,{returnIdOnly.ToString().ToLower()})); }} continue; }} let found=false; c.querySelectorAll('input,textarea,select').forEach(function(inp){{ if(inp.value&&inp.value.toLowerCase().includes(searchText)) found=true; }}); if(found){{ if(!seen.has(c)){{ seen.add(c); matchedSelectors.push(generateSelectorPath(c,{returnIdOnly.ToString().ToLower()})); }} continue; }} if(c.textContent&&c.textContent.toLowerCase().includes(searchText)){{ if(!seen.has(c)){{ seen.add(c); matchedSelectors.push(generateSelectorPath(c,{returnIdOnly.ToString().ToLower()})); }} }} }} }} return matchedSelectors.join('\n'); }})()"

        Try
            Dim result As String = ExecuteJS(js)

            Dim selectors As List(Of String) = New List(Of String)()
            If Not String.IsNullOrEmpty(result) Then
                ' Splitting on CR and LF separately with RemoveEmptyEntries handles both "\n" and
                ' "\r\n" separators.
                selectors = result.Split(New String() {vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries).ToList()

                ' 如果只返回ID，需要处理
                If returnIdOnly Then
                    selectors = selectors.Select(Function(s) If(s.StartsWith("#"), s.Substring(1), s)).ToList()
                End If
                ' 限制返回数量
                If maxResults > 0 Then
                    ' The limit is applied after id stripping, in document order. Zero or a
                    ' negative maxResults means no limit.
                    selectors = selectors.Take(maxResults).ToList()
                End If
            End If

            Return selectors.ToArray()

        Catch ex As Exception
            Log("[Phase2a-Catch] " & ex.GetType().Name & ": " & ex.Message)
            Return {}
        End Try
    End Function


    ''' <summary>
    ''' 【通用型-返回searchText】根据searchText查找第一个匹配的baseSelector元素，返回该元素本身对应的searchText生成的选择器
    ''' 在baseSelector对应的所有元素中搜索，返回第一个包含searchText的元素
    ''' 适用于需要返回searchText对应的具体元素或直接子孙元素的场景
    ''' 
    ''' 智能匹配策略（按优先级降序）：
    '''   1. 完全匹配：元素文本 === searchText（得分 100）
    '''   2. 前缀匹配：元素文本以 searchText 开头（得分 80）
    '''   3. 后缀匹配：元素文本以 searchText 结尾（得分 70）
    '''   4. 包含匹配：元素文本包含 searchText（得分 60）
    '''   5. 元素自身文本包含searchText（得分由精确度决定）
    '''   6. 元素内部input的value包含searchText（得分由精确度决定）
    '''   7. 元素内所有子元素的文本包含searchText（得分由精确度决定）
    ''' 注：编号越小、匹配越精确的结果优先返回
    ''' </summary>
    ''' <param name="baseSelector">用于定位搜索范围的基础选择器（通过它获取所有候选元素）</param>
    ''' <param name="searchText">搜索文本，会搜索所有元素的textContent、input的value，支持多种匹配方式；为空时无法使用</param>
    ''' <param name="returnIdOnly">是否只返回ID（不含#前缀）；false返回完整选择器路径，true只返回id</param>
    ''' <returns>匹配元素本身的选择器路径或ID；如果找不到返回Nothing</returns>
    ''' <example>
    ''' ' 根据id="table1"内入库日期为2025-6-29的input，返回对应的<abbr>元素选择器
    ''' Dim selector = FindSelectorSearchByText(baseSelector:="abbr[pattern]", searchText:="2025-6-29")
    ''' 
    ''' ' 根据div内的文本找span元素，只返回ID
    ''' Dim id = FindSelectorSearchByText(baseSelector:=".container", searchText:="admin", returnIdOnly:=True)
    ''' 
    ''' ' 支持前缀/后缀/包含匹配，优先完全匹配
    ''' ' 在 <label>保湿、美白产品</label> 搜索 "保湿" 会优先匹配文本开头的label
    ''' </example>
    Public Function FindSelectorSearchByText(baseSelector As String, searchText As String, Optional returnIdOnly As Boolean = False, Optional 返回searchText对应元素 As String = "") As String
        ' Blank text becomes "*" but is not special-cased in this script, so it searches for a
        ' literal asterisk. Text is compared after collapsing whitespace, including non-breaking
        ' spaces, and lowercasing.
        If String.IsNullOrWhiteSpace(baseSelector) Then Return Nothing

        ' 转义searchText中的特殊字符
        Dim jsSearch As String = JsonConvert.ToString(If(String.IsNullOrWhiteSpace(searchText), "*", searchText))

        ' 生成选择器路径的脚本
        Dim js As String = $"(function(){{ const baseSelector={JsonConvert.ToString(baseSelector)}; const searchText={jsSearch}; function generatePath(el,idOnly){{ if(!el) return null; if(idOnly&&el.id) return '#'+el.id; const path=[]; while(el&&el.nodeType===1){{ let selector=el.tagName.toLowerCase(); if(el.id){{ selector+='#'+CSS.escape(el.id); path.unshift(selector); break; }} let sibling=el,sameTagCount=1; while(sibling=sibling.previousElementSibling) if(sibling.tagName===el.tagName) sameTagCount++; if(sameTagCount>1) selector+=':nth-of-type('+sameTagCount+')'; path.unshift(selector); el=el.parentElement; }} return path.join(' > '); }} function normalizeText(text){{ return (text||'').toString().replace(/[\s\u00A0]+/g,' ').trim().toLowerCase(); }} try{{ const normalizedSearchText=normalizeText(searchText); if(window.jQuery){{ try{{ const escapedText=searchText.replace(/[\\'""]/g,'\\$&'); const selector=baseSelector+':contains(\""'+escapedText+'\"")'; const $result=$(selector); if($result.length>0){{ let bestMatch=$result[0]; let bestScore=0; $result.each(function(){{ const text=normalizeText($(this).text()); let score=0; if(text===normalizedSearchText) score=100; else if(text.startsWith(normalizedSearchText)) score=80; else if(text.endsWith(normalizedSearchText)) score=70; else if(text.includes(normalizedSearchText)) score=60; if(score>bestScore){{ bestScore=score; bestMatch=this; }} }}); if(bestScore>=50) return generatePath(bestMatch,{returnIdOnly.ToString().ToLower()}); }} }}catch(e){{ }} }} const elements=document.querySelectorAll(baseSelector); for(let i=0;i<elements.length;i++){{ const el=elements[i]; const text=normalizeText(el.textContent); if(text===normalizedSearchText) return generatePath(el,{returnIdOnly.ToString().ToLower()}); }} for(let i=0;i<elements.length;i++){{ const el=elements[i]; const text=normalizeText(el.textContent); if(text.includes(normalizedSearchText)) return generatePath(el,{returnIdOnly.ToString().ToLower()}); }} for(let i=0;i<elements.length;i++){{ const el=elements[i]; if(el.value!==undefined&&el.value!==null){{ const value=normalizeText(el.value); if(value.includes(normalizedSearchText)) return generatePath(el,{returnIdOnly.ToString().ToLower()}); }} const inputs=el.querySelectorAll('input,textarea,select'); for(let j=0;j<inputs.length;j++){{ if(inputs[j].value){{ const value=normalizeText(inputs[j].value); if(value.includes(normalizedSearchText)) return generatePath(el,{returnIdOnly.ToString().ToLower()}); }} }} }} return null; }}catch(error){{ return null; }} }})()"

        Try
            Dim result As Object = ExecuteJS(js)
            If result IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(result.ToString()) Then
                Dim r As String = result.ToString()
                ' As with the other finders, '#' is removed only from id results; a path is
                ' returned unchanged.
                If returnIdOnly AndAlso r.StartsWith("#") Then r = r.Substring(1)
                Return r
            End If
        Catch ex As Exception
            Log("[Phase2a-Catch] " & ex.GetType().Name & ": " & ex.Message)
        End Try

        ' Script errors return null inside the page, and exceptions here are logged; both end as
        ' Nothing.
        Return Nothing
    End Function


End Class
End Namespace
