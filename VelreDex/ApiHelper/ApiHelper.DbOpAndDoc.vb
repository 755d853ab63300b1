' Offers one database entry point (DbOp) and a lookup service over XML documentation comments.
' DbOp checks the license and resolves the table name. It normalizes the operation keyword, turns
' data and where_ into DictionaryCOM with translated field keys, then dispatches to one _client
' call, recording the matching SQL text in _lastSql. The documentation half reads a shared cache
' that is loaded lazily once under _xmlCacheLock. GetMethodDoc does exact lookups in it, while Doc
' and SearchMethodAcrossClasses do tiered fuzzy matching. An interface/implementation view folds
' paired "i"-prefixed class keys into one entry.
Imports System.Text

Namespace ApiHelper

    Partial Public Class ApiHelper
        Implements IApiHelper

        ''' <summary>
        ''' Outer key is the lowercased class key and inner key the lowercased member name, since
        ''' every lookup lowercases before ContainsKey; Nothing means not loaded yet, or loading
        ''' found nothing.
        ''' </summary>
        Private Shared _xmlDocCache As Dictionary(Of String, Dictionary(Of String, XmlMemberInfo))
        ''' <summary>
        ''' Maps a lowercase class key to the name shown to callers; a key absent from the map is
        ''' shown as the key itself.
        ''' </summary>
        Private Shared _xmlClassNameMap As Dictionary(Of String, String)
        ''' <summary>
        ''' Keys of interface classes that have an implementation key formed by dropping the first
        ''' character, as Substring(1) does throughout.
        ''' </summary>
        Private Shared _xmlInterfaceKeys As HashSet(Of String)
        ''' <summary>
        ''' Guards the one-time LoadXmlDoc call shared by GetMethodDoc and Doc.
        ''' </summary>
        Private Shared _xmlCacheLock As Object

        ' ---- 数据库操作新设计：DbOp() 统一入口 ----

        Public Function DbOp(Optional table As String = "mac", Optional op As String = "查", Optional data As Object = Nothing, Optional where_ As Object = Nothing, Optional fields As String = "*", Optional orderBy As String = "", Optional limit As Integer = 0, Optional mode2 As Integer = 1, Optional appName As String = "") As Object Implements IApiHelper.DbOp
            ' Any exception is logged and turned into an empty ListCOM, the same value an
            ' unlicensed call or an unknown keyword returns.
            Try
                ' Stored on the instance, so a non-empty appName also applies to later calls that
                ' omit it.
                If appName <> "" Then _app = appName
                ' The license check comes before any validation, so even a bad insert returns an
                ' empty ListCOM here rather than -1.
                If Not EnsureLicenseValid(True, _app) Then Return New ListCOM.ListCOM            ' 未授权，返回空 ListCOM，不弹窗
                EnsureAliasTables()                 ' 确保 tableAliasInfo 表存在

                ' 1. 解析表名
                Dim realTable As String = ResolveTableName(table)

                ' 2. 操作码归一化
                Dim backOp As String = NormalizeDbOp(op)
                ' NormalizeDbOp yields "" for a keyword it does not recognise, which stops the
                ' call before any data is touched.
                If backOp = "" Then
                    DebugLog($"[DbOp] 未知操作关键字: {op}")
                    Return New ListCOM.ListCOM
                End If

                ' 3. 数据归一化 + 字段翻译
                Dim dictData As DictionaryCOM.DictionaryCOM = NormalizeToDictCOM(data)
                ' Both arguments get the same normalization, so callers may pass either form;
                ' translation is done against realTable, not the alias passed in.
                Dim dictWhere As DictionaryCOM.DictionaryCOM = NormalizeToDictCOM(where_)
                Dim translatedData As DictionaryCOM.DictionaryCOM = TranslateFieldKeys(dictData, realTable)
                Dim translatedWhere As DictionaryCOM.DictionaryCOM = TranslateFieldKeys(dictWhere, realTable)

                ' 4. mode2 归一化
                Dim m2 As Integer = NormalizeDbMode2(mode2)

                ' 5. 按操作分发
                Select Case backOp
                    Case "select"
                        ' 查：优先 where_，其次 data 作为条件（若 where_ 为空）
                        Dim effectiveWhere As DictionaryCOM.DictionaryCOM = translatedWhere
                        ' A select with no where_ falls back to data as its condition, so
                        ' DbOp("mac", "查", someDict) filters by someDict.
                        If effectiveWhere Is Nothing OrElse effectiveWhere.Count = 0 Then effectiveWhere = translatedData
                        ' 记录拼出的 SQL
                        _lastSql = BuildSelectSql(realTable, effectiveWhere, fields, orderBy, limit, m2)
                        ' Only limit = 1 yields a single DictionaryCOM; any other limit, including
                        ' the default 0, returns whatever GetRecords returns.
                        If limit = 1 Then
                            ' 单条查询
                            If effectiveWhere Is Nothing OrElse effectiveWhere.Count = 0 Then
                                ' 无 WHERE 条件 → 用 GetRecords 取第一条
                                Dim allRecords = _client.GetRecords(realTable, New DictionaryCOM.DictionaryCOM, fields, orderBy, 1, 0, m2)
                                If allRecords IsNot Nothing AndAlso allRecords.Count > 0 Then
                                    ' The first row of a one-row result; an empty or Nothing
                                    ' result falls through to an empty DictionaryCOM, so this
                                    ' branch never returns Nothing itself.
                                    Return allRecords.Item(0)
                                End If
                                Return New DictionaryCOM.DictionaryCOM
                            Else
                                ' orderBy is not passed to GetRecord, so ordering has no effect on
                                ' a conditioned single-row select.
                                Return _client.GetRecord(realTable, effectiveWhere, fields, m2)
                            End If
                        Else
                            ' 多条查询
                            If effectiveWhere Is Nothing Then effectiveWhere = New DictionaryCOM.DictionaryCOM
                            Return _client.GetRecords(realTable, effectiveWhere, fields, orderBy, limit, 0, m2)
                        End If

                    Case "insert"
                        ' 插：只用 data
                        If translatedData Is Nothing OrElse translatedData.Count = 0 Then
                            DebugLog("[DbOp] insert 操作需要 data 参数")
                            ' Validation failures in insert, update and delete return -1, unlike
                            ' the ListCOM returned for license, keyword and exception failures.
                            Return -1
                        End If
                        _lastSql = BuildInsertSql(realTable, translatedData)
                        Return _client.InsertRecord(realTable, translatedData)

                    Case "update"
                        ' 改：data 必填，where_ 必填
                        If translatedData Is Nothing OrElse translatedData.Count = 0 Then
                            DebugLog("[DbOp] update 操作需要 data 参数")
                            Return -1
                        End If
                        ' Unlike select and delete, update does not fall back to data as its
                        ' condition, so a missing where_ always ends the call with -1.
                        If translatedWhere Is Nothing OrElse translatedWhere.Count = 0 Then
                            DebugLog("[DbOp] update 操作需要 where_ 参数（防止全表更新）")
                            Return -1
                        End If
                        ' 优先走「增量改」接口；不支持时回退普通 UPDATE。
                        Dim incRet As Integer = ExecuteIncrementalUpdate(translatedData, realTable, translatedWhere, m2)
                        ' -2 is the only value that triggers the fallback; every other result, -1
                        ' included, goes straight back to the caller, and this method sets
                        ' _lastSql only on the fallback path.
                        If incRet <> -2 Then
                            ' -2 = 服务端不支持增量改接口，走回退
                            Return incRet
                        End If
                        _lastSql = BuildUpdateSql(realTable, translatedData, translatedWhere)
                        Return _client.UpdateRecord(realTable, translatedData, translatedWhere)

                    Case "delete"
                        ' 删：优先 where_，其次 data 作为条件（若 where_ 为空）
                        Dim effectiveDel As DictionaryCOM.DictionaryCOM = translatedWhere
                        ' Same fallback as select: with no where_, data becomes the delete
                        ' condition.
                        If effectiveDel Is Nothing OrElse effectiveDel.Count = 0 Then effectiveDel = translatedData
                        ' When both are empty the delete is refused, so no call ever reaches
                        ' DeleteRecord without a condition.
                        If effectiveDel Is Nothing OrElse effectiveDel.Count = 0 Then
                            DebugLog("[DbOp] delete 操作需要 where_ 或 data 参数（防止全表删除）")
                            Return -1
                        End If
                        _lastSql = BuildDeleteSql(realTable, effectiveDel)
                        Return _client.DeleteRecord(realTable, effectiveDel)

                    ' Reached only if NormalizeDbOp returns a non-empty keyword other than the
                    ' four handled above.
                    Case Else
                        DebugLog($"[DbOp] 未知操作: {backOp}")
                        Return New ListCOM.ListCOM
                End Select
            Catch ex As Exception
                DebugLog($"[DbOp] 异常: {ex.Message}")
                Return New ListCOM.ListCOM
            End Try
        End Function

