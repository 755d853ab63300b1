' Writes a scalar or array into Excel starting at a given anchor, and can stamp row numbers and
' look up ticket numbers into the written block. WriteDataToCell waits until the host is not busy
' editing, resolves the anchor (PickRange, a path, an ActiveSheet address, or ExtractRange),
' normalizes the data to a 2-D array, and optionally fills sequence numbers. In the non-transposed
' case it then calls EHC_SyncHeaderTicketNo, which uses EHC_GetSeqModeDef, RangeCOM.Pick and
' EHC_ExtractCellValue. Finally it optionally transposes, checks sheet limits, resizes from the
' anchor and assigns Value2 in one call. Every COM object it obtains is released in Finally
' blocks.
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Security
Imports System.Windows.Forms
Imports VelreDex.RangeCOM

Namespace ExcelHelper
Partial Public Class ExcelHelper

#Region "供代码调用的方法-WriteDataToCell"
    ''' <summary>
    ''' 填表规则：
    ''' 起始单元格
    ''' 分支:
    ''' 一、如果传入值非字符串,使用 ExtractRange 解析为 Excel 内部区域对象（可能是 Cell 或 Range）
    ''' 因为要统一处理逻辑，之后全部作为Range处理。
    ''' 二、如果传入的是字符串，先用 PickRange 解析，取其第一个单元格；解析不到时：
    '''    2.1 起始单元格以 "[" 开头或包含 "!"，用 ResolveAnchorByPath，认为这是一个返回 Excel Range 对象的方法
    '''    2.2 其他情况当做普通单元格地址：在当前文档的 ActiveSheet 上用 Range(地址) 取得单元格
    ''' 填表
    ''' 1. Data 数据转成二维数据，方便后续按行写
    ''' 2. StartCell 起始单元格，作为填表起始位置。
    ''' 注意：整个方法没有切换活动文档、活动工作表、活动单元格；只在起始单元格所在的工作表上解析与填表，不修改活动工作表与活动单元格。
    ''' </summary>
    ''' <param name="data">数据（支持：普通数据类型、数组(一维,二维(垂直)), 及可双向 Transpose 的中途二维数组）。</param>
    ''' <param name="startCell">起始单元格（object 类型，可传任意【可以解析为Excel-Range】的引用，含字符串，如"A1"、Range对象）</param>
    ''' <param name="clearRange">是否先清空区域</param>
    ''' <param name="transpose">是否转置写入（数组类型用，表格类可以Range.Transpose，或excel-ativeX的方法，来传入已转置好的数组）</param>
    ''' <param name="填充序号">非空时，在数组首列按起始行号填入序号（起始行号-1 起，逐行加 1），未转置时再按模式从“表头数据”表查填归属票号。
    ''' 可传 Boolean：True=核注清单模式；False=不填充。也可传【字符串模式名】，目前模式如下：
    '''    【核注清单】：标记列=63，查列=3，目标列=59，从“表头数据”表的 C 列查找；
    '''    【报关单】：标记列=98，查列=2，目标列=97，从“表头数据”表的 B 列查找；
    ''' 仅当目标工作表为“合并导出数据”且工作簿中有“表头数据”表时才查填归属票号。
    ''' </param>
    ''' <returns>成功返回 True，否则 False。</returns>
    ''' <remarks>执行此方法时均不操作活动工作表/活动单元格，仅对 StartCell 所在的 Sheet 进行写入。</remarks>
    Public Function WriteDataToCell(data As Object, startCell As Object, Optional clearRange As Boolean = False, Optional transpose As Boolean = False, Optional 填充序号 As Object = Nothing) As Boolean _
        Implements IExcelHelper.WriteDataToCell
        ' Declared outside the Try so the outer Finally can dispose the RangeCOM wrappers and pass
        ' writeRange to ReleaseResolvedAnchor on every exit path.
        Dim writeRange As Object = Nothing
        Dim pickedRange As RangeCOM.RangeCOM = Nothing
        Dim pickedFirstCell As RangeCOM.RangeCOM = Nothing

        Try
            Dim app As Object = Nothing
            Dim pick As DialogResult
            Try
                '拿到app实例，评估是否有进行编辑
                app = GetApplication("excel")
                ''不允许触发对单元格的进行“插入”或“删除”操作，范围受限的错。
                If app IsNot Nothing AndAlso EHC_HostBusyOrEditing(app) Then
                    ' The loop repeats the prompt for as long as EHC_HostBusyOrEditing still
                    ' reports busy after OK is pressed; Cancel (or closing the box) returns False
                    ' before anything is written.
                    Do
                        pick = MessageBox.Show("表格软件正被占用（正在编辑单元格，或有未完成的操作）。" & vbCrLf & vbCrLf & "请先按 Esc 退出编辑，然后点【确定】继续填表；点【取消】则本次不填写。", "填表预检", MessageBoxButtons.OKCancel, MessageBoxIcon.Information)
                        If pick <> DialogResult.OK Then Return False
                    Loop While EHC_HostBusyOrEditing(app)
                End If
            Finally
                ' The application object is released here whether the wait ended normally or by
                ' Return; the later branches fetch their own instance.
                If app IsNot Nothing Then ReleaseComObject(app)
            End Try

            ' Input checks run only after the busy wait, so a Nothing anchor or data still goes
            ' through the prompt first.
            If startCell Is Nothing OrElse TypeOf startCell Is Missing Then Return False
            If data Is Nothing OrElse TypeOf data Is Missing OrElse IsDBNull(data) Then Return False

            ' 1. 获取起始单元格，传入可以是单元格、单元格地址字符串、自定义地址(!)或 AnchorSpec(GetValueDescriptor 产生的判断值)
            If TypeOf startCell Is String Then
                Dim cellStr As String = CStr(startCell).Trim()
                If cellStr = "" Then Return False

                ' PickRange 解析出的区域
                Dim minRCForPickRange As Object = Nothing

                Try
                    ' PickRange failures are swallowed so a string it cannot parse falls through
                    ' to the path or plain-address fallbacks.
                    pickedRange = (New RangeCOM.RangeCOM).PickRange(cellStr, Nothing, "", "", False, False, Nothing, "same", "", Nothing)
                Catch ex As Exception
                    pickedRange = Nothing
                End Try

                If pickedRange IsNot Nothing AndAlso Not pickedRange.IsEmptyRange Then
                    minRCForPickRange = pickedRange.GetInternalRange()
                End If

                If minRCForPickRange IsNot Nothing Then
                    ' Only the top-left cell of the picked area is used as the anchor; its size is
                    ' replaced later by Resize to the data's shape.
                    pickedFirstCell = pickedRange.GetFirstCell() '取区域的第一个单元格作为起点
                    If pickedFirstCell IsNot Nothing AndAlso Not pickedFirstCell.IsEmptyRange Then
                        writeRange = pickedFirstCell.GetInternalRange()
                    End If
                End If

                ''未解析出起始单元格,退而求其次按路径或地址取一个为填充起点
                If writeRange Is Nothing Then
                    ' A leading "[" or any "!" routes the string to ResolveAnchorByPath;
                    ' everything else, e.g. "B3", is read as an address on the active sheet.
                    If cellStr.StartsWith("[") OrElse cellStr.Contains("!") Then
                        writeRange = ResolveAnchorByPath(cellStr)
                    Else
                        ' 使用 ActiveSheet.Range(地址) 获取当前文档的单元格
                        Dim anchorApp As Object = GetApplication("excel")
                        If anchorApp IsNot Nothing Then
                            Dim anchorSheet As Object = Nothing
                            Try
                                anchorSheet = anchorApp.ActiveSheet
                                If anchorSheet IsNot Nothing Then
                                    ' Range(cellStr) can yield a multi-cell range, such as
                                    ' "A1:C3"; only its Row and Column, plus Cells(1,1) on the
                                    ' single-value path, are used afterwards.
                                    writeRange = anchorSheet.Range(cellStr)
                                End If
                            Finally
                                ReleaseComObject(anchorSheet)
                                ReleaseComObject(anchorApp)
                            End Try
                        End If
                    End If
                End If
            Else ' 非字符串
                writeRange = ExtractRange(startCell)
            End If

            ' 2. 判断写入目标是否满足（无论是 Range 里的单元格还是方法返回的 Range，只要非 Nothing 即可）
            If writeRange Is Nothing Then Return False

            ' 3. 数据获取为二维数组
            Dim transposed As Boolean = False
            ' EHC_NormalizeTo2D sets transposed by reference; when it returns Nothing with that
            ' flag True, the input is treated as one value rather than as a failure.
            Dim arr2D As Array = EHC_NormalizeTo2D(data, transposed)
            If arr2D Is Nothing Then
                If transposed Then
                    ' 单值：直接赋值单个单元格
                    If clearRange Then writeRange.ClearContents()
                    Dim firstCell As Object = writeRange.Cells(1, 1)
                    Try
                        firstCell.Value2 = data
                    Finally
                        ReleaseComObject(firstCell)
                    End Try
                    Return True
                Else
                    Return False
                End If
            End If

            Dim seqMode As String = EHC_ResolveSeqMode(填充序号)
            ' Sequence numbers overwrite the array's first column before any transpose, so in
            ' transposed output they end up in the first row.
            If seqMode <> "" AndAlso arr2D.Rank = 2 Then
                Dim rStart As Integer = CInt(writeRange.Row)
                Dim lb0 As Integer = arr2D.GetLowerBound(0)
                Dim lb1 As Integer = arr2D.GetLowerBound(1)
                Dim rowCount As Integer = arr2D.GetLength(0)
                For i As Integer = 0 To rowCount - 1
                    ' Numbers start one below the anchor row: an anchor on row 5 with 3 data rows
                    ' writes 4, 5, 6 as Doubles.
                    arr2D.SetValue(CDbl(rStart - 1 + i), lb0 + i, lb1)
                Next
                If Not transpose Then
                    ' Ticket lookup is skipped when transposing, because its column offsets assume
                    ' the array's columns line up with sheet columns.
                    EHC_SyncHeaderTicketNo(writeRange, arr2D, seqMode)
                End If
            End If

            ' Despite the names, colLen is the length of dimension 0 (rows to write) and rowLen
            ' that of dimension 1 (columns to write); the swap below keeps that meaning after
            ' transposing.
            Dim colLen As Integer = arr2D.GetLength(0)
            Dim rowLen As Integer = arr2D.GetLength(1)

            If colLen = 0 OrElse rowLen = 0 Then Return False

            If transpose Then
                ' The transposed copy is 1-based in both dimensions, so for a 3×2 source, element
                ' (i, j) lands at (j+1, i+1) in a 2×3 array, whatever the source bounds were.
                Dim arr2DT As Array = Array.CreateInstance(GetType(Object), {rowLen, colLen}, {1, 1})
                Dim llb0 As Integer = arr2D.GetLowerBound(0)
                Dim llb1 As Integer = arr2D.GetLowerBound(1)
                Dim tmp As Integer
                For i As Integer = 0 To colLen - 1
                    For j As Integer = 0 To rowLen - 1
                        arr2DT.SetValue(arr2D.GetValue(llb0 + i, llb1 + j), j + 1, i + 1)
                    Next
                Next
                arr2D = arr2DT
                '因为行列翻转了，所以size行列值也要反转
                tmp = colLen
                colLen = rowLen
                rowLen = tmp
            End If

            ' 默认按 2007 及以后版本的最大行列数限定
            Dim maxLenRows As Integer = 1048576
            Dim maxLenCols As Integer = 16384
            Try
                Dim appVer As String = CStr(writeRange.Worksheet.Application.Version)
                ' Version strings beginning "10." or "11." use the smaller 65536 × 256 grid; if
                ' reading the version fails, the larger defaults stay in force.
                If appVer.StartsWith("11.") OrElse appVer.StartsWith("10.") Then
                    maxLenRows = 65536
                    maxLenCols = 256
                End If
            Catch
                ' 获取失败则按默认限制
            End Try

            Dim scrRow As Integer = CInt(writeRange.Row)
            Dim scrCol As Integer = CInt(writeRange.Column)
            ' Example: an anchor on row 1048570 with 10 rows reaches row 1048579 and exceeds
            ' 1048576; the exception is caught by the outer Catch, so the caller just gets False.
            If (scrRow + colLen - 1) > maxLenRows OrElse (scrCol + rowLen - 1) > maxLenCols Then
                Throw New ArgumentException(String.Format("写入区域超出表格最大限制({0}行×{1}列)", maxLenRows, maxLenCols))
            End If

            ' 4. 检查目标区域是否足够容纳数组，否则自动 Resize 扩展区域
            'writeRange 只是一个 Cell，他的行列属性都是只读的
            Dim targetArea As Object = writeRange.Resize(colLen, rowLen)

            If targetArea Is Nothing Then
                Return False
            End If

            ' 5. 是否清空目标区域
            Try
                If clearRange Then targetArea.ClearContents()
                ' Clearing happens only within the resized block, immediately before the bulk
                ' assignment.
                targetArea.Value2 = arr2D
            Finally
                ReleaseComObject(targetArea)
            End Try

            Return True
        Catch ex As Exception
            Return False
        Finally
            ' The first-cell wrapper is disposed before the range it came from;
            ' ReleaseResolvedAnchor receives both writeRange and the original startCell.
            If pickedFirstCell IsNot Nothing Then pickedFirstCell.Dispose()
            If pickedRange IsNot Nothing Then pickedRange.Dispose()
            ReleaseResolvedAnchor(writeRange, startCell)
        End Try
    End Function

