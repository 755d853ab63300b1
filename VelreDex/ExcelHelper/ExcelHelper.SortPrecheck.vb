' Checks one worksheet before a whole-row sort and decides whether sorting may go ahead, returning
' False and adding a warning to warns when the sheet should be skipped. The checks run in order:
' content protection, then an active filter, then merged cells inside the caller-supplied data
' area. Each check reads only COM properties and writes nothing to the sheet. If any property read
' fails, that check passes. Any other exception is recorded as a warning and the sheet is still
' allowed through.
Imports System.Runtime.InteropServices
Imports System.Security.AccessControl

Namespace ExcelHelper
    Partial Public Class ExcelHelper
        Implements IExcelHelper

#Region "自定义排序"

        '=====================================================================
        '  自定义排序：预检（尽量少改动——仅“可回滚失败”不算拒绝原则之外所必需）
        '  预检不命中时，既不修改源文件、也不影响最终保存（主避免排坏原则一等），
        '  仅在排序阶段虽“完全不动工作表（独立计算副本）”但挂在排序关键词
        '  创建副本那一步的时候进行拦截与跳过，保留原有值复原机制的完整性。
        '=====================================================================

        ''' <summary>
        ''' 排序前预检单个数据区域（必须在"离屏排序副本"建立阶段、任何 COM 写操作之前执行！）。
        ''' 仅检测出"整行排序必然失败/不安全"的少数硬限制（写保护、已实际筛选、合并单元格），
        ''' 其余一概放行（尤其是 Range.Sort 本身的失败会自动回滚，不视为"可预检出的硬限制"，
        ''' 以免顺手加挂无赖规则影响主避免排坏原则）。
        ''' 命中则跳过该工作表（不修改源文件、不影响保存），返回 False，原因只记入 warns。
        ''' 保护检测失败时（极少见）保守放行，由 Range.Sort 自身失败时自动回滚兜底，绝不阻断。
        ''' 
        ''' 注：不再调用 Worksheet.UsedRange —— 某些工作表会因格式异常（如整行/整列格式、
        ''' 超大 UsedRange）使 UsedRange 报"应用程序定义或对象定义的错误"。改用调用方传入的
        ''' 数据区范围（ResolveSortDataRange 对单数据区的结果，即 Cells(firstRow,firstCol) 到
        ''' Cells(lastRow,lastCol) 的 Range 行列号），不枚举工作表本身，
        ''' 因此对不规范工作表依然稳健。绝不把表头也一并预检排除（表头在键范围判定时本就不参与），
        ''' 故 lastRow 即使到超范围实际数据最后一行也不会掩盖任何硬限制（写保护、已实际筛选、
        ''' 合并单元格等都是"工作表级/单元格级标记"，与行数无关）。
        ''' 合并单元格检测限定在 firstRow~lastRow × firstCol~(lastCol + 1) 范围内（只读、不影响字距）。
        ''' </summary>
        Private Function SD_PrecheckSheet(ByVal sheet As Object, _
                                          ByVal firstRow As Integer, _
                                          ByVal firstCol As Integer, _
                                          ByVal lastRow As Integer, _
                                          ByVal lastCol As Integer, _
                                          ByVal sheetLabel As String, _
                                          ByVal warns As List(Of String)) As Boolean
            Try
                '第一步（预检优先）：先读只读/保护状态，
                '硬限制一律跳过、不修改源文件、不影响保存（主避免排坏原则一）。
                Dim locked As Boolean = False
                ' If reading ProtectContents throws, locked stays False, so this check passes
                ' rather than skipping the sheet.
                Try : locked = CBool(sheet.ProtectContents) : Catch : End Try
                If locked Then
                    warns.Add(String.Format("[{0}] 工作表处于保护状态，无法排序，已跳过", sheetLabel))
                    Return False
                End If

                '整行排序本质不清除筛选，故“自动筛选存在但未实际筛选任何数据”无碍（按可见行正常搬运，
                '隐藏行终究仍会随各自整行一起搬，顺序正确）；仅在“已实际对某列筛选（隐藏了部分行）”时
                '才会搬走/移动被隐藏的内容，行将丢失，故存在且已实际筛选才是硬限制，要不得跳过。
                '先读 AutoFilterMode，存在自动筛选时再读 FilterMode 判断是否已实际筛选。
                Dim autoFilterOn As Boolean = False
                Try : autoFilterOn = CBool(sheet.AutoFilterMode) : Catch : End Try
                ' FilterMode is read only when AutoFilterMode is True, so an autofilter with no
                ' criteria applied does not block the sort.
                If autoFilterOn Then
                    Dim filtered As Boolean = False
                    ' A failed read leaves filtered False, so this check passes as well.
                    Try : filtered = CBool(sheet.FilterMode) : Catch : End Try
                    If filtered Then
                        warns.Add(String.Format("[{0}] 工作表存在自动筛选且已实际筛选（部分行隐藏），请先取消筛选后重试，已跳过", sheetLabel))
                        Return False
                    End If
                End If

                '合并单元格检测：限定在调用方传入的数据区范围内，只读检测、绝不影响字距/排版
                Dim rg As Object = Nothing
                Try
                    ' The range covers one column beyond lastCol, so for rows 2–50 and columns 1–5
                    ' it checks A2:F50.
                    rg = sheet.Range(sheet.Cells(firstRow, firstCol), sheet.Cells(lastRow, lastCol + 1))
                    Dim m As Object = rg.MergeCells
                    ' Excel returns a Boolean only when the whole range has one merge state. Any
                    ' other value, such as a mixed result, is treated as merged and the sheet is
                    ' skipped.
                    If TypeOf m IsNot Boolean OrElse CBool(m) Then
                        warns.Add(String.Format("[{0}] 数据区存在合并单元格（或合并状态无法确认），无法整行排序，已跳过", sheetLabel))
                        Return False
                    End If
                Finally
                    ' Runs on both the skip path and the pass path. An exception raised in this
                    ' block goes on to the outer Catch.
                    ReleaseComObject(rg)
                End Try

                Return True
            Catch ex As Exception
                '预检本身异常不应阻断（不能因预检失效而误跳有效工作表），放行交给 Range.Sort 自身失败自动回滚
                warns.Add(String.Format("[{0}] 预检异常（不阻断，排序失败仍会自动回滚）：{1}", sheetLabel, ex.Message))
                ' Because the result here is True, an unexpected failure during the precheck never
                ' causes the sheet to be skipped.
                Return True
            End Try
        End Function

#End Region

    End Class
End Namespace
