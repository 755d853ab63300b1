' Drives the paging controls of table lists on the tax pages by running small scripts in the page
' and reading their string results. A tab key is resolved to an entry of _taxPayTabMap, whose
' element 4 is used as the pagination container selector and element 2 as the table selector.
' SubPageTaxAction reads the current page info, turns the requested action into a canonical
' keyword, and records a list fingerprint before clicking, so that WaitListReady can tell when new
' rows have arrived. The page-size functions come in two forms: the tax-tab pair works inside a
' resolved tab, and SubPageSetSize and SubPageSetSizeByIndex take any container and poll until the
' size changes. Most in-page scripts report "1" for clicked, "2" for already in the wanted state
' and "0" for not found.
Option Explicit On
Option Strict On
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Net.Http
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Text.RegularExpressions
Imports System.Data
Imports Microsoft.VisualBasic.Strings
Imports Microsoft.Web.WebView2.WinForms
Imports System.ComponentModel
Imports System.Drawing
Imports System.Linq
Imports System.Windows.Forms
Imports System.IO.Ports
Imports Microsoft.Web.WebView2.Core
Imports VelreDex.CDPWebSocket.WebWeChatSend.WebWeChatSendClass
Imports Microsoft.VisualBasic
Imports System.Web
Imports System.Data.OleDb
Imports WebSocket4Net
Imports VelreDex.CDPWebSocket.InternalUtil
Imports System.Collections.Concurrent
Imports MySql.Data.MySqlClient
Imports System.Security.Cryptography
Imports System.Management

Namespace CDPWebSocket
    Partial Public Class CDPWebSocket
        Implements ICDPWebSocket

