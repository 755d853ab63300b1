' Builds a one-row transit declaration in memory (a header dictionary plus four two-dimensional
' object arrays) and passes it through the CDPWebSocket write layer to produce a workbook. It then
' reopens that workbook through Excel automation and compares selected cells with the input
' values. The module-level pass and fail counters are zeroed at the start of RunTransitWriteTest,
' and Chk and the inline format check add to them. Main runs the test and then waits for Enter.
Namespace TestMode
''' <summary>
''' 转关写入层测试台（VB.NET 侧通过 CDPWebSocket COM 驱动）
''' 用法：COM 注册后，从 VB.NET 测试程序调用 TestTransit.Main()
''' 流程：构立1行表头关联十字结构 → 调 SwTransitWriteTemplate 输出 xlsx → Excel COM 回读验证关键单元格。
''' </summary>
Public Module TestTransit

    ''' <summary>
    ''' Shared tallies updated by Chk and by the NumberFormat check, so they must be reset before
    ''' any check runs.
    ''' </summary>
    Private passCount As Integer
    Private failCount As Integer

    Public Sub Main()
        RunTransitWriteTest()
        Console.WriteLine()
        Console.WriteLine("回车退出...")
        Console.ReadLine()
    End Sub

    Public Sub RunTransitWriteTest()
        ' Reset here rather than at declaration so that repeated calls from one host process
        ' report only the current run.
        passCount = 0
        failCount = 0

        Console.WriteLine("=== 转关写入层测试台（VB.NET 侧） ===")

        Dim ws As New Global.VelreDex.CDPWebSocket.CDPWebSocket()

        ' ========== 构立1行表头关联十字结构 ==========
        ' 表头字段（字段名 → 值）
        Dim head As New Global.VelreDex.DictionaryCOM.DictionaryCOM()
        head("进出口标识") = "I"
        head("申报地海关") = "8003"
        head("进出口岸") = "5314"
        head("是否启用关锁") = "0"
        head("申报单位编码") = "5000000001"
        head("申报单位信用代码") = "91500000TEST00001X"
        head("申报单位名称") = "示例报关服务有限公司"
        head("转关方式") = "EE"
        head("境内运输方式") = "2"
        head("承运单位名称") = "承运单位测试"
        head("备注") = "备注测试"

        ' 提运单 二维数组（1行）
        Dim tidan(,) As Object = New Object(0, 11) {
            {"1", "", "", "", "", "", "", "5", "67.5", "800320261000027793", "", ""}
        }
        ' 集装箱 二维数组（1行）
        Dim jzx(,) As Object = New Object(0, 7) {
            {"1", "1", "", "", "TGHU1234567", "40", "", "1"}
        }
        ' 商品 二维数组（2行）
        Dim shangpin(,) As Object = New Object(1, 10) {
            {"1", "1", "6110300090", "半高领打底衫", "2", "5", "", "035", "65.3", "67.5", "502"},
            {"1", "2", "6204310000", "女式棉制夹克", "2", "10", "", "035", "35", "416", "502"}
        }
        ' 关联系 二维数组（2行）
        Dim guanlian(,) As Object = New Object(1, 5) {
            {"1", "1", "1", "", "5", "67.5"},
            {"1", "1", "2", "", "", ""}
        }

        ' 探针：输入对象形态必可通
        Console.WriteLine("探针 表头: " & ws.SwTransitProbe(head))
        ' Each probe result is printed before the write, so the input shapes are on screen even
        ' when the write later fails.
        Console.WriteLine("探针 提运单: " & ws.SwTransitProbe(tidan))
        Console.WriteLine("探针 集装箱: " & ws.SwTransitProbe(jzx))
        Console.WriteLine("探针 商品: " & ws.SwTransitProbe(shangpin))
        Console.WriteLine("探针 关联: " & ws.SwTransitProbe(guanlian))
        Console.WriteLine()

        ' 调用写入层（令牌参数暂置空串）
        Dim env As Object = ws.SwTransitWriteTemplate(head, tidan, jzx, shangpin, guanlian, "", "")
        ' The returned envelope is read late-bound by string key, and any status other than "ok"
        ' counts as failure.
        Dim status As String = CStr(env("status"))
        Console.WriteLine("写入 status: " & status)
        If status <> "ok" Then
            Console.WriteLine("表头形态: " & env("表头形态"))
            Console.WriteLine("提运单形态: " & env("提运单形态") & " 集装箱形态: " & env("集装箱形态"))
            Console.WriteLine("商品形态: " & env("商品形态") & " 关联系形态: " & env("关联系形态"))
            Console.WriteLine("异常类型: " & env("异常类型"))
            Console.WriteLine("堆栈: " & env("堆栈"))
            Console.WriteLine("FAIL —— 写入层未通过")
            ' Returning here skips the Excel readback entirely, so the final PASS/FAIL summary
            ' line is never printed for a failed write.
            Return
        End If

        ' This path is the file Excel opens below; the counts printed next come from the same
        ' envelope.
        Dim outputPath As String = CStr(env("outputPath"))
        Console.WriteLine("outputPath: " & outputPath)
        Console.WriteLine("统计: 提运单" & env("提运单数") & " 箱" & env("集装箱数") & " 商品" & env("商品数") & " 关联" & env("关联系数") & " 表头" & env("表头写入数"))
        Console.WriteLine()

        ' ========== Excel COM 回读验证 ==========
        Dim xl As Object = CreateObject("Excel.Application")
        ' Hidden with alerts suppressed so that opening and closing without saving do not stop on
        ' dialogs.
        xl.Visible = False
        xl.DisplayAlerts = False
        Dim wb As Object = xl.Workbooks.Open(outputPath)

        ' 表头
        Chk(wb, "表头 进出口标识 B3", "转关单表头信息", "B3", "I")
        Chk(wb, "表头 申报地海关 D3", "转关单表头信息", "D3", "8003")
        Chk(wb, "表头 进出口岸 F3", "转关单表头信息", "F3", "5314")
        Chk(wb, "表头 转关方式 F5", "转关单表头信息", "F5", "EE")
        Chk(wb, "表头 承运单位名称 F7", "转关单表头信息", "F7", "承运单位测试")
        Chk(wb, "表头 备注 F8", "转关单表头信息", "F8", "备注测试")
        ' 提运单（第1行）
        Chk(wb, "提运单 件数 H3", "提运单信息", "H3", "5")
        ' Chk compares text after ToString().Trim(), so an 18-digit value stored as a number would
        ' come back as a Double in exponent form and fail; only a text cell passes.
        Chk(wb, "提运单 海关编号 J3（18位防科学计数）", "提运单信息", "J3", "800320261000027793")
        ' 集装箱（第1行）
        Chk(wb, "集装箱区 电子关锁 C3（恒空）", "集装箱信息", "C3", "")
        ' 商品（第1行）
        Chk(wb, "商品 编码 C3", "商品信息", "C3", "6110300090")
        ' A numeric cell would read back as "35" and fail here; the NumberFormat check that
        ' follows confirms the column itself is text-formatted.
        Chk(wb, "商品 单位 H3（035 前导零）", "商品信息", "H3", "035")
        ' 单位列格式：读回 NumberFormat（@=文本）
        Dim fmt As String = CStr(wb.Worksheets("商品信息").Range("H3").NumberFormat)
        ' "@" is Excel's Text number format.
        If fmt = "@" Then
            passCount += 1 : Console.WriteLine("PASS  商品 H3 单元格格式=文本（@）")
        Else
            failCount += 1 : Console.WriteLine("FAIL  商品 H3 格式=" & fmt & "（应为 @ 文本）")
        End If
        ' 商品（第2行）
        Chk(wb, "商品 品名 D4 行2", "商品信息", "D4", "女式棉制夹克")
        ' 关联系（第2行商品序号2）
        Chk(wb, "关联 商品序号 C4 行2", "集装箱商品关联信息", "C4", "2")
        ' 集装箱与表头补充
        Chk(wb, "集装箱 箱号 E3", "集装箱信息", "E3", "TGHU1234567")
        Chk(wb, "集装箱 规格 F3", "集装箱信息", "F3", "40")
        Chk(wb, "表头 申报单位编码 F4", "转关单表头信息", "F4", "5000000001")
        Chk(wb, "表头 申报单位信用代码 B5", "转关单表头信息", "B5", "91500000TEST00001X")

        ' False closes the workbook without saving; Quit then ends the hidden Excel instance.
        wb.Close(False)
        xl.Quit()
        Console.WriteLine()
        Console.WriteLine("=== 结果: PASS=" & passCount.ToString() & " FAIL=" & failCount.ToString() & " ===")
    End Sub

    ''' <summary>
    ''' Reads a cell value, trims it and compares it with expect using exact string equality. An
    ''' empty cell yields Nothing, so got stays "" and a blank expectation (as for C3 in the
    ''' container sheet) passes. A missing sheet or bad address raises an exception, which becomes a
    ''' "读回异常" message and is reported as a FAIL rather than stopping the run.
    ''' </summary>
    Private Sub Chk(ByVal wb As Object, ByVal label As String, ByVal sheet As String, ByVal addr As String, ByVal expect As String)
        Dim got As String = ""
        Try
            Dim v As Object = wb.Worksheets(sheet).Range(addr).Value
            If v IsNot Nothing Then got = v.ToString().Trim()
        Catch ex As Exception
            got = "读回异常:" & ex.Message
        End Try
        If got = expect Then
            passCount += 1 : Console.WriteLine("PASS  " & label & " = " & got)
        Else
            failCount += 1 : Console.WriteLine("FAIL  " & label & " 期望=" & expect & " 实际=" & got)
        End If
    End Sub

End Module
End Namespace
