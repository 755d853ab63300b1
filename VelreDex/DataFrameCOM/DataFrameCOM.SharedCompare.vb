' Decides whether one cell value satisfies one filter condition (comparison, wildcard, regex,
' prefix/suffix, contains, length, date, set membership or expression). CompareValuesShared first
' settles empty conditions and null cells, then expands comma lists (ASCII or full-width) into
' per-token checks, handles in/notin sets, and strips a leading "!" negation before handing the
' final test to CompareSingleValue. CellToTextShared produces the cell text that all string tests
' compare against. ParseValueSetPublic exposes the set parser used by in/notin.
Namespace DataFrameCOM
Partial Public Class DataFrameCOM
    Implements IDataFrameCOM

    ' 公共静态助手（供其他类调用）
    Public Shared Function CompareValuesShared(ByVal cellValue As Object,
                                               ByVal op As String,
                                               ByVal compareValue As Object,
                                               ByVal ignoreCase As Boolean) As Boolean
        ' 兼容中文/全角运算符
        op = NormalizeOp(op)

        ' isempty/isnotempty/max/min 不需要 compareValue，跳过空值检查
        Dim opLower As String = op.Trim().ToLower()
        ' When the condition value is empty, the result is decided here from the cell's emptiness
        ' alone, for every operator except the four that need no value. Operators not listed below
        ' return True, so an empty value keeps every row for ">" or "contains".
        If opLower <> "isempty" AndAlso opLower <> "isnotempty" AndAlso opLower <> "max" AndAlso opLower <> "min" AndAlso IsEmptyConditionValue(compareValue) Then
            If opLower = "!=" OrElse opLower = "<>" Then
                ' "!=" with an empty value means the cell has content.
                Return Not (cellValue Is Nothing OrElse IsDBNull(cellValue) OrElse cellValue.ToString() = "")
            ElseIf opLower = "notcontains" OrElse opLower = "nct" OrElse
               opLower = "notstartswith" OrElse opLower = "nsw" OrElse
               opLower = "notendswith" OrElse opLower = "new" OrElse
               opLower = "notregex" OrElse opLower = "nre" OrElse opLower = "nreg" OrElse opLower = "notexpr" Then
                ' Negative text operators with an empty value never match.
                Return False
            ElseIf opLower = "=" OrElse opLower = "==" Then
                ' "=" with an empty value matches only null, DBNull or blank cells.
                Return (cellValue Is Nothing OrElse IsDBNull(cellValue) OrElse cellValue.ToString() = "")
            ElseIf opLower = "like" OrElse opLower = "*" Then
                Return (cellValue Is Nothing OrElse IsDBNull(cellValue) OrElse cellValue.ToString() = "")
            Else
                Return True
            End If
        End If

        Dim strCmp As StringComparison = If(ignoreCase,
            System.StringComparison.OrdinalIgnoreCase,
            System.StringComparison.Ordinal)

        ' From here the compare value is non-empty unless the operator is isempty, isnotempty, max
        ' or min.
        If cellValue Is Nothing OrElse IsDBNull(cellValue) Then
            ' "不等于"的语义：单元格为空的意思，视为"空不等于所有值 -> True"
            Select Case op.Trim().ToLower()
                Case "isempty"
                    Return True  ' 空值就是空
                Case "isnotempty"
                    Return False  ' 空值不是非空
                Case "!=", "<>", "notcontains", "nct", "notstartswith", "nsw", "notendswith", "new", "notregex", "nreg", "nre", "notexpr"
                    ' A null cell counts as differing from any non-empty value, so negative
                    ' operators succeed.
                    Return If(compareValue Is Nothing OrElse compareValue.ToString() = "", False, True)
                Case Else
                    ' The raw op is tested here, so only the exact "=" can reach True; "==" and
                    ' max/min on a null cell give False.
                    Return op = "=" AndAlso (compareValue Is Nothing OrElse compareValue.ToString() = "")
            End Select
        End If
        ' The text form is computed once; numeric operators still test the raw cellValue.
        Dim strCell As String = CellToTextShared(cellValue)
        Dim strOp As String = op.Trim().ToLower()
        ' Expression operators skip list expansion and "!" handling and receive the raw values.
        If strOp = "expr" Then Return EvaluateExprShared(cellValue, compareValue)
        If strOp = "notexpr" Then Return Not EvaluateExprShared(cellValue, compareValue)

        ' ===== listmode: 含逗号分隔的值时，使用 OR 逻辑（任意匹配即返回 True）=====
        ' 例如 cellValue="苹果", op="=", compareValue="香蕉,苹果" → 返回 True
        If TypeOf compareValue Is String Then
            Dim cmpStr As String = CType(compareValue, String)
            ' Any comma turns on list mode. For a negative operator, "!=" with "a,b" is tested as
            ' "=" per token: cell "b" matches a token and gives False, cell "c" matches none and
            ' gives True, so negatives mean "none of".
            If cmpStr.IndexOf(","c) >= 0 OrElse cmpStr.IndexOf("，"c) >= 0 Then
                Dim listOps As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
                    "=", "==", "like", "*", "contains", "ct", "startswith", "sw", "endswith", "ew", "regex", "re"
                }
                Dim negOpMap As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
                    {"!=", "="}, {"<>", "="}, {"notcontains", "contains"}, {"nct", "contains"},
                    {"notregex", "regex"}, {"nre", "regex"},
                    {"notstartswith", "startswith"}, {"nsw", "startswith"},
                    {"notendswith", "endswith"}, {"new", "endswith"}
                }
                Dim sepChars() As Char = {","c, "，"c}
                If listOps.Contains(strOp) Then
                    Dim tokens() As String = cmpStr.Split(sepChars, StringSplitOptions.RemoveEmptyEntries)
                    ' A value made only of separators, such as ",,", yields no tokens and matches
                    ' everything.
                    If tokens.Length = 0 Then Return True
                    For Each tk As String In tokens
                        Dim tkTrim As String = tk.Trim()
                        ' 支持每个 token 单独设置否定前缀 "!"
                        Dim tkNeg As Boolean = False
                        ' A token can carry its own "!" prefix, which flips just that token: "="
                        ' with "!a,b" on cell "c" is True because "c" is not "a".
                        tkTrim = ParseNegationPrefix(tkTrim, tkNeg)
                        ' The token text is passed as both the text and the raw compare value.
                        Dim r As Boolean = CompareSingleValue(strCell, strOp, tkTrim,
                                                               cellValue, tkTrim, strCmp, ignoreCase)
                        If tkNeg Then r = Not r
                        If r Then Return True
                    Next
                    Return False
                ElseIf negOpMap.ContainsKey(strOp) Then
                    Dim posOp As String = negOpMap(strOp)
                    Dim tokens() As String = cmpStr.Split(sepChars, StringSplitOptions.RemoveEmptyEntries)
                    For Each tk As String In tokens
                        Dim tkTrim As String = tk.Trim()
                        ' In negative list mode "!" is literal; only the "\!" escape is reduced to
                        ' "!".
                        If tkTrim.StartsWith("\!") Then
                            tkTrim = "!" & tkTrim.Substring(2)
                        End If
                        If CompareSingleValue(strCell, posOp, tkTrim,
                                               cellValue, tkTrim, strCmp, ignoreCase) Then Return False
                    Next
                    ' No token matched the positive form, so the negative condition holds; this
                    ' includes the case of no tokens.
                    Return True
                End If
            End If
        End If

        ' ---- 集合成员操作符：in / notin（与单值 = 不同，这些操作符接受逗号分隔的多值集合） ----
        Select Case strOp
            ' Membership is tested on the untrimmed cell text; ignoreCase is not passed to the set
            ' parser.
            Case "in", "notin", "not in"
                Dim lst As HashSet(Of String) = ParseValueSet(compareValue)
                Dim isIn As Boolean = lst.Contains(strCell)
                If strOp = "in" Then
                    Return isIn
                Else
                    ' Both "notin" and "not in" invert the membership result.
                    Return Not isIn
                End If
        End Select

        ' ---- 检查是否有前缀否定 "!"（支持反斜杠转义 "\!"）----
        Dim strCompare As String = If(compareValue Is Nothing, "", compareValue.ToString())
        Dim negateResult As Boolean = False
        Dim negSupportedOps As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
            "=", "==", "like", "*", "contains", "ct", "startswith", "sw", "endswith", "ew", "regex", "re"
        }
        ' The "\!" escape leaves a literal leading "!". A plain "!" negates the result: "contains"
        ' with "!abc" on cell "xyz" fails to contain "abc" and so returns True.
        If negSupportedOps.Contains(strOp) AndAlso strCompare.StartsWith("\!") Then
            strCompare = "!" & strCompare.Substring(2)
        ElseIf negSupportedOps.Contains(strOp) AndAlso strCompare.StartsWith("!") Then
            strCompare = strCompare.Substring(1)
            negateResult = True
        End If
        ' The original compareValue is passed so numeric operators can test the raw value rather
        ' than its text.
        Dim result As Boolean = CompareSingleValue(strCell, strOp, strCompare,
                                                    cellValue, compareValue, strCmp, ignoreCase)
        If negateResult Then result = Not result
        Return result
    End Function

    ''' <summary>
    ''' Runs one operator against one value. The lowered operator selects the test, strCompare
    ''' supplies the text, and the raw values serve only the numeric IsNumeric/CDbl branches.
    ''' </summary>
    Private Shared Function CompareSingleValue(
            ByVal strCell As String,
            ByVal opLower As String,
            ByVal strCompare As String,
            ByVal cellValue As Object,
            ByVal compareValue As Object,
            ByVal strCmp As StringComparison,
            ByVal ignoreCase As Boolean) As Boolean

        Select Case opLower
            Case "=", "=="
                ' Only equality trims both sides; the other text operators compare the text as
                ' given.
                Return String.Equals(strCell.Trim(), strCompare.Trim(), strCmp)
            Case "<>", "!="
                Return Not String.Equals(strCell.Trim(), strCompare.Trim(), strCmp)
            Case ">", "gt"
                ' Both sides numeric compare as Double, both non-numeric compare as strings, and a
                ' mix gives False. Cell 10 against "9" is True numerically, though as strings "10"
                ' sorts before "9".
                If IsNumeric(cellValue) AndAlso IsNumeric(compareValue) Then
                    Return CDbl(cellValue) > CDbl(compareValue)
                ElseIf Not IsNumeric(cellValue) AndAlso Not IsNumeric(compareValue) Then
                    Return String.Compare(strCell, strCompare, strCmp) > 0
                Else
                    Return False
                End If
            Case "<", "lt"
                If IsNumeric(cellValue) AndAlso IsNumeric(compareValue) Then
                    Return CDbl(cellValue) < CDbl(compareValue)
                ElseIf Not IsNumeric(cellValue) AndAlso Not IsNumeric(compareValue) Then
                    Return String.Compare(strCell, strCompare, strCmp) < 0
                Else
                    Return False
                End If
            Case ">=", "gte"
                If IsNumeric(cellValue) AndAlso IsNumeric(compareValue) Then
                    Return CDbl(cellValue) >= CDbl(compareValue)
                ElseIf Not IsNumeric(cellValue) AndAlso Not IsNumeric(compareValue) Then
                    Return String.Compare(strCell, strCompare, strCmp) >= 0
                Else
                    Return False
                End If
            Case "<=", "lte"
                If IsNumeric(cellValue) AndAlso IsNumeric(compareValue) Then
                    Return CDbl(cellValue) <= CDbl(compareValue)
                ElseIf Not IsNumeric(cellValue) AndAlso Not IsNumeric(compareValue) Then
                    Return String.Compare(strCell, strCompare, strCmp) <= 0
                Else
                    Return False
                End If
            Case "like", "*"
                ' The wildcard pattern is escaped first, then the escaped "*" and "?" become ".*"
                ' and ".", anchored to the whole text. "ab*" matches "abc" but not "xab".
                Dim pattern As String = System.Text.RegularExpressions.Regex.Escape(strCompare)
                pattern = pattern.Replace("\*", ".*").Replace("\?", ".")
                Dim likeOpts As System.Text.RegularExpressions.RegexOptions =
                    If(ignoreCase,
                       System.Text.RegularExpressions.RegexOptions.IgnoreCase, System.Text.RegularExpressions.RegexOptions.None)
                Return System.Text.RegularExpressions.Regex.IsMatch(strCell, "^" & pattern & "$", likeOpts)
            Case "regex", "reg", "re"
                ' An invalid regex makes "regex" False, and below it makes "notregex" True.
                Try
                    Dim reOpts As System.Text.RegularExpressions.RegexOptions =
                        If(ignoreCase,
                           System.Text.RegularExpressions.RegexOptions.IgnoreCase, System.Text.RegularExpressions.RegexOptions.None)
                    Return System.Text.RegularExpressions.Regex.IsMatch(strCell, strCompare, reOpts)
                Catch
                    Return False
                End Try
            Case "notregex", "nreg", "nre"
                Try
                    Dim reOpts As System.Text.RegularExpressions.RegexOptions =
                        If(ignoreCase,
                           System.Text.RegularExpressions.RegexOptions.IgnoreCase, System.Text.RegularExpressions.RegexOptions.None)
                    Return Not System.Text.RegularExpressions.Regex.IsMatch(
                        strCell, strCompare, reOpts)
                Catch
                    Return True
                End Try
            Case "startswith", "sw"
                Return strCell.StartsWith(strCompare, strCmp)
            Case "notstartswith", "nsw"
                Return Not strCell.StartsWith(strCompare, strCmp)
            Case "endswith", "ew"
                Return strCell.EndsWith(strCompare, strCmp)
            Case "notendswith", "new"
                Return Not strCell.EndsWith(strCompare, strCmp)
            Case "contains", "ct"
                ' An empty strCompare is found at index 0, so "contains" is True for it.
                Return strCell.IndexOf(strCompare, strCmp) >= 0
            Case "notcontains", "nct"
                Return strCell.IndexOf(strCompare, strCmp) < 0
            Case "isempty"
                ' Reached for non-null cells whose text is empty, such as an empty string.
                Return String.IsNullOrEmpty(strCell)
            Case "isnotempty"
                Return Not String.IsNullOrEmpty(strCell)
            Case "len>"
                ' A limit that is not an integer gives False; the length counts UTF-16 chars.
                If Integer.TryParse(strCompare, Nothing) Then Return strCell.Length > Integer.Parse(strCompare)
                Return False
            Case "len<"
                If Integer.TryParse(strCompare, Nothing) Then Return strCell.Length < Integer.Parse(strCompare)
                Return False
            Case "len="
                If Integer.TryParse(strCompare, Nothing) Then Return strCell.Length = Integer.Parse(strCompare)
                Return False
            Case "date>", "date<", "date>=", "date<="
                Dim dtCell, dtCompare As Date
                ' Both sides are parsed as text with Date.TryParse, and a failure on either gives
                ' False. Date cells arrive in the CellToTextShared format.
                If Date.TryParse(strCell, dtCell) AndAlso Date.TryParse(strCompare, dtCompare) Then
                    Select Case opLower
                        Case "date>" : Return dtCell > dtCompare
                        Case "date<" : Return dtCell < dtCompare
                        Case "date>=" : Return dtCell >= dtCompare
                        Case "date<=" : Return dtCell <= dtCompare
                    End Select
                End If
                Return False
            Case Else
                ' Unrecognised operators, including max and min, fall back to exact equality
                ' without trimming.
                Return String.Equals(strCell, strCompare, strCmp)
        End Select
    End Function

    ''' <summary>
    ''' Null and DBNull become "". Dates use a fixed year/month/day layout so their text does not
    ''' depend on culture formatting, and other values use ToString.
    ''' </summary>
    Public Shared Function CellToTextShared(ByVal val As Object) As String
        If val Is Nothing OrElse IsDBNull(val) Then Return ""
        If TypeOf val Is Date Then
            Dim dtV As Date = CType(val, Date)
            ' A Date at exact midnight renders with no time part; any other time appends 24-hour
            ' H:mm:ss.
            If dtV.TimeOfDay = TimeSpan.Zero Then Return dtV.ToString("yyyy/M/d")
            Return dtV.ToString("yyyy/M/d H:mm:ss")
        End If
        Return val.ToString()
    End Function

    ' ParseValueSet 的公开包装，供外部调用
    Public Shared Function ParseValueSetPublic(ByVal value As Object) As HashSet(Of String)
        Return ParseValueSet(value)
    End Function

End Class
End Namespace