#Region "填充序号模式 - 编号段执行上下文"
    ''' <summary>
    ''' A ticket's row span, with inclusive bounds: StartIdx 3 and EndIdx 5 give RowCount 3.
    ''' </summary>
    Private Class SortDeclTicket
        Public Id As String = ""
        Public StartIdx As Integer
        Public EndIdx As Integer
        Public ReadOnly Property RowCount As Integer
            Get
                Return EndIdx - StartIdx + 1
            End Get
        End Property
    End Class

    Private Class SortDeclSheetStat
        Public Ok As Boolean = True
        Public TotalRows As Integer
        Public MatchedRows As Integer
        Public ExtraRows As Integer
        Public TicketIds As New List(Of String)
        Public TicketRows As New Dictionary(Of String, Integer)
        Public TicketSegCount As New Dictionary(Of String, Integer)
        ''' <summary>
        ''' Counts ticket ids that occur in two or more segments: segment counts {1, 2, 3} give 2.
        ''' </summary>
        Public ReadOnly Property DupTicketCount As Integer
            Get
                Dim n As Integer = 0
                For Each v As Integer In TicketSegCount.Values
                    If v >= 2 Then n += 1
                Next
                Return n
            End Get
        End Property
    End Class

    Private Class SD_DedupPlan
        Public SegCount As Integer
        Public KeepSeg As Integer
        Public Downgraded As Boolean
        Public DetailOnly As Boolean
    End Class
