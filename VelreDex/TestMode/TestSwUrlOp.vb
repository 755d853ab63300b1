' Drives SwUrlMapping through numbered lookups. SwUrlOp is called with a name or numeric code, an
' optional region given as a name, abbreviation or number, and a returnAll flag, and each result
' is compared as text against an expected string. Misses and some entries must come back empty,
' help requests must contain a marker word, and returnAll must yield an Object array with a set
' hit count. One case checks GetCategoryByUrl. Tallies print at the end, followed by the help text
' when anything failed.
Namespace TestMode
''' <summary>
''' TestSwUrlOp.Main 的测试集：龙象通URL映射的各种入参组合。
''' </summary>
Public Module TestSwUrlOp
    Public Sub Main()
        Dim op As New SwUrlMapping()
        ' pass and fail are shared: Chk updates them by reference, while cases 14 and 15 increment
        ' them directly.
        Dim pass As Integer = 0, fail As Integer = 0

        ' 1. 别名精确 + 标准 -> 1计后 (0/0)
        Chk(pass, fail, "1 别名精确·标准", op.SwUrlOp("报关单", Nothing, Nothing), "https://swapp.singlewindow.cn/decserver/sw/dec/printCluster/entries/ftl/1/0/0/")
        ' 2. VBA编号2 = 备案清单
        Chk(pass, fail, "2 VBA编号2=备案清单", op.SwUrlOp(2, Nothing, Nothing), "https://swapp.singlewindow.cn/decserver/sw/dec/printCluster/entries/ftl/1/1/0/")
        ' 3. 地区中文 + 渝
        Chk(pass, fail, "3 地区中文·重庆", op.SwUrlOp("报关单", "重庆", Nothing), "http://113.204.136.26:8180/cqsw/swProxy/decserver/sw/dec/printCluster/entries/ftl/1/0/0/")
        ' 4. 地区简称 渝
        Chk(pass, fail, "4 地区简称·渝", op.SwUrlOp("放行", "渝", Nothing), "http://113.204.136.26:8180/cqsw/swProxy/decserver/sw/dec/printCluster/ftlNotice/ftl/")
        ' 5. 地区数字 6 (广东)
        Chk(pass, fail, "5 地区数字·6=广东", op.SwUrlOp(1, 6, Nothing), "https://gd.singlewindow.cn/index/swProxy/decserver/sw/dec/printCluster/entries/ftl/1/0/0/")
        ' 6. 前缀模糊 + 备案
        Chk(pass, fail, "6 前缀模糊·备案", op.SwUrlOp("备案", Nothing, Nothing), "https://swapp.singlewindow.cn/decserver/sw/dec/printCluster/entries/ftl/1/1/0/")
        ' 7. 帮助总览（含标题 重庆单一窗口业务汇总）
        Chk(pass, fail, "7 帮助总览含标题", InStr(op.SwUrlOp("帮助", Nothing, Nothing).ToString, "总览") > 0, "True")
        ' 8. 前缀“前段”的基础URL 测深圳
        Chk(pass, fail, "8 前段·深圳", op.SwUrlOp("前段", "深圳", Nothing), "https://sz.singlewindow.cn/dyck/swProxy/")
        ' 9. 前段 + 黑龙江
        Chk(pass, fail, "9 黑龙江前段", op.SwUrlOp("前段", "黑龙江", Nothing), "http://hljapp.singlewindow.cn/portalserver/index")
        ' 10. 前段 + 数字 21 = 青海
        Chk(pass, fail, "10 青海前段(编号21)", op.SwUrlOp("前段", 21, Nothing), "https://www.singlewindow.cn/singlewindow/standard/app_new.jsp?area_id=630000")
        ' 11. 按网址关键字
        Chk(pass, fail, "11 网址关键字", op.SwUrlOp("menu_id=spl", Nothing, Nothing), "https://swapp.singlewindow.cn/deskserver/sw/deskIndex?menu_id=spl")
        ' 12. 未命中 -> 空串
        Chk(pass, fail, "12 未命中返空串", op.SwUrlOp("不存在的词xyz", Nothing, Nothing), "")
        ' 13. VBA编号0 对应帮助
        Chk(pass, fail, "13 VBA编号0=帮助", InStr(op.SwUrlOp(0, Nothing, Nothing).ToString, "总览") > 0, "True")

        ' 14. returnAll 转关 -> 2 命中 [关键字,URL]
        Dim arr1 As Object() = TryCast(op.SwUrlOp("转关", Nothing, True), Object())
        ' TryCast yields Nothing when the result is not an Object array, such as a string from a
        ' miss, so that case counts as a failure instead of throwing.
        If arr1 IsNot Nothing AndAlso arr1.Length = 2 Then pass += 1 Else fail += 1
        ' The same condition is evaluated again only to pick the printed word.
        Console.WriteLine(IIf(arr1 IsNot Nothing AndAlso arr1.Length = 2, "PASS", "FAIL") & " 14 returnAll 转关=2命中")
        ' 15. returnAll 附加页 -> 3 命中
        Dim arr2 As Object() = TryCast(op.SwUrlOp("附加页", Nothing, True), Object())
        If arr2 IsNot Nothing AndAlso arr2.Length = 3 Then pass += 1 Else fail += 1
        Console.WriteLine(IIf(arr2 IsNot Nothing AndAlso arr2.Length = 3, "PASS", "FAIL") & " 15 returnAll 附加页=3命中")

        ' 16. 旧法按URL反查分类（返回枚举）
        Chk(pass, fail, "16 旧法回归·反查", op.GetCategoryByUrl("https://swapp.singlewindow.cn/decserver/sw/dec/printCluster/entries/ftl/1/0/0/1") = UrlCategory.ImportDec, "True")

        ' 17. 两步申报 已取消隐除 -> 空字符串
        Chk(pass, fail, "17 两步已取消隐除返空", op.SwUrlOp("进口两步申报", Nothing, Nothing), "")
        ' 18. 按关键字命中隐除条目 -> 空
        Chk(pass, fail, "18 两步关键字隐除返空", op.SwUrlOp("twoStepFtlPrint", Nothing, Nothing), "")

        Console.WriteLine()
        Console.WriteLine("===== 汇总：PASS " & pass & " / FAIL " & fail & " =====")
        ' Help output is printed only after a failure, so it appears next to the failing lines.
        If fail > 0 Then Console.WriteLine(op.SwUrlOp("帮助", Nothing, Nothing))

    End Sub

    ''' <summary>
    ''' actual is turned into text with ToString, so Boolean checks expect the text True. Nothing
    ''' becomes an empty string, which lets a Nothing result pass the empty-string cases such as 12,
    ''' 17 and 18.
    ''' </summary>
    Private Sub Check(ByRef p As Integer, ByRef f As Integer, name As String, actual As Object, expected As String)
        Dim act As String = ""
        If actual IsNot Nothing Then act = actual.ToString()
        If act = expected Then
            p += 1
            Console.WriteLine("PASS " & name)
        Else
            f += 1
            Console.WriteLine("FAIL " & name & "  期望=" & expected & "  实际=" & act)
        End If
    End Sub

    ''' <summary>
    ''' Chk only forwards to Check with the same arguments.
    ''' </summary>
    Private Sub Chk(ByRef p As Integer, ByRef f As Integer, name As String, actual As Object, expected As String)
        Check(p, f, name, actual, expected)
    End Sub

End Module
End Namespace