#Region "代码文档 - 基于 XML 注释"

        ''' <summary>
        ''' 读取方法注释，返回格式化的文档文本。
        ''' 需要 VelreDex.xml 放在 DLL 同目录下。
        ''' className: 类名，如 "WebApiClient" 或 "DbOp"
        ''' methodName: 方法名，如 "GetRecords"，传 "" 返回该类所有方法列表
        ''' </summary>
        Public Function GetMethodDoc(className As String, Optional methodName As String = "") As Object Implements IApiHelper.GetMethodDoc
            ' 确保缓存已加载
            If _xmlDocCache Is Nothing Then
                ' Checked again inside the lock so two threads that both saw Nothing do not both
                ' load.
                SyncLock _xmlCacheLock
                    If _xmlDocCache Is Nothing Then LoadXmlDoc()
                End SyncLock
            End If
            ' Still Nothing after loading means no documentation; the return shape follows the
            ' request, an empty list for a listing and a message string for a single method.
            If _xmlDocCache Is Nothing Then
                If String.IsNullOrEmpty(methodName) Then Return New ListCOM.ListCOM
                Return "XML 文档未找到。请确保 VelreDex.xml 与 DLL 同目录。"
            End If

            ' Matching here is exact after trim and lowercase, for example " WebApiClient "
            ' becomes "webapiclient"; no prefix or substring matching is done.
            Dim key As String = If(className, "").Trim().ToLowerInvariant()
            If Not _xmlDocCache.ContainsKey(key) Then
                If String.IsNullOrEmpty(methodName) Then Return New ListCOM.ListCOM
                Return $"未找到类 ""{className}"" 的注释信息。"
            End If

            Dim methods = _xmlDocCache(key)

            ' methodName 为空：返回类的所有方法列表（按字母排序）
            If String.IsNullOrEmpty(methodName) Then
                Dim list As New ListCOM.ListCOM
                ' The list carries the stored MemberName casing, sorted case-insensitively, not
                ' the lowercase keys.
                For Each kv In methods.OrderBy(Function(p) p.Value.MemberName, StringComparer.OrdinalIgnoreCase)
                    list.Add(kv.Value.MemberName)
                Next
                Return list
            End If

            ' 具体方法
            Dim memberKey As String = methodName.Trim().ToLowerInvariant()
            If Not methods.ContainsKey(memberKey) Then
                Return $"未找到方法 ""{className}.{methodName}"" 的注释。"
            End If

            Dim info = methods(memberKey)
            ' DisplayClassName restores the caller-facing class name from the lowercase key.
            Return FormatMemberDoc(DisplayClassName(key), info)
        End Function

        ''' <summary>
        ''' Builds a text block with a header line, then sections only for parts that are non-empty,
        ''' each followed by a blank line; the final TrimEnd drops the trailing blank line.
        ''' </summary>
        Private Function FormatMemberDoc(displayClassName As String, info As XmlMemberInfo) As String
            Dim sb As New StringBuilder
            sb.AppendLine($"方法: {displayClassName}.{info.MemberName}")
            sb.AppendLine()
            If Not String.IsNullOrEmpty(info.Summary) Then
                sb.AppendLine("【说明】")
                sb.AppendLine((info.Summary).Trim())
                sb.AppendLine()
            End If
            ' Params is read without a Nothing check, so each XmlMemberInfo must carry a list,
            ' even an empty one; each entry is a name and description pair.
            If info.Params.Count > 0 Then
                sb.AppendLine("【参数】")
                For Each p In info.Params
                    sb.AppendLine($"  {p.Item1}: {(p.Item2).Trim()}")
                Next
                sb.AppendLine()
            End If
            If Not String.IsNullOrEmpty(info.Returns) Then
                sb.AppendLine("【返回】")
                sb.AppendLine((info.Returns).Trim())
                sb.AppendLine()
            End If
            If Not String.IsNullOrEmpty(info.Remarks) Then
                sb.AppendLine("【备注】")
                sb.AppendLine((info.Remarks).Trim())
                sb.AppendLine()
            End If
            If Not String.IsNullOrEmpty(info.Example) Then
                sb.AppendLine("【示例】")
                sb.AppendLine((info.Example).Trim())
            End If
            Return sb.ToString().TrimEnd()
        End Function

        ' ============================================================
        '  文档查询统一入口
        ' ============================================================

        ''' <summary>
        ''' 统一的文档查询入口。
        ''' 参数：
        '''   className  — 类名关键字，可空，可模糊。空 + methodName 填写 = 全库模糊搜索；
        '''                空 + methodName 空 = 列出全部类。
        '''   methodName — 方法名关键字，可空，可模糊。
        '''   view       — 默认/空/"接口" ⇒ 只显示 VBA 开放层（接口方法）；
        '''                "实现" ⇒ 只显示类本身（内部实现细节）。
        ''' 类名匹配规则（按优先级）：
        '''   1. 完全等于；
        '''   2. 关键字是类名前缀；
        '''   3. 类名包含关键字。
        ''' </summary>
        Public Function Doc(Optional className As String = "", Optional methodName As String = "", Optional view As String = "") As Object Implements IApiHelper.Doc
            ' 确保本地缓存已加载
            If _xmlDocCache Is Nothing Then
                SyncLock _xmlCacheLock
                    If _xmlDocCache Is Nothing Then LoadXmlDoc()
                End SyncLock
            End If
            If _xmlDocCache Is Nothing Then
                Return "XML 文档未找到。请确保 VelreDex.xml 与 DLL 同目录。"
            End If

            ' 解析视图模式：0 = 接口（默认），1 = 实现
            Dim viewMode As Integer = NormalizeDocView(view)
            ' -1 marks an unrecognised view word and produces a message naming the accepted
            ' values.
            If viewMode < 0 Then
                Return $"未知视图 ""{view}""。支持：接口/interface/vba（默认）、实现/impl/class。"
            End If

            Dim cls As String = If(className, "").Trim()
            Dim mtd As String = If(methodName, "").Trim()

            ' 全空：列出所有类（按视图过滤）
            If cls.Length = 0 AndAlso mtd.Length = 0 Then
                Dim list As New ListCOM.ListCOM
                ' Sorted by the name shown in the chosen view, so interface keys sort under their
                ' implementation names.
                For Each k As String In GetCanonicalDocKeys(viewMode).OrderBy(Function(n) DisplayClassNameForView(n, viewMode))
                    list.Add(DisplayClassNameForView(k, viewMode))
                Next
                Return list
            End If

            ' 类名为空，只搜方法名 → 全库搜索
            If cls.Length = 0 Then
                ' With no class keyword the method keyword is matched in every class visible in
                ' the view.
                Return SearchMethodAcrossClasses(mtd, viewMode)
            End If

            ' ---- 定位类（模糊匹配，按视图归一化去重） ----
            Dim classKeys As New List(Of String)
            ' Each matched key is folded to its view's canonical key, so a paired "iwebapiclient"
            ' and "webapiclient" both hit by "web" become one entry: "iwebapiclient" in view 0,
            ' "webapiclient" in view 1.
            For Each k As String In MatchDocKeys(_xmlDocCache.Keys, cls)
                Dim ck As String = CanonicalDocClassKey(k, viewMode)
                If Not classKeys.Contains(ck) Then classKeys.Add(ck)
            Next
            ' No class matched: the reply lists every class in the view so the caller can pick a
            ' name.
            If classKeys.Count = 0 Then
                Dim sb As New StringBuilder
                sb.AppendLine($"未找到匹配 ""{cls}"" 的类。现有类：")
                For Each k As String In GetCanonicalDocKeys(viewMode).OrderBy(Function(n) DisplayClassNameForView(n, viewMode))
                    sb.AppendLine($"  {DisplayClassNameForView(k, viewMode)}")
                Next
                Return sb.ToString().TrimEnd()
            End If

            ' ---- 无方法名：列出方法清单 ----
            If mtd.Length = 0 Then
                ' Several classes matched without a method name: a summary with per-class counts
                ' is returned instead of a list, so the return type depends on how many classes
                ' matched.
                If classKeys.Count > 1 Then
                    Dim sb As New StringBuilder
                    sb.AppendLine($"匹配到 {classKeys.Count} 个类：")
                    For Each k As String In classKeys.OrderBy(Function(n) DisplayClassNameForView(n, viewMode))
                        sb.AppendLine($"  {DisplayClassNameForView(k, viewMode)} — {_xmlDocCache(k).Count} 个方法")
                    Next
                    sb.Append("请补充更精确的类名，或加方法名缩小范围。")
                    Return sb.ToString()
                Else
                    Dim key As String = classKeys(0)
                    Dim list As New ListCOM.ListCOM
                    For Each kv In _xmlDocCache(key).OrderBy(Function(p) p.Value.MemberName, StringComparer.OrdinalIgnoreCase)
                        list.Add(kv.Value.MemberName)
                    Next
                    Return list
                End If
            End If

            ' ---- 在所有匹配的类中查找方法 ----
            Dim hits As New List(Of Tuple(Of String, XmlMemberInfo))
            ' Matching tiers apply per class, so an exact hit in one class does not stop prefix
            ' hits in another; hits are grouped by class display name and sorted by key inside
            ' each class.
            For Each ck As String In classKeys.OrderBy(Function(n) DisplayClassNameForView(n, viewMode))
                For Each mk As String In MatchDocKeys(_xmlDocCache(ck).Keys, mtd)
                    hits.Add(Tuple.Create(ck, _xmlDocCache(ck)(mk)))
                Next
            Next

            ' ---- 无命中 ----
            If hits.Count = 0 Then
                Dim sb As New StringBuilder
                If classKeys.Count = 1 Then
                    Dim theKey As String = classKeys(0)
                    sb.AppendLine($"{DisplayClassNameForView(theKey, viewMode)} 中未找到匹配 ""{mtd}"" 的方法。")

                    ' 接口视图下若实现类本身有同名方法，提示切换到 "实现" 视图
                    If viewMode = 0 AndAlso IsPairedInterfaceKey(theKey) Then
                        Dim implKey As String = theKey.Substring(1)
                        Dim implHits = MatchDocKeys(_xmlDocCache(implKey).Keys, mtd)
                        If implHits.Count > 0 Then
                            Dim shown As String = String.Join("、", implHits.Select(Function(x) _xmlDocCache(implKey)(x).MemberName))
                            sb.AppendLine($"提示：实现类 {DisplayClassName(implKey)} 文档中存在匹配方法（{shown}），")
                            sb.Append($"可能是接口双写缺失或非 VBA 开放方法，可用 Doc(""{cls}"", ""{mtd}"", ""实现"") 查看。")
                            Return sb.ToString().TrimEnd()
                        End If
                    End If

                    ' Otherwise the whole method list of the single class is shown to help the
                    ' caller choose.
                    sb.AppendLine("该类方法清单（按字母排序）：")
                    For Each kv In _xmlDocCache(theKey).OrderBy(Function(p) p.Value.MemberName, StringComparer.OrdinalIgnoreCase)
                        sb.AppendLine($"  {kv.Value.MemberName}")
                    Next
                Else
                    sb.AppendLine($"在 {FormatDocClassList(classKeys, viewMode)} 中未找到匹配 ""{mtd}"" 的方法。")
                End If
                Return sb.ToString().TrimEnd()
            End If

            ' ---- 单命中：展示完整文档 ----
            If hits.Count = 1 Then
                ' Exactly one hit across all matched classes gets the full formatted document.
                Return FormatMemberDoc(DisplayClassNameForView(hits(0).Item1, viewMode), hits(0).Item2)
            End If

            ' ---- 多命中：摘要列表 ----
            Dim msb As New StringBuilder
            msb.AppendLine($"匹配到 {hits.Count} 个方法：")
            For Each h In hits
                ' Each entry shows at most 40 characters of the summary's first line.
                msb.AppendLine($"  {DisplayClassNameForView(h.Item1, viewMode)}.{h.Item2.MemberName} — {FirstLineOfSummary(h.Item2.Summary, 40)}")
            Next
            msb.Append("请用更精确的名称查看完整文档。")
            Return msb.ToString()
        End Function

        ''' <summary>全库搜索方法名（按视图过滤）。</summary>
        Private Function SearchMethodAcrossClasses(pattern As String, viewMode As Integer) As Object
            ' Uses the same tiered matching, applied to each class separately, over every
            ' canonical key of the view; the class count in the messages is the number of keys
            ' after folding.
            Dim allHits As New List(Of Tuple(Of String, XmlMemberInfo))
            Dim canonicalKeys As List(Of String) = GetCanonicalDocKeys(viewMode).OrderBy(Function(n) DisplayClassNameForView(n, viewMode)).ToList()
            For Each ck As String In canonicalKeys
                For Each mk As String In MatchDocKeys(_xmlDocCache(ck).Keys, pattern)
                    allHits.Add(Tuple.Create(ck, _xmlDocCache(ck)(mk)))
                Next
            Next
            If allHits.Count = 0 Then
                Return $"在全部 {canonicalKeys.Count} 个类中未找到匹配 ""{pattern}"" 的方法。"
            End If
            If allHits.Count = 1 Then
                ' A single hit shows the full document; no hits or several hits return text
                ' messages.
                Return FormatMemberDoc(DisplayClassNameForView(allHits(0).Item1, viewMode), allHits(0).Item2)
            End If
            Dim sb As New StringBuilder
            sb.AppendLine($"在全部 {canonicalKeys.Count} 个类中匹配到 {allHits.Count} 个方法：")
            For Each h In allHits
                sb.AppendLine($"  {DisplayClassNameForView(h.Item1, viewMode)}.{h.Item2.MemberName} — {FirstLineOfSummary(h.Item2.Summary, 40)}")
            Next
            Return sb.ToString().TrimEnd()
        End Function

        ''' <summary>
        ''' 在 keys 集合中按匹配级别返回命中项（已排序）：
        '''   精确相等 > 前缀匹配（开头） > 子串（包含）。
        ''' 某一级有命中即返回，不再向下一级匹配。
        ''' 匹配统一用 ordinal 比较（keys 已是小写，pattern 也转小写）。
        ''' </summary>
        Private Function MatchDocKeys(keys As IEnumerable(Of String), pattern As String) As List(Of String)
            ' Example with keys {"getrecord", "getrecords", "insertrecord"}: "getrecord" returns
            ' only the exact key; "get" returns the two prefix hits; "record" falls to the
            ' substring tier and returns all three.
            Dim pat As String = (pattern).Trim().ToLowerInvariant()
            Dim result As New List(Of String)

            ' 1. 精确相等
            For Each k As String In keys
                If String.Equals(k, pat, StringComparison.Ordinal) Then result.Add(k)
            Next
            If result.Count > 0 Then
                ' Sort uses the default string comparer, so results come back in a stable order
                ' for display.
                result.Sort()
                Return result
            End If

            ' 2. 前缀：pattern 是类名前缀
            For Each k As String In keys
                If k.StartsWith(pat, StringComparison.Ordinal) Then result.Add(k)
            Next
            If result.Count > 0 Then
                result.Sort()
                Return result
            End If

            ' 3. 包含（子串）
            For Each k As String In keys
                If k.IndexOf(pat, StringComparison.Ordinal) >= 0 Then result.Add(k)
            Next
            result.Sort()
            Return result
        End Function

        ''' <summary>
        ''' 返回给调用端可见的类名：有原始类名映射时返回映射的类名，否则返回 key 本身。
        ''' </summary>
        Private Function DisplayClassName(classKey As String) As String
            ' _xmlClassNameMap may be Nothing, which falls back to the key.
            If _xmlClassNameMap IsNot Nothing AndAlso _xmlClassNameMap.ContainsKey(classKey) Then
                Return _xmlClassNameMap(classKey)
            End If
            Return classKey
        End Function

        ' ---- Doc 视图模式归一化：0 = 接口（默认），1 = 实现 ----

        Private Function NormalizeDocView(view As String) As Integer
            ' Nothing or blank means the default interface view; Select Case compares the
            ' lowercased, trimmed text.
            Dim s As String = If(view, "").Trim().ToLowerInvariant()
            Select Case s
                Case "", "接口", "interface", "vba", "i" : Return 0
                Case "实现", "实现类", "impl", "implementation", "class", "c" : Return 1
                Case Else : Return -1
            End Select
        End Function

        Private Function IsPairedInterfaceKey(classKey As String) As Boolean
            ' False when the interface set is not loaded, so every key then behaves as unpaired.
            Return _xmlInterfaceKeys IsNot Nothing AndAlso _xmlInterfaceKeys.Contains(classKey)
        End Function

        ''' <summary>
        ''' 将 XML key 归一化到指定视图的标准 key：
        '''   接口视图（mode 0）：只保留接口 key（iXxx）；无接口对的 key 原样保留。
        '''   实现视图（mode 1）：只保留实现 key（去掉 i 前缀）；无接口对的 key 原样保留。
        ''' </summary>
        Private Function CanonicalDocClassKey(classKey As String, viewMode As Integer) As String
            ' Without the interface set every key is its own canonical key in both views.
            If _xmlInterfaceKeys Is Nothing Then Return classKey
            If _xmlInterfaceKeys.Contains(classKey) Then
                ' An interface key like "iwebapiclient" stays as is in view 0 and becomes
                ' "webapiclient" in view 1.
                Return If(viewMode = 1, classKey.Substring(1), classKey)
            End If
            Dim implForInterface As String = "i" & classKey
            ' An implementation key whose "i"-prefixed form is a known interface maps to that
            ' interface key in view 0; unpaired keys such as "dbop" are returned unchanged.
            If _xmlInterfaceKeys.Contains(implForInterface) AndAlso viewMode = 0 Then
                Return implForInterface
            End If
            Return classKey
        End Function

        ''' <summary>按视图返回所有可见类 key（已归一化，去重）。</summary>
        Private Function GetCanonicalDocKeys(viewMode As Integer) As List(Of String)
            ' Order follows the cache's key enumeration, so callers sort the result before showing
            ' it.
            Dim result As New List(Of String)
            For Each k As String In _xmlDocCache.Keys
                Dim ck As String = CanonicalDocClassKey(k, viewMode)
                If Not result.Contains(ck) Then result.Add(ck)
            Next
            Return result
        End Function

        ''' <summary>按视图把 key 转显示名。接口视图下，接口 key 显示为去掉 i 前缀的类名。</summary>
        Private Function DisplayClassNameForView(classKey As String, viewMode As Integer) As String
            ' Interface keys are shown under their implementation's display name, so users see one
            ' class name in either view.
            If viewMode = 0 AndAlso IsPairedInterfaceKey(classKey) Then
                Return DisplayClassName(classKey.Substring(1))
            End If
            Return DisplayClassName(classKey)
        End Function

        ''' <summary>提取 Summary 首行，最多 maxLen 个字符，超过加 …</summary>
        Private Function FirstLineOfSummary(text As String, maxLen As Integer) As String
            ' Blank or missing summaries show a placeholder instead of an empty column.
            If String.IsNullOrEmpty(text) Then Return "（无说明）"
            Dim s As String = (text).Trim()
            Dim idx As Integer = s.IndexOf(vbLf)
            ' After Trim the text cannot start with a line feed, so idx > 0 means a real line
            ' break; trimming the cut line drops a trailing carriage return, for example "Reads
            ' rows.\r\nMore" becomes "Reads rows.".
            If idx > 0 Then s = s.Substring(0, idx).Trim()
            If s.Length = 0 Then Return "（无说明）"
            ' A 50-character first line keeps its first 40 characters and gets "…" appended.
            If s.Length > maxLen Then s = s.Substring(0, maxLen) & "…"
            Return s
        End Function

#End Region
    End Class
End Namespace