#End Region

    Private Class EHC_SeqModeDef
        Public ModeName As String
        Public MarkCol As Integer
        Public LookupCol As Integer
        Public TargetCol As Integer
        Public PickSheet As String
        Public PickColLetter As String
        Public PickRowOffset As Integer
        Public PickColOffset As Integer
        Public TargetSheetName As String
    End Class

    ''' <summary>
    ''' Its signature matches the Win32 EnumWindows callback, a window handle plus a user value,
    ''' returning whether enumeration should go on.
    ''' </summary>
    Private Delegate Function SD_EnumWindowsProc(hwnd As IntPtr, lParam As IntPtr) As Boolean

    ''' <summary>
    ''' Builds a new definition on each call from the trimmed mode name; an unknown or empty name
    ''' gives Nothing, and callers use that as "no ticket lookup". Column numbers are absolute sheet
    ''' columns (1 = A); the Pick* fields are joined into the lookup pattern in
    ''' EHC_SyncHeaderTicketNo.
    ''' </summary>
    Private Shared Function EHC_GetSeqModeDef(modeName As String) As EHC_SeqModeDef
        If String.IsNullOrEmpty(modeName) Then Return Nothing
        Dim def As New EHC_SeqModeDef
        Select Case modeName.Trim()
            Case "核注清单"
                def.ModeName = "核注清单"
                def.MarkCol = 63
                def.LookupCol = 3
                def.TargetCol = 59
                def.PickSheet = "表头数据"
                def.PickColLetter = "C"
                def.PickRowOffset = 0
                def.PickColOffset = -2
                def.TargetSheetName = "合并导出数据"
            Case "报关单"
                def.ModeName = "报关单"
                def.MarkCol = 98
                def.LookupCol = 2
                def.TargetCol = 97
                def.PickSheet = "表头数据"
                def.PickColLetter = "B"
                def.PickRowOffset = 0
                def.PickColOffset = -1
                def.TargetSheetName = "合并导出数据"
            Case Else
                Return Nothing
        End Select
        Return def
    End Function

    ''' <summary>
    ''' 把"填充序号"参数规整为模式名；返回空串表示不填。
    ''' 接受 Boolean（True=核注清单模式）、模式名字符串；Nothing/空/"False"/"0"=不填
    ''' </summary>
    Private Shared Function EHC_ResolveSeqMode(v As Object) As String
        ' Accepted forms: Boolean True, "True" in any case, or "-1" map to 核注清单; a defined mode
        ' name maps to itself once trimmed; anything else, including Integer 1 (which becomes
        ' "1"), maps to "" and turns numbering off.
        If v Is Nothing OrElse TypeOf v Is Missing Then Return ""
        Try
            ' 布尔参数：true 即默认启用核注清单模式。False保留统一为空，防止传入字符串False
            If TypeOf v Is Boolean Then Return If(CBool(v), "核注清单", "")

            Dim s As String = TryCast(v, String)
            If s Is Nothing Then
                Try
                    ' Non-string values go through CStr, so Integer -1 becomes "-1" and enables
                    ' the default mode; a value CStr cannot convert disables numbering.
                    s = CStr(v)
                Catch
                    Return ""
                End Try
            End If
            s = s.Trim()
            If s = "" OrElse s.Equals("False", StringComparison.OrdinalIgnoreCase) OrElse s = "0" Then Return ""
            ' True / -1 视为启用核注清单模式
            If s.Equals("True", StringComparison.OrdinalIgnoreCase) OrElse s = "-1" Then Return "核注清单"
            ' 已定义的模式名
            If EHC_GetSeqModeDef(s) IsNot Nothing Then Return s

            Return ""
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' 填充序号的同时填票号
    ''' </summary>
    Private Sub EHC_SyncHeaderTicketNo(targetRange As Object, arr2D As Array, seqModeName As String)
        ' Any missing prerequisite below (unknown mode, wrong sheet name, no lookup sheet, columns
        ' left of the block) just returns and leaves arr2D as it was.
        Dim def As EHC_SeqModeDef = EHC_GetSeqModeDef(seqModeName)
        If def Is Nothing Then Return

        Dim tSheet As Object = Nothing
        Dim tWb As Object = Nothing
        Dim tWbs As Object = Nothing
        Dim helper As RangeCOM.RangeCOM = Nothing
        Try
            Try
                tSheet = targetRange.Worksheet
            Catch
                tSheet = Nothing
            End Try
            If tSheet Is Nothing Then Return

            Dim targetSheetName As String = ""
            Try
                targetSheetName = CStr(tSheet.Name)
            Catch
            End Try
            ' Lookup runs only when the block's sheet name equals the mode's TargetSheetName,
            ' ignoring case.
            If Not String.Equals(targetSheetName, def.TargetSheetName, StringComparison.OrdinalIgnoreCase) Then Return

            Try
                tWb = tSheet.Parent
            Catch
                tWb = Nothing
            End Try
            If tWb Is Nothing Then Return

            Dim hasPickSheet As Boolean = False
            Try
                tWbs = tWb.Worksheets
                Dim wsCount As Integer = CInt(tWbs.Count)
                ' A linear scan over the workbook's sheets by name, ignoring case, releasing each
                ' sheet object as it goes and stopping at the first match.
                For wi As Integer = 1 To wsCount
                    Dim wsObj As Object = tWbs.Item(wi)
                    Try
                        If String.Equals(CStr(wsObj.Name), def.PickSheet, StringComparison.OrdinalIgnoreCase) Then hasPickSheet = True
                    Finally
                        ReleaseComObject(wsObj)
                    End Try
                    If hasPickSheet Then Exit For
                Next
            Catch
            End Try
            If Not hasPickSheet Then Return

            Dim targetFirstCol As Integer = CInt(targetRange.Column)
            ' Converts absolute sheet columns to 1-based offsets in the block: with the block
            ' starting at column A, 核注清单 gives mark 63, lookup 3 and target 59; starting at column
            ' E, the lookup offset is -1 and the method returns.
            Dim relMark As Integer = def.MarkCol - targetFirstCol + 1
            Dim relLookup As Integer = def.LookupCol - targetFirstCol + 1
            Dim relTarget As Integer = def.TargetCol - targetFirstCol + 1
            If relMark < 1 OrElse relLookup < 1 OrElse relTarget < 1 Then Return

            Dim lb0 As Integer = arr2D.GetLowerBound(0)
            Dim lb1 As Integer = arr2D.GetLowerBound(1)
            Dim n As Integer = arr2D.GetLength(0)

            Dim cache As New Dictionary(Of String, Object)

            helper = New RangeCOM.RangeCOM
            ' For 核注清单 this produces "表头数据!查C@0,-2"; the same pattern is used for every row, and
            ' only the looked-up value changes.
            Dim pickAddrPattern As String = def.PickSheet & "!查" & def.PickColLetter & "@" & CStr(def.PickRowOffset) & "," & CStr(def.PickColOffset)

            Dim hit As Integer = 0
            Dim miss As Integer = 0
            Dim blank As Integer = 0
            Dim prev As Object = Nothing

            For r As Integer = 0 To n - 1
                Dim mv As Object = arr2D.GetValue(lb0 + r, lb1 + relMark - 1)
                Dim mvd As Double
                ' A row counts as marked only if its mark cell parses as a number within 0.000001
                ' of 1, so "1", 1 and "1.0" all qualify.
                Dim markNum As Boolean = (mv IsNot Nothing AndAlso mv IsNot DBNull.Value AndAlso Double.TryParse(mv.ToString().Trim(), mvd) AndAlso Math.Abs(mvd - 1) <= 0.000001)
                If Not markNum Then
                    ' Unmarked rows inherit the last ticket found, so the rows after a marked row
                    ' carry its ticket number until a blank or a miss clears prev.
                    If prev IsNot Nothing Then arr2D.SetValue(prev, lb0 + r, lb1 + relTarget - 1)
                    Continue For
                End If

                Dim lv As Object = arr2D.GetValue(lb0 + r, lb1 + relLookup - 1)
                If lv Is Nothing OrElse lv Is DBNull.Value Then
                    blank += 1 : prev = Nothing : Continue For
                End If
                Dim lookupStr As String = lv.ToString().Trim()
                If lookupStr = "" Then
                    blank += 1 : prev = Nothing : Continue For
                End If

                Dim hm As Object = Nothing
                ' The cache is keyed by the trimmed lookup text and also stores Nothing for
                ' misses, so a repeated unknown key does not call Pick again.
                If cache.ContainsKey(lookupStr) Then
                    hm = cache(lookupStr)
                Else
                    Dim pickResult As Object = Nothing
                    Try
                        pickResult = helper.Pick(pickAddrPattern, lookupStr, "", "", False, False, True, Nothing, "same", "", Nothing)
                    Catch ex As Exception
                        pickResult = Nothing
                    End Try
                    hm = EHC_ExtractCellValue(pickResult)
                    If TypeOf pickResult Is RangeCOM.RangeCOM Then
                        Try
                            DirectCast(pickResult, RangeCOM.RangeCOM).Dispose()
                        Catch
                        End Try
                    End If
                    ' Once 5000 keys are cached, new keys are still looked up but no longer
                    ' stored.
                    If cache.Count < 5000 Then cache(lookupStr) = hm
                End If

                If hm IsNot Nothing Then
                    arr2D.SetValue(hm, lb0 + r, lb1 + relTarget - 1)
                    prev = hm
                    hit += 1
                Else
                    miss += 1 : prev = Nothing
                End If
            Next
        Catch ex As Exception
        Finally
            ' Errors in the row loop are swallowed, so any rows already filled keep their values;
            ' the helper and the COM objects are released here whatever happened.
            If helper IsNot Nothing Then
                Try
                    helper.Dispose()
                Catch
                End Try
            End If
            ReleaseComObject(tWbs)
            ReleaseComObject(tWb)
            ReleaseComObject(tSheet)
        End Try
    End Sub

    ''' <summary>
    ''' 从 Pick 定位的结果中取单元格值。
    ''' 返回一个值。多个的取第一个。
    ''' </summary>
    Private Function EHC_ExtractCellValue(pickResult As Object) As Object
        ' Reduces a Pick result to one scalar: a RangeCOM is read through GetValue, and any array,
        ' whether read from the range or returned directly, gives its element at the lowest bounds
        ' (top-left for 2-D), with an empty array giving Nothing.
        If pickResult Is Nothing OrElse pickResult Is DBNull.Value Then Return Nothing

        If TypeOf pickResult Is RangeCOM.RangeCOM Then
            Dim rc As RangeCOM.RangeCOM = DirectCast(pickResult, RangeCOM.RangeCOM)
            If rc.IsEmptyRange Then Return Nothing
            Dim val As Object = Nothing
            Try
                val = rc.GetValue(Nothing, False)
            Catch ex As Exception
                Return Nothing
            End Try
            If val Is Nothing OrElse val Is DBNull.Value Then Return Nothing
            If TypeOf val Is Array Then
                Dim arr As Array = DirectCast(val, Array)
                If arr.Rank >= 2 Then
                    Return arr.GetValue(arr.GetLowerBound(0), arr.GetLowerBound(1))
                ElseIf arr.Length >= 1 Then
                    Return arr.GetValue(arr.GetLowerBound(0))
                End If
                Return Nothing
            End If
            Return val
        End If

        If TypeOf pickResult Is Array Then
            Dim ra As Array = DirectCast(pickResult, Array)
            If ra.Length < 1 Then Return Nothing
            If ra.Rank >= 2 Then
                Return ra.GetValue(ra.GetLowerBound(0), ra.GetLowerBound(1))
            End If
            Return ra.GetValue(ra.GetLowerBound(0))
        End If

        ' Any other non-null value, such as a string or number from Pick, is passed through
        ' unchanged.
        Return pickResult
    End Function
#End Region

End Class
End Namespace
