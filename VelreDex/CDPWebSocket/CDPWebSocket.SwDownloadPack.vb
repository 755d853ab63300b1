' Builds a download batch from a spreadsheet range and hands it to SwDownloadDocs. SwDownloadPack
' reads the header, then turns each requested type into a "number|column[|预查]" key through
' SwPackResolveType. It finds each key's number column by matching header text, then walks every
' non-blank data row. Along the way it converts numbers online where needed and fills parallel
' code, type, rename and I/E lists, which are comma-joined for SwDownloadDocs. A retry-only branch
' skips all of this and replays the stored failure list. SwPackCellStr turns header and data cells
' into text; SwNormalizeList and SwServerSessionExpired are standalone helpers.
Namespace CDPWebSocket
    Partial Public Class CDPWebSocket
        Implements ICDPWebSocket

        ' ==========================================================
        ' SwDownloadPack：下载端一站式组包入口。
        ' 流程：表格+类型串(types) -> 组包(表头名定位编号列/可选重命名列) -> SwDownloadDocs 下载 -> 返回结果字典。
        ' 重命名列 renameCol 可选：省略=不重命名；显式传=列号(1-based)或表头名，按行取该列值作为重命名依据。
        ' ==========================================================
        Public Function SwDownloadPack(Optional sheetData As Object = Nothing, Optional types As String = "", Optional headerRow As Object = Nothing, Optional path As String = "D:\Chrome下载", Optional renameCol As Object = "", Optional merge As Boolean = False, Optional watermarkPath As String = "", Optional skipExisting As Boolean = True, Optional perItemMs As Integer = 1500, Optional retryTimes As Integer = 2, Optional password As String = "88888888", Optional appName As String = "", Optional retryFailed As Boolean = False) As DictionaryCOM.DictionaryCOM Implements ICDPWebSocket.SwDownloadPack
            ' Every result key is filled before any check, so each early error return carries the
            ' full key set, with Chinese and English aliases holding the same value.
            Dim res As New DictionaryCOM.DictionaryCOM
            res("错误") = "" : res("汇总") = "" : res("数据") = New Object(,) {{"", "", "", "", "", "", ""}} : res("失败编号") = "" : res("失败类型") = "" : res("组包") = "" : res("总数") = 0 : res("成功") = 0 : res("失败") = 0 : res("跳过") = 0 : res("中断") = 0 : res("耗时") = 0 : res("成功编号") = "" : res("成功类型") = ""
            ' An empty path falls back to the default folder, and a missing trailing backslash is
            ' added, e.g. "D:\x" becomes "D:\x\". Only this echo is normalised; the raw path
            ' argument is what goes to SwDownloadDocs later.
            res("目录") = If(String.IsNullOrEmpty(path), "D:\Chrome下载", If(path.EndsWith("\"), path, path & "\"))
            res("path") = res("目录") : res("重命名") = "" : res("rename") = res("重命名")
            res("进出口") = "" : res("ie") = res("进出口")
            res("合并") = merge : res("merge") = res("合并")
            res("水印") = watermarkPath : res("watermarkPath") = res("水印")
            res("跳过已存在") = skipExisting : res("skipExisting") = res("跳过已存在")
            res("节奏毫秒") = perItemMs : res("perItemMs") = res("节奏毫秒")
            res("重试次数") = retryTimes : res("retryTimes") = res("重试次数")
            res("重命名列") = SwParamEcho(renameCol) : res("renameCol") = res("重命名列")
            ' 仅补模式：retryFailed=True → 调 SwDownloadDocs 重试失败清单（模拟注入失败集或上轮失败记录），跳过组包。
            If retryFailed AndAlso (_simFailSet.Count > 0 OrElse (_lastFailHas AndAlso _lastFailCodes <> "")) Then
                ' The injected-failure count is read before SwDownloadDocs runs, so the label
                ' below reports the set size as it was when the retry started.
                Dim mfC As Integer = _simFailSet.Count
                ' Retry mode sends no codes and uses _lastFailPath instead of the path argument.
                ' Merge, watermark, rename, perItemMs and retryTimes are fixed here whatever the
                ' caller passed, and the last argument is True rather than the False used in
                ' normal mode.
                Dim resR As DictionaryCOM.DictionaryCOM = SwDownloadDocs("", "1", _lastFailPath, "", "I", False, "", True, 1500, 2, password, appName, True)
                ' Without injected failures, the label counts comma-separated entries in
                ' _lastFailCodes, e.g. "A,B,C" gives 3 票.
                If mfC > 0 Then resR("组包") = "补模拟注入: " & mfC.ToString & " 票（注入线优先，已自动清空）" Else resR("组包") = "补上轮失败: " & _lastFailCodes.Split(","c).Length.ToString & " 票"
                resR("重命名列") = "" : resR("renameCol") = ""
                Return resR
            ElseIf retryFailed Then
                res("错误") = "无失败数据可补：未注入模拟失败（SwSimFailSet）且上轮全部成功或本进程尚无失败记录"
                Return res
            End If
            ' Both absent means normal mode has nothing to work on. If only types is given,
            ' sheetData is still Nothing and the shape check below rejects it.
            If sheetData Is Nothing AndAlso String.IsNullOrEmpty(types) Then res("错误") = "表格参数为空：正常模式必须传 sheetData；仅补下载模式（retryFailed=True）可省略" : Return res
            Try
                ' The licence check comes first inside the Try, so no table parsing or online
                ' query happens for an unlicensed caller.
                If Not mApi.CheckLicenseFast(appName, 0, 0, False, True) Then res("错误") = "授权校验失败" : Return res
                If Not (sheetData IsNot Nothing AndAlso TypeOf sheetData Is Array AndAlso DirectCast(sheetData, Array).Rank = 2) Then res("错误") = "sheetData 须为含表头的二维数组（VBA 侧用区域.Value 取得）" : Return res
                Dim arr As Array = DirectCast(sheetData, Array)
                Dim r1 As Integer = arr.GetLowerBound(0), r2 As Integer = arr.GetUpperBound(0), c1 As Integer = arr.GetLowerBound(1), c2 As Integer = arr.GetUpperBound(1)
                ' At least two rows and one column are required, counted on sheetData itself, even
                ' when headerRow is supplied separately.
                If (r2 - r1) < 1 OrElse (c2 - c1) < 0 Then res("错误") = "sheetData 至少需要表头1行+数据1行" : Return res
                ' headerRow 对齐：
                '   设传 → 直接用，sheetData 全行当数据（要求 sheetData 已去表头）；
                '   省略(表头在数据区首行) → 取 sheetData 首行当表头、数据从第2行起。
                Dim hdr1 As New List(Of String)
                ' dataStart stays at the first row when an external header is given; otherwise the
                ' first row is the header and data starts one row lower.
                Dim dataStart As Integer = r1
                If headerRow IsNot Nothing Then
                    If Not SwPackHeaderToList(headerRow, hdr1) Then res("错误") = "headerRow 须为一维数组/二维单行/CSV串" : Return res
                Else
                    ' hdr1 index j stands for array column c1 + j; every later column lookup adds
                    ' c1 back to a header index for that reason.
                    For c As Integer = c1 To c2 : hdr1.Add(SwPackCellStr(arr.GetValue(r1, c))) : Next : dataStart = r1 + 1
                End If
                ' types 串 -> 类型列表（支持 "报关单,退税联" 或 "报关单|退税联"，全角竖线同样识别）
                Dim ties1() As String = SplitCsvTrim(If(types, "").Replace("｜", "|").Replace("|", ","))
                ' types 为空 → 错误（空串无法确定下载类型）
                If ties1.Length = 0 Then res("错误") = "types 为空：请传勾选类型串（如 报关单,退税联 或 报关单|退税联）" : Return res
                ' 类型 → "编号|列名[|预查]"：未知类型/多义类型直接报错，不静默跳过
                Dim selOrdered As New List(Of String)                          ' "编号|列名[|预查]" 键，按传入顺序
                ' An unresolved name returns "" and an ambiguous one returns "!" plus its
                ' candidates; both stop the whole call. Duplicates are not removed, so passing the
                ' same type twice yields two items per row.
                For Each tt In ties1
                    Dim nm1 As String = SwPackResolveType(tt)
                    If nm1 = "" Then res("错误") = "未知类型: " & tt & "（支持: 报关单 备案清单 放行通知书 审结通知书 查验通知书 准予进卡通知书 退税联 商品附加页 箱号附加页 检验检疫信息附加页 电子委托 或类型编号）" : Return res
                    If nm1.StartsWith("!") Then res("错误") = "类型多义: " & tt & " → " & nm1.Substring(1) : Return res
                    selOrdered.Add(nm1)
                Next
                ' 每个列名在表头定位列号（按表头名，不依赖默认下标），表头无该列则报错
                Dim noCol As New Dictionary(Of String, Integer)
                For Each sK In selOrdered
                    ' noCol is keyed by column name, so several types sharing one number column
                    ' are located only once.
                    Dim sP1() As String = sK.Split("|"c), sN1 As String = sP1(1)
                    If Not noCol.ContainsKey(sN1) Then
                        Dim fC As Integer = -1
                        For j As Integer = 0 To hdr1.Count - 1
                            ' The first non-empty header that contains the column name wins, so a
                            ' header such as "报关单号(18位)" matches "报关单号".
                            If hdr1(j) <> "" AndAlso hdr1(j).Contains(sN1) Then fC = j : Exit For
                        Next
                        If fC < 0 Then res("错误") = "表头未找到[" & sN1 & "]列——" & SwPackName(sP1(0)) & " 无编号来源，请补该列或去掉该类型" : Return res
                        noCol(sN1) = fC
                    End If
                Next
                ' 统一编号列识别：表头找含"统一编号"的列，找不到则不做本行编号转换
                Dim selColUni As Integer = -1
                For j As Integer = 0 To hdr1.Count - 1
                    ' With no "统一编号" header, selColUni stays -1. Every row's converted number is
                    ' then empty, and each 统一编号-sourced item counts as a conversion failure.
                    If hdr1(j) <> "" AndAlso hdr1(j).Contains("统一编号") Then selColUni = j : Exit For
                Next
                ' renameCol 可选：省略=不重命名；
                ' 显式传=列号(1-based)或表头名 → 解析为 0-based 列下标
                Dim selRename As Integer = -1
                Dim renameColSet As Boolean = False
                Dim rnSpec As String = ""
                ' The default "" means no renaming. A value that parses as an integer is always
                ' taken as a 1-based column number, e.g. "3" gives index 2, so a header literally
                ' named with digits cannot be chosen by name.
                If renameCol IsNot Nothing AndAlso CStr(renameCol).Trim() <> "" Then
                    renameColSet = True : rnSpec = CStr(renameCol).Trim()
                    Dim rn1 As Integer
                    If Integer.TryParse(rnSpec, rn1) Then
                        selRename = rn1 - 1 ' 转为 0-based
                        If selRename < 0 OrElse selRename > hdr1.Count - 1 Then res("错误") = "renameCol 列号越界: " & rnSpec : Return res
                    Else
                        For j As Integer = 0 To hdr1.Count - 1
                            If hdr1(j) <> "" AndAlso hdr1(j).Contains(rnSpec) Then selRename = j : Exit For
                        Next
                        If selRename < 0 Then res("错误") = "表头未找到重命名列: " & rnSpec : Return res
                    End If
                End If
                ' These flags decide before the row loop whether any step will need the online
                ' page: agreement pre-query, or number conversion for 统一编号/报关单号 types.
                Dim hasPreQuery As Boolean = False, hasUniNo As Boolean = False
                For Each k In selOrdered
                    If k.EndsWith("|预查") Then hasPreQuery = True
                    Dim kp As String() = k.Split("|"c)
                    If kp.Length > 1 AndAlso (kp(1) = "统一编号" OrElse kp(1) = "报关单号") Then hasUniNo = True
                Next
                If hasPreQuery OrElse hasUniNo Then
                    ' The page health check runs once, up front, and only when an online query can
                    ' occur, so purely offline batches never touch the page.
                    If Not EnsurePageHealth("1", False, "", False, 1, password, False) Then res("错误") = "启动体检失败：单一窗口页面未恢复（电子委托预查/编号转换需在线）" : Return res
                End If
                ' 组包：编号/类型/重命名值/进出口标记，按行按类型对齐
                Dim lcodes As New List(Of String), ltypes As New List(Of String), lrows As New List(Of String), modecodes As New List(Of String)
                Dim rows1 As Integer = 0, skipped1 As Integer = 0, skipNoAgr As Integer = 0, convFail As Integer = 0
                ' A row whose every cell is blank after SwPackCellStr is dropped without being
                ' counted in rows1.
                For r As Integer = dataStart To r2
                    Dim anyV As Boolean = False
                    For cc As Integer = c1 To c2
                        If SwPackCellStr(arr.GetValue(r, cc)) <> "" Then anyV = True : Exit For
                    Next
                    If Not anyV Then Continue For
                    rows1 += 1
                    ' 本行当前编号（"统一编号"列）
                    Dim rowCur1 As String = ""
                    If selColUni >= 0 Then rowCur1 = SwPackCellStr(arr.GetValue(r, c1 + selColUni))
                    ' 当前编号不以 I/E 开头 → 查询转换为 I/E 开头的编号；转换失败标空（本行统一编号类型不下载）
                    Dim allNo1 As String = rowCur1
                    If allNo1 <> "" AndAlso Not allNo1.StartsWith("I", StringComparison.OrdinalIgnoreCase) AndAlso Not allNo1.StartsWith("E", StringComparison.OrdinalIgnoreCase) Then
                        Dim convAll As String = QueryDecNoByXHR(allNo1, 1)
                        If convAll.StartsWith("I", StringComparison.OrdinalIgnoreCase) OrElse convAll.StartsWith("E", StringComparison.OrdinalIgnoreCase) Then
                            allNo1 = convAll
                        Else
                            allNo1 = "" ' 转换失败标空
                        End If
                        System.Threading.Thread.Sleep(100)
                    End If
                    ' The I/E flag comes from the converted 统一编号 and applies to every item in the
                    ' row; rows without one default to I.
                    Dim allNoRowIE As String = "I" ' 进出口标记：默认 I，编号以 E 开头为 E
                    If allNo1.StartsWith("E", StringComparison.OrdinalIgnoreCase) Then allNoRowIE = "E"
                    If allNo1.StartsWith("I") Then allNoRowIE = "I"
                    ' 本行重命名值（仅显式传 renameCol 时取）
                    Dim renameRowAll As String = ""
                    ' The rename value is read once per row and repeated for each type item of
                    ' that row.
                    If renameColSet AndAlso selRename >= 0 Then renameRowAll = SwPackCellStr(arr.GetValue(r, c1 + selRename))
                    For Each sK In selOrdered
                        Dim sP() As String = sK.Split("|"c), nmR As String = sP(0), colN As String = sP(1), prq As Boolean = sK.EndsWith("|预查")
                        ' 取该类型编号列在本行的值
                        Dim noColIndex As Integer = c1 + noCol(colN)
                        Dim val As String = SwPackCellStr(arr.GetValue(r, noColIndex))
                        ' 统一编号类型一律用本行转换后的编号 allNo1
                        If colN = "统一编号" Then
                            If allNo1 = "" Then
                                convFail += 1 : Continue For
                            End If
                            val = allNo1
                        ElseIf colN = "报关单号" AndAlso val <> "" AndAlso (val.StartsWith("I", StringComparison.OrdinalIgnoreCase) OrElse val.StartsWith("E", StringComparison.OrdinalIgnoreCase)) Then
                            ' 报关单号列填的是 I/E 形态编号 → 查询对应的纯数字报关单号，查不到则计转换失败
                            Dim decNo As String = QueryDecNoByXHR(val, 2)
                            If decNo <> "" AndAlso Not decNo.StartsWith("__") AndAlso IsNumeric(decNo) Then
                                val = decNo.Trim : System.Threading.Thread.Sleep(100)
                            Else
                                convFail += 1 : Continue For
                            End If
                        End If
                        ' A blank number for this type only skips this item; other types in the
                        ' same row still proceed.
                        If val = "" Then skipped1 += 1 : Continue For ' 编号为空：跳过该项
                        ' 预查类型：按编号查询电子委托协议号再入组包
                        If prq Then
                            ' Pre-query types replace the number with the agreement number
                            ' returned by the query. An empty result is counted in skipNoAgr and
                            ' the item is not packed.
                            val = QueryDecAcdAgrByXHR(val, False)
                            If val = "" Then skipNoAgr += 1 : Continue For ' 查不到协议 → 跳过
                        End If
                        ' The four lists grow together, so index i in each describes the same row
                        ' and type pair; SwDownloadDocs receives them as aligned comma lists.
                        lcodes.Add(val) : ltypes.Add(nmR) : lrows.Add(renameRowAll) : modecodes.Add(allNoRowIE)
                    Next
                Next
                ' The summary records rows, items and each skip reason, e.g. "行:2 项:3 … 编号转换失败:1".
                res("组包") = "行:" & rows1 & " 项:" & lcodes.Count & " 类型:" & types & " 跳过空编号:" & skipped1 & " 电子委托无协议:" & skipNoAgr & " 编号转换失败:" & convFail
                If lcodes.Count = 0 Then res("错误") = "组包结果为空：勾选类型的编号列全为空（或电子委托无协议）" : res("汇总") = "总数:0 成功:0 失败:0 跳过:0 中断:0" : Return res
                ' The rename list is sent only when renameCol was set; otherwise an empty string
                ' is passed. The final False marks a normal run, against True in retry mode.
                Dim inner = SwDownloadDocs(String.Join(",", lcodes), String.Join(",", ltypes), path, If(renameColSet, String.Join(",", lrows), ""), String.Join(",", modecodes), merge, watermarkPath, skipExisting, perItemMs, retryTimes, password, appName, False)
                ' The pack summary and the renameCol echo are copied onto SwDownloadDocs' result,
                ' because that dictionary, not res, is returned.
                inner("组包") = res("组包") : inner("重命名列") = res("重命名列") : inner("renameCol") = res("renameCol")
                Return inner
            Catch ex As Exception : res("错误") = "异常:" & ex.Message : Return res : End Try
        End Function

        ''' <summary>类型解析：类型编号 → "编号|列名[|预查]"（查 SwPackNoToCol）；类型名 → 查 SwPackSpec（精确或唯一子串匹配）；多候选返回以 "!" 开头的拒绝串；无匹配返回空串。</summary>
        Private Function SwPackResolveType(ty As String) As String
            ' Blank or Nothing input resolves to "", which the caller reports as an unknown type.
            Dim t As String = If(ty, "").Trim() : If t = "" Then Return ""
            Dim n As Integer
            ' Numeric input is looked up by its normalised form, e.g. "019" becomes "19". Only
            ' type 19 gets the "|预查" suffix.
            If Integer.TryParse(t, n) Then
                Dim cn As String = Nothing
                If SwPackNoToCol.TryGetValue(n.ToString(), cn) Then Return n.ToString() & "|" & cn & If(n = 19, "|预查", "")
                Return ""
            End If
            ' 类型名反查：精确优先，否则子串匹配，唯一候选才接受；多候选返回拒绝串 "!..."，须明确编号
            Dim s As String = Nothing
            ' An exact name match is returned directly, before any substring matching is tried.
            If SwPackSpec.TryGetValue(t, s) Then Return s
            Dim cl As New List(Of String)
            For Each k In SwPackSpec.Keys
                ' Matching works both ways (key contains input or input contains key). Candidates
                ' are deduplicated by spec value, so several aliases of one spec count as a single
                ' candidate.
                If k.Contains(t) OrElse t.Contains(k) Then If Not cl.Contains(SwPackSpec(k)) Then cl.Add(SwPackSpec(k))
            Next
            If cl.Count = 1 Then Return cl(0)
            If cl.Count > 1 Then
                Dim m2 As String = ""
                For Each cd In cl
                    Dim cp As String() = cd.Split("|"c)
                    If m2 <> "" Then m2 &= " "
                    ' The rejection text lists each candidate as "number-name", separated by
                    ' spaces, so the user can retry with an explicit number.
                    m2 &= cp(0) & "-" & SwPackName(cp(0))
                Next
                Return "!" & m2 ' 多义拒绝，须明确编号
            End If
            Return ""
        End Function
        ''' <summary>
        ''' Maps a type number to the display name used in error messages; numbers sharing a
        ''' document kind return the same name, and unlisted numbers return "类型" plus the input.
        ''' </summary>
        Private Function SwPackName(noV As String) As String
            Select Case noV.Trim()
                Case "3" : Return "报关单"
                Case "4" : Return "备案清单"
                Case "5" : Return "出口转关单"
                Case "6" : Return "商品附加页"
                Case "7" : Return "箱号附加页"
                Case "8" : Return "检验检疫信息附加页"
                Case "11", "14" : Return "放行/准许提离通知书"
                Case "12", "15" : Return "审结通知书"
                Case "13", "16" : Return "查验通知书"
                Case "17", "18" : Return "准予进卡通知书"
                Case "19" : Return "电子委托"
                Case "31" : Return "退税联"
                Case Else : Return "类型" & noV
            End Select
        End Function
        Private Function SwPackCellStr(v As Object) As String
            If v Is Nothing Then Return ""
            ' Numbers are written as whole digits without separators, so a large numeric ID stored
            ' as a Double keeps all its digits instead of E-notation, and 42.7 becomes "43".
            If TypeOf v Is Double Then Return CDbl(v).ToString("0", Globalization.CultureInfo.InvariantCulture)
            ' A value at exactly midnight is written as date only; any other time appends hours,
            ' minutes and seconds with no separators.
            If TypeOf v Is DateTime Then Dim dd As DateTime = CType(v, DateTime) : Return If(dd.TimeOfDay = TimeSpan.Zero, dd.ToString("yyyy-MM-dd"), dd.ToString("yyyy-MM-dd HHmmss"))
            ' Values that CStr cannot convert become "", which the caller treats as a blank cell.
            Try : Return CStr(v).Trim() : Catch : Return "" : End Try
        End Function
        ''' <summary>
        ''' Appends to the caller's list rather than replacing it. A string is read as CSV, a 1-D
        ''' array in full, and a 2-D array by its first row only; any other type returns False.
        ''' </summary>
        Private Function SwPackHeaderToList(headerRow As Object, hdr As List(Of String)) As Boolean
            If TypeOf headerRow Is String Then hdr.AddRange(SplitCsvTrim(CStr(headerRow))) : Return True
            If TypeOf headerRow Is Array Then
                Dim ha As Array = DirectCast(headerRow, Array)
                If ha.Rank = 1 Then
                    Dim l1 As Integer = ha.GetLowerBound(0), u1 As Integer = ha.GetUpperBound(0)
                    For i As Integer = l1 To u1 : hdr.Add(SwPackCellStr(ha.GetValue(i))) : Next
                    Return True
                End If
                If ha.Rank = 2 Then
                    Dim c1 As Integer = ha.GetLowerBound(1), c2 As Integer = ha.GetUpperBound(1)
                    For c As Integer = c1 To c2 : hdr.Add(SwPackCellStr(ha.GetValue(ha.GetLowerBound(0), c))) : Next
                    Return True
                End If
            End If
            Return False
        End Function
        ''' <summary>按逗号拆串并修剪每项空白；空串返回空数组。</summary>
        Private Function SplitCsvTrim(s As String) As String()
            If String.IsNullOrEmpty(s) Then Return New String() {}
            Dim pp As String() = s.Split(","c)
            ' Empty pieces are kept, so "报关单," yields a trailing "" entry, which SwPackResolveType
            ' turns into an unknown-type error.
            For i As Integer = 0 To pp.Length - 1 : pp(i) = pp(i).Trim() : Next
            Return pp
        End Function
        ''' <summary>归一化：把 字符串(逗号分隔)/ListCOM/一维数组/二维数组(单行取该行，否则取首列)/可枚举对象/其他对象 归一为逐元 Trim 的 List(Of String)。</summary>
        Private Function SwNormalizeList(v As Object) As List(Of String)
            Dim lst As New List(Of String)
            If v Is Nothing Then Return lst
            If TypeOf v Is String Then
                Dim s As String = CStr(v)
                If s.Trim() = "" Then Return lst
                lst.AddRange(SplitCsvTrim(s)) : Return lst
            End If
            If TypeOf v Is ListCOM.ListCOM Then
                Dim cl As ListCOM.ListCOM = DirectCast(v, ListCOM.ListCOM)
                ' ListCOM items are read by 0-based index, with Nothing mapped to "".
                For i As Integer = 0 To cl.Count - 1 : lst.Add(If(cl(i) Is Nothing, "", cl(i).ToString().Trim())) : Next
                Return lst
            End If
            If v.GetType().IsArray Then
                Dim ar As Array = DirectCast(v, Array)
                If ar.Rank = 1 Then
                    Dim l As Integer = ar.GetLowerBound(0), u As Integer = ar.GetUpperBound(0)
                    For i As Integer = l To u : lst.Add(If(ar.GetValue(i) Is Nothing, "", ar.GetValue(i).ToString().Trim())) : Next
                ElseIf ar.Rank = 2 Then
                    Dim r1 As Integer = ar.GetLowerBound(0), r2 As Integer = ar.GetUpperBound(0), c1 As Integer = ar.GetLowerBound(1), c2 As Integer = ar.GetUpperBound(1)
                    ' A single-row 2-D array is read across that row; any other shape is read down
                    ' its first column only.
                    If r1 = r2 Then
                        For c As Integer = c1 To c2 : lst.Add(If(ar.GetValue(r1, c) Is Nothing, "", ar.GetValue(r1, c).ToString().Trim())) : Next
                    Else
                        For r As Integer = r1 To r2 : lst.Add(If(ar.GetValue(r, c1) Is Nothing, "", ar.GetValue(r, c1).ToString().Trim())) : Next
                        DebugLog("[SwNormalizeList] 二维数组非单行/单列，按首列归一")
                    End If
                End If
                Return lst
            End If
            If TypeOf v Is System.Collections.IEnumerable Then
                For Each e In CType(v, System.Collections.IEnumerable) : lst.Add(If(e Is Nothing, "", e.ToString().Trim())) : Next
                Return lst
            End If
            ' Any other object becomes a one-element list of its trimmed ToString.
            lst.Add(v.ToString().Trim()) : Return lst
        End Function

        ''' <summary>探测服务端会话是否过期：请求探测地址，返回内容为 HTML 且命中登录页标记（标题含"登录"或含 cas/login、spring_cas、unifiedlogin）即判过期；未连接、无响应或异常均不判过期。</summary>
        Private Function SwServerSessionExpired(probeUrl As String) As Boolean
            Try
                ' An empty probe URL or no connection counts as not expired, so callers never
                ' block on an unverifiable session.
                If String.IsNullOrEmpty(probeUrl) OrElse Not IsConnected("") Then Return False
                Dim b As Byte() = DownloadPdfBytesByHttp(probeUrl, True, 15000)
                If b Is Nothing OrElse b.Length = 0 OrElse Not SwBytesLookHtml(b) Then Return False ' 无响应或非 HTML → 不判过期
                ' Only the first 4096 bytes are decoded for marker search, with ASCII used if
                ' UTF-8 decoding throws.
                Dim n As Integer = Math.Min(b.Length, 4096) : Dim hs As String = "" : Try : hs = System.Text.Encoding.UTF8.GetString(b, 0, n) : Catch : hs = System.Text.Encoding.ASCII.GetString(b, 0, n) : End Try
                Dim lh As String = hs.ToLower() : Dim t As String = SwExtractHtmlTitle(b)
                ' The title is extracted from the full response, while the URL markers are
                ' searched in the lower-cased prefix, so either signal alone marks the session
                ' expired.
                If t.Contains("登录") OrElse lh.Contains("cas/login") OrElse lh.Contains("spring_cas") OrElse lh.Contains("unifiedlogin") Then DebugLog("[SwServerSessionExpired] 探测命中登录页标记 → 会话过期") : Return True
                Return False
            Catch ex As Exception : DebugLog("[SwServerSessionExpired] 探测异常不判过期: " & ex.Message) : Return False : End Try
        End Function
    End Class
End Namespace
