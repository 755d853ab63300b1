' Automates a browser page over the debugging connection. It turns the pages of a paged table and
' can collect every page's rows into merged JSON. It also reads or changes the page HTML,
' screenshots, viewport size, cookies, performance timing, captured console and network data,
' alert hooks and the current frame selector. Almost every method sends a JavaScript snippet
' through ExecuteScript and reads back its string result; the screenshot uses SendCommandSync
' instead. The paging methods share one sequence: read pager state from SubPageInfo, take a row
' snapshot with ReadListFingerprint, click through ClickNavButtonJs or ClickPageNumberJs, then let
' WaitListReady confirm that the target page has loaded.
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Namespace CDPWebSocket
Partial Public Class CDPWebSocket
    Implements ICDPWebSocket


#Region "常用功能接口"

    ''' <summary>
    ''' Clicks the first, last, previous or next control inside the pager container. It returns the
    ''' script's status code as a string: "1" clicked, "2" control disabled, "0" container or
    ''' control missing (or an unknown navClass), "-1" script or host error. Callers compare the
    ''' result against "1".
    ''' </summary>
    Private Function ClickNavButtonJs(ByVal containerSelector As String, ByVal navClass As String) As String
        Dim response As String = ""
        Dim liClass As String = ""

        ' Several spellings map to one list-item class. For example "prev", "pre" and "page-pre"
        ' all become "page-pre". Any other value returns "0" before the page is touched.
        Select Case navClass.ToLower
            Case "first", "page-first"
                liClass = "page-first"
            Case "last", "page-last"
                liClass = "page-last"
            Case "prev", "pre", "page-pre"
                liClass = "page-pre"
            Case "next", "page-next"
                liClass = "page-next"
            Case Else
                Return "0"
        End Select

        Try
            ' The container selector goes through JsonConvert.ToString so it becomes a quoted JS
            ' string literal. If the matched item is not itself an anchor, the script clicks its
            ' first inner anchor, or the item itself when there is none.
            Dim navJs As String =
                "(function(){try{" &
                 "var c=document.querySelector(" & JsonConvert.ToString(containerSelector) & ");" &
                 "if(!c)return '0';" &
                 "var li=c.querySelector('." & liClass & "');" &
                 "if(!li)return '0';" &
                 "if(li.classList.contains('disabled'))return '2';" &
                 "var a=(li.tagName==='A')?li:(li.querySelector('a')||li);" &
                 "a.click();return '1';" &
                 "}catch(e){return '-1';}})()"

            ' A short 3-second timeout keeps a missing pager from stalling the fallback paths that
            ' call this method.
            response = ExecuteScript(navJs, Nothing, 3000, False)

        Catch ex As Exception
            ' A host-side failure is reported as "-1", the same code the script uses for an
            ' in-page error.
            DebugLog(String.Format("ClickNavButtonJs 异常: {0}", ex.Message))
            response = "-1"
        End Try

        Return response

    End Function
    ' ==================== 页面访问与状态 ====================

    ''' <summary>
    ''' 子页面-跳转到指定页码（填入e.g:1,2,3...数字，将跳转到指定页码）
    ''' </summary>
    ''' <param name="pageNum">目标页码（1开始）</param>
    ''' <param name="containerSelector">分页容器选择器</param>
    ''' <param name="wait">点击后是否等待列表刷新ready</param>
    ''' <param name="tableSelector">目标表格选择器</param>
    ''' <returns>是否成功到达目标页</returns>
    Function SubPageGoTo(ByVal pageNum As Integer,
                            Optional ByVal containerSelector As String = ".fixed-table-pagination",
                            Optional ByVal wait As Boolean = True,
                            Optional ByVal tableSelector As String = "table[id][style]") As Boolean Implements ICDPWebSocket.SubPageGoTo
        ' Moves to a page in three stages. First it tries a direct click on the page-number
        ' button. If that button cannot be clicked, it steps one page at a time with neighbour
        ' numbers or the next/prev buttons. When wait is True, each move is confirmed by
        ' WaitListReady.
        Try
            Dim info() As Integer = SubPageInfo(containerSelector, "", tableSelector)
            Dim totalPages As Integer = info(3) ' [recordsTotalCount, currentPage, recordsPerPageCount, numberOfPages]
            ' Clamps the target into range. With 5 pages, a request for 9 becomes 5 and a request
            ' for 0 becomes 1. When the page count reads 0 (unknown), only the lower bound is
            ' applied.
            If totalPages > 0 AndAlso pageNum > totalPages Then pageNum = totalPages
            If pageNum < 1 Then pageNum = 1

            ' 已在目标页
            If info(1) = pageNum Then
                ' The list is already on the target page, so the wait passes an empty fingerprint
                ' and only checks readiness, not a change of rows.
                If wait Then
                    Return WaitListReady(pageNum, containerSelector, tableSelector, 15.0F, 600, "")
                End If
                Return True
            End If

            ' Snapshot of the rows before clicking, so WaitListReady can tell that new rows have
            ' replaced the old ones.
            Dim before As String = ReadListFingerprint(tableSelector, containerSelector)

            ' 优先尝试直接点击目标页码按钮
            Dim clickRet As String = ClickPageNumberJs(containerSelector, pageNum)
            ' "1" means the number button was clicked. The wait then gets a longer 20-second limit
            ' plus the snapshot, because the rows have to change.
            If clickRet = "1" Then
                If wait Then
                    Return WaitListReady(pageNum, containerSelector, tableSelector, 20.0F, 600, before)
                End If
                Return True
            End If
            ' "2" from ClickPageNumberJs is handled as already being on that page, so only
            ' readiness is awaited.
            If clickRet = "2" Then
                ' 已经是目标页
                If wait Then
                    Return WaitListReady(pageNum, containerSelector, tableSelector, 15.0F, 600, "")
                End If
                Return True
            End If

            ' 点不到目标页码（可能折叠/不可见），fallback 逐页点击 next/prev
            Dim failSafe As Integer = 0
            ' The stepping direction is set once from the starting page. For example, going from 3
            ' to 7 gives +1, and the loop visits 4, 5, 6 and 7.
            Dim currentPage As Integer = info(1)
            Dim nextStep As Integer = If(pageNum > currentPage, 1, -1)

            ' The 200-step cap bounds the loop if the reported page never reaches the target.
            While currentPage <> pageNum AndAlso failSafe < 200
                failSafe += 1

                Dim neighborPage As Integer = currentPage + nextStep
                ' The adjacent page number is tried first, because pagers often show the numbers
                ' next to the current page even when farther ones are collapsed.
                Dim nRet As Boolean = ClickPageNumberJs(containerSelector, neighborPage) = "1"
                If Not nRet Then
                    ' If the number is not clickable, the next or previous button moves the same
                    ' single step. If both fail, the target is reported unreachable.
                    Dim fallbackRet As String = If(nextStep > 0,
                        ClickNavButtonJs(containerSelector, "page-next"),
                        ClickNavButtonJs(containerSelector, "page-pre"))
                    If fallbackRet <> "1" Then
                        DebugLog(String.Format("[SubPageGoTo] 第{0}页不可达（页码与导航按钮均不可用）", neighborPage))
                        Return False
                    End If
                End If

                If wait Then
                    ' Each intermediate page must become ready before the next click. Otherwise
                    ' clicks could land on a pager that is still re-rendering.
                    If Not WaitListReady(neighborPage, containerSelector, tableSelector, 15.0F, 600, "") Then Return False
                End If

                ' The current page is re-read from the pager instead of being incremented locally,
                ' so the loop follows the page the table actually shows.
                currentPage = SubPageInfo(containerSelector, "", tableSelector)(1)

            End While
            ' True only if the loop ended on the target page. If the step cap ends the loop first,
            ' the result is False.
            Return (currentPage = pageNum)
        Catch ex As Exception
            DebugLog(String.Format("[SubPageGoTo] 异常: {0}", ex.Message))
            Return False
        End Try
    End Function

    ''' <summary>
    ''' 子页面-翻到下一页
    ''' </summary>
    ''' <param name="containerSelector">分页容器</param>
    ''' <param name="wait">是否等待列表ready</param>
    ''' <param name="tableSelector">目标表格选择器</param>
    ''' <returns>是否成功</returns>
    Function SubPageNext(Optional ByVal containerSelector As String = ".fixed-table-pagination",
                            Optional ByVal wait As Boolean = True,
                            Optional ByVal tableSelector As String = "table[id][style]") As Boolean Implements ICDPWebSocket.SubPageNext
        ' Advances one page: the next button first, then the number button for current+1 if
        ' needed. When wait is True, the result depends on WaitListReady seeing page current+1
        ' with changed rows.
        Try
            Dim info() As Integer = SubPageInfo(containerSelector, "", tableSelector) ' [recordsTotalCount, currentPage, recordsPerPageCount, numberOfPages]
            Dim currentPage As Integer = info(1)
            Dim numberOfPages As Integer = info(3)
            ' The last-page guard applies only when the page count is known (above 0). With an
            ' unknown count the click is still attempted.
            If numberOfPages > 0 AndAlso currentPage >= numberOfPages Then
                DebugLog("SubPageNext: 已在最后一页")
                Return False
            End If

            Dim targetPage As Integer = currentPage + 1
            Dim before As String = ReadListFingerprint(tableSelector, containerSelector)

            ' 优先：点下一页按钮，失败再点目标页码按钮
            Dim clickRet As String = ClickNavButtonJs(containerSelector, "page-next")
            If clickRet <> "1" Then
                clickRet = ClickPageNumberJs(containerSelector, targetPage)
                ' Any code other than "1" fails here, including "2", because the list did not
                ' move.
                If clickRet <> "1" Then Return False   ' "0"=未找到按钮，"2"=已是目标页
            End If

            Return If(wait, WaitListReady(targetPage, containerSelector, tableSelector, 20.0F, 600, before), True)
        Catch ex As Exception
            DebugLog(String.Format("SubPageNext 异常: {0}", ex.Message))
            Return False
        End Try
    End Function

    ''' <summary>
    ''' 子页面-翻到上一页
    ''' </summary>
    ''' <param name="containerSelector">分页容器</param>
    ''' <param name="wait">是否等待列表ready</param>
    ''' <param name="tableSelector">目标表格选择器</param>
    ''' <returns>是否成功</returns>
    Function SubPagePrev(Optional ByVal containerSelector As String = ".fixed-table-pagination",
                            Optional ByVal wait As Boolean = True,
                            Optional ByVal tableSelector As String = "table[id][style]") As Boolean Implements ICDPWebSocket.SubPagePrev
        ' Mirror of SubPageNext. It steps back with the prev button, falling back to the number
        ' button for current-1. It returns False at once on page 1 or below.
        Try
            Dim info() As Integer = SubPageInfo(containerSelector, "", tableSelector) ' [recordsTotalCount, currentPage, recordsPerPageCount, numberOfPages]
            Dim currentPage As Integer = info(1)
            If currentPage <= 1 Then
                DebugLog("SubPagePrev: 已在第一页")
                Return False
            End If

            Dim targetPage As Integer = currentPage - 1
            Dim before As String = ReadListFingerprint(tableSelector, containerSelector)

            ' 优先：点上一页按钮，失败再点目标页码按钮
            Dim clickRet As String = ClickNavButtonJs(containerSelector, "page-pre")
            If clickRet <> "1" Then
                clickRet = ClickPageNumberJs(containerSelector, targetPage)
                If clickRet <> "1" Then Return False   ' "0"=未找到按钮，"2"=已是目标页
            End If

            Return If(wait, WaitListReady(targetPage, containerSelector, tableSelector, 20.0F, 600, before), True)
        Catch ex As Exception
            DebugLog(String.Format("SubPagePrev 异常: {0}", ex.Message))
            Return False
        End Try
    End Function

    ''' <summary>
    ''' 子页面-跳到第一页（支持）
    ''' </summary>
    ''' <param name="containerSelector">分页容器</param>
    ''' <param name="wait">是否等待列表ready</param>
    ''' <param name="tableSelector">目标表格选择器</param>
    ''' <returns>是否成功</returns>
    Function SubPageFirst(Optional ByVal containerSelector As String = ".fixed-table-pagination",
                             Optional ByVal wait As Boolean = True,
                            Optional ByVal tableSelector As String = "table[id][style]") As Boolean Implements ICDPWebSocket.SubPageFirst
        ' A list already on page 1 returns True with no click and no wait. Otherwise the first
        ' button is tried, then the "1" number button, and the snapshot lets WaitListReady confirm
        ' the rows changed.
        Try
            If SubPageInfo(containerSelector, "", tableSelector)(1) = 1 Then Return True ' [recordsTotalCount, currentPage, recordsPerPageCount, numberOfPages]
            Dim before As String = ReadListFingerprint(tableSelector, containerSelector)

            ' 优先：点首页按钮，失败再点第1页页码按钮
            Dim clickRet As Boolean = ClickNavButtonJs(containerSelector, "page-first") = "1"
            If Not clickRet Then
                ' Both attempts are reduced to a Boolean, so a "2" from the number button still
                ' counts as failure here.
                clickRet = ClickPageNumberJs(containerSelector, 1) = "1" ' "0"=未找到按钮，"2"=已是目标页
            End If
            If Not clickRet Then Return False

            Return If(wait, WaitListReady(1, containerSelector, tableSelector, 20.0F, 600, before), True)
        Catch ex As Exception
            DebugLog(String.Format("SubPageFirst 异常: {0}", ex.Message))
            Return False
        End Try
    End Function

    ''' <summary>
    ''' 子页面-页码拨到末页（支持）
    ''' </summary>
    ''' <param name="containerSelector">分页容器</param>
    ''' <param name="wait">是否等待列表ready</param>
    ''' <param name="tableSelector">目标表格选择器</param>
    ''' <returns>是否成功</returns>
    Function SubPageLast(Optional ByVal containerSelector As String = ".fixed-table-pagination",
                            Optional ByVal wait As Boolean = True,
                            Optional ByVal tableSelector As String = "table[id][style]") As Boolean Implements ICDPWebSocket.SubPageLast
        ' Goes to the page count reported by SubPageInfo. An unknown count (0) returns False,
        ' because there is no target page. A current page at or past the count returns True with
        ' no click.
        Try
            Dim info() As Integer = SubPageInfo(containerSelector, "", tableSelector) ' [recordsTotalCount, currentPage, recordsPerPageCount, numberOfPages]
            Dim totalPages As Integer = info(3)
            If totalPages < 1 Then Return False
            If info(1) >= totalPages Then Return True

            Dim before As String = ReadListFingerprint(tableSelector, containerSelector)

            ' 优先：点末页按钮，失败再点末页页码按钮
            Dim clickRet As Boolean = ClickNavButtonJs(containerSelector, "page-last") = "1"
            If Not clickRet Then
                ' The number-button fallback uses the page count as the target. For example, with
                ' 12 pages it clicks the button labelled 12.
                clickRet = ClickPageNumberJs(containerSelector, totalPages) = "1" ' "0"=未找到按钮，"2"=已是目标页
            End If
            If Not clickRet Then Return False

            Return If(wait, WaitListReady(totalPages, containerSelector, tableSelector, 20.0F, 600, before), True)
        Catch ex As Exception
            DebugLog(String.Format("SubPageLast 异常: {0}", ex.Message))
            Return False
        End Try
    End Function

    ''' <summary>
    ''' 子页面-遍历全部分页数据
    ''' </summary>
    ''' <param name="No">1:返回json字符串,2:返回2维数组</param>
    ''' <param name="staySeconds">每页停留秒数，用于让数据加载完成</param>
    ''' <param name="maxPages">最大翻页上限，防止死循环</param>
    ''' <param name="tableSelector">目标表格选择器</param>
    ''' <param name="fieldList">需要输出的字段列表（默认提取全部列）</param>
    ''' <param name="setMaxSize">是否尝试将每页条数设为最大</param>
    ''' <param name="containerSelector">分页容器</param>
    ''' <param name="No_遍历分页_提取列表json1二维数组2">保留的变量,不要false填充</param>
    ''' <returns>遍历得到的数据；异常时返回实际翻页遍历的页数</returns>
    Function SubPageIterateAllPages(Optional No As Integer = 1,
                                     Optional staySeconds As Single = 1.0F,
                                     Optional maxPages As Integer = 100,
                                     Optional containerSelector As String = ".fixed-table-pagination",
                                     Optional tableSelector As String = "table[id][style]",
                                     Optional fieldList As String = "",
                                     Optional setMaxSize As Boolean = True,
                                     Optional No_遍历分页_提取列表json1二维数组2 As String = ""
                                     ) As Object Implements ICDPWebSocket.SubPageIterateAllPages
        ' walked counts the pages whose rows were merged. It is also what the catch block returns,
        ' as a string, when a step throws.
        Dim walked As Integer = 0
        Dim mergedJson As String = ""

        Try
            ' 0. 初始化就绪检测
            If Not WaitListReady(0, containerSelector, tableSelector, 25.0F, 600, "") Then
                DebugLog("[SubPageIterateAllPages] 初始列表未就绪，终止")
                Return Nothing
            End If

            ' 1. 是否启用大页面
            If setMaxSize Then
                Dim info() As Integer = SubPageInfo(containerSelector, "", tableSelector)
                ' The page-size change is skipped when one page already holds every record. For
                ' example, 50 per page with 37 records needs no change. The Length check guards
                ' against a short result array.
                If info IsNot Nothing AndAlso info.Length > 3 AndAlso info(2) > 0 AndAlso info(0) > 0 AndAlso info(2) >= info(0) Then '已经是大页面,不需要设置
                    DebugLog(String.Format("[SubPageIterateAllPages] 每页{0}条≥总记录{1}条，跳过设置页大小", info(2), info(0)))
                Else
                    ' Tries to enlarge the page size so fewer pages need turning. Its result is
                    ' not checked, and iteration goes on with whatever size the pager ends up
                    ' with.
                    SubPageSetSizeByIndex(20, containerSelector, True, True) '只循环最多20次的2进制快速逼近,要么有翻页循环,要么只有一个页容量合法值
                End If
            End If

            ' 2. 先尝试归位第1页（失败则不继续遍历，避免漏页/重页）
            Dim currentPage As Integer = SubPageInfo(containerSelector, "", tableSelector)(1)
            ' The walk always starts from page 1. Starting mid-list would skip earlier pages, and
            ' the loop below assumes page 1 is already displayed.
            If currentPage > 1 Then
                DebugLog(String.Format("[SubPageIterateAllPages] 当前在第{0}页，先归位第1页", currentPage))
                ' The first button is tried before the general GoTo. If both fail, the walk aborts
                ' and returns Nothing rather than collecting a partial or shifted set.
                If Not SubPageFirst(containerSelector, True, tableSelector) Then
                    If Not SubPageGoTo(1, containerSelector, True, tableSelector) Then
                        DebugLog("[SubPageIterateAllPages] 无法归位第1页，终止遍历（避免漏页/重页）")
                        Return Nothing
                    End If
                End If
            End If

            ' 3. 获取总页数
            Dim totalInfo() As Integer = SubPageInfo(containerSelector, "", tableSelector)
            Dim totalPages As Integer = totalInfo(3)
            ' A count below 1 means the pager gave no usable page count, so there is nothing to
            ' iterate.
            If totalPages < 1 Then
                DebugLog("[SubPageIterateAllPages] 无分页或仅1页")
                Return Nothing
            End If
            DebugLog(String.Format("[SubPageIterateAllPages] 总页数:{0}, 当前页:{1}, 上限:{2}", totalPages, totalInfo(1), maxPages))

            ' 4. 遍历全部页面
            For page As Integer = 1 To totalPages
                ' The connection is checked before each page, so a closed browser stops the walk
                ' with the pages merged so far.
                If Not IsConnectedAlive("") Then
                    DebugLog("[SubPageIterateAllPages] 连接断开，终止")
                    Exit For
                End If
                ' maxPages caps how many pages are merged, not the page number. For example, with
                ' 8 pages and a cap of 5, pages 1 to 5 are collected and the loop exits before
                ' page 6.
                If walked >= maxPages Then
                    DebugLog(String.Format("[SubPageIterateAllPages] 达到上限 {0}，停止", maxPages))
                    Exit For
                End If

                ' 跳转到指定页（非第1页时；第1页已是归位状态）
                If page > 1 AndAlso Not SubPageGoTo(page, containerSelector, True, tableSelector) Then
                    DebugLog(String.Format("[SubPageIterateAllPages] 第{0}页跳转校验失败，800ms后重试", page))
                    SleepWithDoEvents(800)
                    If Not SubPageGoTo(page, containerSelector, True, tableSelector) Then
                        DebugLog(String.Format("[SubPageIterateAllPages] 第{0}页两次失败，终止遍历", page))
                        Exit For
                    End If
                End If

                ' 提取当前页数据并停留等待
                walked += 1
                ' The current table body is serialized and appended to the running JSON. The
                ' result therefore grows page by page, in visit order.
                mergedJson = mJson.MergeJson(mergedJson, SerializeTable(tableSelector, "", "body",
                                                                            fieldList,
                                                                            False,
                                                                            "alldata", 1, 0.0F, "", "", "", ""
                                                                            ), "")
                ' The pause comes after extraction, once per page, and is given in seconds. For
                ' example, 1.5 becomes 1500 ms.
                If staySeconds > 0 Then SleepWithDoEvents(CInt(staySeconds * 1000))
            Next

            DebugLog(String.Format("[SubPageIterateAllPages] 完成，共 {0} 页", walked))
            ' No=2 converts the merged JSON to a 2-D array. Any value other than 1 or 2 falls
            ' through to the JSON string, the same as 1.
            Select Case No
                Case 1
                    Return mergedJson
                Case 2
                    Return mJson.JsonTo(mergedJson, "2d", "")
            End Select
            Return mergedJson

        Catch ex As Exception
            DebugLog(String.Format("[SubPageIterateAllPages] 异常: {0}", ex.Message))
            ' On an exception the return type changes to a string holding the number of pages
            ' merged so far, not the collected data.
            Return CStr(walked)
        End Try

    End Function

    ''' <summary>
    ''' 获取当前页面的完整 HTML 源码
    ''' </summary>
    ''' <returns>HTML 字符串</returns>
    Public Function GetHtml() As String Implements ICDPWebSocket.GetHtml
        ' innerHTML returns the contents of the html element without its own opening and closing
        ' tags. GetOuterHtml includes them.
        Return ExecuteScript("document.documentElement.innerHTML", Nothing, 15000, False)
    End Function

    ''' <summary>
    ''' 获取当前页面的完整外层 HTML（包括 html 标签本身）
    ''' </summary>
    ''' <returns>HTML 字符串</returns>
    Public Function GetOuterHtml() As String Implements ICDPWebSocket.GetOuterHtml
        Return ExecuteScript("document.documentElement.outerHTML", Nothing, 15000, False)
    End Function

    ''' <summary>
    ''' 截取当前页面的屏幕截图（包含失败重试）
    ''' </summary>
    ''' <param name="savePath">保存路径，为空则不保存文件，只返回 Base64</param>
    ''' <returns>Base64 编码的 PNG 图片数据；失败返回空字符串</returns>
    ''' <remarks>
    ''' 保底机制：第一次用 fromSurface=true 截图，若返回为空，
    ''' 则第二次不带 fromSurface 重试一次。
    ''' </remarks>
    Public Function GetScreenshot(Optional ByVal savePath As String = "") As String Implements ICDPWebSocket.GetScreenshot
        ' Two attempts share the same save path, so a successful second attempt still writes the
        ' file.
        Try
            Dim result As String = CaptureScreenshotInternal(savePath, True)
            If String.IsNullOrEmpty(result) Then
                DebugLog("[GetScreenshot] 首次截图失败，降级重试（不带 fromSurface）")
                ' Passing Nothing leaves fromSurface out of the command entirely, so the browser
                ' uses its default, instead of sending False.
                result = CaptureScreenshotInternal(savePath, Nothing)
            End If
            Return result
        Catch ex As Exception
            DebugLog(String.Format("截图失败: {0}", ex.Message))
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' 实际执行截图的内部实现
    ''' </summary>
    Private Function CaptureScreenshotInternal(ByVal savePath As String, ByVal fromSurface As Boolean?) As String
        ' Sends Page.captureScreenshot and reads the base64 image at result.data. A missing reply,
        ' result or data field gives an empty string, which GetScreenshot treats as a reason to
        ' retry.
        Try
            Dim params As Newtonsoft.Json.Linq.JObject = New Newtonsoft.Json.Linq.JObject()
            params("format") = "png"
            params("quality") = 90
            If fromSurface.HasValue Then
                ' fromSurface is added only when a value was supplied, so a Nothing argument
                ' yields a request without that field.
                params("fromSurface") = fromSurface.Value
            End If
            Dim result As JObject = SendCommandSync("Page.captureScreenshot", params, 10000)
            If result Is Nothing Then
                DebugLog("[WARN:GetScreenshot] 执行失败，返回空字符串")
                Return ""
            End If
            Dim resultToken As JToken = result("result")
            If resultToken Is Nothing Then
                DebugLog("[WARN:GetScreenshot] 执行失败，返回空字符串")
                Return ""
            End If
            Dim dataToken As JToken = resultToken("data")
            If dataToken Is Nothing Then
                DebugLog("[WARN:GetScreenshot] 执行失败，返回空字符串")
                Return ""
            End If
            Dim base64Data As String = dataToken.ToString()
            If String.IsNullOrEmpty(base64Data) Then
                Return ""
            End If
            If Not String.IsNullOrEmpty(savePath) Then
                ' A failure to decode or write the file is logged only. The base64 data is still
                ' returned, so callers cannot tell from the return value whether the file was
                ' written.
                Try
                    Dim bytes() As Byte = System.Convert.FromBase64String(base64Data)
                    IO.File.WriteAllBytes(savePath, bytes)
                    DebugLog(String.Format("截图已保存到: {0}", savePath))
                Catch ex As Exception
                    DebugLog(String.Format("保存截图异常: {0}", ex.Message))
                End Try
            End If
            Return base64Data
        Catch ex As Exception
            DebugLog(String.Format("截图失败: {0}", ex.Message))
            Return ""
        End Try
    End Function

    ' ==================== 页面指标 ====================

    ''' <summary>
    ''' 获取浏览器视口大小
    ''' </summary>
    ''' <returns>视口宽度和高度（Dictionary 包含 width 和 height）</returns>
    Public Function GetViewportSize() As Dictionary(Of String, Integer) Implements ICDPWebSocket.GetViewportSize
        ' Width and height come from two separate evaluations. A result that does not parse as an
        ' integer, including an empty one, leaves that dimension at 0.
        Try
            Dim widthJs As String = "window.innerWidth"
            Dim width As String = ExecuteScript(widthJs, Nothing, 15000, False)
            Dim heightJs As String = "window.innerHeight"
            Dim height As String = ExecuteScript(heightJs, Nothing, 15000, False)

            Dim w As Integer = 0
            Dim h As Integer = 0
            Integer.TryParse(width, w)
            Integer.TryParse(height, h)

            ' Both keys are always present, and zeros stand for any value that could not be read.
            Return New Dictionary(Of String, Integer) From {
                {"width", w},
                {"height", h}
            }
        Catch ex As Exception
            DebugLog(String.Format("获取视口大小异常: {0}", ex.Message))
            Return New Dictionary(Of String, Integer) From {
                {"width", 0},
                {"height", 0}
            }
        End Try
    End Function

    ''' <summary>
    ''' 设置浏览器视口大小
    ''' </summary>
    ''' <param name="width">视口宽度</param>
    ''' <param name="height">视口高度</param>
    ''' <returns>是否成功</returns>
    Public Function SetViewportSize(ByVal width As Integer, ByVal height As Integer) As Boolean Implements ICDPWebSocket.SetViewportSize
        Try
            ' The method reports True whenever the script call does not throw. The script's own
            ' result is not read, so True does not confirm that the window changed size.
            ExecuteScript($"window.resizeTo({width}, {height})", Nothing, 15000, False)
            Return True
        Catch ex As Exception
            DebugLog(String.Format("设置视口大小异常: {0}", ex.Message))
            Return False
        End Try
    End Function

    ' ==================== Cookie 操作 ====================

    ''' <summary>
    ''' 获取所有 Cookie
    ''' </summary>
    ''' <returns>JSON 格式的 Cookie 数组</returns>
    Public Function GetCookiesJson() As String Implements ICDPWebSocket.GetCookiesJson
        ' Parses document.cookie in the page, which lists only cookies visible to page script.
        ' Each entry becomes a name/value object, and everything after the first "=" stays in the
        ' value. For example, "k=a=b" gives name "k" and value "a=b".
        Try
            Dim js As String = "JSON.stringify(document.cookie.split('; ').map(function(cookie) {" &
            "var parts = cookie.split('=');" &
            "return {name: parts[0], value: parts.slice(1).join('=')};" &
            "}))"
            Dim response As String = ExecuteScript(js, Nothing, 15000, False)

            ' The second parser runs only when the first result is empty or "[]". It skips entries
            ' with no name before "=", trims names, and returns "[]" for an empty cookie string.
            If String.IsNullOrEmpty(response) OrElse response = "[]" Then
                Dim js2 As String = "(function(){" &
                "var cookies = document.cookie;" &
                "if (!cookies) return '[]';" &
                "var cookieArray = cookies.split('; ');" &
                "var result = [];" &
                "for (var i = 0; i < cookieArray.length; i++) {" &
                "  var cookie = cookieArray[i];" &
                "  var eqIndex = cookie.indexOf('=');" &
                "  if (eqIndex > 0) {" &
                "    var name = cookie.substring(0, eqIndex).trim();" &
                "    var value = cookie.substring(eqIndex + 1);" &
                "    result.push({name: name, value: value});" &
                "  }" &
                "}" &
                "return JSON.stringify(result);" &
                "})()"
                response = ExecuteScript(js2, Nothing, 15000, False)
            End If

            ' Callers always receive a JSON array string, "[]" at worst.
            Return If(String.IsNullOrEmpty(response), "[]", response)
        Catch ex As Exception
            DebugLog(String.Format("获取Cookie异常: {0}", ex.Message))
            Return "[]"
        End Try
    End Function

    ''' <summary>
    ''' 获取指定名称的 Cookie 值
    ''' </summary>
    ''' <param name="name">Cookie 名称</param>
    ''' <returns>Cookie 值，不存在返回空字符串</returns>
    Public Function GetCookie(ByVal name As String) As String Implements ICDPWebSocket.GetCookie
        ' Finds the first entry that starts with "name=" and returns everything after its first
        ' "=". For example, for name "t" and cookie "t=x=y", the result is "x=y". A missing cookie
        ' gives "". The prefix is JSON-quoted so the name cannot break the script literal.
        Dim js As String = $"(function(){{ var cookie = document.cookie.split('; ').find(function(c) {{ return c.startsWith({JsonConvert.ToString(name & "=")}); }}); return cookie ? cookie.split('=').slice(1).join('=') : ''; }})()"
        Return ExecuteScript(js, Nothing, 15000, False)
    End Function

    ''' <summary>
    ''' 设置 Cookie
    ''' </summary>
    ''' <param name="name">Cookie 名称</param>
    ''' <param name="value">Cookie 值</param>
    ''' <param name="domain">Cookie 域名（可选）</param>
    ''' <param name="path">Cookie 路径（可选，默认为 "/"）</param>
    ''' <param name="expires">过期时间戳（可选，0 表示会话 Cookie）</param>
    ''' <returns>是否成功</returns>
    Public Function SetCookie(ByVal name As String, ByVal value As String, Optional ByVal domain As String = "", Optional ByVal path As String = "/", Optional ByVal expires As Double = 0) As Boolean Implements ICDPWebSocket.SetCookie
        ' Builds a cookie string in the "name=value; path=...; domain=...; expires=..." form and
        ' assigns it to document.cookie. Name and value are inserted as given. The whole string is
        ' JSON-quoted for the script, so quotes inside it do not end the literal.
        Try
            Dim cookieParts As New List(Of String)
            cookieParts.Add($"{name}={value}")
            cookieParts.Add($"path={path}")
            If Not String.IsNullOrEmpty(domain) Then
                cookieParts.Add($"domain={domain}")
            End If
            ' expires is read as seconds since 1970-01-01. For example, 86400 becomes "Fri, 02 Jan
            ' 1970 00:00:00 GMT" through the "R" (RFC1123) format. Zero or a negative value leaves
            ' the attribute out, which makes a session cookie.
            If expires > 0 Then
                Dim expiresDate As DateTime = New DateTime(1970, 1, 1).AddSeconds(expires)
                cookieParts.Add($"expires={expiresDate.ToString("R")}")
            End If

            Dim cookieString As String = String.Join("; ", cookieParts)
            ExecuteScript($"document.cookie = {JsonConvert.ToString(cookieString)}", Nothing, 15000, False)
            Return True
        Catch ex As Exception
            DebugLog(String.Format("设置Cookie异常: {0}", ex.Message))
            Return False
        End Try
    End Function

    ''' <summary>
    ''' 删除指定名称的 Cookie
    ''' </summary>
    ''' <param name="name">Cookie 名称</param>
    ''' <param name="domain">Cookie 域名（可选）</param>
    ''' <param name="path">Cookie 路径（可选，默认为 "/"）</param>
    ''' <returns>是否成功</returns>
    Public Function DeleteCookie(ByVal name As String, Optional ByVal domain As String = "", Optional ByVal path As String = "/") As Boolean Implements ICDPWebSocket.DeleteCookie
        ' Setting an expiry of 1 second after 1970 dates the cookie in the past, so the browser
        ' drops it. Domain and path must match those the cookie was set with for the deletion to
        ' take effect.
        Return SetCookie(name, "", domain, path, 1)
    End Function

    ''' <summary>
    ''' 清除所有 Cookie
    ''' </summary>
    ''' <returns>是否成功</returns>
    Public Function ClearCookies() As Boolean Implements ICDPWebSocket.ClearCookies
        Try
            ' Every name in document.cookie is rewritten as expired, with path=/ and no domain.
            ' The removal therefore applies to cookies stored under that path for the current
            ' host. The method reports True unless the call throws.
            ExecuteScript("document.cookie.split(';').forEach(function(c) { var name = c.split('=')[0].trim(); document.cookie = name + '=; expires=Thu, 01 Jan 1970 00:00:00 GMT; path=/'; });", Nothing, 15000, False)
            Return True
        Catch ex As Exception
            DebugLog(String.Format("清除Cookie异常: {0}", ex.Message))
            Return False
        End Try
    End Function

    ' ==================== 性能与诊断 ====================

    ''' <summary>
    ''' 评估页面性能
    ''' </summary>
    ''' <returns>性能数据（Dictionary 包含各项性能指标）</returns>
    Public Function EvaluatePerformance() As Dictionary(Of String, Object) Implements ICDPWebSocket.EvaluatePerformance
        ' Copies every numeric field of performance.timing and, when present, performance.memory
        ' into one JSON object. This is then deserialized into a dictionary. An empty result, or
        ' any failure, yields an empty dictionary rather than Nothing.
        Try
            Dim js As String = "
                    (function(){
                        var perf = {};
                        if (window.performance && window.performance.timing) {
                            var t = window.performance.timing;
                            for (var key in t) {
                                if (typeof t[key] === 'number') {
                                    perf[key] = t[key];
                                }
                            }
                        }
                        if (window.performance && window.performance.memory) {
                            perf['memory'] = window.performance.memory;
                        }
                        return JSON.stringify(perf);
                    })()"
            Dim response As String = ExecuteScript(js, Nothing, 15000, False)
            If String.IsNullOrEmpty(response) Then Return New Dictionary(Of String, Object)

            ' Newtonsoft deserializes whole numbers into Long and nested objects into JObject, so
            ' callers have to cast the values to match.
            Return JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(response)
        Catch ex As Exception
            DebugLog(String.Format("性能评估异常: {0}", ex.Message))
            Return New Dictionary(Of String, Object)
        End Try
    End Function

    ''' <summary>
    ''' 获取控制台日志
    ''' </summary>
    ''' <returns>控制台消息数组</returns>
    Public Function GetConsoleLog() As String() Implements ICDPWebSocket.GetConsoleLog
        ' The buffer is copied and cleared under one lock. Each message is therefore returned
        ' once, and each call gives only what arrived since the previous call.
        SyncLock _consoleMessages
            Dim messages As String() = _consoleMessages.ToArray()
            _consoleMessages.Clear()
            Return messages
        End SyncLock
    End Function

    ''' <summary>
    ''' 获取网络请求
    ''' </summary>
    ''' <returns>网络请求数组</returns>
    Public Function GetNetworkRequests() As Dictionary(Of String, String)() Implements ICDPWebSocket.GetNetworkRequests
        ' The Network domain is enabled on first use and the flag is set afterwards, so later
        ' calls skip the enable step.
        If Not _networkMonitoringEnabled Then
            DebugLog("Network 域未启用，正在启用...")
            EnableDomain("Network")
            _networkMonitoringEnabled = True
            DebugLog("Network 域已启用")
        End If
        ' Same drain-under-lock pattern as the console buffer: each captured request appears in
        ' exactly one result.
        SyncLock _networkRequests
            Dim requests As Dictionary(Of String, String)() = _networkRequests.ToArray()
            _networkRequests.Clear()
            Return requests
        End SyncLock
    End Function

    ''' <summary>
    ''' 获取JSON格式的网络请求
    ''' </summary>
    ''' <returns>JSON字符串</returns>
    Public Function GetNetworkRequestsJson() As String Implements ICDPWebSocket.GetNetworkRequestsJson
        Try
            Dim requests As Dictionary(Of String, String)() = GetNetworkRequests()
            Return JsonConvert.SerializeObject(requests)
        Catch ex As Exception
            ' A failure to read or serialize is reported as an empty JSON array.
            Return "[]"
        End Try
    End Function

    ' ==================== 对话框处理 ====================

    ''' <summary>
    ''' 接受警告框
    ''' </summary>
    ''' <param name="promptText">输入文本（用于prompt对话框）</param>
    ''' <returns>是否成功</returns>
    Public Function AcceptAlert(Optional ByVal promptText As String = "") As Boolean Implements ICDPWebSocket.AcceptAlert
        ' Sets a page-side accepted flag and, if the page defines window._alertCallback, calls it
        ' with true. The prompt text is passed as a second argument only when it is non-empty.
        ' JSON-quoting keeps the text a valid JS string.
        Try
            Dim js As String
            If String.IsNullOrEmpty(promptText) Then
                js = "window._alertAccepted = true; if (window._alertCallback) window._alertCallback(true); return true"
            Else
                js = $"window._alertAccepted = true; if (window._alertCallback) window._alertCallback(true, {JsonConvert.ToString(promptText)}); return true"
            End If
            ' The script returns true (a statement script is wrapped in a function, so it must say
            ' return), so the result is "true" whenever it ran, whether or not a callback existed.
            Return ExecuteScript(js, Nothing, 15000, False) = "true"
        Catch ex As Exception
            DebugLog(String.Format("接受警告框异常: {0}", ex.Message))
            Return False
        End Try
    End Function

    ''' <summary>
    ''' 取消警告框
    ''' </summary>
    ''' <returns>是否成功</returns>
    Public Function DismissAlert() As Boolean Implements ICDPWebSocket.DismissAlert
        Try
            ' Counterpart of AcceptAlert. It sets the dismissed flag and calls the page callback
            ' with false when one exists.
            Dim js As String = "window._alertDismissed = true; if (window._alertCallback) window._alertCallback(false); return true"
            Return ExecuteScript(js, Nothing, 15000, False) = "true"
        Catch ex As Exception
            DebugLog(String.Format("取消警告框异常: {0}", ex.Message))
            Return False
        End Try
    End Function

    ''' <summary>
    ''' 获取警告框文本
    ''' </summary>
    ''' <returns>警告框文本</returns>
    Public Function GetAlertText() As String Implements ICDPWebSocket.GetAlertText
        ' Returns whatever the page stored in window._lastAlertText, or an empty string when that
        ' is unset.
        Return ExecuteScript("window._lastAlertText || ''", Nothing, 15000, False)
    End Function

    ' ==================== 框架操作 ====================

    ''' <summary>
    ''' 切换到框架或主文档
    ''' </summary>
    ''' <param name="forceReconnect">是否强制重新 WebSocket 连接</param>
    ''' <param name="frameSelector">框架选择器（如 "iframe[title]", "frame"；空字符串表示主文档）</param>
    ''' <param name="name">[可选]框架名称（如果设置，将忽略 frameSelector 参数）</param>
    ''' <returns>是否切换成功</returns>
    ''' <remarks>
    ''' - 未连接或 forceReconnect=True 时先重新连接
    ''' - 传入 name 时使用 iframe[name="name"] 作为选择器
    ''' - 选择器为空时切回主文档
    ''' - 框架存在且可访问时返回 True，否则恢复主文档选择器并返回 False
    ''' </remarks>
    Public Function SwitchToFrame(Optional ByVal forceReconnect As Boolean = False,
                                  Optional ByVal frameSelector As String = "iframe[name]:not([style*=""display: none;""])",
                                  Optional ByVal name As String = Nothing) As Boolean Implements ICDPWebSocket.SwitchToFrame
        ' Selects the frame that later operations target by storing its selector on the instance.
        ' The switch succeeds only when the iframe element exists in the main document and its
        ' contentWindow.document can be read.
        Try
            ' Reconnects first when the socket is down or a reconnect was requested, using the
            ' stored port.
            If _connected = False Or forceReconnect = True Then
                Connect(forceReconnect, _port, 0) ' 确保连接
            End If

            ' 优先使用 name 参数
            Dim targetSelector As String = frameSelector
            If Not String.IsNullOrEmpty(name) Then
                ' A non-empty name replaces frameSelector with an iframe selector on the exact
                ' name attribute.
                targetSelector = $"iframe[name=""{name}""]" ' 支持使用name属性选择器
            End If

            ' 如果选择器为空 → 切回主文档
            If String.IsNullOrEmpty(targetSelector) Then
                ' An empty selector, whether passed in or left by the default being overridden,
                ' returns to the main document and always succeeds.
                _currentFrameSelector = ""
                _currentFrameInfo = "主文档"
                DebugLog("切换到主文档")
                Return True
            End If

            ' 直接尝试访问框架
            DebugLog(String.Format("尝试切换到框架: {0}", targetSelector))

            ' 保存当前选择器
            _currentFrameSelector = targetSelector
            ' The selector is stored before the checks. Every failure path below clears it again,
            ' so a False result always leaves the main document selected.
            _currentFrameInfo = "切换中..."

            ' 使用 JavaScript 检查框架元素是否存在于主文档中
            Dim checkJs As String = $"(function(){{ var iframe = document.querySelector({JsonConvert.ToString(targetSelector)}); return iframe ? '找到框架: ' + (iframe.id || iframe.name || iframe.src || '无名框架') : '未找到框架'; }})()"
            Dim frameInfo As String = ExecuteScript(checkJs, Nothing, 15000, False)

            DebugLog(String.Format("框架检查结果: {0}", frameInfo))

            ' The existence check returns a message whose prefix marks success. Only that prefix
            ' is tested, so the id, name or src that follows it does not matter.
            If Not String.IsNullOrEmpty(frameInfo) AndAlso frameInfo.StartsWith("找到框架") Then
                _currentFrameInfo = String.Format("框架已切换: {0}", targetSelector)
                DebugLog(String.Format("成功切换到框架: {0}", targetSelector))

                ' 额外测试：尝试访问框架内容（仅同域支持）
                Dim testJs As String = $"(function(){{ try {{ var iframe = document.querySelector({JsonConvert.ToString(targetSelector)}); return iframe.contentWindow && iframe.contentWindow.document ? '可访问' : '无法访问'; }} catch(e) {{ return '访问错误: ' + e.message; }} }})()"
                Dim accessCheck As String = ExecuteScript(testJs, Nothing, 15000, False)
                DebugLog(String.Format("框架访问测试: {0}", accessCheck))

                ' Reading contentWindow.document of a cross-origin frame throws, so the script
                ' returns "访问错误" and the switch falls through to the failure path.
                If Not String.IsNullOrEmpty(accessCheck) AndAlso accessCheck.StartsWith("可访问") Then
                    Return True
                Else
                    ' 框架元素存在但无法访问（可能是跨域）
                    DebugLog(String.Format("框架存在但不可访问: {0}", targetSelector))
                End If
            End If

            ' 框架不存在或不可访问 → 恢复主文档选择器
            DebugLog(String.Format("框架不存在或不可访问: {0}", targetSelector))
            _currentFrameSelector = ""
            ' The page URL only chooses the status text. When the current page is the DevTools
            ' page itself, the text asks for that page to be closed first.
            Dim mainDocUrl As String = ExecuteScript("window.location.href", Nothing, 15000, False)
            If mainDocUrl IsNot Nothing AndAlso Not mainDocUrl.StartsWith("devtools://devtools/") Then
                _currentFrameInfo = "框架未找到" ' 主文档还在
            Else
                _currentFrameInfo = "关闭调试器页面后，再查找框架" ' 当前页面是调试器页面
            End If

            Return False

        Catch ex As Exception
            DebugLog(String.Format("切换框架异常: {0}", ex.Message))
            ' After an exception the selector and the status text are both reset to empty.
            _currentFrameSelector = ""
            _currentFrameInfo = ""
            Return False
        End Try
    End Function


#End Region

End Class

End Namespace
