Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions
Imports VelreDex.VelreDex

Namespace ApiHelper
    ''' <summary>
    ''' API助手类（COM接口）— 通过HTTP请求后端服务的入口
    ''' </summary>
    Partial Public Class ApiHelper
        Implements IApiHelper

        ''' <summary>中文别名→英文字段名映射 (Key="表名.中文", Value=英文字段名)</summary>
        Private _fieldAlias As Dictionary(Of String, String)

        '''<summary>Schema 本地缓存</summary>
        Private _schemaCache As Dictionary(Of String, ListCOM.ListCOM)

        ' ============================================================
        ' Schema API 实现
        ' ============================================================

        '''<summary>获取表或指定的集合字段</summary>
        Public Function GetSchema(Optional table As String = "all") As ListCOM.ListCOM Implements IApiHelper.GetSchema

            ' Every call first runs EnsureAliasTables, before _fieldAlias or _schemaCache is read.
            ' Results are cached under three kinds of key in one dictionary: "__all_tables__",
            ' "__all_schema__" and the resolved table name. Later calls get back the same ListCOM
            ' instance that was cached.
            Try
                EnsureAliasTables()
                ' ── table为空字符串 → 返回表名集合 ["accesslog","write_checking",...] ──
                If table = "" Then
                    If _schemaCache.ContainsKey("__all_tables__") Then
                        Return _schemaCache("__all_tables__")
                    End If
                    Dim 表名集合 As New ListCOM.ListCOM()
                    表名集合.Add("accesslog")
                    表名集合.Add("write_checking")
                    表名集合.Add("contract")
                    表名集合.Add("mac")
                    表名集合.Add("program")
                    表名集合.Add("read_checking")
                    表名集合.Add("param")
                    表名集合.Add("sw_cloud_table_data")
                    ' The table names are fixed literals, not read from _fieldAlias, so this list
                    ' does not change when the alias map changes.
                    _schemaCache("__all_tables__") = 表名集合
                    Return 表名集合
                End If

                ' ── table为"all" → 每表返回独立ListCOM，拼成 [["accesslog","id",...], ["contract","id",...], ...] ──
                If table.Trim().ToLower() = "all" Then
                    If _schemaCache.ContainsKey("__all_schema__") Then
                        Return _schemaCache("__all_schema__")
                    End If
                    ' This is the same table list as above, in the same order. Each inner ListCOM
                    ' holds the table name first and then its English fields, so callers must skip
                    ' element 0 to get only columns.
                    Dim 常用表 As String() = {"accesslog", "write_checking", "contract", "mac", "program", "read_checking", "param", "sw_cloud_table_data"}
                    Dim 结果 As New ListCOM.ListCOM()
                    For Each 表名 In 常用表
                        Dim 每表集合 As New ListCOM.ListCOM()
                        每表集合.Add(表名)
                        ' Several Chinese aliases may map to one English column. The
                        ' case-insensitive set keeps the first spelling seen and drops later ones,
                        ' so "ID" and "id" count as one column.
                        Dim 字段已添加 As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                        ' The trailing dot keeps a table name from matching a longer name that
                        ' starts with it. For example, "contract." does not match keys of a table
                        ' called "contract_x".
                        Dim 表前缀 As String = 表名 & "."
                        For Each kv In _fieldAlias
                            If kv.Key.StartsWith(表前缀, StringComparison.OrdinalIgnoreCase) Then
                                Dim 英文名 As String = kv.Value
                                If Not 字段已添加.Contains(英文名) Then
                                    字段已添加.Add(英文名)
                                    每表集合.Add(英文名)
                                End If
                            End If
                        Next
                        结果.Add(每表集合)
                    Next
                    _schemaCache("__all_schema__") = 结果
                    Return 结果
                End If

                ' ── 单表 → 返回该表所有英文字段名 ──
                Dim 解析后的表名 As String = ResolveTableName(table)

                ' This cache is keyed by the resolved name, so different spellings that resolve to
                ' the same table share one entry.
                If _schemaCache.ContainsKey(解析后的表名) Then
                    Return _schemaCache(解析后的表名)
                End If

                Dim cc As New ListCOM.ListCOM()

                ' 遍历映射，找到所有匹配当前表的字段，按英文名去重
                Dim 已添加字段 As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                ' Alias keys have the form "table.alias". For example, with "param.名称"->"name" and
                ' "param.标题"->"name", the table param yields the single field "name".
                Dim prefix As String = 解析后的表名 & "."
                For Each kv In _fieldAlias
                    If kv.Key.StartsWith(prefix, StringComparison.OrdinalIgnoreCase) Then
                        Dim 英文字段名 As String = kv.Value
                        If Not 已添加字段.Contains(英文字段名) Then
                            已添加字段.Add(英文字段名)
                            cc.Add(英文字段名)
                        End If
                    End If
                Next

                ' A table with no aliases still caches an empty list, so later calls return that
                ' empty list without scanning again.
                _schemaCache(解析后的表名) = cc
                Return cc

            Catch ex As Exception
                ' On any exception a fresh empty list is returned and nothing is cached, so the
                ' next call tries again.
                DebugLog($"[GetSchema] 异常: {ex.Message}")
                Return New ListCOM.ListCOM()
            End Try
        End Function

        ' ============================================================
        ' 数据库操作 API 实现
        ' ============================================================

        '''<summary>把中英文操作名统一为 select/insert/update/delete</summary>
        Private Function NormalizeDbOp(op As String) As String
            ' Null or empty input gives "", the same result as an unrecognised name, so callers
            ' only need to check for "".
            If String.IsNullOrEmpty(op) Then Return ""
            ' Matching runs on trimmed, lower-cased text, so " SELECT " and "Query" are both
            ' accepted. The Chinese synonyms are unaffected by the case change.
            Dim s As String = op.Trim().ToLowerInvariant()
            Select Case s
                Case "select", "查", "get", "查询", "查找", "query"
                    Return "select"
                Case "insert", "增", "add", "插入", "新增", "添加"
                    Return "insert"
                Case "update", "改", "set", "更新", "修改"
                    Return "update"
                Case "delete", "删", "del", "删除", "移除"
                    Return "delete"
                Case Else
                    Return ""
            End Select
        End Function

        Private Function NormalizeDbMode2(mode2 As Integer) As Integer
            ' The value is returned exactly as given; no range check or mapping happens here.
            Return mode2
        End Function

        '''<summary>把字典中的中文字段名翻译为英文字段名</summary>
        Private Function TranslateFieldKeys(dc As DictionaryCOM.DictionaryCOM, table As String) As DictionaryCOM.DictionaryCOM
            ' An empty or null dictionary is returned as the same object rather than a copy.
            If dc Is Nothing OrElse dc.Count = 0 Then Return dc
            Dim result As New DictionaryCOM.DictionaryCOM()
            ' Each key is resolved against the given table. The value is read with the original
            ' key and stored under the resolved one, so the values carry over unchanged.
            Dim keys As Object() = CType(dc.Keys(False), Object())
            For i As Integer = 0 To keys.Length - 1
                Dim key As String = CStr(keys(i))
                Dim realKey As String = ResolveFieldName(table, key)
                result.Add(realKey, dc(key), False)
            Next
            Return result
        End Function

        '''<summary>把 data/where_ 参数统一转换为 DictionaryCOM</summary>
        Private Function NormalizeToDictCOM(data As Object) As DictionaryCOM.DictionaryCOM
            ' Every failure path returns Nothing rather than an empty dictionary, so callers treat
            ' "no usable input" as one case.
            If data Is Nothing Then Return Nothing
            ' An existing DictionaryCOM is passed back as the same instance, so edits to the
            ' result also change the caller's object.
            If TypeOf data Is DictionaryCOM.DictionaryCOM Then Return CType(data, DictionaryCOM.DictionaryCOM)

            ' Strings are trimmed and then parsed with DCFrom using an empty format argument.
            ' Other objects go through DCFrom with "vba" instead.
            If TypeOf data Is String Then
                Dim s As String = CStr(data).Trim()
                If String.IsNullOrEmpty(s) Then Return Nothing
                Dim dict As New DictionaryCOM.DictionaryCOM()
                Try
                    dict.DCFrom(s, "", Nothing, False)
                    ' A string that parses without error but yields no keys is still treated as
                    ' unusable.
                    If dict.Count = 0 Then
                        DebugLog($"[DbOp] 字符串解析后字典为空: {s}")
                        Return Nothing
                    End If
                    Return dict
                Catch ex As Exception
                    DebugLog($"[DbOp] 无法解析字符串为字典: {s} — {ex.Message}")
                    Return Nothing
                End Try
            End If

            Try
                Dim dict As New DictionaryCOM.DictionaryCOM()
                ' Any value DCFrom cannot turn into entries ends here with Nothing, whether it
                ' throws or leaves the dictionary empty.
                dict.DCFrom(data, "vba", Nothing, False)
                If dict.Count = 0 Then
                    DebugLog(String.Format("[DbOp] 无法识别的 data/where_ 类型: {0}", If(data IsNot Nothing, data.GetType().Name, "Nothing")))
                    Return Nothing
                End If
                Return dict
            Catch ex As Exception
                DebugLog($"[DbOp] NormalizeToDictCOM 异常: {ex.Message}")
                Return Nothing
            End Try
        End Function

        '''<summary>处理 @+ @- @* @/ @&lt; @&gt; @r 增量更新；无增量字段且无普通字段时返回 -2</summary>
        Private Function ExecuteIncrementalUpdate(realData As DictionaryCOM.DictionaryCOM, realTable As String, realWhere As DictionaryCOM.DictionaryCOM, realMode2 As Integer) As Integer
            DebugLog("[DbOp] ExecuteIncrementalUpdate v2.0 启动")
            Dim incrFields As New List(Of String)()
            Dim incrExprs As New List(Of String)()
            Dim normalFields As New List(Of String)()
            Dim normalValues As New List(Of Object)()

            ' realData must not be Nothing, because its keys are read here without a check.
            Dim keys As Object() = CType(realData.Keys(False), Object())
            For i As Integer = 0 To keys.Length - 1
                Dim key As String = CStr(keys(i))
                Dim val As Object = realData(key)
                Dim s As String = If(val?.ToString(), "")
                ' Values are sorted into incremental and plain fields. A string starting with "@"
                ' and at least two characters long is an incremental expression, while "@@…" is an
                ' escape for a literal "@". A lone "@" is stored as it is. For example,
                ' {"cnt":"@+5","tag":"@@home"} makes cnt incremental and sets tag to "@home".
                If s.StartsWith("@") AndAlso s.Length >= 2 AndAlso Not s.StartsWith("@@") Then
                    incrFields.Add(key)
                    incrExprs.Add(s)
                Else
                    If s.StartsWith("@@") Then
                        ' Substring(1) drops only the first "@", so "@@@x" is stored as "@@x".
                        normalValues.Add(s.Substring(1))
                    Else
                        normalValues.Add(val)
                    End If
                    normalFields.Add(key)
                End If
            Next

            ' With no incremental fields, the plain fields, with their "@@" escapes undone, go
            ' straight to UpdateRecord. -2 is returned only when realData has no keys at all.
            If incrFields.Count = 0 Then
                DebugLog($"[DbOp] 无增量字段，normalFields={normalFields.Count}")
                If normalFields.Count > 0 Then
                    Dim plainData As New DictionaryCOM.DictionaryCOM()
                    For i As Integer = 0 To normalFields.Count - 1
                        DebugLog(String.Format("[DbOp] @@转义: {0} = {1}", normalFields(i), normalValues(i)))
                        plainData.Add(normalFields(i), normalValues(i), False)
                    Next
                    DebugLog("[DbOp] 走@@转义 UpdateRecord 路径")
                    _lastSql = BuildUpdateSql(realTable, plainData, realWhere)
                    Return _client.UpdateRecord(realTable, plainData, realWhere)
                Else
                    DebugLog("[DbOp] 无@标记，返回-2走原逻辑")
                    Return -2
                End If
            End If

            ' The select list is id plus each incremental column, in key order. The id is needed
            ' later to write each row's own value back.
            Dim selectFields As String = "id"
            For Each fieldName As String In incrFields
                selectFields = selectFields & "," & fieldName
            Next

            Dim whereDict As DictionaryCOM.DictionaryCOM = If(realWhere, New DictionaryCOM.DictionaryCOM())
            ' The rows are read first so that each row's current value can be combined with its
            ' expression. If nothing matches, 0 is returned before the plain fields are written.
            Dim rows As ListCOM.ListCOM = _client.GetRecords(realTable, whereDict, selectFields, "", 0, 0, realMode2)
            If rows Is Nothing OrElse rows.Count = 0 Then
                DebugLog("[DbOp] 增量更新：未找到匹配行")
                Return 0
            End If

            Dim rowCount As Integer = rows.Count
            DebugLog($"[DbOp] 增量更新：匹配 {rowCount} 行，{incrFields.Count} 个增量字段")

            ' Plain fields are written with the original condition before the per-row values are
            ' computed. The return value of that call is discarded, so the count returned reflects
            ' only the incremental write.
            If normalFields.Count > 0 Then
                Dim plainData As New DictionaryCOM.DictionaryCOM()
                For i As Integer = 0 To normalFields.Count - 1
                    plainData.Add(normalFields(i), normalValues(i), False)
                Next
                _client.UpdateRecord(realTable, plainData, realWhere)
            End If

            ' The grid is sized rows by incremental fields. For example, 3 rows and 2 "@" fields
            ' give a 3×2 array, and rowIds holds the matching id for each row.
            Dim newValues(rowCount - 1, incrFields.Count - 1) As String
            Dim rowIds(rowCount - 1) As String
            For r As Integer = 0 To rowCount - 1
                Dim row As DictionaryCOM.DictionaryCOM = CType(rows(r), DictionaryCOM.DictionaryCOM)
                Dim idVal As Object = Nothing
                Try
                    ' A row without an id leaves rowIds(r) as "". The row is then addressed by an
                    ' empty id in the later update.
                    idVal = row("id")
                Catch ex As Exception
                End Try
                rowIds(r) = If(idVal IsNot Nothing, idVal.ToString(), "")
                DebugLog($"[DbOp]   行{r + 1} id={rowIds(r)}")

                For f As Integer = 0 To incrFields.Count - 1
                    Dim fieldName As String = incrFields(f)
                    Dim expr As String = incrExprs(f)
                    Dim current As String = ""
                    Try
                        ' A missing column or a null value becomes "". The arithmetic operators
                        ' treat "" as 0.
                        current = row(fieldName)?.ToString()
                    Catch ex As Exception
                        current = ""
                    End Try
                    Dim newVal As String = ""
                    If TryResolveIncrementalValue(expr, current, newVal) Then
                        newValues(r, f) = newVal
                    Else
                        DebugLog($"[DbOp] 增量计算失败: {fieldName} 行{r + 1} 表达式={expr} 原值={current}")
                        ' When an expression cannot be applied, the current value is kept. The
                        ' column is then rewritten with its existing value.
                        newValues(r, f) = current
                    End If
                Next
            Next

            ' A single match is updated by its id with a normal UPDATE. Two or more matches are
            ' combined into one CASE statement.
            If rowCount = 1 Then
                Dim rowData As New DictionaryCOM.DictionaryCOM()
                For f As Integer = 0 To incrFields.Count - 1
                    rowData.Add(incrFields(f), newValues(0, f), False)
                Next
                Dim idWhere As New DictionaryCOM.DictionaryCOM()
                idWhere.Add("id", rowIds(0), False)
                _lastSql = BuildUpdateSql(realTable, rowData, idWhere)
                Return _client.UpdateRecord(realTable, rowData, idWhere)
            Else
                Return ExecuteCaseWhenUpdate(realTable, incrFields, rowIds, newValues, rowCount)
            End If
        End Function

        '''<summary>根据增量表达式计算新值</summary>
        Private Function TryResolveIncrementalValue(opExpr As String, currentValue As String, ByRef newValue As String) As Boolean
            ' The expression must be non-null, start with "@" and have an operator character at
            ' index 1. Otherwise the current value is returned and the result is False.
            If Not (opExpr IsNot Nothing AndAlso opExpr.Length >= 2) OrElse Not opExpr.StartsWith("@") Then
                newValue = currentValue
                Return False
            End If

            Dim op As Char = opExpr(1)
            ' The operand is everything after the operator. For example, "@+12.5" gives the
            ' operator '+' and the operand "12.5".
            Dim operand As String = opExpr.Substring(2)

            Select Case op
                Case "+"c, "-"c, "*"c, "/"c
                    Dim operandNum As Double
                    ' Both numbers are parsed with the current culture's number format, not the
                    ' invariant one used by EscapeSqlValue.
                    If Not Double.TryParse(operand, operandNum) Then
                        newValue = currentValue
                        Return False
                    End If
                    Dim currentNum As Double = 0
                    ' An empty current value counts as 0, so "@+5" on an empty cell gives "5".
                    ' Text that is not numeric makes the expression fail and keeps the old value.
                    If Not String.IsNullOrEmpty(currentValue) Then
                        If Not Double.TryParse(currentValue, currentNum) Then
                            newValue = currentValue
                            Return False
                        End If
                    End If
                    ' Division by zero is rejected before computing, so the field keeps its value
                    ' instead of becoming infinite.
                    If op = "/"c AndAlso operandNum = 0 Then
                        newValue = currentValue
                        Return False
                    End If
                    Dim result As Double
                    Select Case op
                        Case "+"c
                            result = currentNum + operandNum
                        Case "-"c
                            result = currentNum - operandNum
                        Case "*"c
                            result = currentNum * operandNum
                        Case "/"c
                            result = currentNum / operandNum
                    End Select
                    ' Whole results are written without a decimal point, while fractions use "G".
                    ' For example, 10 with "@/4" gives "2.5", and 10 with "@*3" gives 30.0,
                    ' written as "30".
                    If result = Math.Floor(result) AndAlso Not Double.IsInfinity(result) Then
                        newValue = CStr(CLng(result))
                    Else
                        newValue = result.ToString("G")
                    End If
                    Return True
                Case "<"c
                    ' "@<" adds the operand in front of the current value and "@>" adds it after.
                    ' For example, "cd" with "@<ab" gives "abcd", and with "@>ab" gives "cdab".
                    newValue = operand & currentValue
                    Return True
                Case ">"c
                    newValue = currentValue & operand
                    Return True
                Case "r"c
                    ' The text after "@r" is handed on as the body of the replace expression.
                    Return TryParseReplaceExpression(operand, currentValue, newValue)
            End Select

            ' Any other operator character is unknown, so the value is unchanged and the result is
            ' False.
            newValue = currentValue
            Return False
        End Function

        '''<summary>解析 @r/pattern/replacement 或 @r//pattern//replacement 正则替换</summary>
        Private Function TryParseReplaceExpression(body As String, currentValue As String, ByRef newValue As String) As Boolean
            Dim sep As String = ""
            Dim rest As String = ""
            ' The double separator is checked first, so "//a/b//x" splits on "//" and the pattern
            ' "a/b" may contain a single slash.
            If body.StartsWith("//") Then
                sep = "//"
                rest = body.Substring(2)
            ElseIf body.StartsWith("/") Then
                sep = "/"
                rest = body.Substring(1)
            Else
                newValue = currentValue
                Return False
            End If

            ' Only the first two pieces are used. For example, "/a/b/c" has pattern "a" and
            ' replacement "b", and "c" is ignored, so no closing separator is needed.
            Dim parts As String() = rest.Split(New String() {sep}, StringSplitOptions.None)
            If parts.Length < 2 Then
                newValue = currentValue
                Return False
            End If

            Dim pattern As String = parts(0)
            Dim replacement As String = parts(1)
            Try
                ' This is standard .NET regex replacement: every match is replaced and "$1"-style
                ' groups work in the replacement. For example, "caat" with "@r/a+/b" becomes
                ' "cbt".
                newValue = Regex.Replace(currentValue, pattern, replacement)
                Return True
            Catch ex As ArgumentException
                DebugLog($"[DbOp] @r 正则错误: pattern={pattern} err={ex.Message}")
                newValue = currentValue
                Return False
            End Try
        End Function

        '''<summary>多行增量更新：CASE WHEN 批量更新，失败时逐行更新</summary>
        Private Function ExecuteCaseWhenUpdate(realTable As String, incrFields As List(Of String), rowIds As String(), newValues As String(,), rowCount As Integer) As Integer
            Dim sb As New StringBuilder()
            ' The statement takes the form UPDATE `t` SET `cnt` = CASE WHEN `id` = 3 THEN 15 WHEN
            ' `id` = 7 THEN 20 END WHERE `id` IN (3, 7). Because the WHERE lists the same ids as
            ' the WHENs, every row it touches has a matching branch.
            sb.Append("UPDATE `").Append(EscapeSqlIdentifier(realTable)).Append("` SET ")
            For f As Integer = 0 To incrFields.Count - 1
                If f > 0 Then sb.Append(", ")
                sb.Append("`").Append(EscapeSqlIdentifier(incrFields(f))).Append("` = CASE")
                For r As Integer = 0 To rowCount - 1
                    ' Ids and values go through EscapeSqlValue, so numeric-looking text is written
                    ' bare and anything else is quoted.
                    sb.Append(" WHEN `id` = ").Append(EscapeSqlValue(rowIds(r)))
                    sb.Append(" THEN ").Append(EscapeSqlValue(newValues(r, f)))
                Next
                sb.Append(" END")
            Next
            sb.Append(" WHERE `id` IN (")
            For r As Integer = 0 To rowCount - 1
                If r > 0 Then sb.Append(", ")
                sb.Append(EscapeSqlValue(rowIds(r)))
            Next
            sb.Append(")")

            DebugLog($"[DbOp] CASE WHEN 批量更新: {rowCount} 行, {incrFields.Count} 字段")
            Dim sql As String = sb.ToString()
            DebugLog($"[DbOp] SQL: {sql}")
            ' _lastSql keeps this CASE statement even when the row-by-row path below runs
            ' afterwards.
            _lastSql = sql

            Dim affected As Integer = _client.ExecuteNonQuery(sql, Nothing)
            DebugLog($"[DbOp] CASE WHEN ExecuteNonQuery 返回={affected}")
            ' A negative result from ExecuteNonQuery is taken as failure. Zero or more is returned
            ' as the affected count.
            If affected < 0 Then
                DebugLog("[DbOp] CASE WHEN 执行失败，回退到逐行更新")
                Dim success As Integer = 0
                For r As Integer = 0 To rowCount - 1
                    Dim rowData As New DictionaryCOM.DictionaryCOM()
                    For f As Integer = 0 To incrFields.Count - 1
                        rowData.Add(incrFields(f), newValues(r, f), False)
                    Next
                    Dim idWhere As New DictionaryCOM.DictionaryCOM()
                    idWhere.Add("id", rowIds(r), False)
                    DebugLog($"[DbOp] 逐行更新 行{r + 1}: id={rowIds(r)}")
                    Dim ret As Integer = _client.UpdateRecord(realTable, rowData, idWhere)
                    DebugLog($"[DbOp] 逐行更新 行{r + 1}: 返回={ret}")
                    ' Only rows whose UpdateRecord result is positive are counted, so the total
                    ' can be lower than rowCount.
                    If ret > 0 Then success += 1
                Next
                DebugLog($"[DbOp] 逐行更新完成，成功={success}/{rowCount}")
                Return success
            Else
                Return affected
            End If
        End Function

        Private Function BuildSelectSql(table As String, conditions As DictionaryCOM.DictionaryCOM, fields As String, orderBy As String, limit As Integer, mode2 As Integer) As String
            Dim sb As New StringBuilder()
            ' The field list, order text and table name are inserted as given. The limit is added
            ' only when it is positive.
            sb.Append("SELECT ").Append(fields).Append(" FROM `").Append(table).Append("`")
            If conditions IsNot Nothing AndAlso conditions.Count > 0 Then sb.Append(" WHERE ").Append(BuildWhereClause(conditions, mode2))
            If Not String.IsNullOrEmpty(orderBy) Then sb.Append(" ORDER BY ").Append(orderBy)
            If limit > 0 Then sb.Append(" LIMIT ").Append(limit)
            Return sb.ToString()
        End Function

        ''' <summary>
        ''' The column list and the VALUES list walk the same key array, so each value lines up with
        ''' its column.
        ''' </summary>
        Private Function BuildInsertSql(table As String, data As DictionaryCOM.DictionaryCOM) As String
            Dim sb As New StringBuilder()
            sb.Append("INSERT INTO `").Append(table).Append("` (")
            Dim keys As Object() = CType(data.Keys(False), Object())
            For i As Integer = 0 To keys.Length - 1
                If i > 0 Then sb.Append(", ")
                sb.Append("`").Append(CStr(keys(i))).Append("`")
            Next
            sb.Append(") VALUES (")
            For i As Integer = 0 To keys.Length - 1
                If i > 0 Then sb.Append(", ")
                ' A null value becomes '' (an empty string), not SQL NULL.
                sb.Append(EscapeSqlValue(data(CStr(keys(i)))?.ToString()))
            Next
            sb.Append(")")
            Return sb.ToString()
        End Function

        ''' <summary>
        ''' In this file the result only fills _lastSql, while the update itself runs through
        ''' _client.UpdateRecord. The WHERE always uses mode 1, which is equality.
        ''' </summary>
        Private Function BuildUpdateSql(table As String, data As DictionaryCOM.DictionaryCOM, where_ As DictionaryCOM.DictionaryCOM) As String
            Dim sb As New StringBuilder()
            sb.Append("UPDATE `").Append(table).Append("` SET ")
            Dim keys As Object() = CType(data.Keys(False), Object())
            For i As Integer = 0 To keys.Length - 1
                If i > 0 Then sb.Append(", ")
                sb.Append("`").Append(CStr(keys(i))).Append("` = ")
                sb.Append(EscapeSqlValue(data(CStr(keys(i)))?.ToString()))
            Next
            If where_ IsNot Nothing AndAlso where_.Count > 0 Then sb.Append(" WHERE ").Append(BuildWhereClause(where_, 1))
            Return sb.ToString()
        End Function

        Private Function BuildDeleteSql(table As String, conditions As DictionaryCOM.DictionaryCOM) As String
            Dim sb As New StringBuilder()
            sb.Append("DELETE FROM `").Append(table).Append("`")
            ' With no conditions the statement has no WHERE, so it targets every row in the table.
            If conditions IsNot Nothing AndAlso conditions.Count > 0 Then sb.Append(" WHERE ").Append(BuildWhereClause(conditions, 1))
            Return sb.ToString()
        End Function

        '''<summary>按 mode2 生成 WHERE 条件（2/3/4=LIKE，5=FIND_IN_SET，7~11=比较，12=REGEXP，其余=等于）</summary>
        Private Function BuildWhereClause(conditions As DictionaryCOM.DictionaryCOM, mode2 As Integer) As String
            ' All conditions share one mode and are joined with AND, so mixed operators in one
            ' call are not possible.
            Dim sb As New StringBuilder()
            Dim keys As Object() = CType(conditions.Keys(False), Object())
            For i As Integer = 0 To keys.Length - 1
                If i > 0 Then sb.Append(" AND ")
                Dim key As String = CStr(keys(i))
                Dim raw As String = If(conditions(key)?.ToString(), "")
                Dim escaped As String = EscapeSqlValue(raw)
                Select Case mode2
                    Case 2
                        ' The LIKE modes quote the raw text themselves so the wildcards stay
                        ' inside the quotes. Any % or _ in the value also acts as a wildcard. For
                        ' example, "ab" gives '%ab%' in mode 2, '%ab' in mode 3 and 'ab%' in mode
                        ' 4.
                        sb.Append("`").Append(key).Append("` LIKE ").Append("'%" & raw.Replace("\", "\\").Replace("'", "''") & "%'")
                    Case 3
                        sb.Append("`").Append(key).Append("` LIKE ").Append("'%" & raw.Replace("\", "\\").Replace("'", "''") & "'")
                    Case 4
                        sb.Append("`").Append(key).Append("` LIKE ").Append("'" & raw.Replace("\", "\\").Replace("'", "''") & "%'")
                    Case 5
                        ' The argument order is the searched value first and then the column,
                        ' matching MySQL's FIND_IN_SET(str, list).
                        sb.Append("FIND_IN_SET(").Append(escaped).Append(", `").Append(key).Append("`)")
                    Case 7
                        sb.Append("`").Append(key).Append("` > ").Append(escaped)
                    Case 8
                        sb.Append("`").Append(key).Append("` >= ").Append(escaped)
                    Case 9
                        sb.Append("`").Append(key).Append("` < ").Append(escaped)
                    Case 10
                        sb.Append("`").Append(key).Append("` <= ").Append(escaped)
                    Case 11
                        sb.Append("`").Append(key).Append("` != ").Append(escaped)
                    Case 12
                        sb.Append("`").Append(key).Append("` REGEXP ").Append(escaped)
                    ' Modes 1, 6 and any value not listed, including 0 and negatives, fall back to
                    ' equality.
                    Case Else
                        sb.Append("`").Append(key).Append("` = ").Append(escaped)
                End Select
            Next
            Return sb.ToString()
        End Function

        Private Function EscapeSqlValue(val As String) As String
            ' Null or empty input gives the empty string literal ''.
            If String.IsNullOrEmpty(val) Then Return "''"
            Dim num As Double
            ' Text goes in unquoted only if it round-trips exactly through invariant "R"
            ' formatting. For example, "42" stays bare, while "042", "1.50" and "1e3" fail the
            ' round trip and are quoted, so leading zeros are kept as text.
            If Double.TryParse(val, NumberStyles.Float, CultureInfo.InvariantCulture, num) AndAlso num.ToString("R", CultureInfo.InvariantCulture) = val Then Return val
            ' Backslashes are doubled for MySQL escaping and single quotes are doubled for SQL.
            ' For example, O'Brien becomes 'O''Brien'.
            Return "'" & val.Replace("\", "\\").Replace("'", "''") & "'"
        End Function

        Private Function EscapeSqlIdentifier(name As String) As String
            If String.IsNullOrEmpty(name) Then Return ""
            ' A backtick is doubled so the name can sit inside backtick quotes. An empty name
            ' gives "".
            Return name.Replace("`", "``")
        End Function

    End Class
End Namespace