#Region "税务页面相关"

        '=== 表格 selector ===

        Public Function SubPageInfoTax(Optional tabKey As String = "当前", Optional 返数组_0总记录数1当前页码2每页条数3总页数4最大每页条数5当前实际条数 As String = "") As Integer() Implements ICDPWebSocket.SubPageInfoTax
            ' The tab key is trimmed and lower-cased before resolution, and a Nothing key is
            ' treated as empty, so "当前", " 当前 " and Nothing all go through the same lookup.
            Try
                Dim tabId As String = ResolveTaxPayTabId(If(tabKey, "").Trim().ToLower())
                ' An empty id and an id missing from the map are both rejected here, before the
                ' map is indexed, so a bad key never throws a KeyNotFoundException.
                If tabId = "" OrElse Not _taxPayTabMap.ContainsKey(tabId) Then
                    DebugLog(String.Format("[SubPageInfoTax] 无法解析标签: {0}", tabKey))
                    ' Fallback page info follows the order named by the second parameter: 0
                    ' records, page 1, 10 per page, 1 total page, 0 maximum page size and 0 rows
                    ' on the page.
                    Return New Integer() {0, 1, 10, 1, 0, 0}
                End If
                ' Pagination selector first, then table selector, as ReadPageInfo takes them.
                Return ReadPageInfo(_taxPayTabMap(tabId)(4), _taxPayTabMap(tabId)(2))
            Catch ex As Exception
                DebugLog(String.Format("[SubPageInfoTax] 异常: {0}", ex.Message))
                ' Any exception gives the same fallback array, so callers can index elements 1 and
                ' 3 without a length check.
                Return New Integer() {0, 1, 10, 1, 0, 0}
            End Try
        End Function

        ''' <summary>
        ''' Clicks the numbered page button through ClickPageNumberJs and treats only "1" as
        ''' success. A "2" (button disabled or already active), "0" (no button with that number is
        ''' rendered) and "-1" (script error) all return False.
        ''' </summary>
        Private Function ClickTaxPageButton(paginationSelector As String, pageNum As Integer, wait As Boolean) As Boolean
            Try
                Dim ret As String = ClickPageNumberJs(paginationSelector, pageNum)
                If ret = "1" Then
                    ' With wait set, control returns after the page's network activity settles.
                    ' SubPageTaxAction passes False here and waits through WaitListReady instead.
                    If wait Then WaitForNetworkIdle(15.0F, 500, 200)
                    Return True
                End If
                DebugLog(String.Format("[ClickTaxPageButton] 第{0}页按钮不可用 ret={1}", pageNum, ret))
                Return False
            Catch ex As Exception
                DebugLog(String.Format("[ClickTaxPageButton] 异常: {0}", ex.Message))
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Clicks a navigation button in the pagination container identified by a class name such
        ''' as "page-first" or "page-next". Only a "1" from ClickNavButtonJs counts as success, and
        ''' a failed click is not logged, because callers may try a numbered button next.
        ''' </summary>
        Private Function ClickTaxNavButton(paginationSelector As String, navClass As String, wait As Boolean) As Boolean
            Try
                Dim ret As String = ClickNavButtonJs(paginationSelector, navClass)
                If ret = "1" Then
                    If wait Then WaitForNetworkIdle(15.0F, 500, 200)
                    Return True
                End If
                Return False
            Catch ex As Exception
                DebugLog(String.Format("[ClickTaxNavButton] 异常: {0}", ex.Message))
                Return False
            End Try
        End Function

        ''' <summary>
        ''' The tabKey is passed on unchanged to SubPageInfoTax, which resolves it again, so both
        ''' calls see the same tab.
        ''' </summary>
        Public Function SubPageTaxAction(Optional action As String = "first", Optional tabKey As String = "当前", Optional pageNum As Integer = 1, Optional wait As Boolean = True) As Boolean Implements ICDPWebSocket.SubPageTaxAction
            Try
                action = If(action, "").Trim().ToLower()
                Dim tabId As String = ResolveTaxPayTabId(If(tabKey, "").Trim().ToLower())
                If tabId = "" OrElse Not _taxPayTabMap.ContainsKey(tabId) Then
                    DebugLog(String.Format("[SubPageTaxAction] 无法解析标签: {0}", tabKey))
                    Return False
                End If
                Dim paginationSel As String = _taxPayTabMap(tabId)(4)
                Dim tableSel As String = _taxPayTabMap(tabId)(2)
                ' Current page and total pages are read before any click. Every branch below
                ' compares against this snapshot, and prev/next derive their expected page from
                ' it.
                Dim info As Integer() = SubPageInfoTax(tabKey, "")
                Dim currentPage As Integer = info(1)
                Dim totalPages As Integer = info(3)

                ' The keyword tests run in this order and the first match wins. For example,
                ' "跳到首页" contains 首 and becomes "first", not "goto", and "下一页" becomes "next".
                ' Input matching no keyword falls through unchanged to the Select and is logged as
                ' unknown.
                If action.Contains("首") OrElse action = "first" Then
                    action = "first"
                ElseIf action.Contains("末") OrElse action.Contains("尾") OrElse action = "last" Then
                    action = "last"
                ElseIf action.Contains("上") OrElse action.Contains("前") OrElse action = "prev" Then
                    action = "prev"
                ElseIf action.Contains("下") OrElse action.Contains("后") OrElse action = "next" Then
                    action = "next"
                ElseIf action.Contains("跳") OrElse action = "goto" Then
                    action = "goto"
                ElseIf action.Contains("每页") OrElse action.Contains("条数") OrElse action = "setsize" Then
                    action = "setsize"
                ElseIf action.Contains("索引") OrElse action = "setindex" Then
                    action = "setindex"
                End If

                Select Case action
                    Case "first"
                        ' Already on page 1 counts as success without clicking or waiting.
                        If currentPage = 1 Then Return True
                        ' The fingerprint is taken before the click, so WaitListReady can compare
                        ' the list after the page changes with the list shown now.
                        Dim fingerprint As String = ReadListFingerprint(tableSel, paginationSel)
                        ' The nav button is tried first, and the numbered button for page 1 is the
                        ' fallback. OrElse skips the second click when the first succeeds.
                        If ClickTaxNavButton(paginationSel, "page-first", False) OrElse ClickTaxPageButton(paginationSel, 1, False) Then
                            If wait Then
                                Return WaitListReady(1, paginationSel, tableSel, 20.0F, 600, fingerprint)
                            End If
                            Return True
                        End If
                        Return False

                    Case "last"
                        ' When the total is known and the current page is already at or past it,
                        ' nothing is clicked. An unknown total (0) fails instead, since there is
                        ' no page number to fall back to or to wait for.
                        If totalPages > 0 AndAlso currentPage >= totalPages Then Return True
                        If totalPages < 1 Then Return False
                        Dim fingerprint As String = ReadListFingerprint(tableSel, paginationSel)
                        ' The fallback numbered button works only if the pagination renders a
                        ' button for the last page number.
                        If ClickTaxNavButton(paginationSel, "page-last", False) OrElse ClickTaxPageButton(paginationSel, totalPages, False) Then
                            If wait Then
                                Return WaitListReady(totalPages, paginationSel, tableSel, 20.0F, 600, fingerprint)
                            End If
                            Return True
                        End If
                        Return False

                    Case "prev"
                        ' Moving back from page 1 is reported as a failure rather than a no-op,
                        ' unlike "first", which returns True on page 1.
                        If currentPage <= 1 Then
                            DebugLog("SubPageTaxAction: 已在第一页")
                            Return False
                        End If
                        Dim fingerprint As String = ReadListFingerprint(tableSel, paginationSel)
                        ' Only the "page-pre" nav button is used; there is no numbered-button
                        ' fallback here.
                        If Not ClickTaxNavButton(paginationSel, "page-pre", False) Then Return False
                        If wait Then
                            ' The expected page is the snapshot page minus one. For example, from
                            ' page 4 WaitListReady waits for page 3 together with a changed
                            ' fingerprint.
                            Return WaitListReady(currentPage - 1, paginationSel, tableSel, 20.0F, 600, fingerprint)
                        End If
                        Return True

                    Case "next"
                        ' The end check applies only when the total is known. With totalPages 0
                        ' the click is still attempted.
                        If totalPages > 0 AndAlso currentPage >= totalPages Then
                            DebugLog("SubPageTaxAction: 已在最后一页")
                            Return False
                        End If
                        Dim fingerprint As String = ReadListFingerprint(tableSel, paginationSel)
                        ' Only the "page-next" nav button is used, with no numbered-button
                        ' fallback.
                        If Not ClickTaxNavButton(paginationSel, "page-next", False) Then Return False
                        If wait Then
                            Return WaitListReady(currentPage + 1, paginationSel, tableSel, 20.0F, 600, fingerprint)
                        End If
                        Return True

                    Case "goto"
                        ' pageNum is clamped into range. Trace: 0 becomes 1, and 9 with 5 total
                        ' pages becomes 5. With an unknown total (0) the upper clamp is skipped.
                        If pageNum < 1 Then pageNum = 1
                        If totalPages > 0 AndAlso pageNum > totalPages Then pageNum = totalPages
                        ' Reaching the current page after clamping is success without a click.
                        ' This also avoids ClickPageNumberJs returning "2" for the active button.
                        If pageNum = currentPage Then Return True
                        Dim fingerprint As String = ReadListFingerprint(tableSel, paginationSel)
                        ' Goto needs a numbered button with that exact text in the pagination.
                        ' Pages hidden behind an ellipsis cannot be reached this way.
                        If Not ClickTaxPageButton(paginationSel, pageNum, False) Then Return False
                        If wait Then
                            Return WaitListReady(pageNum, paginationSel, tableSel, 20.0F, 600, fingerprint)
                        End If
                        Return True

                    Case "setsize"
                        ' In this branch pageNum carries the wanted page size, not a page number.
                        Dim ok As Boolean = SetTaxPageSize(paginationSel, pageNum, wait)
                        If ok AndAlso wait Then
                            ' A size change has no predictable target page and no fingerprint, so
                            ' 0 and an empty fingerprint are passed.
                            Return WaitListReady(0, paginationSel, tableSel, 20.0F, 600, "")
                        End If
                        Return ok

                    Case "setindex"
                        ' Here pageNum is a 1-based option index into the size dropdown, and the
                        ' script clamps it.
                        Dim ok As Boolean = SetTaxPageSizeByIndex(paginationSel, pageNum, wait)
                        If ok AndAlso wait Then
                            Return WaitListReady(0, paginationSel, tableSel, 20.0F, 600, "")
                        End If
                        Return ok

                    Case Else
                        DebugLog(String.Format("[SubPageTaxAction] 未知操作: {0}", action))
                        Return False
                End Select
            Catch ex As Exception
                DebugLog(String.Format("[SubPageTaxAction] 异常: {0}", ex.Message))
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Builds and runs a script that chooses a size option in the tab's dropdown and clicks it.
        ''' The doubled braces in the template are literal braces for String.Format; {0} is the
        ''' container selector and {1} the target size.
        ''' </summary>
        Private Function SetTaxPageSize(paginationSelector As String, targetSize As Integer, wait As Boolean) As Boolean
            Try
                Dim js As String = String.Format("
                    (function() {{
                        var container = document.querySelector('{0}');
                        if (!container) return '0';

                        // 获取所有选项
                        var items = container.querySelectorAll('.dropdown-menu li a');
                        var options = [];
                        for (var i = 0; i < items.length; i++) {{
                            var val = parseInt((items[i].textContent || '').trim());
                            if (!isNaN(val) && val > 0) options.push({{val: val, el: items[i]}});
                        }}
                        if (options.length === 0) return '0';

                        // 精确匹配优先
                        var target = {1};
                        var best = null;
                        for (var j = 0; j < options.length; j++) {{
                            if (options[j].val === target) {{ best = options[j]; break; }}
                        }}
                        // 最近邻
                        if (!best) {{
                            var minDiff = Math.abs(options[0].val - target);
                            best = options[0];
                            for (var k = 1; k < options.length; k++) {{
                                var diff = Math.abs(options[k].val - target);
                                if (diff < minDiff) {{ minDiff = diff; best = options[k]; }}
                            }}
                        }}

                        // 如果当前已是该选项，无需点击
                        var sizeEl = container.querySelector('.page-size');
                        var currentSize = sizeEl ? parseInt((sizeEl.textContent || '').trim()) : 0;
                        if (currentSize === best.val) return '2';

                        // 点击下拉按钮展开
                        var toggle = container.querySelector('.dropdown-toggle');
                        if (toggle) toggle.click();

                        // 点击目标选项
                        best.el.click();
                        return '1';
                    }})()
                ", paginationSelector, targetSize)
                ' The in-page script picks the exact size if it is offered, else the nearest one,
                ' with ties kept on the earlier menu item. Trace with options 10, 20, 50: a target
                ' of 30 gives differences 20, 10, 20 and picks 20; a target of 15 gives 5, 5, 35
                ' and keeps 10.
                Dim ret As String = ExecuteScript(js, Nothing, 15000, False)
                ' "1" means an option was clicked, so the table reloads. The fixed 500 ms pause
                ' gives the reload a chance to start before the network-idle wait begins.
                If ret = "1" Then
                    If wait Then
                        Thread.Sleep(500)
                        WaitForNetworkIdle(15.0F, 500, 500)
                    End If
                    DebugLog(String.Format("[SetTaxPageSize] 已设置每页{0}条", targetSize))
                    Return True
                End If
                ' "2" means the .page-size text already equals the chosen option, so no click
                ' happened and there is nothing to wait for.
                If ret = "2" Then
                    DebugLog("[SetTaxPageSize] 当前已是目标条数")
                    Return True
                End If
                ' "0" (no container or no numeric options) and any other result end up here.
                DebugLog("[SetTaxPageSize] 设置失败")
                Return False
            Catch ex As Exception
                DebugLog(String.Format("[SetTaxPageSize] 异常: {0}", ex.Message))
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Picks a dropdown option by its 1-based position in menu order, not by value. The script
        ''' clamps the index. Trace with four items: 0 becomes the first item, 9 becomes the fourth.
        ''' </summary>
        Private Function SetTaxPageSizeByIndex(paginationSelector As String, optionIndex As Integer, wait As Boolean) As Boolean
            Try
                Dim js As String = String.Format("
                    (function() {{
                        var container = document.querySelector('{0}');
                        if (!container) return '0';
                        var items = container.querySelectorAll('.dropdown-menu li a');
                        if (items.length === 0) return '0';
                        var idx = {1} - 1;
                        if (idx < 0) idx = 0;
                        if (idx >= items.length) idx = items.length - 1;

                        // 当前已是该选项
                        var sizeEl = container.querySelector('.page-size');
                        var currentSize = sizeEl ? parseInt((sizeEl.textContent || '').trim()) : 0;
                        var targetVal = parseInt((items[idx].textContent || '').trim());
                        if (currentSize === targetVal) return '2';

                        var toggle = container.querySelector('.dropdown-toggle');
                        if (toggle) toggle.click();
                        items[idx].click();
                        return '1';
                    }})()
                ", paginationSelector, optionIndex)
                ' The "2" check compares the current .page-size number with the option's text, so
                ' re-selecting the size already shown causes no click and no reload.
                Dim ret As String = ExecuteScript(js, Nothing, 15000, False)
                If ret = "1" Then
                    If wait Then
                        Thread.Sleep(500)
                        WaitForNetworkIdle(15.0F, 500, 500)
                    End If
                    DebugLog(String.Format("[SetTaxPageSizeByIndex] 已设置第{0}个选项", optionIndex))
                    Return True
                End If
                If ret = "2" Then
                    DebugLog("[SetTaxPageSizeByIndex] 当前已是该选项")
                    Return True
                End If
                DebugLog("[SetTaxPageSizeByIndex] 设置失败")
                Return False
            Catch ex As Exception
                DebugLog(String.Format("[SetTaxPageSizeByIndex] 异常: {0}", ex.Message))
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Generic page-size setter for any pagination container. It lists the offered sizes,
        ''' chooses one by selectionMode and the min/max bounds, clicks it, and with wait polls
        ''' until the shown size matches and the list has refreshed.
        ''' </summary>
        Public Function SubPageSetSize(targetSize As Integer, Optional selectionMode As Integer = 0, Optional minSize As Integer = 0, Optional maxSize As Integer = 0, Optional containerSelector As String = ".fixed-table-pagination", Optional wait As Boolean = True) As Boolean Implements ICDPWebSocket.SubPageSetSize
            Try
                ' The container is checked first, so a missing pagination bar fails fast instead
                ' of running the later scripts.
                If Not ElementExists(containerSelector) Then
                    DebugLog(String.Format("SubPageSetSize: 分页容器未找到: {0}", containerSelector))
                    Return False
                End If
                ' The script reads both anchor and span items and strips every non-digit before
                ' parsing, so an item such as "50条/页" yields 50. Values are returned as a
                ' comma-joined string. The selector is embedded as a JSON string literal through
                ' JsonConvert.ToString.
                Dim listJs As String = "(function(){try{var c=document.querySelector(" & JsonConvert.ToString(containerSelector) & ");if(!c)return '';var items=c.querySelectorAll('.dropdown-menu li a,.dropdown-menu li span');var v=[];for(var i=0;i<items.length;i++){var n=parseInt((items[i].textContent||'').replace(/\D/g,''),10);if(!isNaN(n)&&n>0)v.push(n);}return v.join(',');}catch(e){return '';}})()"
                Dim raw As String = ExecuteScript(listJs, Nothing, 3000, False)
                If String.IsNullOrEmpty(raw) Then
                    DebugLog("SubPageSetSize: 未获取到分页选项")
                    Return False
                End If
                ' Sizes are sorted ascending. The min/max fallbacks below depend on this, and it
                ' decides ties in mode 0.
                Dim sizes As List(Of Integer) = raw.Split(New Char() {","c}).Select(Function(s) Integer.Parse(s.Trim())).Where(Function(x) x > 0).OrderBy(Function(x) x).ToList()
                If sizes.Count = 0 Then Return False

                Dim chosen As Integer = targetSize
                ' Mode 0 picks the exact or nearest size, and on a tie the smaller one, because
                ' OrderBy is stable over the ascending list. With 10, 20, 50 and a target of 35,
                ' both 20 and 50 are 15 away, so 20 wins. Mode 1 picks the largest size at or
                ' below the target, else the smallest. Mode 2 picks the smallest at or above it,
                ' else the largest. Any other mode keeps targetSize as is, and the click then
                ' succeeds only if that exact size is offered.
                Select Case selectionMode
                    Case 0
                        If sizes.Contains(targetSize) Then
                            chosen = targetSize
                        Else
                            chosen = sizes.OrderBy(Function(x) Math.Abs(x - targetSize)).First()
                        End If
                    Case 1
                        Dim lower As IEnumerable(Of Integer) = sizes.Where(Function(x) x <= targetSize)
                        chosen = If(lower.Any(), lower.Max(), sizes.Min())
                    Case 2
                        Dim upper As IEnumerable(Of Integer) = sizes.Where(Function(x) x >= targetSize)
                        chosen = If(upper.Any(), upper.Min(), sizes.Max())
                End Select
                ' The bounds are applied after the mode choice, and maxSize is applied last, so it
                ' wins when the two conflict. Trace with 10, 20, 50 and a target of 5: the choice
                ' is 10; minSize 15 raises it to 20; maxSize 15 then lowers it back to 10.
                If minSize > 0 AndAlso chosen < minSize Then
                    Dim aboveMin As IEnumerable(Of Integer) = sizes.Where(Function(x) x >= minSize)
                    chosen = If(aboveMin.Any(), aboveMin.Min(), sizes.Max())
                End If
                If maxSize > 0 AndAlso chosen > maxSize Then
                    Dim belowMax As IEnumerable(Of Integer) = sizes.Where(Function(x) x <= maxSize)
                    chosen = If(belowMax.Any(), belowMax.Max(), sizes.Min())
                End If

                ' Element 2 of the page info is compared with the chosen size; a match means
                ' nothing needs clicking.
                If SubPageInfo(containerSelector, "", SW_TRV_TABLE_SEL)(2) = chosen Then
                    DebugLog(String.Format("SubPageSetSize: 每页已是{0}条", chosen))
                    Return True
                End If
                ' The dropdown toggle is clicked only when the menu is hidden (offsetParent is
                ' null), so an open menu is not closed again before the option click.
                Dim clickJs As String = "(function(){try{var c=document.querySelector(" & JsonConvert.ToString(containerSelector) & ");if(!c)return '0';var items=c.querySelectorAll('.dropdown-menu li a,.dropdown-menu li span');var found=null;for(var i=0;i<items.length;i++){var n=parseInt((items[i].textContent||'').replace(/\D/g,''),10);if(n===" & chosen.ToString() & "){found=items[i];break;}}if(!found)return '0';var menu=found.closest('.dropdown-menu');if(menu&&menu.offsetParent===null){var tg=c.querySelector('.btn-group .dropdown-toggle,.dropdown-toggle');if(tg)tg.click();}found.click();return '1';}catch(e){return '-1';}})()"
                If ExecuteScript(clickJs, Nothing, 3000, False) <> "1" Then
                    DebugLog(String.Format("SubPageSetSize: 点击选项{0}失败", chosen))
                    Return False
                End If
                If wait Then
                    ' Polls every 200 ms for up to 8 seconds until the page info reports the
                    ' chosen size. Only after that is the list refresh checked.
                    Dim deadline As DateTime = DateTime.Now.AddSeconds(8)
                    Dim changed As Boolean = False
                    Do While DateTime.Now < deadline
                        If SubPageInfo(containerSelector, "", SW_TRV_TABLE_SEL)(2) = chosen Then
                            changed = True
                            Exit Do
                        End If
                        Thread.Sleep(200)
                    Loop
                    If Not changed Then
                        DebugLog("SubPageSetSize: page-size 未变化，点击未生效")
                        Return False
                    End If
                    ' A target page of 0 and an empty fingerprint tell WaitListReady there is no
                    ' specific page or previous list to compare against.
                    If Not WaitListReady(0, containerSelector, SW_TRV_TABLE_SEL, 20.0F, 600, "") Then
                        DebugLog("SubPageSetSize: 数据刷新校验未通过")
                        Return False
                    End If
                End If
                DebugLog(String.Format("SubPageSetSize: 已设置每页{0}条 (目标{1}, 模式{2})", chosen, targetSize, selectionMode))
                Return True
            Catch ex As Exception
                DebugLog(String.Format("SubPageSetSize 异常: {0}", ex.Message))
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Selects a size option by its 1-based position. Unlike SubPageSetSize, the position
        ''' refers to menu order as the script returns it, not to a sorted list.
        ''' </summary>
        Public Function SubPageSetSizeByIndex(optionIndex As Integer, Optional containerSelector As String = ".fixed-table-pagination", Optional autoAdjust As Boolean = True, Optional wait As Boolean = True) As Boolean Implements ICDPWebSocket.SubPageSetSizeByIndex
            Try
                If Not ElementExists(containerSelector) Then
                    DebugLog(String.Format("SubPageSetSizeByIndex: 分页容器未找到: {0}", containerSelector))
                    Return False
                End If
                ' The script returns the numeric sizes as a JSON array, or "[]" when the container
                ' is missing or the script fails.
                Dim listJs As String = "(function(){try{var c=document.querySelector(" & JsonConvert.ToString(containerSelector) & ");if(!c)return '[]';var items=c.querySelectorAll('.dropdown-menu li a,.dropdown-menu li span');var arr=[];for(var i=0;i<items.length;i++){var n=parseInt((items[i].textContent||'').replace(/\D/g,''),10);if(!isNaN(n)&&n>0)arr.push(n);}return JSON.stringify(arr);}catch(e){return '[]';}})()"
                Dim raw As String = ExecuteScript(listJs, Nothing, 3000, False)
                If String.IsNullOrEmpty(raw) OrElse raw = "[]" Then
                    DebugLog("SubPageSetSizeByIndex: 未获取到分页选项")
                    Return False
                End If
                Dim sizes As List(Of Integer) = JsonConvert.DeserializeObject(Of List(Of Integer))(raw)
                If sizes Is Nothing OrElse sizes.Count = 0 Then Return False

                ' With autoAdjust an out-of-range index is clamped; without it the call fails.
                ' Trace with four options: an optionIndex of 6 gives idx 5, which is clamped to 3,
                ' the fourth option.
                Dim idx As Integer = optionIndex - 1
                Dim maxIdx As Integer = sizes.Count - 1
                If idx < 0 OrElse idx > maxIdx Then
                    If autoAdjust Then
                        If idx < 0 Then idx = 0
                        If idx > maxIdx Then idx = maxIdx
                        DebugLog(String.Format("SubPageSetSizeByIndex: 索引{0}越界，自动调整到第{1}档", optionIndex, idx + 1))
                    Else
                        DebugLog(String.Format("SubPageSetSizeByIndex: 索引{0}超出范围(1-{1})", optionIndex, sizes.Count))
                        Return False
                    End If
                End If
                Dim size As Integer = sizes(idx)
                ' Element 2 of the page info equal to the target size means it is already
                ' selected, and no click is made.
                If SubPageInfo(containerSelector, "", SW_TRV_TABLE_SEL)(2) = size Then
                    DebugLog(String.Format("SubPageSetSizeByIndex: 每页已是{0}条（第{1}档）", size, idx + 1))
                    Return True
                End If
                ' Clicks the first item whose digits equal the target size, opening the dropdown
                ' first if its menu is hidden.
                Dim clickJs As String = "(function(){try{var c=document.querySelector(" & JsonConvert.ToString(containerSelector) & ");if(!c)return '0';var items=c.querySelectorAll('.dropdown-menu li a,.dropdown-menu li span');var found=null;for(var i=0;i<items.length;i++){var n=parseInt((items[i].textContent||'').replace(/\D/g,''),10);if(n===" & size.ToString() & "){found=items[i];break;}}if(!found)return '0';var menu=found.closest('.dropdown-menu');if(menu&&menu.offsetParent===null){var tg=c.querySelector('.btn-group .dropdown-toggle,.dropdown-toggle');if(tg)tg.click();}found.click();return '1';}catch(e){return '-1';}})()"
                If ExecuteScript(clickJs, Nothing, 3000, False) <> "1" Then
                    DebugLog(String.Format("SubPageSetSizeByIndex: 点击第{0}档({1})失败", idx + 1, size))
                    Return False
                End If
                If wait Then
                    ' Polls for up to 8 seconds, every 200 ms, for the size to change.
                    Dim deadline As DateTime = DateTime.Now.AddSeconds(8)
                    Dim changed As Boolean = False
                    Do While DateTime.Now < deadline
                        If SubPageInfo(containerSelector, "", SW_TRV_TABLE_SEL)(2) = size Then
                            changed = True
                            Exit Do
                        End If
                        Thread.Sleep(200)
                    Loop
                    If Not changed Then
                        DebugLog("SubPageSetSizeByIndex: page-size 未变化，点击未生效")
                        Return False
                    End If
                    ' With wait, the result of the refresh check is returned directly, and the
                    ' success message is not logged.
                    Return WaitListReady(0, containerSelector, SW_TRV_TABLE_SEL, 20.0F, 600, "")
                End If
                Return True
            Catch ex As Exception
                DebugLog(String.Format("SubPageSetSizeByIndex 异常: {0}", ex.Message))
                Return False
            End Try
        End Function

        ''' <summary>
        ''' The script matches the page number against several common pagination markups and
        ''' compares trimmed text exactly, so "1" does not match "10". It returns "2" without
        ''' clicking when the button's list item is disabled or active, "0" when no button matches,
        ''' and "-1" when the script throws.
        ''' </summary>
        Private Function ClickPageNumberJs(containerSelector As String, pageNum As Integer) As String
            Try
                Dim js As String = "(function(){try{var c=document.querySelector(" & JsonConvert.ToString(containerSelector) & ");if(!c)return '0';var items=c.querySelectorAll('.page-item a,.page-number a,.pagination li a,.pagination a');for(var i=0;i<items.length;i++){var t=(items[i].textContent||'').trim();if(t===String(" & pageNum.ToString() & ")){var li=items[i].closest('li')||items[i].parentElement;if(li&&(li.classList.contains('disabled')||li.classList.contains('active')))return '2';items[i].click();return '1';}}return '0';}catch(e){return '-1';}})()"
                Return ExecuteScript(js, Nothing, 3000, False)
            Catch ex As Exception
                DebugLog(String.Format("ClickPageNumberJs 异常: {0}", ex.Message))
                ' An exception on the .NET side is mapped to the same "-1" code that the script
                ' uses for its own errors.
                Return "-1"
            End Try
        End Function
#End Region

    End Class

End Namespace
