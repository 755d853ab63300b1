' Row-by-row rule checks for a logic sheet. Each routine reads rule row i from logicArr and maps
' column names to column indexes through mergeDict. It then inspects the item rows and appends
' numbered messages to back, advancing the shared counter itemCnt. Two checks look for mixed
' values or blanks across the listed columns. LogicExecSingleJudge evaluates judge j of rule i for
' item m, carrying its outcome in bool_ and reporting only after the last judge num1.
' LogicBindOperands fills column values and @@ into function expressions before evaluation.
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices.ComTypes

Namespace CDPWebSocket
    Partial Public Class CDPWebSocket
        Implements ICDPWebSocket


        '==================================================================
        ' LOGIC各判断片段
        '==================================================================

        Private Shared Sub LogicBodyColumnsInconsistent(ByVal rows As List(Of Object()), ByVal rowCount As Integer, ByVal mergeDict As Dictionary(Of String, Integer), ByVal logicArr As Object(,), ByVal i As Integer, ByVal back As List(Of String), ByRef itemCnt As Integer)
            ' Rule column 4 holds comma-separated column names; with one row or fewer there is
            ' nothing to compare, so the check returns early.
            Dim colsText As String = LogicSheetCell(logicArr, i, 4) : If rowCount <= 1 Then Return
            For Each colName As String In LogicSplitVba(colsText, ",")
                Dim col As Integer = LogicTryGetCol(mergeDict, colName)
                ' Names that don't resolve to a column of 1 or more are skipped silently.
                If col < 1 Then Continue For
                ' Each row is compared with the next; the first mismatch adds one message for that
                ' column and Exit For stops further ones, so values A, A, B give a single "不止一种"
                ' entry.
                For r As Integer = 1 To rowCount - 1
                    If LogicVbEquals(LogicCell(rows, r, col), LogicCell(rows, r + 1, col)) Then Continue For
                    itemCnt += 1 : back.Add(itemCnt & "、不止一种" & LOGIC_QL & colName & LOGIC_QR & "！") : Exit For
                Next
            Next
        End Sub

        Private Shared Sub LogicColumnEmptyTips(ByVal rows As List(Of Object()), ByVal rowCount As Integer, ByVal mergeDict As Dictionary(Of String, Integer), ByVal logicArr As Object(,), ByVal i As Integer, ByVal back As List(Of String), ByRef itemCnt As Integer)
            Dim colsText As String = LogicSheetCell(logicArr, i, 4)
            Dim condition As String = LogicSheetCell(logicArr, i, 2)
            ' Rule column 2 is an optional condition: when it is set, the rule applies only if row
            ' 1's column 6 equals it exactly.
            If condition <> "" AndAlso condition <> LogicCell(rows, 1, 6) Then Return
            For Each colName As String In LogicSplitVba(colsText, ",")
                Dim col As Integer = LogicTryGetCol(mergeDict, colName)
                If col = 0 Then Continue For
                ' Columns numbered above 96 are checked on every item, with the item number in the
                ' message; lower columns are checked once, on row 1 only.
                If col > 96 Then
                    For r As Integer = 1 To rowCount
                        If LogicCell(rows, r, col) = "" Then
                            itemCnt += 1 : back.Add(itemCnt & "、第" & r & "项商品:" & LOGIC_QL & colName & LOGIC_QR & "为空！")
                        End If
                    Next
                Else
                    If LogicCell(rows, 1, col) = "" Then
                        itemCnt += 1 : back.Add(itemCnt & "、" & LOGIC_QL & colName & LOGIC_QR & "为空！")
                    End If
                End If
            Next
        End Sub

        Private Shared Function LogicBindOperands(ByVal expr As String, ByVal rows As List(Of Object()), ByVal m As Integer, ByVal mergeDict As Dictionary(Of String, Integer), ByVal val As String) As String
            Dim names As New List(Of String)
            For Each key As String In mergeDict.Keys
                names.Add(Regex.Escape(key))
            Next
            ' Keys are regex-escaped and alternated inside brackets; with an empty dictionary only
            ' @@ can match.
            Dim keyPart As String = If(names.Count > 0, "\[(?<key>" & String.Join("|", names) & ")\]|", "")
            ' Group q captures an optional opening quote and \k<q> requires the same closing one,
            ' so both "[key]" and [key] match; group num catches a trailing *1.
            Dim pattern As String = "(?<q>""?)(?:" & keyPart & "(?<at>@@))\k<q>(?<num>\*1)?"
            Return Regex.Replace(expr, pattern, Function(mt As Match) As String
                                                    Dim text As String = If(mt.Groups("at").Success, val, LogicCell(rows, m, mergeDict(mt.Groups("key").Value)))
                                                    ' The value is always rewrapped in quotes with inner
                                                    ' quotes doubled, so He said "x" becomes "He said
                                                    ' ""x""".
                                                    Dim quoted As String = """" & Replace(text, """", """""") & """"
                                                    If mt.Groups("num").Success Then
                                                        ' With *1, a numeric value is emitted bare: "[重量]"*1
                                                        ' with a cell value of 3 becomes 3, while abc
                                                        ' becomes "abc"*1.
                                                        If IsNumeric(text) Then Return text
                                                        Return quoted & "*1"
                                                    End If
                                                    Return quoted
                                                End Function)
        End Function

        Private Sub LogicExecSingleJudge(ByVal rows As List(Of Object()), ByVal rowCount As Integer, ByVal logicArr As Object(,), ByVal mergeDict As Dictionary(Of String, Integer), ByVal total As Object, ByVal i As Integer, ByVal j As Integer, ByVal m As Integer, ByVal num1 As Integer, ByVal name_2 As String, ByRef val As String, ByRef itemCnt As Integer, ByVal back As List(Of String), ByVal resultTrack As List(Of String), ByRef bool_ As Boolean)
            Dim expr As String = "" : Dim mode As String = "" : Dim trigger As String = "" : Dim colName As String = ""
            ' Judge j uses four rule columns starting at (j-1)*4+3, holding column name,
            ' expression, mode and trigger; so j=2 reads columns 7 to 10.
            mode = LogicSheetCell(logicArr, i, (j - 1) * 4 + 5)
            trigger = LogicSheetCell(logicArr, i, (j - 1) * 4 + 6)
            colName = LogicSheetCell(logicArr, i, (j - 1) * 4 + 3)
            expr = LogicSheetCell(logicArr, i, (j - 1) * 4 + 4)
            val = "" : Dim col As Integer
            ' This name_2 takes its value from LogicUnitWeightAt instead of a sheet cell; an
            ' unresolved column leaves val empty.
            If name_2 = "单重（逻辑判断用）" Then
                val = LogicUnitWeightAt(total, m)
            Else
                col = LogicTryGetCol(mergeDict, colName) : If col >= 1 Then val = LogicCell(rows, m, col)
            End If
            If mode <> "函数表达式" Then
                For Each key As String In mergeDict.Keys
                    ' The quoted form is replaced before the bare one so the surrounding quotes go
                    ' with the placeholder; in the other order they would remain. Function
                    ' expressions skip this and bind values through LogicBindOperands instead.
                    expr = Replace(expr, """[" & key & "]""", LogicCell(rows, m, mergeDict(key)))
                    expr = Replace(expr, "[" & key & "]", LogicCell(rows, m, mergeDict(key)))
                Next
                expr = Replace(expr, """@@""", val)
                expr = Replace(expr, "@@", val)
            End If
            Select Case mode
                Case "模糊匹配"
                    ' A literal pair of quotes means empty text; InStr with empty search text
                    ' returns 1, so the fuzzy match then succeeds for any val.
                    If expr = """""" Then expr = ""
                    If InStr(val, expr) = 0 Then bool_ = False Else bool_ = True
                Case "精确匹配"
                    If expr = """""" Then expr = ""
                    If val <> expr Then bool_ = False Else bool_ = True
                Case "or"
                    For Each part As String In LogicSplitVba(expr, ",")
                        ' Any part found in val sets True and stops the loop; if no part is found,
                        ' the result is False.
                        If InStr(val, part) = 0 Then bool_ = False Else bool_ = True : Exit For
                    Next
                Case "and"
                    For Each part As String In LogicSplitVba(expr, ",")
                        ' False as soon as any part is missing from val. It never sets True (VBA truth): as the
                        ' first judge it never fires; after another judge it keeps that judge's True.
                        If InStr(val, part) = 0 Then bool_ = False : Exit For
                    Next
                Case "函数表达式"
                    expr = LogicBindOperands(expr, rows, m, mergeDict, val)
                    Dim evalResult As String = ""
                    Try
                        ' An evaluation error becomes an empty result, which LogicEvalToBool then
                        ' converts.
                        evalResult = mMd.MyEvaluate(expr, "", "")
                    Catch
                        evalResult = ""
                    End Try
                    bool_ = LogicEvalToBool(evalResult) : resultTrack.Add(i & "条 " & m & "项" & vbLf & "_引用值：" & val & vbLf & "_表达式：" & expr & vbLf & "_结果：" & bool_)
                Case "like表达式"
                    ' The substituted expression is lowercased and split at the first "like"; the
                    ' left side is tested with the VB Like operator against the unquoted right
                    ' side, so val counts only through substitution, e.g. abc螺丝 like "*螺丝*" is
                    ' True.
                    Dim lowerExpr As String = LCase(expr)
                    Dim lcStr_ As String = ""
                    Dim rcStr_ As String = ""
                    Dim likePos As Integer = InStr(lowerExpr, "like")
                    If likePos > 0 Then
                        lcStr_ = Left(lowerExpr, likePos - 1)
                        rcStr_ = Mid(lowerExpr, likePos + Len("like"))
                    Else
                        lcStr_ = lowerExpr
                    End If
                    lcStr_ = Trim(lcStr_) : rcStr_ = LogicStripQuotes(Trim(rcStr_))
                    bool_ = lcStr_ Like rcStr_
                    resultTrack.Add(i & "条 " & m & "项" & vbLf & "_引用值：" & val & vbLf & "_表达式：" & lowerExpr & vbLf & "_结果：" & bool_)
                Case "正则表达式"
                    Dim pattern As String = expr
                    Try
                        ' The raw expression is kept if GetPatt throws; an invalid pattern makes
                        ' the judge False instead of raising.
                        pattern = mLogicRegex.GetPatt(expr, True)
                    Catch
                    End Try
                    Try
                        bool_ = New Regex(pattern, RegexOptions.IgnoreCase).IsMatch(val)
                    Catch
                        bool_ = False
                    End Try
                    expr = pattern : resultTrack.Add(i & "条 " & m & "项" & vbLf & "_引用值：" & val & vbLf & "_表达式：" & expr & vbLf & "_结果：" & bool_)
            End Select
            ' Trigger inversion applies after every mode.
            If trigger = "不符合触发" Then bool_ = Not bool_
            ' Only the last judge (num1) with a True outcome reports; most modes overwrite bool_,
            ' while "and" and any mode not listed keep the value left by the previous judge.
            If j <> num1 OrElse bool_ = False Then Return
            ' Rule column 15 holds the message template, filled the same way as the expressions.
            Dim message As String = LogicSheetCell(logicArr, i, 15)
            For Each key As String In mergeDict.Keys
                message = Replace(message, """[" & key & "]""", LogicCell(rows, m, mergeDict(key)))
                message = Replace(message, "[" & key & "]", LogicCell(rows, m, mergeDict(key)))
            Next
            message = Replace(message, """@@""", val)
            message = Replace(message, "@@", val)
            ' An empty message neither counts nor reports.
            If message = "" Then Return
            itemCnt += 1
            ' Placement follows the last judge's column. If it is unresolved, the message is added
            ' unnumbered, though itemCnt has still advanced; above 96, the item number m is added.
            Dim targetCol As Integer = LogicTryGetCol(mergeDict, LogicSheetCell(logicArr, i, (num1 - 1) * 4 + 3))
            If targetCol = 0 Then back.Add(message) : Return
            If targetCol > 96 Then
                message = itemCnt & "、第" & m & "项商品:" & Replace(message, "@@", val)
                back.Add(message)
            Else
                message = itemCnt & "、" & Replace(message, "@@", val)
                back.Add(message)
            End If
        End Sub

    End Class
End Namespace
