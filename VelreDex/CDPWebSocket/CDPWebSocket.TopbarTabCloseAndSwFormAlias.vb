' Drives the connected browser page by running JavaScript snippets through ExecuteScript and
' reading back their string replies. It closes top-bar tabs, reads the active tab, and collects
' the page banner. It also maps a form's field labels to field names and handles autocompleter
' fields. Failures are written to DebugLog and turned into 0, "", Nothing or an empty result
' rather than thrown, and the public methods leave a status line in _pubInfo. Alias lookups pair
' SwFormAliasKeys, which builds prefixes from menu_id, the last URL path segment and the form
' mode, with the "prefix|alias" keys that SwFormAddAlias writes into the table.
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Threading
Imports VelreDex.CDPWebSocket
Imports VelreDex.DictionaryCOM

Namespace CDPWebSocket
Partial Public Class CDPWebSocket
    Implements ICDPWebSocket

    ''' <summary>
    ''' 顶栏智能关闭：其他/全部/除当前 → 内置按钮；指定 tab → JS 批量关闭（支持索引/名称含正则）
    ''' </summary>
    ''' <param name="tab">当 closeMode 为 其他 全部 除当前 时可传 null/空</param>
    ''' <param name="closeMode">其他/other | 除当前/except | 全部/all ；为空则仅按 tab 关闭 → ≥1 索引，≤0 当前，名称/正则匹配</param>
    ''' <param name="wait"></param>
    ''' <param name="tab_名称正则或索引或当前_空配合closeMode"></param>
    Public Function swTopbarTabClose(Optional tab As Object = Nothing,
                                    Optional closeMode As String = "",
                                    Optional wait As Boolean = True,
                                    Optional tab_名称正则或索引或当前_空配合closeMode As String = "") As Integer _
                                    Implements ICDPWebSocket.swTopbarTabClose

        Try
            ' The connection is checked before switching to the document, so a dead connection
            ' returns 0 without sending anything to the page.
            If Not IsConnectedTrue("") Then Return 0
            SwitchToDocument()

            ' Trim and ToLower make English modes case-insensitive ("ALL" becomes "all") and leave
            ' Chinese text as it is. The branch below is taken only for 其他, other, except, 除当前, 全部
            ' or all. Any other non-empty text, such as "全部关闭", falls through to the tab path.
            Dim mode As String = If(closeMode, "").Trim.ToLower

            ' ========== 按 closeMode 或 tab 参数双通道 ==========
            If Not (mode <> "其他" AndAlso mode <> "other" AndAlso mode <> "except" AndAlso
                mode <> "除当前" AndAlso mode <> "全部") OrElse
                mode = "all" Then
                ' 其他/全部/除当前 → 内置按钮，只认按钮可用性
                Dim keepCurrent As Boolean = mode.Contains("其他") OrElse mode = "other" OrElse mode = "except" OrElse
                mode.Contains("除")

                ' The tab count is taken before the click because the return value is the drop in
                ' that count. A reply that doesn't parse leaves totalBefore at 0.
                Dim totalBefore As Int32 = 0
                Int32.TryParse(ExecuteScript(SwTabCountJs, Nothing, 2000, False), totalBefore)

                ' Only the reply "1" counts as a successful click on the built-in button. Any
                ' other reply ends the call with 0 and leaves the tabs untouched.
                Dim ret As String = ExecuteScript(SwTopbarCloseBuiltInJs(keepCurrent), Nothing, 3000, False)
                If ret <> "1" Then
                    DebugLog($"[swTopbarTabClose] 内置按钮不可用 ret={ret} mode={closeMode}")
                    Return 0
                End If

                ' Closing is asynchronous in the page, so the count is polled every 200 ms for at
                ' most 3 s and the loop stops at the first drop. If the count never drops,
                ' totalAfter stays equal to totalBefore.
                Dim deadline = DateTime.Now.AddSeconds(3)
                Dim totalAfter As Int32 = totalBefore
                Do While DateTime.Now < deadline
                    Int32.TryParse(ExecuteScript(SwTabCountJs, Nothing, 2000, False), totalAfter)
                    If totalAfter < totalBefore Then Exit Do
                    Thread.Sleep(200)
                Loop

                ' With 6 tabs before and 1 after, n is 5. Math.Max keeps the result at 0 if the
                ' count went up, for example because a tab opened while the loop was waiting.
                Dim n As Int32 = Math.Max(0, totalBefore - totalAfter)
                _pubInfo = $"顶栏已关闭({closeMode}): {n}个"
                DebugLog(_pubInfo)
                ' WaitForNetworkIdle runs only after the click succeeded. On this path it runs
                ' even when n is 0.
                If wait Then WaitForNetworkIdle(5, 300, 100)
                Return n
            End If

            ' ======= 指定 tab 路径 =======
            Dim isIndex As Boolean = False
            Dim no As Int32 = 0
            Dim pattern As String = ""

            ' Without a recognised closeMode the tab argument is required, so Nothing does nothing
            ' and returns 0.
            If tab Is Nothing Then
                DebugLog($"[swTopbarTabClose] tab 为空且未指定 closeMode，不执行")
                Return 0
            End If

            ' Only these boxed numeric types count as an index. A Double such as 2.6 is rounded by
            ' Convert.ToInt32 to 3. A string such as "3" is not an index: it goes to the
            ' name/regex path.
            If TypeOf tab Is Int32 OrElse TypeOf tab Is Int64 OrElse TypeOf tab Is Int16 OrElse TypeOf tab Is Double Then
                no = Convert.ToInt32(tab)
                isIndex = (no >= 1)
                If Not isIndex Then pattern = "当前"
            Else
                ' Any non-numeric object, including Decimal or Single, is turned into text and
                ' used as a name or regex pattern.
                pattern = Convert.ToString(tab).Trim
            End If

            Dim script As String

            ' tab="当前" → 关闭当前激活 tab,静默
            If pattern = "当前" Then
                ' This covers both an index ≤ 0 and the literal text 当前. The script's "1" counts
                ' as one closed tab, and every other reply counts as 0.
                script = ExecuteScript(SwTopbarCloseActiveJs(), Nothing, 3000, False)
                Dim n0 As Int32 = If(script = "1", 1, 0)
                _pubInfo = $"顶栏已关闭(当前): {n0}个"
                DebugLog(_pubInfo)
                If n0 > 0 AndAlso wait Then WaitForNetworkIdle(5, 300, 100)
                Return n0
            End If

            ' 其他路径走 JS 批量关闭（皆为单参数调用）
            script = ExecuteScript(SwTopbarCloseMatchJs(isIndex, no, JsonConvert.ToString(pattern), 1), Nothing, SW_NO_RANGE_MAX, False)
            ' JsonConvert.ToString has already quoted and escaped the pattern as a JavaScript
            ' string literal, so quotes in a tab name cannot break the script.
            Dim ret1 As Int32 = 0
            ' If(script, "0") turns a Nothing reply into 0. A reply that isn't a number also
            ' leaves ret1 at 0.
            Int32.TryParse(If(script, "0"), ret1)

            ' The reply "-2" is logged as a bad regex. It also parses to -2, which is then
            ' returned to the caller.
            If script = "-2" Then DebugLog($"[swTopbarTabClose] 正则非法: {pattern}")
            _pubInfo = $"顶栏已关闭(匹配'{pattern}'): {ret1}个"
            DebugLog(_pubInfo)
            If ret1 > 0 AndAlso wait Then WaitForNetworkIdle(5, 300, 100)
            Return ret1
        Catch ex As Exception
            ' Any exception, such as a script timeout inside ExecuteScript, is logged and reported
            ' as 0 closed tabs.
            DebugLog($"[swTopbarTabClose] 异常: {ex.Message}")
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' 获取顶栏当前激活 tab
    ''' </summary>
    ''' <param name="No">0=name,1=url,2=完整Json,3=对应html元素</param>
    ''' <param name="No_名称0网址1Json2元素3">同 No</param>
    ''' <returns></returns>
    Public Function swTopbarTabCurrent(Optional No As Int32 = 0, Optional No_名称0网址1Json2元素3 As String = "") As Object _
        Implements ICDPWebSocket.swTopbarTabCurrent
        Try
            ' Here the document switch comes before the connection check, unlike swTopbarTabClose.
            SwitchToDocument()

            If Not IsConnectedTrue("") Then Return Nothing
            Select Case No
                Case 3
                    ' No = 3 returns the active tab's anchor element straight away and never runs
                    ' the JSON script.
                    Return FindElementByCss(".page-tabs-content a.active.J_menuTab", "", 0, 1, 2, "", 0F, 0, "and或or", "", "")
                Case Else
            End Select

            Dim ret As String = ExecuteScript(SwTopbarActiveJs(), Nothing, 3000, False)
            ' An empty reply or "{}" means no active tab. The result then keeps the type the
            ' caller expects: "{}" for No = 2 and "" for every other No.
            If String.IsNullOrEmpty(ret) OrElse ret = "{}" Then Return If(No = 2, "{}", "")

            Select Case No
                Case 1
                    ' A missing "url" key gives "" rather than an exception. Any No other than 1,
                    ' 2 or 3 falls to the name branch below.
                    Return If(JObject.Parse(ret)("url") IsNot Nothing, JObject.Parse(ret)("url").ToString(), "")
                Case 2
                    Return ret
                Case Else
                    Return If(JObject.Parse(ret)("name") IsNot Nothing, JObject.Parse(ret)("name").ToString(), "")
            End Select
        Catch ex As Exception
            DebugLog($"[swTopbarTabCurrent] 异常: {ex.Message}")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' 从页面横幅中采集 userInfo / cardType / accountType / applyDate / menuName / menuId 等信息。
    ''' </summary>
    ''' <param name="No">0=字典, 1=Json, 2=元素集合</param>
    ''' <returns>
    ''' 若得到信息: 正常输出，若查不到相应信息 返回空字典或 "{}"
    ''' </returns>
    Public Function swBannerInfo(Optional No As Int32 = 0, Optional No_字典0Json1元素集合2 As String = "") As Object _
        Implements ICDPWebSocket.swBannerInfo
        Try
            SwitchToDocument()

            If Not IsConnectedTrue("") Then Return Nothing
            ' No = 2 returns the raw element set for the six banner ids and skips the text parsing
            ' below.
            If No = 2 Then Return FEs("#userInfo,#cardType,#accountTypeCn,#applyDate,#menuName,#menuId", "", -1, 1, 2, "", 0F, 0, "and或or", "", "")

            ' 顶部菜单标题: #userInfo（一行）, #cardType, #accountTypeCn
            Dim js As String =
            "(function(){" &
            "try{" &
              "function txt(sel){var e=document.querySelector(sel);return e?(e.textContent||'').replace(/\s+/g,' ').trim():'';}" &
              "var u=txt('#userInfo');" &
              "var parts=u.split(/\s+/).filter(function(s){return s!=='';});" &
              "var ad=txt('#applyDate');" &
              "var m=ad.match(/(\d{4})年(\d{1,2})月(\d{1,2})日/);" &
              "var dt=(m&&m.length===4)?(m[1]+'-'+('0'+m[2]).slice(-2)+'-'+('0'+m[3]).slice(-2)):'';" &
              "var midEl=document.querySelector('#menuId');" &
              "var mid=midEl?(midEl.value||''):'';" &
              "var env=false;try{var e2=document.querySelector('#train_environment');env=!!(e2&&e2.offsetParent!==null);}catch(e1){}" &
              "return JSON.stringify({" &
                "userInfo:u," &
                "company:(parts.length>0?parts[0]:'')," &
                "operator:(parts.length>1?parts.slice(1).join(' '):'')," &
                "cardType:txt('#cardType')," &
                "accountType:txt('#accountTypeCn')," &
                "applyDateRaw:ad," &
                "applyDate:dt," &
                "menuName:txt('#menuName')," &
                "menuId:mid," &
                "isTestEnv:env});" &
            "}catch(e){return '{}';}" &
            "})()"

            ' The script joins runs of whitespace into one space, then splits #userInfo on spaces.
            ' The first word becomes company and every later word is joined into operator. A 年月日
            ' date in #applyDate is rewritten as yyyy-MM-dd, with month and day padded to two
            ' digits, so month 3 becomes "03". #menuId is read from its value property. isTestEnv
            ' is true only if #train_environment exists and is rendered, meaning its offsetParent
            ' is not null.
            Dim ret As String = ExecuteScript(js, Nothing, SW_NO_RANGE_MAX, False)
            ' "{}" is what the script returns on its own error, so that case is treated the same
            ' as an empty reply.
            If String.IsNullOrEmpty(ret) OrElse ret = "{}" Then
                DebugLog("[swBannerInfo] 横幅信息采集为空（可能不在单一窗口主页面）")
                If No = 1 Then Return "{}"
                Return New DictionaryCOM.DictionaryCOM
            End If

            ' No = 1 hands back the JSON text exactly as the page produced it, without parsing it.
            If No = 1 Then Return ret

            Dim j As JObject = JObject.Parse(ret)
            ' Every value is stored twice, under an English key and a Chinese key, so callers can
            ' look it up by either name.
            Dim dict As New DictionaryCOM.DictionaryCOM
            dict.Add("userInfo", JVal(j, "userInfo"), False)                   ' 原样，如 "公司名称 操作员 [务实][查验] 2023年2月16日"
            dict.Add("原文", JVal(j, "userInfo"), False)
            dict.Add("company", JVal(j, "company"), False)                      ' 分割后的第一段，即公司名称
            dict.Add("公司名称", JVal(j, "company"), False)
            dict.Add("operator", JVal(j, "operator"), False)                    ' 分割后第二段起合并，即操作员及角色
            dict.Add("操作员", JVal(j, "operator"), False)
            dict.Add("cardType", JVal(j, "cardType"), False)                    ' 如 "正式账号海关签发卡库"
            dict.Add("卡类型", JVal(j, "cardType"), False)
            dict.Add("accountType", JVal(j, "accountType"), False)               ' 如 "进出口企业通用账号"
            dict.Add("账号类型", JVal(j, "accountType"), False)
            dict.Add("applyDateRaw", JVal(j, "applyDateRaw"), False)             ' 原始 "2023年2月16日"
            dict.Add("卡有效期", JVal(j, "applyDateRaw"), False)
            dict.Add("applyDate", JVal(j, "applyDate"), False)                   ' 转 "2023-02-16"
            dict.Add("有效期至", JVal(j, "applyDate"), False)
            dict.Add("menuName", JVal(j, "menuName"), False)                    ' 如 "通关无纸化/单一窗口"，不含 "(切换)"
            dict.Add("业务模块", JVal(j, "menuName"), False)
            dict.Add("menuId", JVal(j, "menuId"), False)                        ' 如 "npts"
            dict.Add("模块代码", JVal(j, "menuId"), False)
            dict.Add("isTestEnv", JVal(j, "isTestEnv"), False)                  ' #train_environment 是否可见
            dict.Add("测试环境", JVal(j, "isTestEnv"), False)
            ' The summary in _pubInfo uses the normalized applyDate, not the raw banner text.
            _pubInfo = $"横幅: {JVal(j, "company")} {JVal(j, "operator")} {JVal(j, "applyDate")} [{JVal(j, "menuId")}]"
            Return dict
        Catch ex As Exception
            DebugLog($"[swBannerInfo] 异常: {ex.Message}")
            If No = 1 Then Return "{}"
            Return New DictionaryCOM.DictionaryCOM
        End Try
    End Function

    ''' <summary>
    ''' Reads a JSON property as text. A missing key, a JSON null or an exception all give "", so a
    ''' banner field that is absent never puts Nothing into the dictionary.
    ''' </summary>
    Private Function JVal(ByVal o As JObject, ByVal key As String) As String
        Try
            Dim t = o(key)
            Return If(t IsNot Nothing AndAlso t.Type <> JTokenType.Null, t.ToString(), "")
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' 内置别名字典（样板）。
    ''' 键格式：
    '''   "modeName|aliasName" 表单级,最精确
    '''   "modeName"           模式级
    '''   "通用"                价值最低
    ''' </summary>
    Private Shared Function SwFormBuildAliasTable() As Dictionary(Of String, String)
        ' The table compares keys ignoring case, so a mode or menu key written in a different case
        ' still finds its entries.
        Dim d As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        ' ===== 通用层（所有 form 都可用）=====
        SwFormAddAlias(d, "dec001", "统一编号=cusCiqNo,报关单号=entryId,海关编号=entryId,提运单号=billNo,境内收发货人=cnsnTradeCode,申报地海关=customMaster,最近操作时间=updateTime,最近操作时间从=updateTime,最近=updateTime,最近操作时间至=updateTimeEnd,至=updateTimeEnd,日期类型=operateDate,时间类型=operateDate,日期=operateDate,时间=operateDate,是否结关=tableFlagName,报关单类型代码=dclTrnRelFlag,企业类别代码=etpsCategory,进出口标志代码=cusIEFlag,申报地海关代码=customMaster,是否结关代码=tableFlag")
        ' These entries are keyed "dec001|基本查询|alias". They are reached only through the
        ' mode-level key that SwFormAliasKeys builds when #decQuery reports the basic query page.
        SwFormAddAlias(d, "dec001|基本查询", "进出口标志=cusIEFlag1Name,报关单类型=dclTrnRelFlag1Name,企业类别=etpsCategory1Name,申报地海关=customMaster1Name")
        SwFormAddAlias(d, "dec001|高级查询", "进出口标志=cusIEFlagName,报关单类型=dclTrnRelFlagName,企业类别=etpsCategoryName,操作类型=operTypeName,报关状态=cusDecStatusName,贸易国别=cusTradeNationCodeName,检验检疫受理机关=orgCodeName,操作类型代码=operType,报关状态代码=cusDecStatus,贸易国别代码=cusTradeNationCode,检验检疫受理机关代码=orgCode,提运单号模糊=q_billNo,提运单号精确查询=isBillNoExactQuery")

        ' One mapping string is registered under both "trn" and "zgdquery", so either page key
        ' finds the same fields.
        Dim trn As String = "预录入号=preNo,转关单号=zgdNo,提运单号=billNo,运单号=wbNo,申报日期=iEDate"
        SwFormAddAlias(d, "trn", trn)
        SwFormAddAlias(d, "zgdquery", trn)

        Dim decCommon As String = "清单编号=seqNo,核注清单编号=etsCard,账册号=emsNo,报关标志=decFlagName,申报日期=eDate,清单状态=invtStatusName,手账册编号=bookNo,预录入统一编号=seqNo"
        ' Including "通用" here means decCommon also fills the lowest-priority layer, which
        ' SwFormAliasKeys always appends as the last key.
        Dim decBizs = New String() {"bws", "npts", "sas", "nems", "query", "通用"}
        For Each bizName In decBizs
            SwFormAddAlias(d, bizName, decCommon)
        Next

        Return d
    End Function

    ''' <summary>
    ''' 将 "别名=字段名,别名=字段名,..." 解析并写入字典，键为 bizKey|别名
    ''' </summary>
    Private Shared Sub SwFormAddAlias(d As Dictionary(Of String, String), bizKey As String, pair As String)
        ' Each comma-separated item is cut at its first "=". For example, "清单编号=seqNo" under
        ' bizKey "bws" becomes d("bws|清单编号") = "seqNo".
        Dim pairs() = pair.Split(","c)
        For Each p1 In pairs
            Dim p2 = p1.Trim()
            Dim idx = p2.IndexOf("="c)
            ' Items with no "=", or with "=" as the first character, are skipped. A repeated alias
            ' overwrites the earlier value, because the indexer is assigned rather than calling
            ' Add.
            If idx > 0 Then
                d(bizKey & "|" & p2.Substring(0, idx).Trim()) = p2.Substring(idx + 1).Trim()
            End If
        Next
    End Sub

    Private Sub SwFormClearCache()
        ' Clearing happens under the same lock object that guards _swFormQueryCache, so it is
        ' serialized against any other code that takes that lock.
        SyncLock _swFormQueryCacheLock
            _swFormQueryCache.Clear()
        End SyncLock
    End Sub

    ''' <summary>
    ''' 取当前网址路径的最后一段（小写）作为业务键
    ''' </summary>
    Private Function SwFormBizKey() As String
        Try
            Dim pageUrl As String = Url()
            If String.IsNullOrEmpty(pageUrl) Then Return ""
            ' Only the query string is removed. For example, "…/sas/InvtQuery?x=1" gives the key
            ' "invtquery".
            Dim path As String = pageUrl.Split("?"c)(0)  ' 去掉 query 部分
            Dim parts() As String = path.Split("/"c)
            ' The loop scans backwards and skips empty segments, so a trailing slash such as
            ' "…/npts/" still gives "npts".
            For i As Integer = parts.Length - 1 To 0 Step -1
                Dim seg As String = parts(i).Trim()
                If seg <> "" Then Return seg.ToLower()
            Next
            Return ""
        Catch ex As Exception
            DebugLog($"[SwFormBizKey] 异常: {ex.Message}")
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' 读 menu_id (npts/nems)，全部 low-case
    ''' </summary>
    Private Function SwFormMenuId() As String
        Try
            ' The top window's address is read first, because the form may be inside a frame. If
            ' reading it throws, the frame's own address is used.
            Dim js As String =
        "(function(){try{" &
        "var u='';" &
        "try{u=window.top.location.href;}catch(e1){u=location.href;}" &
        "var m=u.match(/[?&]menu_id=([^&]+)/);" &
        "return m?m[1]:'';" &
        "}catch(e){return '';}})()"
            Dim r As String = ExecuteScript(js, Nothing, 3000, False)
            ' The value is taken exactly as it appears in the URL and is not URL-decoded.
            ' "…&menu_id=NPTS&…" gives "npts", and a missing parameter gives "".
            Return If(r, "").Trim().ToLower()
        Catch ex As Exception
            DebugLog($"[SwFormMenuId] 异常: {ex.Message}")
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' 判断当前 form 是"基本查询/高级查询/单界面"。
    ''' dec001 类业务（带 #decQuery）靠 queryPage 属性区分；
    ''' 其他 form（bws/npts 等）统一算"单界面"。
    ''' 返回 "基本查询" / "高级查询" / "单界面"。
    ''' </summary>
    Private Function SwFormFormMode() As String
        ' A page without #decQuery, or with any other queryPage value, comes back as "" and is
        ' classed as 单界面.
        Dim qp As String = SwFormGetAttrJs("#decQuery", "queryPage")
        If qp = "cusBasicQuery" Then Return "基本查询"
        If qp = "cusAdvancedQuery" Then Return "高级查询"
        Return "单界面"
    End Function

    ''' <summary>
    ''' 按优先级生成别名字典的查找键
    ''' </summary>
    Private Function SwFormAliasKeys(bizKey As String) As List(Of String)
        Dim keys As New List(Of String)
        Dim mid As String = SwFormMenuId()
        Dim mode As String = SwFormFormMode()
        ' Mode-qualified keys are added only on the two dec query modes, so they come first when
        ' present. With menu_id "npts", path key "abc" and 高级查询 the list is: npts|高级查询, abc|高级查询,
        ' npts, abc, 通用.
        If mode <> "单界面" Then
            If mid <> "" Then keys.Add(mid & "|" & mode)
            If bizKey <> "" Then keys.Add(bizKey & "|" & mode)
        End If
        If mid <> "" Then keys.Add(mid)
        If bizKey <> "" Then keys.Add(bizKey)
        ' "通用" is always the last key, so the lowest-priority layer is tried only after every more
        ' specific key.
        keys.Add("通用")
        Return keys
    End Function

    ''' <summary>
    ''' 解析 formSel:
    ''' 传空白: → 取第一个可见的 form[id]
    ''' 传数字: → "form[id]:eq(N)"
    ''' 传文本: → 直接解析选择器
    ''' </summary>
    Private Function SwFormResolveFormSel(formSel As String) As String
        Try
            If String.IsNullOrWhiteSpace(formSel) Then
                ' For blank input, the script returns the first form[id] in document order that is
                ' rendered, shown by a non-null offsetParent, written as "#id".
                Dim script As String = "(function(){try{var fs=document.querySelectorAll('form[id]');for(var i=0;i<fs.length;i++){if(fs[i].offsetParent!==null&&fs[i].id)return '#'+fs[i].id;}return '';}catch(e){return '';}})()"
                Dim r = ExecuteScript(script, Nothing, 3000, False)
                If String.IsNullOrEmpty(r) Then
                    DebugLog("[SwFormResolveFormSel] 未找到可见 form[id]")
                    Return ""
                End If
                Return r
            End If
            If IsNumeric(formSel) Then
                ' Numeric text becomes an :eq(N) selector. CInt rounds fractional text to a whole
                ' number.
                Return ResolveSelectorBridge($"form[id]:eq({CInt(formSel)})")
            End If
            Return ResolveSelectorBridge(formSel.Trim())
        Catch ex As Exception
            DebugLog($"[SwFormResolveFormSel] 异常: {ex.Message}")
            ' On an exception, the trimmed input is returned unresolved, and blank input returns
            ' "".
            Return If(String.IsNullOrWhiteSpace(formSel), "", formSel.Trim())
        End Try
    End Function

    ''' <summary>
    ''' 读一个元素的某个 attribute 值。空返回 ""
    ''' </summary>
    Private Function SwFormGetAttrJs(selector As String, attrName As String) As String
        ' Both the selector and the attribute name are embedded as JSON-escaped string literals. A
        ' missing element or a missing attribute both give "" rather than null.
        Dim script As String =
            "(function(){try{" &
            "var e=document.querySelector(" & JsonConvert.ToString(selector) & ");" &
            "return e?(e.getAttribute(" & JsonConvert.ToString(attrName) & ")||''):''" &
            ";}catch(e2){return '';}})()"
        Return ExecuteScript(script, Nothing, 3000, False)
    End Function

    ''' <summary>
    ''' 通过 label 文本找到对应输入控件，返回其 name 或 id
    ''' </summary>
    Private Function SwFormProbeFieldByLabel(aliasName As String, formSel As String) As String
        Try
            ' An empty formSel falls back to SW_TRV_FORM_SEL as the search root.
            Dim formSelJs As String = JsonConvert.ToString(If(String.IsNullOrEmpty(formSel), SW_TRV_FORM_SEL, formSel))
            ' Label text and alias are compared in lower case and matched as substrings in either
            ' direction, so "提运单号" matches a label "提运单号模糊" and the reverse. The first matching
            ' label in document order decides. Its input is looked for in the next .itswInput
            ' sibling, or else in the first .itswInput under the same parent. The first input's
            ' name is returned, else its id. If that input has neither, the result is "" without
            ' trying further labels.
            Dim js As String =
            "(function(){try{" &
            "var base=document.querySelector(" & formSelJs & ");" &
            "if(!base)return '';" &
            "var t=" & JsonConvert.ToString(aliasName) & ".toLowerCase();" &
            "var labels=base.querySelectorAll('label,span.control-label,div.itswLable label');" &
            "for(var i=0;i<labels.length;i++){" &
            "var nm=(labels[i].textContent||'').trim().toLowerCase();if(!nm)continue;" &
            "if(nm.indexOf(t)===-1&&t.indexOf(nm)===-1)continue;" &
            "var box=labels[i].closest('div.itswLable')||labels[i].closest('div');" &
            "if(!box)continue;" &
            "var inputBox=box.nextElementSibling;" &
            "while(inputBox&&!inputBox.classList.contains('itswInput'))inputBox=inputBox.nextElementSibling;" &
            "if(!inputBox){var p=box.parentElement;if(p){var sibs=p.querySelectorAll('div.itswInput');if(sibs.length>0)inputBox=sibs[0];}}" &
            "if(!inputBox)continue;" &
            "var inputs=inputBox.querySelectorAll('input,select,textarea');" &
            "if(inputs.length===0)continue;" &
            "var first=inputs[0];" &
            "return first.name||first.id||'';" &
            "}return '';" &
            "}catch(e){return '';}})()"
            Dim r = ExecuteScript(js, Nothing, 3000, False)
            Return If(r, "").Trim()
        Catch ex As Exception
            DebugLog($"[SwFormProbeFieldByLabel] 异常: {ex.Message}")
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' 判定元素种类 (select / text / hidden / radio / checkbox / autocompleter)
    ''' </summary>
    Private Function SwFormElementKind(formSel As String, field As String) As String
        Try
            ' The field is looked up by name first, then by id with CSS.escape. The checks run in
            ' order: select, textarea, hidden, radio, checkbox, then the autocompleter-node class.
            ' So a hidden input with that class still reports "hidden".
            Dim js As String =
            "(function(){try{" &
            "var base=document.querySelector(" & JsonConvert.ToString(formSel) & ");" &
            "if(!base)return '';" &
            "var f=" & JsonConvert.ToString(field) & ";" &
            "var el=base.querySelector('[name=""'+f+'""]');" &
            "if(!el){try{el=base.querySelector('#'+CSS.escape(f));}catch(e2){el=base.querySelector('#'+f);}}" &
            "if(!el)return '';" &
            "var tg=(el.tagName||'').toLowerCase();" &
            "if(tg==='select')return 'select';" &
            "if(tg==='textarea')return 'text';" &
            "var ty=(el.getAttribute('type')||'').toLowerCase();" &
            "if(ty==='hidden')return 'hidden';" &
            "if(ty==='radio')return 'radio';" &
            "if(ty==='checkbox')return 'checkbox';" &
            "if((' '+el.className+' ').indexOf(' autocompleter-node ')>-1)return 'autocompleter';" &
            "return 'text';" &
            "}catch(e){return '';}})()"
            Dim r = ExecuteScript(js, Nothing, 3000, False)
            ' An empty result means the form or the field was not found. Callers cannot tell this
            ' apart from a script failure.
            Return If(r, "").Trim().ToLower()
        Catch ex As Exception
            DebugLog($"[SwFormElementKind] 异常: {ex.Message}")
            Return ""
        End Try
    End Function

    Private Function SwFormAutocompleterPick(fq As IFormQuery, formSel As String, field As String, text As String) As String
        ' First the text is typed through fq.SetField. Then the drop-down is polled for a matching
        ' entry, which is clicked. Finally the hidden code input beside the field is read, and
        ' that value is what the method returns.
        Try
            ' 匹配优先级:data-label 精确 → startsWith → includes;命中则 click(驱动原页 selectInput 同步 hiddenInput.value)
            ' 只返回已同步的 hiddenInput.value, 不兜底返回 text；超时 4000ms
            If Not fq.SetField(field, text, True) Then
                DebugLog($"[SwFormAutocompleterPick] 键入失败: {field}")
                Return ""
            End If

            ' The element is looked up by id before name here, the reverse of SwFormElementKind.
            ' Entries are compared by data-label, falling back to their text. The exact match,
            ' startsWith and includes passes run in that order, and the first hit in list order
            ' wins.
            Dim pickScript As String = "(function(){try{" &
            "var base=document.querySelector(" & JsonConvert.ToString(formSel) & ");" &
            "if(!base)return '';" &
            "var f=" & JsonConvert.ToString(field) & ";" &
            "var el=base.querySelector('#'+CSS.escape(f))||base.querySelector('[name=""'+f+'""]');" &
            "if(!el)return '';" &
            "var t=" & JsonConvert.ToString(text) & ".toLowerCase();" &
            "var box=el.closest('.input-group')||el.parentElement;" &
            "var lis=box.querySelectorAll('.autocompleter-list li');" &
            "var hit=null;" &
            "for(var i=0;i<lis.length;i++){" &
            "var lb=(lis[i].getAttribute('data-label')||lis[i].textContent||'').trim().toLowerCase();" &
            "if(lb===t){hit=lis[i];break;}}" &
            "if(!hit){for(var j=0;j<lis.length;j++){" &
            "var lb2=(lis[j].getAttribute('data-label')||lis[j].textContent||'').trim().toLowerCase();" &
            "if(lb2.indexOf(t)===0){hit=lis[j];break;}}}" &
            "if(!hit){for(var k=0;k<lis.length;k++){" &
            "var lb3=(lis[k].getAttribute('data-label')||lis[k].textContent||'').trim().toLowerCase();" &
            "if(lb3.indexOf(t)>-1){hit=lis[k];break;}}}" &
            "if(!hit)return '';" &
            "var dv=hit.getAttribute('data-value')||'';" &
            "hit.click();" &
            "return dv;}catch(e){return '';}})()"
            ' Retries until the drop-down list has produced a hit. Each call may itself take up to
            ' 3000 ms, so a call started just before 4000 ms can push the total to about 7 s. An
            ' empty text picks nothing (it leaves the condition open), so no entry is sought.
            Dim deadline As Stopwatch = Stopwatch.StartNew()
            Dim dataValue As String = ""
            Do While text <> "" AndAlso deadline.ElapsedMilliseconds < 4000
                dataValue = ExecuteScript(pickScript, Nothing, 3000, False)
                If Not String.IsNullOrEmpty(dataValue) Then Exit Do
                Thread.Sleep(300)
            Loop

            ' This reads the first hidden input inside the field's .input-group, or inside its
            ' parent when there is no group. That input is where the page keeps the selected code.
            Dim getCodeScript As String = "(function(){try{" &
            "var base=document.querySelector(" & JsonConvert.ToString(formSel) & ");" &
            "if(!base)return '';" &
            "var el=base.querySelector('#'+CSS.escape(" & JsonConvert.ToString(field) & "));" &
            "if(!el){el=base.querySelector('[name=""'+" & JsonConvert.ToString(field) & "+'""]');}" &
            "if(!el)return '';" &
            "var box=el.closest('.input-group')||el.parentElement;" &
            "var h=box.querySelector('input[type=""hidden""]');" &
            "return h?(h.value||''):'';" &
            "}catch(e){return '';}})()"

            Dim v As String = ExecuteScript(getCodeScript, Nothing, 3000, False)
            ' The blur/change fallback runs only when no entry was clicked and the hidden input is
            ' still empty. If an entry was clicked but the hidden value is empty, "" is returned
            ' without retrying.
            If String.IsNullOrEmpty(v) AndAlso String.IsNullOrEmpty(dataValue) Then
                ' 兜底:补 blur/change 后再读 hidden 一次
                Dim triggerScript As String = "(function(){try{" &
                "var base=document.querySelector(" & JsonConvert.ToString(formSel) & ");" &
                "if(!base)return '';" &
                "var el=base.querySelector('#'+CSS.escape(" & JsonConvert.ToString(field) & "));" &
                "if(!el){el=base.querySelector('[name=""'+" & JsonConvert.ToString(field) & "+'""]');}" &
                "if(el){el.dispatchEvent(new Event('blur',{bubbles:true}));el.dispatchEvent(new Event('change',{bubbles:true}));}" &
                "return '';}catch(e){return '';}})()"
                ExecuteScript(triggerScript, Nothing, 3000, False)
                ' The 500 ms pause gives the page's blur/change handlers time to write the hidden
                ' input before it is read again.
                Thread.Sleep(500)
                v = ExecuteScript(getCodeScript, Nothing, 3000, False)
            End If

            _pubInfo = If(v <> "",
                            $"autocompleter[{field}] 选'{text}' → 代码域已同步为'{v}'",
                            $"autocompleter[{field}] 选'{text}' → 未确认代码域同步（下拉无匹配项或无 li 生成）")
            DebugLog("[SwFormAutocompleterPick] " & _pubInfo)
            ' The clicked entry's data-value is used only to decide on the fallback. The result is
            ' always the hidden input's value, which may be "".
            Return v
        Catch ex As Exception
            DebugLog($"[SwFormAutocompleterPick] 异常: {ex.Message}")
            Return ""
        End Try
    End Function


End Class
End Namespace
