Imports System.IO
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Namespace CDPWebSocket
Partial Public Class CDPWebSocket
    Implements ICDPWebSocket

#Region "转关模版：写入、探针、上传"

    ''' <summary>转关导入模版各工作表名（数据自第 3 行写起：第 1 行标题，第 2 行列名）</summary>
    Private Shared ReadOnly TrSheetNames() As String = {"转关单表头信息", "提运单信息", "集装箱信息", "商品信息", "集装箱商品关联信息"}
    ''' <summary>
    ''' Data rows start at row 3 because rows 1 and 2 hold the sheet title and column names.
    ''' TrWriteRows clears only from this row down, so those two rows are kept.
    ''' </summary>
    Private Const TR_DATA_ROW As Integer = 3

    ''' <summary>
    ''' 把 SwTransitBuildTemplate 的表头槽位与四个行数组写入转关导入模版（经 SwTransitEnsureTemplate 保簿），另存到 outPath。
    ''' 表头按标签格定位（标签右侧一格为值）；数组自第 3 行、A 列起以文本格式（@）写入，保住前导零与 18 位编号。
    ''' </summary>
    ''' <returns>DictionaryCOM：status、outputPath、提运单数/集装箱数/商品数/关联系数/表头写入数；失败时另含各入参形态、异常类型、堆栈</returns>
    Public Function SwTransitWriteTemplate(header As Object, bills As Object, containers As Object, goods As Object, links As Object, Optional tplPath As String = "", Optional outPath As String = "") As Object Implements ICDPWebSocket.SwTransitWriteTemplate
        ' Every path returns env. Its status value is "ok" on success, or the status passed on
        ' from SwTransitEnsureTemplate, or "error:" followed by the exception message.
        Dim env As New DictionaryCOM.DictionaryCOM()
        Try
            ' A blank tplPath falls back to a fixed path. A blank outPath defaults to tplPath, so
            ' the template is then overwritten in place.
            If tplPath Is Nothing OrElse tplPath.Trim() = "" Then tplPath = "C:\.cqxx\单一窗口平台转关单数据导入模板（2007版）.xlsx"
            tplPath = tplPath.Trim()
            If outPath Is Nothing OrElse outPath.Trim() = "" Then outPath = tplPath
            outPath = outPath.Trim()

            ' Nothing is written unless this step reports a status starting with "ok". Any other
            ' status is returned unchanged, and the workbook is then taken from the shared
            ' _transitWb field.
            Dim ens As DictionaryCOM.DictionaryCOM = SwTransitEnsureTemplate(tplPath, outPath)
            If Not Convert.ToString(ens("status")).StartsWith("ok") Then
                env("status") = ens("status")
                Return env
            End If
            Dim wb As Object = _transitWb

            ' 表头：在标签格右侧写值
            Dim hdrCount As Integer = 0
            Dim hdr As DictionaryCOM.DictionaryCOM = TryCast(header, DictionaryCOM.DictionaryCOM)
            If hdr IsNot Nothing Then
                Dim hws As Object = wb.Worksheets(TrSheetNames(0))
                Dim labels As New Dictionary(Of String, Object)()
                Dim used As Object = hws.UsedRange
                ' The used range need not start at row 1. For example, a range starting at row 2
                ' with 10 rows gives a last row of 11. The scan starts at row 1 and column 1, so
                ' leading blank rows and columns are simply visited.
                Dim lastRow As Integer = CInt(used.Row) + CInt(used.Rows.Count) - 1
                Dim lastCol As Integer = CInt(used.Column) + CInt(used.Columns.Count) - 1
                For r As Integer = 1 To lastRow
                    For c As Integer = 1 To lastCol
                        Dim v As Object = hws.Cells(r, c).Value
                        If v Is Nothing Then Continue For
                        ' Labels are normalized by removing whitespace, asterisks and colons, both
                        ' half- and full-width. So a label "名称：" is stored under "名称". Only the
                        ' first occurrence of a label is kept, and its value cell is the one
                        ' directly to the right.
                        Dim lb As String = Regex.Replace(v.ToString(), "[\s\*＊:：]", "")
                        If lb <> "" AndAlso Not labels.ContainsKey(lb) Then labels(lb) = hws.Cells(r, c + 1)
                    Next
                Next
                For Each k As Object In CType(hdr.Keys(), IEnumerable)
                    ' Header keys get the same normalization as labels so the two can match. A key
                    ' with no matching label is logged and skipped, and it is not counted in
                    ' hdrCount.
                    Dim key As String = Regex.Replace(CStr(k), "[\s\*＊:：]", "")
                    If Not labels.ContainsKey(key) Then
                        TrLog("表头槽位无对应标签: " & key)
                        Continue For
                    End If
                    Dim cell As Object = labels(key)
                    ' The text format is set before the value so that leading zeros and long digit
                    ' strings stay as typed.
                    cell.NumberFormat = "@"
                    cell.Value = Convert.ToString(hdr(CStr(k)))
                    hdrCount += 1
                Next
            End If

            ' The four sheets are written in a fixed order. The counts indexes map to the returned
            ' bill, container, goods and link counts.
            Dim counts() As Integer = {
                TrWriteRows(wb.Worksheets(TrSheetNames(1)), bills),
                TrWriteRows(wb.Worksheets(TrSheetNames(2)), containers),
                TrWriteRows(wb.Worksheets(TrSheetNames(3)), goods),
                TrWriteRows(wb.Worksheets(TrSheetNames(4)), links)}

            Dim fullOut As String = Path.GetFullPath(outPath)
            ' When the open workbook already is the target file, it is saved in place. Otherwise
            ' it is saved under the new full path, creating the directory first if it is missing.
            If String.Compare(Convert.ToString(wb.FullName), fullOut, StringComparison.OrdinalIgnoreCase) = 0 Then
                wb.Save()
            Else
                Dim dir As String = Path.GetDirectoryName(fullOut)
                If dir <> "" AndAlso Not Directory.Exists(dir) Then Directory.CreateDirectory(dir)
                wb.SaveAs(fullOut, 51)
            End If
            TrLog("写入完成 " & fullOut)

            env("status") = "ok"
            env("outputPath") = fullOut
            env("提运单数") = counts(0)
            env("集装箱数") = counts(1)
            env("商品数") = counts(2)
            env("关联系数") = counts(3)
            env("表头写入数") = hdrCount
        Catch ex As Exception
            TrLog("写入异常:" & ex.Message)
            env("status") = "error:转关模版写入失败：" & ex.Message
            ' On failure, the shape of every input is returned so the caller can see what actually
            ' arrived across COM.
            env("表头形态") = TrShape(header)
            env("提运单形态") = TrShape(bills)
            env("集装箱形态") = TrShape(containers)
            env("商品形态") = TrShape(goods)
            env("关联系形态") = TrShape(links)
            env("异常类型") = ex.GetType().FullName
            env("堆栈") = ex.StackTrace
        End Try
        Return env
    End Function

    ''' <summary>清掉数据区旧行后，把二维数组（任意下界）自第 3 行 A 列起按文本写入；返回写入行数</summary>
    Private Shared Function TrWriteRows(ws As Object, data As Object) As Integer
        ' Old data is cleared from row 3 to the last used row, across all used columns, before the
        ' input is checked. So even empty or invalid input leaves no stale rows. Math.Max keeps at
        ' least column A.
        Dim used As Object = ws.UsedRange
        Dim lastRow As Integer = CInt(used.Row) + CInt(used.Rows.Count) - 1
        Dim lastCol As Integer = CInt(used.Column) + CInt(used.Columns.Count) - 1
        If lastRow >= TR_DATA_ROW Then ws.Range(ws.Cells(TR_DATA_ROW, 1), ws.Cells(lastRow, Math.Max(1, lastCol))).ClearContents()
        Dim arr As Array = TryCast(data, Array)
        ' Input that is not a two-dimensional array, or has a zero-length dimension, writes
        ' nothing and returns 0 after the clear.
        If arr Is Nothing OrElse arr.Rank <> 2 Then Return 0
        Dim rows As Integer = arr.GetLength(0), cols As Integer = arr.GetLength(1)
        If rows = 0 OrElse cols = 0 Then Return 0
        ' The input is copied into a zero-based array, reading the source at its own lower bounds.
        ' For example, a source a(1 To 2, 1 To 3) maps to vals(0..1, 0..2). Nothing becomes an
        ' empty string.
        Dim vals(rows - 1, cols - 1) As Object
        For r As Integer = 0 To rows - 1
            For c As Integer = 0 To cols - 1
                Dim v As Object = arr.GetValue(arr.GetLowerBound(0) + r, arr.GetLowerBound(1) + c)
                vals(r, c) = If(v Is Nothing, "", Convert.ToString(v))
            Next
        Next
        ' The target is sized exactly rows by cols from A3, so a 2×3 input fills A3:C4 in a single
        ' assignment.
        Dim target As Object = ws.Range(ws.Cells(TR_DATA_ROW, 1), ws.Cells(TR_DATA_ROW + rows - 1, cols))
        target.NumberFormat = "@"
        target.Value = vals
        Return rows
    End Function

    ''' <summary>入参形态描述（类型与各维上下界），写入失败时随信封返回</summary>
    Private Shared Function TrShape(o As Object) As String
        ' The shape text is the type name plus the bounds of each dimension. For example, a
        ' 1-based 2×3 Object array gives "Object[,](1..2,1..3)".
        If o Is Nothing Then Return "Nothing"
        Dim arr As Array = TryCast(o, Array)
        If arr Is Nothing Then Return o.GetType().Name
        Dim dims As New List(Of String)()
        For d As Integer = 0 To arr.Rank - 1
            dims.Add(arr.GetLowerBound(d).ToString() & ".." & arr.GetUpperBound(d).ToString())
        Next
        Return o.GetType().Name & "(" & String.Join(",", dims) & ")"
    End Function

    ''' <summary>转关模版诊断日志（%TEMP%\VelreDex_TransitTemplate.log），同时进 DebugLog 尾迹不可用时静默</summary>
    Private Shared Sub TrLog(msg As String)
        ' Any logging error is swallowed, so logging can never interrupt a write or an upload.
        Try
            File.AppendAllText(Path.Combine(Path.GetTempPath(), "VelreDex_TransitTemplate.log"), DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff") & " " & msg & Environment.NewLine)
        Catch
        End Try
    End Sub

    ''' <summary>跨所有表格宿主实例在其 Workbooks 中找全路径为 fileKey 的簿；g 返回扫过的实例数</summary>
    Private Shared Function TrFindWbAcrossInstances(fileKey As String, ByRef g As Integer) As Object
        ' GetActiveObject throws when no instance of a ProgID is running. That exception is caught
        ' and the next ProgID is tried. g counts only the instances actually reached. The first
        ' workbook whose full path matches, ignoring case, is returned, and Nothing is returned
        ' when none matches.
        g = 0
        For Each pid As String In New String() {"Excel.Application", "ET.Application", "Ket.Application", "KWPS.Application"}
            Try
                Dim app As Object = System.Runtime.InteropServices.Marshal.GetActiveObject(pid)
                If app Is Nothing Then Continue For
                g += 1
                Dim wbs As Object = app.Workbooks
                For i As Integer = 1 To CInt(wbs.Count)
                    Dim wb As Object = wbs.Item(i)
                    If String.Compare(Convert.ToString(wb.FullName), fileKey, StringComparison.OrdinalIgnoreCase) = 0 Then Return wb
                Next
            Catch
            End Try
        Next
        Return Nothing
    End Function

    ''' <summary>把入参（字典/一维或二维数组/标量，可嵌套）序列化为可读 JSON 文本，供调试用</summary>
    Public Function SwTransitProbe(arr As Object) As String Implements ICDPWebSocket.SwTransitProbe
        Try
            ' On failure, the result is a JSON object whose error message is escaped with
            ' JsonConvert.ToString.
            Return TrProbeToken(arr).ToString(Formatting.None)
        Catch ex As Exception
            Return "{""error"":" & JsonConvert.ToString(ex.Message) & "}"
        End Try
    End Function

    Private Shared Function TrProbeToken(o As Object) As JToken
        ' Types are tested in a fixed order: Nothing, dictionary, array, scalar, other enumerable,
        ' then ToString as the fallback.
        If o Is Nothing Then Return JValue.CreateNull()
        Dim dic As DictionaryCOM.DictionaryCOM = TryCast(o, DictionaryCOM.DictionaryCOM)
        If dic IsNot Nothing Then
            Dim jo As New JObject()
            For Each k As Object In CType(dic.Keys(), IEnumerable)
                jo(CStr(k)) = TrProbeToken(dic(CStr(k)))
            Next
            Return jo
        End If
        Dim arr As Array = TryCast(o, Array)
        If arr IsNot Nothing Then
            Dim ja As New JArray()
            ' A two-dimensional array becomes an array of row arrays, walked with its own lower
            ' and upper bounds.
            If arr.Rank = 2 Then
                For r As Integer = arr.GetLowerBound(0) To arr.GetUpperBound(0)
                    Dim row As New JArray()
                    For c As Integer = arr.GetLowerBound(1) To arr.GetUpperBound(1)
                        row.Add(TrProbeToken(arr.GetValue(r, c)))
                    Next
                    ja.Add(row)
                Next
            Else
                ' Arrays of any other rank are flattened in storage order, so a 3-D array becomes
                ' one flat list.
                For Each item As Object In arr
                    ja.Add(TrProbeToken(item))
                Next
            End If
            Return ja
        End If
        ' Strings are caught here, before the IEnumerable test. Otherwise a string would be
        ' serialized as an array of characters.
        If TypeOf o Is String OrElse o.GetType().IsPrimitive OrElse TypeOf o Is Decimal OrElse TypeOf o Is DateTime Then Return New JValue(o)
        Dim en As IEnumerable = TryCast(o, IEnumerable)
        If en IsNot Nothing Then
            Dim ja As New JArray()
            For Each item As Object In en
                ja.Add(TrProbeToken(item))
            Next
            Return ja
        End If
        Return New JValue(o.ToString())
    End Function

    ''' <summary>
    ''' 在转关单页面（当前或可见 iframe 内）把模版文件放入文件框上传，等待结果弹窗，读出弹窗原文与新转关单统一编号。
    ''' </summary>
    ''' <returns>DictionaryCOM：status（ok/warn/error:…）、弹窗、统一编号、filePath</returns>
    Public Function SwTransitUploadTemplate(Optional filePath As String = "", Optional waitSecs As Single = 30) As Object Implements ICDPWebSocket.SwTransitUploadTemplate
        Dim res As New DictionaryCOM.DictionaryCOM()
        Try
            ' The default path is the same one SwTransitWriteTemplate writes to when its tplPath
            ' is blank.
            If filePath Is Nothing OrElse filePath.Trim() = "" Then filePath = "C:\.cqxx\单一窗口平台转关单数据导入模板（2007版）.xlsx"
            filePath = filePath.Trim()
            res("filePath") = filePath
            If Not File.Exists(filePath) Then
                res("status") = "error:转关导入模版文件不存在（" & filePath & "）"
                Return res
            End If
            If Not IsConnectedTrue("") Then
                res("status") = "error:浏览器未连接"
                Return res
            End If
            Const fileSel As String = "input[type=file]"
            ' The file input is first looked up in the current document. If it is absent, the
            ' visible named iframe is entered and the input is checked again.
            If ExecuteScript("document.querySelector('" & fileSel & "')?'1':'0'", Nothing, 3000, False) <> "1" Then
                SwitchToFrame(False, "iframe[name]:not([style*=""display: none;""])", Nothing)
            End If
            If ExecuteScript("document.querySelector('" & fileSel & "')?'1':'0'", Nothing, 3000, False) <> "1" Then
                res("status") = "error:转关单页面未找到上传文件框——请先进入转关单页面"
                Return res
            End If
            If Not SetFileInputFile(fileSel, Path.GetFullPath(filePath), 100) Then
                res("status") = "error:模版文件放入上传框失败"
                Return res
            End If

            ' When no dialog is found in time, the result is a warning rather than an error,
            ' because the file has already been submitted.
            Dim info As JObject = JObject.Parse(WaitLayerDialogInfo(waitSecs, ""))
            If Not CBool(If(info("found"), False)) Then
                res("status") = "warn:已提交上传，" & waitSecs.ToString() & " 秒内未见结果弹窗"
                Return res
            End If
            ' The dialog text is read using the context and index that the wait step reported.
            Dim msg As String = GetLayerContent(500, Convert.ToString(info("context")), CInt(info("index")))
            res("弹窗") = msg
            ' The number is taken after "统一编号", skipping any non-alphanumeric characters, as 10 to
            ' 20 letters or digits. For example, "统一编号：AB12345678" yields AB12345678. No match
            ' leaves the field empty.
            Dim m As Match = Regex.Match(If(msg, ""), "统一编号[^A-Za-z0-9]*([A-Za-z0-9]{10,20})")
            res("统一编号") = If(m.Success, m.Groups(1).Value, "")
            ' A message containing "失败" or "错误" is an error. Any other message gives "ok", even
            ' when no number was extracted.
            If msg IsNot Nothing AndAlso (msg.Contains("失败") OrElse msg.Contains("错误")) Then
                res("status") = "error:" & msg
            Else
                res("status") = "ok"
            End If
        Catch ex As Exception
            res("status") = "error:转关模版上传异常（" & ex.Message & "）"
        End Try
        Return res
    End Function

#End Region

End Class
End Namespace
