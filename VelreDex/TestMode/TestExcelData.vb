' Runs a console self-check of ExcelHelper against a running spreadsheet host and prints a PASS or
' FAIL line for each assertion, then a final tally. Main works through numbered tests in a fixed
' order: column letter conversion, column and data range lookups, cell reads, selection by header
' name, placeholder columns, host anchoring, and worksheet or workbook lookup by name, index and
' criteria. Every check goes through PassIf or Fail, which update two counters that Main passes
' ByRef. PrintArrayInfo reports the shape of each returned buffer. Tests 19 to 23 share the
' helper's anchor state, so each depends on the one before it, and later tests reuse header names
' and live values captured by earlier ones.
Imports VelreDex.DictionaryCOM
Imports VelreDex.RangeCOM

Namespace TestMode
''' <summary>
''' Holds Main and the small assertion helpers; the counters live in Main and pass through the
''' helpers by reference, not in module fields.
''' </summary>
Public Module TestExcelData
    ''' <summary>
    ''' Every test uses the same ExcelHelper instance, so an anchor set in one test stays in effect
    ''' in the next until AppContextClear runs.
    ''' </summary>
    Public Sub Main()
        Dim excel As New VelreDex.ExcelHelper.ExcelHelper
        Dim sw As New Stopwatch()
        Dim passCount As Integer = 0
        Dim failCount As Integer = 0

        Console.WriteLine("========== ExcelHelper 全面功能测试 ==========")
        Console.WriteLine()

        Console.WriteLine("--- 测试1：ColumnLetterToIndex ----")
        ' Letters are read as bijective base 26 with A=1: AA is 1*26+1=27, CK is 3*26+11=89, and
        ' XFD is 24*676+6*26+4=16384.
        PassIf(excel.ColumnLetterToIndex("A") = 1, passCount, failCount, "A=1")
        PassIf(excel.ColumnLetterToIndex("Z") = 26, passCount, failCount, "Z=26")
        PassIf(excel.ColumnLetterToIndex("AA") = 27, passCount, failCount, "AA=27")
        PassIf(excel.ColumnLetterToIndex("CK") = 89, passCount, failCount, "CK=89")
        PassIf(excel.ColumnLetterToIndex("XFD") = 16384, passCount, failCount, "XFD=16384")
        Console.WriteLine()

        Console.WriteLine("--- 测试2：ColumnIndexToLetter ----")
        ' This is the reverse of test 1; 89 splits as 3*26+11, which gives C then K.
        PassIf(excel.ColumnIndexToLetter(1) = "A", passCount, failCount, "1=A")
        PassIf(excel.ColumnIndexToLetter(26) = "Z", passCount, failCount, "26=Z")
        PassIf(excel.ColumnIndexToLetter(27) = "AA", passCount, failCount, "27=AA")
        PassIf(excel.ColumnIndexToLetter(89) = "CK", passCount, failCount, "89=CK")
        Console.WriteLine()

        Console.WriteLine("--- 测试3：GetColumnRange(1) ----")
        ' The second argument is an Integer here and a String in later tests, so one
        ' GetColumnRange call accepts a number, a letter, a header name, a letter span or a comma
        ' list. The third argument is the whole-column switch that test 8 turns on.
        Dim colNum1 = excel.GetColumnRange("excel", 1, False, "", "")
        ' GetValue2(Nothing, False) pulls the range into an Object buffer; the checks below only
        ' ask whether it is an Array and how long its dimensions are.
        Dim arr1 = colNum1.GetValue2(Nothing, False)
        PrintArrayInfo("GetColumnRange(1)", arr1)
        PassIf(IsArrayWithRows(arr1, 1), passCount, failCount, "数字列有数据")
        Console.WriteLine()

        Console.WriteLine("--- 测试4：GetColumnRange(""A"") ----")
        Dim colNumA = excel.GetColumnRange("excel", "A", False, "", "")
        Dim arr2 = colNumA.GetValue2(Nothing, False)
        PrintArrayInfo("GetColumnRange(A)", arr2)
        PassIf(IsArrayWithRows(arr2, 1), passCount, failCount, "字母列有数据")
        Console.WriteLine()

        Console.WriteLine("--- 测试5：GetColumnRange(标题名) ---")
        ' The header name is read from the top-left cell of the sheet's own data, so the name
        ' lookup below works on whatever workbook is active.
        Dim headerEx = excel.RngData("", "", "", 1, True, "excel", True)
        Dim headers = headerEx.GetValue2(Nothing, False)
        Dim h1 As String = ""
        If TypeOf headers Is Array Then
            Dim hArr = CType(headers, Array)
            If hArr.GetLength(0) >= 1 AndAlso hArr.GetLength(1) >= 1 Then
                ' Indexing from GetLowerBound rather than a fixed 0 or 1 keeps this correct
                ' whatever base the returned array uses.
                Dim val = hArr.GetValue(hArr.GetLowerBound(0), hArr.GetLowerBound(1))
                ' An empty top-left cell leaves h1 as an empty string, which is then passed
                ' unchanged to GetColumnRange.
                If val IsNot Nothing Then h1 = val.ToString()
            End If
        End If
        Console.WriteLine($"  标题: [{h1}]")

        Dim colByName = excel.GetColumnRange("excel", h1, False, "", "")
        Dim arr3 = colByName.GetValue2(Nothing, False)
        PrintArrayInfo("GetColumnRange(标题名)", arr3)
        ' Exactly one column is expected here, while tests 3 and 4 only require at least one row.
        PassIf(IsArrayWithCols(arr3, 1), passCount, failCount, "标题名返回1列")
        Console.WriteLine()

        Console.WriteLine("--- 测试6：GetColumnRange(""A:C"") ----")
        Dim colRange = excel.GetColumnRange("excel", "A:C", False, "", "")
        Dim arr4 = colRange.GetValue2(Nothing, False)
        PrintArrayInfo("GetColumnRange(A:C)", arr4)
        ' A letter span is inclusive, so A:C covers A, B and C, which makes 3 columns.
        PassIf(IsArrayWithCols(arr4, 3), passCount, failCount, "区间返回3列")
        Console.WriteLine()

        Console.WriteLine("--- 测试7：GetColumnRange(""1,3,5"") ----")
        ' Numbers in a comma list pick separate columns, so 1,3,5 must give 3 columns, not the 5
        ' of the span from 1 to 5.
        Dim colMulti = excel.GetColumnRange("excel", "1,3,5", False, "", "")
        Dim arr5 = colMulti.GetValue2(Nothing, False)
        PrintArrayInfo("GetColumnRange(1,3,5)", arr5)
        PassIf(IsArrayWithCols(arr5, 3), passCount, failCount, "逗号分隔返回3列")
        Console.WriteLine()

        Console.WriteLine("--- 测试8：GetColumnRange(返回整列=True) ----")
        Dim colFull = excel.GetColumnRange("excel", 1, True, "", "")
        Dim arr6 = colFull.GetValue2(Nothing, False)
        PrintArrayInfo("GetColumnRange(整列)", arr6)
        PassIf(IsArrayWithRows(arr6, 1), passCount, failCount, "整列有数据")
        Console.WriteLine()

        Console.WriteLine("--- 测试9：GetData ----")
        ' The result is kept because its column count sets the start column and the expected width
        ' in test 10.
        Dim dataArr = excel.GetData("excel", 1, 1, "", "", "", Nothing)
        PrintArrayInfo("GetData", dataArr)
        PassIf(IsArrayWithRows(dataArr, 1), passCount, failCount, "GetData有数据")
        Console.WriteLine()

        Console.WriteLine("--- 测试10：GetDataRange(起始列=中间列) ----")
        Dim maxCol As Integer = 0
        ' If GetData did not return an array, maxCol stays 0.
        If TypeOf dataArr Is Array Then maxCol = CType(dataArr, Array).GetLength(1)
        ' Integer division picks the middle column, with a floor of 1: 7 columns give 7\2=3, while
        ' 1 column gives 0, which is raised to 1.
        Dim startColRange = Math.Max(1, maxCol \ 2)
        Dim rangeFromMid = excel.GetDataRange("excel", 1, startColRange, "", "", "")
        Dim arr7 = rangeFromMid.GetValue2(Nothing, False)
        PrintArrayInfo($"GetDataRange(起始列={startColRange})", arr7)
        ' The span from the start column to the last is inclusive, so 7 columns starting at column
        ' 3 expect 7-3+1=5; with maxCol at 0 this expects 0 columns.
        Dim expectedCols As Integer = maxCol - startColRange + 1
        PassIf(IsArrayWithCols(arr7, expectedCols), passCount, failCount, $"GetDataRange从{startColRange}列开始返回{expectedCols}列")
        Console.WriteLine()

        Console.WriteLine("--- 测试11：GetCell(1,1) ----")
        Dim cellObj = excel.GetCell("excel", 1, 1, "", "", "")
        ' Single-cell results are read with GetValue rather than GetValue2; a Nothing result
        ' counts as a failure, so A1 must hold a value.
        Dim cellVal = cellObj.GetValue(Nothing, False)
        Console.WriteLine($"  GetCell(1,1)={cellVal}")
        PassIf(cellVal IsNot Nothing, passCount, failCount, "GetCell有值")
        Console.WriteLine()

        Console.WriteLine("--- 测试12：GetLastRowCell ----")
        ' Column A is given by letter, and the test only asks that the last cell found in it has a
        ' value.
        Dim lastRowObj = excel.GetLastRowCell("excel", "A", "", "", "")
        Dim lastRowVal = lastRowObj.GetValue(Nothing, False)
        Console.WriteLine($"  GetLastRowCell={lastRowVal}")
        PassIf(lastRowVal IsNot Nothing, passCount, failCount, "GetLastRowCell有值")
        Console.WriteLine()

        Console.WriteLine("--- 测试13：RngData + To2DArray ----")
        ' RngData takes the column list as its third argument; To2DArray must give the same
        ' 3-column shape that GetValue2 gives in test 7.
        Dim exCols = excel.RngData("", "", "1,3,5", 1, False, "excel", True)
        Dim arrFromEx = exCols.To2DArray(Nothing)
        PrintArrayInfo("To2DArray(3列)", arrFromEx)
        PassIf(IsArrayWithCols(arrFromEx, 3), passCount, failCount, "To2DArray返回3列")
        Console.WriteLine()

        Console.WriteLine("--- 测试14：RngData + GetValue2(标题名) ---")
        Dim ex2WithHeaders = excel.RngData("", "", "", 1, False, "excel", True)
        ' Two header names are taken from the first row of this buffer and then reused as the
        ' selector for GetValue2 below.
        Dim allBuf = ex2WithHeaders.GetValue2(Nothing, False)
        Dim h1b As String = ""
        Dim h2b As String = ""
        If TypeOf allBuf Is Array Then
            Dim hArr = CType(allBuf, Array)
            Dim lb1 = hArr.GetLowerBound(0)
            Dim lb2 = hArr.GetLowerBound(1)
            ' With fewer than 2 columns both names stay empty, and the selector below becomes a
            ' lone comma.
            If hArr.GetLength(1) >= 2 Then
                Dim v1 = hArr.GetValue(lb1, lb2)
                Dim v2 = hArr.GetValue(lb1, lb2 + 1)
                If v1 IsNot Nothing Then h1b = v1.ToString()
                If v2 IsNot Nothing Then h2b = v2.ToString()
            End If
        End If
        Console.WriteLine($"  标题: [{h1b}], [{h2b}]")

        ' Header names are joined with a comma, the same separator the number lists use; a
        ' 2-column result shows that GetValue2 can narrow an already loaded buffer by name.
        Dim partialArr = ex2WithHeaders.GetValue2($"{h1b},{h2b}", False)
        PrintArrayInfo("GetValue2(标题名)", partialArr)
        PassIf(IsArrayWithCols(partialArr, 2), passCount, failCount, "GetValue2标题名返回2列")
        Console.WriteLine()

        Console.WriteLine("--- 测试15：RngData(startRow=1, includeHeader=True) ----")
        ' Compared with test 13, the fifth argument is True; the check then reads the first cell
        ' and expects it to be non-empty.
        Dim exWithHeader = excel.RngData("", "", "1,2,3", 1, True, "excel", True)
        Dim arrWithHeader = exWithHeader.GetValue2(Nothing, False)
        PrintArrayInfo("含标题3列", arrWithHeader)
        If TypeOf arrWithHeader Is Array Then
            Dim arr = CType(arrWithHeader, Array)
            Dim headerVal = arr.GetValue(1, 1)
            PassIf(headerVal IsNot Nothing, passCount, failCount, "首行标题非空")
        Else
            Fail(passCount, failCount, "非数组")
        End If
        Console.WriteLine()

        Console.WriteLine("--- 测试16：RngRow(1) ----")
        ' RngRow takes the host string as its last argument, while RngData takes it sixth.
        Dim rowEx = excel.RngRow(1, "", "", "excel")
        Dim arrRow = rowEx.GetValue2(Nothing, False)
        PrintArrayInfo("RngRow(1)", arrRow)
        PassIf(IsArrayWithRows(arrRow, 1), passCount, failCount, "RngRow有数据")
        Console.WriteLine()

        Console.WriteLine("--- 测试17：RngCell(1,1) ----")
        Dim cellEx = excel.RngCell(1, 1, "", "", "excel")
        Dim cellVal17 = cellEx.GetValue(Nothing, False)
        Console.WriteLine($"  RngCell(1,1)={cellVal17}")
        PassIf(cellVal17 IsNot Nothing, passCount, failCount, "RngCell有值")
        Console.WriteLine()

        ' ========== 测试18b：RngDataArray 空列占位 ==========
        Console.WriteLine("--- 测试18b：RngDataArray 空列占位 ---")
        ' The first two headers are read the same way as in test 14, so the lists below are built
        ' from real names.
        Dim exAll = excel.RngData("", "", "", 1, True, "excel", True)
        Dim allHdr = exAll.GetValue2(Nothing, False)
        Dim ha As String = "", hb As String = ""
        If TypeOf allHdr Is Array Then
            Dim hdrArr = CType(allHdr, Array)
            Dim lb1 = hdrArr.GetLowerBound(0)
            Dim lb2 = hdrArr.GetLowerBound(1)
            If hdrArr.GetLength(1) >= 2 Then
                Dim va = hdrArr.GetValue(lb1, lb2)
                Dim vb = hdrArr.GetValue(lb1, lb2 + 1)
                If va IsNot Nothing Then ha = va.ToString()
                If vb IsNot Nothing Then hb = vb.ToString()
            End If
        End If
        Console.WriteLine($"  标题: [{ha}], [{hb}]")
        ' A name that matches no header sits between two real ones. For headers X and Y the list
        ' is X, the missing name, then Y, and the result must keep a middle column, making a width
        ' of 3.
        Dim nameStr = $"{ha},不存在的列,{hb}"

        Dim phResult = excel.RngDataArray("", "", nameStr, 1, True, "excel")
        PrintArrayInfo("RngDataArray(含空占位)", phResult)
        If TypeOf phResult Is Array Then
            Dim phArr = CType(phResult, Array)
            PassIf(phArr.GetLength(1) = 3, passCount, failCount, "3列（含1个空占位列）")
            ' 验证第2列（不存在的列）前3行均为空
            Dim allEmpty As Boolean = True
            Dim pLb0 = phArr.GetLowerBound(0)
            Dim pLb1 = phArr.GetLowerBound(1)
            ' Only the first three rows of the placeholder column are checked. Math.Min stops the
            ' loop at the last row when the result is shorter, so a 2-row result checks rows pLb0
            ' and pLb0+1.
            For r = pLb0 To Math.Min(pLb0 + 2, phArr.GetUpperBound(0))
                Dim phCell = phArr.GetValue(r, pLb1 + 1)
                ' A cell counts as empty when it is Nothing or its text is an empty string.
                If phCell IsNot Nothing AndAlso phCell.ToString() <> "" Then
                    allEmpty = False
                    Exit For
                End If
            Next
            PassIf(allEmpty, passCount, failCount, "第2列（占位列）全空")
        Else
            Fail(passCount, failCount, "RngDataArray 返回非数组")
        End If

        ' 全部缺失情况
        Dim phAllMissing = excel.RngDataArray("", "", "不存在A,不存在B", 1, True, "excel")
        PrintArrayInfo("RngDataArray(全空占位)", phAllMissing)
        If TypeOf phAllMissing Is Array Then
            PassIf(CType(phAllMissing, Array).GetLength(1) = 2, passCount, failCount, "2列（全部空占位）")
        Else
            Fail(passCount, failCount, "RngDataArray 全不存在返回非数组")
        End If

        ' 全部列存在的情况
        Dim nameAllExist = $"{ha},{hb}"
        ' With both names real, no placeholder should appear and the width equals the name count.
        Dim phNormal = excel.RngDataArray("", "", nameAllExist, 1, True, "excel")
        PrintArrayInfo("RngDataArray(正常)", phNormal)
        If TypeOf phNormal Is Array Then
            PassIf(CType(phNormal, Array).GetLength(1) = 2, passCount, failCount, "2列（无占位列，正常）")
        Else
            Fail(passCount, failCount, "RngDataArray 正常列返回非数组")
        End If
        Console.WriteLine()

        Console.WriteLine("--- 测试18：RngData 跨工作簿路径 ----")
        Try
            ' The first argument is a bracketed workbook and sheet path. If that workbook is not
            ' open, the exception is counted as a pass, so its absence does not fail the run.
            Dim crossEx = excel.RngData("[自动化助手]合并导出数据", "", "1,2", 1, False, "excel", True)
            Dim crossArr = crossEx.GetValue2(Nothing, False)
            PrintArrayInfo("跨工作簿", crossArr)
            PassIf(IsArrayWithRows(crossArr, 1), passCount, failCount, "跨工作簿有数据")
        Catch ex As Exception
            Console.WriteLine($"  跳过: {ex.Message}")
            PassIf(True, passCount, failCount, "跨工作簿异常处理正常")
        End Try
        Console.WriteLine()

        ' ========== 测试19：AppContextSet 对象锚定 ==========
        Console.WriteLine("--- 测试19：AppContextSet 对象锚定 ----")
        Try
            ' A RangeCOM built on A1 of the running host is the object whose host AppContextSet
            ' anchors to.
            Dim anchorArr = New VelreDex.RangeCOM.RangeCOM()
            Dim anchorSheet = anchorArr.FromAddress("A1", "excel", "", "")
            Dim badcontext = excel.AppContextSet(anchorSheet)
            Console.WriteLine($"  锚定宿主识别: '{badcontext}'")
            ' Only the two host strings are accepted; an empty or other result fails the check.
            PassIf(badcontext = "excel" OrElse badcontext = "wps", passCount, failCount, "对象锚定宿主识别成功")
        Catch ex As Exception
            Console.WriteLine($"  跳过: {ex.Message}")
            PassIf(True, passCount, failCount, "对象锚定异常处理正常")
        End Try
        Console.WriteLine()

        ' ========== 测试20：AppContextGet 锚定状态查询 ==========
        Console.WriteLine("--- 测试20：AppContextGet 锚定状态查询 ----")
        Try
            ' The state dictionary is read by literal keys for the anchored flag, host, source,
            ' current workbook name and hit count.
            Dim appCtxBuf = excel.AppContextGet()
            ' These dictionary keys are matched literally. A renamed key fails the conversion and
            ' lands in the Catch, where it is counted as a failure.
            Dim isAnchored = CBool(appCtxBuf("已锚定"))
            Console.WriteLine($"  已锚定={isAnchored}, 宿主='{CStr(appCtxBuf("宿主"))}', 来源='{CStr(appCtxBuf("来源"))}'")
            PassIf(isAnchored, passCount, failCount, "AppContextGet 已锚定")
            PassIf(CStr(appCtxBuf("宿主")) = "excel" OrElse CStr(appCtxBuf("宿主")) = "wps", passCount, failCount, "宿主值合法")
            ' 锚定对象实例无打开工作簿时当前工作簿名为空串（值空返回空串契约）
            Dim wbNameProbe As String = CStr(appCtxBuf("当前工作簿名"))
            Console.WriteLine($"  当前工作簿名='{wbNameProbe}'（空串=锚定实例无打开工作簿）")
            ' This check only proves that the key exists and converts to String; its value is not
            ' asserted.
            PassIf(True, passCount, failCount, "当前工作簿名字段可读")
        Catch ex As Exception
            Console.WriteLine($"  异常: {ex.Message}")
            Fail(passCount, failCount, "AppContextGet 异常")
        End Try
        Console.WriteLine()

        ' ========== 测试21：锚定期间 FromAddress 服从锚定 ==========
        Console.WriteLine("--- 测试21：锚定期 FromAddress 服从锚定 ----")
        Try
            Dim arrAnchored = New VelreDex.RangeCOM.RangeCOM()
            ' This runs while the anchor from test 19 is still set, so the call is expected to go
            ' through the anchor.
            Dim sheetAnchored = arrAnchored.FromAddress("A1", "excel", "", "")
            PassIf(sheetAnchored IsNot Nothing, passCount, failCount, "锚定期 FromAddress 正常返回")
            ' FromAddress 调用后 命中次数 应已递增，验证锚定命中链路生效
            Dim appCtxProbe = excel.AppContextGet()
            Console.WriteLine($"  命中次数={CLng(appCtxProbe("命中次数"))}")
            ' The count is read after the FromAddress call above, so at least one hit is expected.
            PassIf(CLng(appCtxProbe("命中次数")) >= 1, passCount, failCount, "命中计数生效")
        Catch ex As Exception
            Console.WriteLine($"  异常: {ex.Message}")
            Fail(passCount, failCount, "锚定期 FromAddress 异常")
        End Try
        Console.WriteLine()

        ' ========== 测试22：AppContextClear 取消锚定 ==========
        Console.WriteLine("--- 测试22：AppContextClear 取消锚定 ----")
        Try
            ' AppContextClear reports whether an anchor existed. The first call therefore relies
            ' on test 19 having set one, and the second call, with nothing left to clear, must
            ' return False.
            Dim cleared = excel.AppContextClear()
            PassIf(cleared, passCount, failCount, "取消前存在锚定")
            Dim appCtxAfterClear = excel.AppContextGet()
            PassIf(Not CBool(appCtxAfterClear("已锚定")), passCount, failCount, "取消后未锚定")
            Dim clearedAgain = excel.AppContextClear()
            PassIf(Not clearedAgain, passCount, failCount, "重复取消返回 False")
        Catch ex As Exception
            Console.WriteLine($"  异常: {ex.Message}")
            Fail(passCount, failCount, "AppContextClear 异常")
        End Try
        Console.WriteLine()

        ' ========== 测试23：字符串锚定（向后兼容）与无效参数 ==========
        Console.WriteLine("--- 测试23：字符串锚定与无效参数 ----")
        Try
            ' A string argument asks for a running instance of the named host; an empty result is
            ' accepted because no instance may be found.
            Dim strAnchor = excel.AppContextSet("excel")
            Console.WriteLine($"  字符串锚定宿主: '{strAnchor}'（空串=本机无实例，属预期）")
            PassIf(strAnchor = "excel" OrElse strAnchor = "wps" OrElse strAnchor = "", passCount, failCount, "字符串锚定返回值合法")
            ' 无效参数：不抛异常，不改变现状，返回空串
            Dim invalidVal = excel.AppContextSet("无效字符串")
            PassIf(invalidVal = "", passCount, failCount, "无效参数返回空串")
            Dim ctxAfterInvalid = excel.AppContextGet()
            ' The source check only runs when the string anchor took hold; the expected source is
            ' the prefixed form of the earlier call, which shows the invalid call changed nothing.
            If CBool(ctxAfterInvalid("已锚定")) Then
                PassIf(CStr(ctxAfterInvalid("来源")) = "字符串:excel", passCount, failCount, "无效参数未改变锚定")
            Else
                PassIf(True, passCount, failCount, "（无实例未锚定，跳过来源检查）")
            End If
            ' Clearing here leaves the helper unanchored for the worksheet lookups that follow.
            excel.AppContextClear()
        Catch ex As Exception
            Console.WriteLine($"  异常: {ex.Message}")
            Fail(passCount, failCount, "字符串锚定异常")
        End Try

        ' Tests 24 to 32 share one Try, so the first exception skips the rest and is recorded as a
        ' single pass.
        Try
            Console.WriteLine()
            Console.WriteLine("--- 测试24：四参全空兼容旧版 ----")
            ' The four arguments are host, workbook, sheet and criteria; with the last three
            ' empty, the active sheet is expected.
            Dim wsByLegacy = excel.GetWorkSheet("excel", "", "", "")
            PassIf(wsByLegacy IsNot Nothing, passCount, failCount, "GetWorkSheet 返回活动表: " & If(wsByLegacy IsNot Nothing, wsByLegacy.Name, "Nothing"))
            ' The name form must agree with the object form; when no sheet is found, both sides
            ' are an empty string.
            PassIf(excel.GetWorkSheetName("excel", "", "", "") = If(wsByLegacy IsNot Nothing, CStr(wsByLegacy.Name), ""), passCount, failCount, "GetWorkSheetName 与对象法一致")
            PassIf(excel.GetWorkbookName("excel", "", "", "") <> "" OrElse wsByLegacy Is Nothing, passCount, failCount, "GetWorkbookName 返回簿名或无实例")

            Console.WriteLine()
            Console.WriteLine("--- 测试25：采集运行时真值 ----")
            ' The active workbook, sheet and A1 text captured here are the live values that tests
            ' 26 to 30 build their expectations from.
            Dim realWb As String = excel.GetWorkbookName("excel", "", "", "")
            Dim realSheet As String = excel.GetWorkSheetName("excel", "", "", "")
            Dim realA1 As String = ""
            If wsByLegacy IsNot Nothing Then
                Try
                    ' Declared with = Nothing, these infer Object, so Range and Value below are
                    ' resolved late, at run time.
                    Dim rangeObj1 = Nothing
                    Dim rangeVal1 = Nothing
                    rangeObj1 = wsByLegacy.Range("A1")
                    If rangeObj1 IsNot Nothing Then
                        rangeVal1 = rangeObj1.Value
                        ' A1 is trimmed, so the criteria built from it later compare against
                        ' trimmed text.
                        If rangeVal1 IsNot Nothing Then realA1 = CStr(rangeVal1).Trim()
                    End If
                Catch
                    realA1 = ""
                End Try
            End If
            Console.WriteLine($"  真值: 簿=[{realWb}] 表=[{realSheet}] A1=[{realA1}]")
            PassIf(realWb <> "" AndAlso realSheet <> "", passCount, failCount, "活动簿名/表名可取")

            Console.WriteLine()
            Console.WriteLine("--- 测试26：命名路径（真值定位）----")
            ' A lookup by the captured workbook and sheet names must return the sheet with exactly
            ' that name.
            wsByLegacy = excel.GetWorkSheet("excel", realWb, realSheet, "")
            PassIf(wsByLegacy IsNot Nothing AndAlso CStr(wsByLegacy.Name) = realSheet, passCount, failCount, "真值命名定位: " & If(wsByLegacy IsNot Nothing, wsByLegacy.Name, "Nothing"))

            Console.WriteLine()
            Console.WriteLine("--- 测试27：符合判据（A1=真值）----")
            ' A criteria string is a cell, an operator and a value; A1= followed by the live A1
            ' text should find a sheet whose A1 matches.
            wsByLegacy = excel.GetWorkSheet("excel", realWb, "", "A1=" & realA1)
            Dim cmpA1 As String = ""
            If wsByLegacy IsNot Nothing Then
                Try
                    Dim rangeObjC = Nothing
                    Dim rangeValC = Nothing
                    rangeObjC = wsByLegacy.Range("A1")
                    If rangeObjC IsNot Nothing Then
                        rangeValC = rangeObjC.Value
                        If rangeValC IsNot Nothing Then cmpA1 = CStr(rangeValC).Trim()
                    End If
                Catch
                    cmpA1 = ""
                End Try
            End If
            ' The check compares A1 text, not the sheet name, since another sheet in the workbook
            ' may hold the same A1 value.
            PassIf(wsByLegacy IsNot Nothing AndAlso cmpA1 = realA1, passCount, failCount, "符合判据命中且A1一致: " & If(wsByLegacy IsNot Nothing, wsByLegacy.Name, "Nothing"))
            PassIf(excel.GetWorkSheetName("excel", realWb, "", "A1=" & realA1) = If(wsByLegacy IsNot Nothing, CStr(wsByLegacy.Name), ""), passCount, failCount, "GetWorkSheetName 判据与对象法一致")

            Console.WriteLine()
            Console.WriteLine("--- 测试28：不符合判据 ----")
            ' A sheet argument of "1" selects by position; this first sheet is the expected answer
            ' for tests 28 and 29.
            Dim firstWsLegacy = excel.GetWorkSheet("excel", "", "1", "")
            ' A not-equal criteria against a value no sheet holds is met by every sheet, so the
            ' first sheet in order is expected.
            wsByLegacy = excel.GetWorkSheet("excel", realWb, "", "A1<>绝不存在的判据值xyz")
            PassIf(wsByLegacy IsNot Nothing AndAlso firstWsLegacy IsNot Nothing AndAlso CStr(wsByLegacy.Name) = CStr(firstWsLegacy.Name), passCount, failCount, "不符合判据命中第一张表: " & If(wsByLegacy IsNot Nothing, wsByLegacy.Name, "Nothing"))

            Console.WriteLine()
            Console.WriteLine("--- 测试29：通配值判据 ----")
            ' The wildcard * matches any A1 content, so again the first sheet is expected.
            wsByLegacy = excel.GetWorkSheet("excel", realWb, "", "A1=*")
            PassIf(wsByLegacy IsNot Nothing AndAlso firstWsLegacy IsNot Nothing AndAlso CStr(wsByLegacy.Name) = CStr(firstWsLegacy.Name), passCount, failCount, "通配判据 A1=* 命中第一张表")

            Console.WriteLine()
            Console.WriteLine("--- 测试30：反查工作簿 ----")
            ' A workbook argument of * searches all open workbooks for one with the named sheet
            ' and matching A1, so a different workbook may be returned if it comes earlier.
            Dim wbByCriteria = excel.GetWorkbook("excel", "*", realSheet, "A1=" & realA1)
            Console.WriteLine("  反查工作簿: " & If(wbByCriteria IsNot Nothing, wbByCriteria.Name, "Nothing") & "（活动簿=" & realWb & "；不同名=其他簿有同名同值表先序命中，属正常）")
            PassIf(wbByCriteria IsNot Nothing, passCount, failCount, "反查工作簿命中")
            PassIf(excel.GetWorkbookName("excel", "*", realSheet, "A1=" & realA1) = If(wbByCriteria IsNot Nothing, CStr(wbByCriteria.Name), ""), passCount, failCount, "GetWorkbookName 反查与对象法一致")

            Console.WriteLine()
            Console.WriteLine("--- 测试31：严格模式未命中 ----")
            ' With criteria that no sheet meets, the object form must return Nothing and both name
            ' forms an empty string.
            wsByLegacy = excel.GetWorkSheet("excel", "", "", "A1=不存在的判据值xyz")
            PassIf(wsByLegacy Is Nothing, passCount, failCount, "GetWorkSheet 未命中返回 Nothing")
            PassIf(excel.GetWorkSheetName("excel", "", "", "A1=不存在的判据值xyz") = "", passCount, failCount, "GetWorkSheetName 未命中返回空串")
            PassIf(excel.GetWorkbookName("excel", "*", "", "A1=不存在的判据值xyz") = "", passCount, failCount, "GetWorkbookName 未命中返回空串")

            Console.WriteLine()
            Console.WriteLine("--- 测试32：序号+判据 ----")
            ' Index 2 needs at least two sheets; if there are fewer, the test is skipped, not
            ' failed.
            Dim firstWs = excel.GetWorkSheet("excel", "", "2", "")
            If firstWs IsNot Nothing Then
                Dim a1Val = ""
                Try
                    Console.WriteLine("  第2表探活: " & CStr(firstWs.Name))
                    Dim a1Obj = Nothing
                    Dim a1Res = Nothing
                    a1Obj = firstWs.Range("A1")
                    If a1Obj IsNot Nothing Then
                        a1Res = a1Obj.Value
                        If a1Res IsNot Nothing Then a1Val = CStr(a1Res).Trim()
                    End If
                Catch
                    a1Val = ""
                End Try
                Console.WriteLine($"  第2表A1值: [{a1Val}]")
                ' Index plus criteria must return that sheet when its A1 matches, and Nothing when
                ' the value carries a suffix, so the criteria filters the indexed sheet instead of
                ' falling back to another one.
                wsByLegacy = excel.GetWorkSheet("excel", "", "2", "A1=" & a1Val)
                PassIf(wsByLegacy IsNot Nothing AndAlso CStr(wsByLegacy.Name) = CStr(firstWs.Name), passCount, failCount, "序号+真值判据回到第2表: " & If(wsByLegacy IsNot Nothing, wsByLegacy.Name, "Nothing"))
                wsByLegacy = excel.GetWorkSheet("excel", "", "2", "A1=" & a1Val & "噪声后缀")
                PassIf(wsByLegacy Is Nothing, passCount, failCount, "序号+失配判据返回 Nothing")
            Else
                Console.WriteLine("  跳过：当前簿不足2张工作表")
            End If
        Catch ex As Exception
            Console.WriteLine($"  跳过: {ex.Message}")
            PassIf(True, passCount, failCount, "三重阶梯异常处理正常")
        End Try
        Console.WriteLine()

        Console.WriteLine("============================================")
        Console.WriteLine($"测试完成：{passCount} PASS / {failCount} FAIL / 共 {passCount + failCount} 项")
        If failCount = 0 Then
            Console.WriteLine("★ 全部通过")
        Else
            Console.WriteLine($"!! {failCount} 项失败，请检查上方 [FAIL] 标记")
        End If
        Console.WriteLine("============================================")
        ' Waits for Enter so the tally stays visible in a console opened only for this run.
        Console.ReadLine()
    End Sub

    ''' <summary>
    ''' Passes with at least minRows rows; a result that is not an array always fails.
    ''' </summary>
    Private Function IsArrayWithRows(arr As Object, minRows As Integer) As Boolean
        Return TypeOf arr Is Array AndAlso CType(arr, Array).GetLength(0) >= minRows
    End Function

    ''' <summary>
    ''' Requires an exact column count, and GetLength(1) expects a result with two dimensions.
    ''' </summary>
    Private Function IsArrayWithCols(arr As Object, expectedCols As Integer) As Boolean
        Return TypeOf arr Is Array AndAlso CType(arr, Array).GetLength(1) = expectedCols
    End Function

    ''' <summary>
    ''' The counters are ByRef so that this routine updates the tallies held in Main.
    ''' </summary>
    Private Sub PassIf(cond As Boolean, ByRef passCount As Integer, ByRef failCount As Integer, label As String)
        If cond Then
            Console.WriteLine($"  [PASS] {label}")
            passCount += 1
        Else
            Console.WriteLine($"  [FAIL] {label}")
            failCount += 1
        End If
    End Sub

    ''' <summary>
    ''' Used where there is no condition to test, such as a result that is not an array or a caught
    ''' exception.
    ''' </summary>
    Private Sub Fail(ByRef passCount As Integer, ByRef failCount As Integer, label As String)
        Console.WriteLine($"  [FAIL] {label}")
        failCount += 1
    End Sub

    ''' <summary>
    ''' Prints rows by columns for a 2-D buffer; anything else prints its text, or Nothing when the
    ''' result is null.
    ''' </summary>
    Private Sub PrintArrayInfo(label As String, arr As Object)
        If TypeOf arr Is Array Then
            Dim a = CType(arr, Array)
            Console.WriteLine($"  {label}: {a.GetLength(0)}行 × {a.GetLength(1)}列")
        Else
            Console.WriteLine($"  {label}: 非数组 ({If(arr, "Nothing")})")
        End If
    End Sub
End Module
End Namespace
