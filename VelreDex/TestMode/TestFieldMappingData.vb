' Runs a console self-check of FieldMapping.FieldOp, a single entry point whose op string decides
' what it returns for a document section. Depending on the op, it turns a Chinese field name into
' a field ID or an ID back into a name, or it returns a list, a dictionary, a Boolean, a count or
' a parameter type. Main creates one FieldMapping and makes every call through it. Each case
' passes its verdict to PassIf or Fail, which update Main's pass and failed counters through ByRef
' parameters. The printed totals therefore count the checks that actually ran, not a fixed number
' of cases.
Imports VelreDex.GuangDong
Imports VelreDex.GuangDong.EntryLedger

Namespace TestMode
    Public Module TestFieldMappingData

        ''' <summary>
        ''' Runs cases F1 to F29 in seven parts grouped by op value; each case reads only its own
        ''' return values, so a failure is recorded and the next case still runs.
        ''' </summary>
        Public Sub Main()
            ' Counters shared by every case; PassIf and Fail receive them ByRef and are the only
            ' code that increments them.
            Dim pass As Integer = 0
            Dim failed As Integer = 0

            Console.WriteLine("========== FieldMapping FieldOp 万能字段查询测试 ==========")
            Console.WriteLine()

            ' One instance serves all calls below; FieldOp's arguments are, in order, the section,
            ' the op, a key (a Chinese name, a field ID, or empty for list-style ops), an
            ' import/export flag and an alias flag.
            Dim fm As New FieldMapping()

            ' ==================================================================
            ' 第一部分：op_ = "id"（按中文名查字段ID）
            ' ==================================================================

            Console.WriteLine("====== 第一部分：id 按中文名查字段ID ======")
            Console.WriteLine()

            ' ---- F1: id 报关单表头 进口 ----
            Console.WriteLine("--- F1：FieldOp id 报关单表头进口 ---")
            ' Each case wraps its calls in Try, so an exception from FieldOp or from a cast counts
            ' as one FAIL through Fail and the run moves on instead of ending.
            Try
                ' The fourth argument True means import and False means export, as the F1 and F2
                ' labels show; for the import header the expected ID is dDate.
                Dim r As String = fm.FieldOp("表头", "id", "申报日期", True, False)
                Console.WriteLine($"  申报日期(进口)={r}")
                PassIf(r = "dDate", pass, failed, "id 进口 申报日期='dDate'")
            Catch ex As Exception
                Fail(pass, failed, $"id 进口异常: {ex.Message}")
            End Try
            Console.WriteLine()

            ' ---- F2: id 报关单表头 出口 ----
            Console.WriteLine("--- F2：FieldOp id 报关单表头出口 ---")
            Try
                ' Same section and op as F1 but with the export flag, so this checks that the
                ' export mapping is consulted and yields cnsnTradeScc.
                Dim r As String = fm.FieldOp("表头", "id", "境内收发货人代码", False, False)
                Console.WriteLine($"  境内收发货人代码(出口)={r}")
                PassIf(r = "cnsnTradeScc", pass, failed, "id 出口 境内收发货人代码='cnsnTradeScc'")
            Catch ex As Exception
                Fail(pass, failed, $"id 出口异常: {ex.Message}")
            End Try
            Console.WriteLine()

            ' ---- F3: id 报关单表体 ----
            Console.WriteLine("--- F3：FieldOp id 报关单表体 ---")
            Try
                ' The body section '表体' is looked up separately from the header, and the expected
                ' body ID is gName.
                Dim r As String = fm.FieldOp("表体", "id", "商品名称", True, False)
                Console.WriteLine($"  商品名称={r}")
                PassIf(r = "gName", pass, failed, "id 表体 商品名称='gName'")
            Catch ex As Exception
                Fail(pass, failed, $"id 表体异常: {ex.Message}")
            End Try
            Console.WriteLine()

            ' ---- F4: id 转关单表头 ----
            Console.WriteLine("--- F4：FieldOp id 转关单表头（自动路由）---")
            Try
                ' The section string '转关表头' is expected to route the lookup to the transit header
                ' mapping with no extra argument, giving customsCodeName.
                Dim r As String = fm.FieldOp("转关表头", "id", "申报地海关", True, False)
                Console.WriteLine($"  转关 申报地海关={r}")
                PassIf(r = "customsCodeName", pass, failed, "id 转关 申报地海关='customsCodeName'")
            Catch ex As Exception
                Fail(pass, failed, $"id 转关异常: {ex.Message}")
            End Try
            Console.WriteLine()

            ' ---- F5: id 枚举参数 ----
            Console.WriteLine("--- F5：FieldOp id 枚举传参 ---")
            Try
                ' Passes FieldMapping.DataSection.Head instead of a string, checking that the enum
                ' form selects the same header mapping as '表头'.
                Dim r As String = fm.FieldOp(FieldMapping.DataSection.Head, "id", "备案号", True, False)
                Console.WriteLine($"  备案号={r}")
                PassIf(r = "manualNo", pass, failed, "id 枚举 备案号='manualNo'")
            Catch ex As Exception
                Fail(pass, failed, $"id 枚举异常: {ex.Message}")
            End Try
            Console.WriteLine()

            ' ---- F6: id 别名查询 ----
            Console.WriteLine("--- F6：FieldOp id 别名查询 ---")
            Try
                ' The key '申报' is shorter than the full name used in F1 but is expected to resolve
                ' to the same ID dDate, even with the alias flag left False.
                Dim r As String = fm.FieldOp("表头", "id", "申报", True, False)
                Console.WriteLine($"  申报(别名)={r}")
                PassIf(r = "dDate", pass, failed, "id 别名 申报='dDate'")
            Catch ex As Exception
                Fail(pass, failed, $"id 别名异常: {ex.Message}")
            End Try
            Console.WriteLine()

            ' ==================================================================
            ' 第二部分：op_ = "name"（按字段ID查中文名）
            ' ==================================================================

            Console.WriteLine("====== 第二部分：name 按字段ID查中文名 ======")
            Console.WriteLine()

            ' ---- F7: name 报关单表头 ----
            Console.WriteLine("--- F7：FieldOp name 报关单表头 ---")
            Try
                ' Reverse of F1: with op 'name' the key is a field ID, and the expected result is
                ' the Chinese name '申报日期'.
                Dim r As String = fm.FieldOp("表头", "name", "dDate", True, False)
                Console.WriteLine($"  dDate={r}")
                PassIf(r = "申报日期", pass, failed, "name dDate='申报日期'")
            Catch ex As Exception
                Fail(pass, failed, $"name 异常: {ex.Message}")
            End Try
            Console.WriteLine()

            ' ---- F8: name 报关单表体 ----
            Console.WriteLine("--- F8：FieldOp name 报关单表体 ---")
            Try
                Dim r As String = fm.FieldOp("表体", "name", "declPrice", True, False)
                Console.WriteLine($"  declPrice={r}")
                PassIf(r = "单价", pass, failed, "name declPrice='单价'")
            Catch ex As Exception
                Fail(pass, failed, $"name 表体异常: {ex.Message}")
            End Try
            Console.WriteLine()

            ' ---- F9: name 转关单表头 ----
            Console.WriteLine("--- F9：FieldOp name 转关单表头 ---")
            Try
                Dim r As String = fm.FieldOp("转关表头", "name", "customsCodeName", True, False)
                Console.WriteLine($"  customsCodeName={r}")
                PassIf(r = "申报地海关", pass, failed, "name 转关 customsCodeName='申报地海关'")
            Catch ex As Exception
                Fail(pass, failed, $"name 转关异常: {ex.Message}")
            End Try
            Console.WriteLine()

            ' ---- F10: name 不存在的 ID ----
            Console.WriteLine("--- F10：FieldOp name 不存在的ID ---")
            Try
                ' An unknown ID is expected to come back as Nothing or an empty string rather than
                ' raise, which is why the check uses String.IsNullOrEmpty instead of a value
                ' comparison.
                Dim r As String = fm.FieldOp("表头", "name", "notExist", True, False)
                Console.WriteLine($"  notExist={r}")
                PassIf(String.IsNullOrEmpty(r), pass, failed, "name 不存在ID返回空")
            Catch ex As Exception
                Fail(pass, failed, $"name 不存在异常: {ex.Message}")
            End Try
            Console.WriteLine()

            ' ==================================================================
            ' 第三部分：op_ = "allnames" / "allids"（获取所有字段名/ID列表）
            ' ==================================================================

            Console.WriteLine("====== 第三部分：allnames / allids 列表 ======")
            Console.WriteLine()

            ' ---- F11: allnames 集装箱 ----
            Console.WriteLine("--- F11：FieldOp allnames 集装箱 ---")
            Try
                ' For list ops the key is passed empty and the Object result is cast to
                ' ListCOM.ListCOM; if another type came back, CType would throw and the case would
                ' count as one FAIL via the Catch.
                Dim r As ListCOM.ListCOM = CType(fm.FieldOp("集装箱", "allnames", "", True, False), ListCOM.ListCOM)
                Console.WriteLine($"  集装箱字段数={r.Count}")
                PassIf(r.Count > 0, pass, failed, "allnames 集装箱 > 0")
                ' Item(0) is read only when the count is positive, so an empty list produces just
                ' the one FAIL from the count check.
                If r.Count > 0 Then Console.WriteLine($"  首个={r.Item(0)}")
            Catch ex As Exception
                Fail(pass, failed, $"allnames 异常: {ex.Message}")
            End Try
            Console.WriteLine()

            ' ---- F12: allids 表体 ----
            Console.WriteLine("--- F12：FieldOp allids 表体 ---")
            Try
                ' Op 'allids' returns body field IDs rather than names; only a positive count is
                ' checked, not specific entries.
                Dim r As ListCOM.ListCOM = CType(fm.FieldOp("表体", "allids", "", True, False), ListCOM.ListCOM)
                Console.WriteLine($"  表体ID数={r.Count}")
                PassIf(r.Count > 0, pass, failed, "allids 表体 > 0")
            Catch ex As Exception
                Fail(pass, failed, $"allids 异常: {ex.Message}")
            End Try
            Console.WriteLine()

            ' ---- F13: allnames 转关表头 ----
            Console.WriteLine("--- F13：FieldOp allnames 转关表头 ---")
            Try
                ' Checks that list ops also reach the transit header mapping, as F4 did for single
                ' lookups.
                Dim r As ListCOM.ListCOM = CType(fm.FieldOp("转关表头", "allnames", "", True, False), ListCOM.ListCOM)
                Console.WriteLine($"  转关表头字段数={r.Count}")
                PassIf(r.Count > 0, pass, failed, "allnames 转关表头 > 0")
            Catch ex As Exception
                Fail(pass, failed, $"allnames 转关异常: {ex.Message}")
            End Try
            Console.WriteLine()

            ' ==================================================================
            ' 第四部分：op_ = "map" / "rmap" 映射字典
            ' ==================================================================

            Console.WriteLine("====== 第四部分：map / rmap 映射字典 ======")
            Console.WriteLine()

            ' ---- F14: map 报关单表头 进口 ----
            Console.WriteLine("--- F14：FieldOp map 表头进口 ---")
            Try
                ' Op 'map' returns a name-to-ID dictionary for the section and direction; this
                ' case records two results, the entry count and the '申报日期' entry.
                Dim r As DictionaryCOM.DictionaryCOM = CType(fm.FieldOp("表头", "map", "", True, False), DictionaryCOM.DictionaryCOM)
                Console.WriteLine($"  进口映射条数={r.Count}")
                PassIf(r.Count > 0, pass, failed, "map 表头进口 > 0")
                Dim v As String = ""
                ' The inner Try swallows a failed Item lookup or a Nothing value and leaves v
                ' empty, so the next PassIf records a FAIL and the outer Catch is not reached.
                Try : v = r.Item("申报日期").ToString() : Catch : End Try
                Console.WriteLine($"  申报日期→{v}")
                PassIf(v = "dDate", pass, failed, "map 表头 申报日期→dDate")
            Catch ex As Exception
                Fail(pass, failed, $"map 异常: {ex.Message}")
            End Try
            Console.WriteLine()

            ' ---- F15: map 报关单表头 出口 ----
            Console.WriteLine("--- F15：FieldOp map 表头出口 ---")
            Try
                ' Only the key lookup is checked here, so an empty export dictionary shows up as a
                ' FAIL on the v comparison rather than on a count.
                Dim r As DictionaryCOM.DictionaryCOM = CType(fm.FieldOp("表头", "map", "", False, False), DictionaryCOM.DictionaryCOM)
                Dim v As String = ""
                Try : v = r.Item("境内收发货人代码").ToString() : Catch : End Try
                Console.WriteLine($"  境内收发货人代码→{v}")
                PassIf(v = "cnsnTradeScc", pass, failed, "map 出口 境内收发货人代码→cnsnTradeScc")
            Catch ex As Exception
                Fail(pass, failed, $"map 出口异常: {ex.Message}")
            End Try
            Console.WriteLine()

            ' ---- F16: map 含别名 ----
            Console.WriteLine("--- F16：FieldOp map 含别名 ---")
            Try
                Dim rNoAlias As DictionaryCOM.DictionaryCOM = CType(fm.FieldOp("表头", "map", "", True, False), DictionaryCOM.DictionaryCOM)
                ' The fifth argument True asks for aliases in the map; the check expects them to
                ' keep or grow the count, so 40 entries without and 43 with aliases passes, while
                ' 39 with aliases fails.
                Dim rWithAlias As DictionaryCOM.DictionaryCOM = CType(fm.FieldOp("表头", "map", "", True, True), DictionaryCOM.DictionaryCOM)
                Console.WriteLine($"  不含别名={rNoAlias.Count}, 含别名={rWithAlias.Count}")
                PassIf(rWithAlias.Count >= rNoAlias.Count, pass, failed, "map 含别名 >= 不含别名")
            Catch ex As Exception
                Fail(pass, failed, $"map 含别名异常: {ex.Message}")
            End Try
            Console.WriteLine()

            ' ---- F17: rmap 反向映射 ----
            Console.WriteLine("--- F17：FieldOp rmap 反向映射 ---")
            Try
                ' Op 'rmap' is the reverse dictionary, keyed by field ID with the Chinese name as
                ' value, so gName is expected to map back to '商品名称', mirroring F3.
                Dim r As DictionaryCOM.DictionaryCOM = CType(fm.FieldOp("表体", "rmap", "", True, False), DictionaryCOM.DictionaryCOM)
                Console.WriteLine($"  反向映射条数={r.Count}")
                PassIf(r.Count > 0, pass, failed, "rmap 表体 > 0")
                Dim v As String = ""
                ' Same swallowing pattern as in F14: a missing key leaves v empty and costs one
                ' FAIL.
                Try : v = r.Item("gName").ToString() : Catch : End Try
                Console.WriteLine($"  gName→{v}")
                PassIf(v = "商品名称", pass, failed, "rmap gName→商品名称")
            Catch ex As Exception
                Fail(pass, failed, $"rmap 异常: {ex.Message}")
            End Try
            Console.WriteLine()

            ' ---- F18: map 转关表头 ----
            Console.WriteLine("--- F18：FieldOp map 转关表头 ---")
            Try
                Dim r As DictionaryCOM.DictionaryCOM = CType(fm.FieldOp("转关表头", "map", "", True, False), DictionaryCOM.DictionaryCOM)
                Console.WriteLine($"  转关表头映射条数={r.Count}")
                PassIf(r.Count > 0, pass, failed, "map 转关表头 > 0")
            Catch ex As Exception
                Fail(pass, failed, $"map 转关异常: {ex.Message}")
            End Try
            Console.WriteLine()

            ' ==================================================================
            ' 第五部分：op_ = "valid" / "count"
            ' ==================================================================

            Console.WriteLine("====== 第五部分：valid / count ======")
            Console.WriteLine()

            ' ---- F19: valid 存在 ----
            Console.WriteLine("--- F19：FieldOp valid 存在 ---")
            Try
                ' Op 'valid' returns an Object that is cast to Boolean; the key is a field ID, and
                ' a known ID like dDate must give True.
                Dim r As Boolean = CType(fm.FieldOp("表头", "valid", "dDate", True, False), Boolean)
                Console.WriteLine($"  dDate 存在={r}")
                PassIf(r, pass, failed, "valid dDate=True")
            Catch ex As Exception
                Fail(pass, failed, $"valid 异常: {ex.Message}")
            End Try
            Console.WriteLine()

            ' ---- F20: valid 不存在 ----
            Console.WriteLine("--- F20：FieldOp valid 不存在 ---")
            Try
                ' An unknown ID must give False; a Nothing result also converts to False through
                ' CType, so this check treats both the same.
                Dim r As Boolean = CType(fm.FieldOp("表头", "valid", "notExist", True, False), Boolean)
                Console.WriteLine($"  notExist 存在={r}")
                PassIf(Not r, pass, failed, "valid notExist=False")
            Catch ex As Exception
                Fail(pass, failed, $"valid 不存在异常: {ex.Message}")
            End Try
            Console.WriteLine()

            ' ---- F21: count ----
            Console.WriteLine("--- F21：FieldOp count ---")
            Try
                ' Two sections are counted in one case, and both counts must be positive for the
                ' single PassIf to succeed; for example, 12 and 0 fails the case.
                Dim c1 As Integer = CType(fm.FieldOp("表体", "count", "", True, False), Integer)
                Dim c2 As Integer = CType(fm.FieldOp("集装箱", "count", "", True, False), Integer)
                Console.WriteLine($"  表体={c1}, 集装箱={c2}")
                PassIf(c1 > 0 AndAlso c2 > 0, pass, failed, "count 表体+集装箱 > 0")
            Catch ex As Exception
                Fail(pass, failed, $"count 异常: {ex.Message}")
            End Try
            Console.WriteLine()

            ' ---- F22: count 转关表头 ----
            Console.WriteLine("--- F22：FieldOp count 转关表头 ---")
            Try
                Dim c3 As Integer = CType(fm.FieldOp("转关表头", "count", "", True, False), Integer)
                Console.WriteLine($"  转关表头={c3}")
                PassIf(c3 > 0, pass, failed, "count 转关表头 > 0")
            Catch ex As Exception
                Fail(pass, failed, $"count 转关异常: {ex.Message}")
            End Try
            Console.WriteLine()

            ' ==================================================================
            ' 第六部分：op_ = "paramtype" / "aliasmap" / "mapwithalias"
            ' ==================================================================

            Console.WriteLine("====== 第六部分：paramtype / aliasmap / mapwithalias ======")
            Console.WriteLine()

            ' ---- F23: paramtype 转关代码 vs 正常代码 ----
            Console.WriteLine("--- F23：FieldOp paramtype ---")
            Try
                ' Op 'paramtype' takes a Chinese field name; '申报地海关' is expected to give a
                ' non-Nothing type, while '申报日期' is expected to give Nothing, which the printout
                ' labels as needing no conversion.
                Dim pt As Object = fm.FieldOp("表头", "paramtype", "申报地海关", True, False)
                Dim nt As Object = fm.FieldOp("表头", "paramtype", "申报日期", True, False)
                Console.WriteLine($"  申报地海关 paramtype={If(pt IsNot Nothing, pt.ToString(), "Nothing")}")
                Console.WriteLine($"  申报日期 paramtype={If(nt IsNot Nothing, nt.ToString(), "Nothing(不需转换)")}")
                PassIf(pt IsNot Nothing, pass, failed, "paramtype 申报地海关 非空")
                ' This case records two results, so a failing first check does not stop the second
                ' from being counted.
                PassIf(nt Is Nothing, pass, failed, "paramtype 申报日期=None(不需转换)")
            Catch ex As Exception
                Fail(pass, failed, $"paramtype 异常: {ex.Message}")
            End Try
            Console.WriteLine()

            ' ---- F24: aliasmap ----
            Console.WriteLine("--- F24：FieldOp aliasmap ---")
            Try
                ' Op 'aliasmap' returns a dictionary keyed by Chinese field name; Exists tests the
                ' key directly, so a missing entry goes to the Else branch.
                Dim r As DictionaryCOM.DictionaryCOM = CType(fm.FieldOp("表头", "aliasmap", "", True, False), DictionaryCOM.DictionaryCOM)
                Console.WriteLine($"  别名表条数={r.Count}")
                PassIf(r.Count > 0, pass, failed, "aliasmap 表头 > 0")
                ' 检查 申报日期 有别名
                If r.Exists("申报日期") Then
                    Console.WriteLine($"  申报日期 有别名")
                    ' PassIf(True) is used only to print the PASS line and bump the pass counter
                    ' through the same path as the other checks.
                    PassIf(True, pass, failed, "aliasmap 申报日期有别名")
                Else
                    Fail(pass, failed, "aliasmap 申报日期无别名")
                End If
            Catch ex As Exception
                Fail(pass, failed, $"aliasmap 异常: {ex.Message}")
            End Try
            Console.WriteLine()

            ' ---- F25: mapwithalias ----
            Console.WriteLine("--- F25：FieldOp mapwithalias ---")
            Try
                Dim r1 As DictionaryCOM.DictionaryCOM = CType(fm.FieldOp("表头", "map", "", True, False), DictionaryCOM.DictionaryCOM)
                ' 'mapwithalias' is called with the alias flag False, so the op name alone is
                ' expected to add alias keys; its count is compared with the plain 'map' result
                ' for the same section and direction.
                Dim r2 As DictionaryCOM.DictionaryCOM = CType(fm.FieldOp("表头", "mapwithalias", "", True, False), DictionaryCOM.DictionaryCOM)
                Console.WriteLine($"  map={r1.Count}, mapwithalias={r2.Count}")
                PassIf(r2.Count >= r1.Count, pass, failed, "mapwithalias >= map")
                ' 验证别名也在里面
                If r2.Exists("申报") Then
                    Console.WriteLine($"  别名'申报'在mapwithalias中存在")
                    ' The alias '申报' from F6 must appear as a key, tying this dictionary to the
                    ' single lookup checked there.
                    PassIf(True, pass, failed, "mapwithalias 含别名'申报'")
                Else
                    Fail(pass, failed, "mapwithalias 不含别名'申报'")
                End If
            Catch ex As Exception
                Fail(pass, failed, $"mapwithalias 异常: {ex.Message}")
            End Try
            Console.WriteLine()

            ' ==================================================================
            ' 第七部分：中文别名验证 + 边界
            ' ==================================================================

            Console.WriteLine("====== 第七部分：中文别名 / 数字传参 / 容错 ======")
            Console.WriteLine()

            ' ---- F26: 用中文别名传 op_ ----
            Console.WriteLine("--- F26：中文别名 op_ ---")
            Try
                ' The Chinese op names '字段ID' and '中文名' are expected to act like 'id' and 'name',
                ' so both results must match F1 and F7 for the single PassIf to succeed.
                Dim r1 As String = CType(fm.FieldOp("表头", "字段ID", "申报日期", True, False), String)
                Dim r2 As String = CType(fm.FieldOp("表头", "中文名", "dDate", True, False), String)
                Console.WriteLine($"  字段ID={r1}, 中文名={r2}")
                PassIf(r1 = "dDate" AndAlso r2 = "申报日期", pass, failed, "中文别名 op_ 正确")
            Catch ex As Exception
                Fail(pass, failed, $"中文别名异常: {ex.Message}")
            End Try
            Console.WriteLine()

            ' ---- F27: 数字传参（DataSection）----
            Console.WriteLine("--- F27：数字 section 传参 ---")
            Try
                ' A plain integer is passed where earlier cases used a string or an enum, checking
                ' that a numeric section value selects the header just as DataSection.Head did in
                ' F5.
                Dim r As String = CType(fm.FieldOp(1, "id", "申报日期", True, False), String)  ' 1 = Head
                Console.WriteLine($"  section=1(Head) 申报日期={r}")
                PassIf(r = "dDate", pass, failed, "数字 section=1 正确")
            Catch ex As Exception
                Fail(pass, failed, $"数字 section 异常: {ex.Message}")
            End Try
            Console.WriteLine()

            ' ---- F28: 未知 op_ 容错 ----
            Console.WriteLine("--- F28：未知 op_ 容错 ---")
            Try
                ' An unrecognised op is expected to return Nothing or an empty string rather than
                ' raise; the result is kept as Object so it can be printed before conversion.
                Dim r As Object = fm.FieldOp("表头", "unknown", "", True, False)
                Console.WriteLine($"  unknown 返回={If(r IsNot Nothing, r.ToString(), "Nothing")}")
                ' CType(Nothing, String) stays Nothing, which String.IsNullOrEmpty treats as
                ' empty, so both forms pass.
                PassIf(String.IsNullOrEmpty(CType(r, String)), pass, failed, "未知 op_ 返回空")
            Catch ex As Exception
                Fail(pass, failed, $"未知 op_ 异常: {ex.Message}")
            End Try
            Console.WriteLine()

            ' ---- F29: id 不存在的中文名 ----
            Console.WriteLine("--- F29：id 不存在的字段名 ---")
            Try
                ' Counterpart of F10 in the 'id' direction: an unknown Chinese name must produce
                ' an empty result, printed as '(空)'.
                Dim r As String = CType(fm.FieldOp("表头", "id", "不存在的字段", True, False), String)
                Console.WriteLine($"  不存在的字段→{If(String.IsNullOrEmpty(r), "(空)", r)}")
                PassIf(String.IsNullOrEmpty(r), pass, failed, "id 不存在返回空")
            Catch ex As Exception
                Fail(pass, failed, $"id 不存在异常: {ex.Message}")
            End Try
            Console.WriteLine()

            ' ==================================================================
            ' 汇总
            ' ==================================================================

            Console.WriteLine("============================================")
            ' The total counts recorded outcomes, not cases: F14, F17, F23, F24 and F25 each add
            ' two, so a run where every case completes totals 34 (29 cases plus 5), while an
            ' exception in one of those cases adds only one FAIL.
            Console.WriteLine($"测试完成：{pass} PASS / {failed} FAIL / 共 {pass + failed} 项")
            ' Only zero failures prints the all-passed banner; otherwise the failure count is
            ' printed with a pointer to the [FAIL] lines above.
            If failed = 0 Then
                Console.WriteLine("★ 全部通过")
            Else
                Console.WriteLine($"!! {failed} 项失败，请检查上方 [FAIL] 标记")
            End If
            Console.WriteLine("============================================")

            ' Waits for Enter so the console window stays open for reading the results.
            Console.ReadLine()
        End Sub

        ''' <summary>判定+输出 PASS</summary>
        Private Sub PassIf(cond As Boolean, ByRef passCount As Integer, ByRef failCount As Integer, label As String)
            ' Records exactly one outcome per call, raising either the pass or the fail counter,
            ' and prints the label so each console line can be matched to its case.
            If cond Then
                passCount += 1
                Console.WriteLine($"  [PASS] {label}")
            Else
                failCount += 1
                Console.WriteLine($"  [FAIL] {label}")
            End If
        End Sub

        ''' <summary>判定+输出 FAIL</summary>
        Private Sub Fail(ByRef passCount As Integer, ByRef failCount As Integer, label As String)
            ' Used for failures with no condition to test, such as exceptions and missing entries;
            ' only the fail counter changes.
            failCount += 1
            Console.WriteLine($"  [FAIL] {label}")
        End Sub

    End Module
End Namespace
