Imports System.Text
Imports System.Security.Cryptography
Imports VelreDex.DictionaryCOM
Imports VelreDex.ListCOM
Imports VelreDex.VelreDex
Imports System.Reflection
Imports Newtonsoft.Json.Linq
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Net.WebSockets
Imports System.Text.RegularExpressions
Imports System.Windows.Forms
Imports System.Net.Http
Imports System.Linq
Imports Newtonsoft.Json
Imports System.Management

Namespace ApiHelper
Partial Public Class ApiHelper
    Implements IApiHelper

    ''' <summary>
    ''' Shared across instances and filled by GetOsVersionInfo. Nothing means WMI has not yet
    ''' produced a usable description.
    ''' </summary>
    Private Shared _osVersionCache As String

    ''' <summary>
    ''' 访问计费核心(私有，适配WebAPI)
    ''' 每天只收一次费，后续访问只登记访问日志，返回sql供助手填入速查
    ''' </summary>
    ''' <param name="nums">credit票数</param>
    ''' <param name="num">本次表间票数</param>
    ''' <param name="verWorkbook">版本号</param>
    ''' <param name="workbookName">工作簿名称</param>
    ''' <param name="sharedStatus">共享状态</param>
    ''' <param name="displayApp">显示用DLL访问名称</param>
    ''' <param name="votesTag">累计票数显示名称(空则自动推断)</param>
    Private Function RecordAccessCore(nums As Integer, num As Integer,
                                      requireCompany As Boolean,
                                      verWorkbook As String, workbookName As String,
                                      sharedStatus As DictionaryCOM.DictionaryCOM,
                                      displayApp As String, votesTag As String, authApp As String) As String
        ' Builds a remarks string and then either appends to today's accesslog row for this
        ' adapter and account or inserts a new row. It returns SQL text mirroring that write; any
        ' exception sets _lastErrorMsg and returns "".
        Try
            ' === 1. 确定版本号 ===
            Dim dllVersion As String = ""
            Try
                Dim dllPath As String = System.Reflection.Assembly.GetExecutingAssembly().Location
                If Not String.IsNullOrEmpty(dllPath) AndAlso System.IO.File.Exists(dllPath) Then
                    ' The "version" is the assembly file's last write date as yyyyMMdd. It is
                    ' "unknown" when the location is empty, the file is missing or reading it
                    ' throws.
                    dllVersion = System.IO.File.GetLastWriteTime(dllPath).ToString("yyyyMMdd")
                End If
            Catch
                dllVersion = ""
            End Try
            If String.IsNullOrEmpty(dllVersion) Then dllVersion = "unknown"

            ' === 2. 使用 sharedStatus 或重新获取状态信息(状态码+消息) ===
            Dim statusText As String = ""
            Try
                Dim status As DictionaryCOM.DictionaryCOM = sharedStatus
                If status Is Nothing Then
                    ' A status is fetched only when the caller gave none, for authApp or else
                    ' _app. This is a possibly cached CheckLicenseStatus call with detail kept as
                    ' a dictionary.
                    status = CheckLicenseStatus(If(Not String.IsNullOrEmpty(authApp), authApp, _app), True, True, False, "")
                End If
                If status IsNot Nothing AndAlso status.Exists("code") AndAlso status.Exists("msg") Then
                    ' statusText is "code msg" and stays empty if either key is missing.
                    statusText = status("code").ToString() & " " & status("msg").ToString()
                End If
            Catch
                statusText = ""
            End Try

            ' === 3. 使用传入帐户或获取签约帐户 ===
            Dim accountText As String = _user
            ' The placeholder that ResolveUser sends when there is no account is treated here as
            ' no account.
            If accountText = "忽略使用帐户提取" Then accountText = ""
            Dim remarksText As String = ""
            Try
                Dim params As New DictionaryCOM.DictionaryCOM()
                params.Add("网卡地址", _mac, False)
                ' One mac-table lookup supplies both the contract account, used only when none was
                ' passed, and the remarks text.
                Dim resp = _client.GetRecord("mac", params, "签约帐户,备注", 1)
                If String.IsNullOrEmpty(accountText) AndAlso resp IsNot Nothing AndAlso resp.Exists("签约帐户") Then
                    accountText = resp("签约帐户").ToString()
                End If
                ' 读取备注(如姓名)，与传入帐户一起组成完整Remarks前缀
                If resp IsNot Nothing AndAlso resp.Exists("备注") Then
                    remarksText = resp("备注").ToString()
                End If
            Catch
                remarksText = ""
            End Try
            ' With requireCompany set, a missing account stops the method before anything is
            ' logged.
            If requireCompany AndAlso String.IsNullOrEmpty(accountText) Then
                _lastErrorMsg = "未提取到公司名称"
                Return ""
            End If

            ' === 4. 推断票数tag(votesTag优先由调用方传入，否则从_app推断) ===
            Dim votesTagResolved As String = ""
            ' The first keyword found in this order wins; an app name containing both 助手 and 导出
            ' gets 助手. With no keyword the whole app name becomes the tag.
            If Not String.IsNullOrEmpty(votesTag) Then
                votesTagResolved = votesTag
            ElseIf _app.Contains("助手") Then
                votesTagResolved = "助手"
            ElseIf _app.Contains("导出") Then
                votesTagResolved = "导出"
            ElseIf _app.Contains("综合") Then
                votesTagResolved = "综合"
            ElseIf _app.Contains("加贸") OrElse _app.Contains("加工") Then
                votesTagResolved = "加贸"
            ElseIf _app.Contains("转关") Then
                votesTagResolved = "转关"
            ElseIf _app.Contains("导入") Then
                votesTagResolved = "导入"
            Else
                votesTagResolved = _app
            End If

            ' === 6. 确定票数nums：优先用传入的nums，无效则从服务器查询已登记票数 ===
            Dim nums2 As Integer = nums
            If nums2 <= 0 Then
                ' A nums of 0 or less means the count is taken from RecordVotesCore, which is
                ' given 0 and the caller's shared status.
                nums2 = RecordVotesCore(0, sharedStatus, "")
            End If

            ' === 7. 获取操作系统信息(只取一次，缓存复用) ===
            Dim osVersion As String = GetOsVersionInfo()

            ' === 8. 拼接Remarks ===
            Dim fullRemarksPrefix As New StringBuilder()
            Dim displayAppName As String = If(Not String.IsNullOrEmpty(displayApp), displayApp, _app)
            ' The prefix parts are joined with full-width semicolons: the display name, an
            ' optional workbook in parentheses, the dll date, the OS, an optional version and an
            ' optional status.
            fullRemarksPrefix.Append(displayAppName)
            If Not String.IsNullOrEmpty(workbookName) Then
                fullRemarksPrefix.Append("(").Append(workbookName).Append(")")
            End If
            fullRemarksPrefix.Append("；dll更新日期：").Append(dllVersion)
            fullRemarksPrefix.Append("；系统：").Append(osVersion)
            If Not String.IsNullOrEmpty(verWorkbook) Then
                fullRemarksPrefix.Append("；版本参数：").Append(verWorkbook)
            End If
            If Not String.IsNullOrEmpty(statusText) Then
                fullRemarksPrefix.Append("；").Append(statusText)
            End If

            Dim remarksFull As String = ""
            ' The 备注 segment appears only when there is an account or mac-table remarks. The
            ' running vote total is added only inside that segment.
            If Not String.IsNullOrEmpty(accountText) OrElse Not String.IsNullOrEmpty(remarksText) Then
                remarksFull = "备注："
                If Not String.IsNullOrEmpty(accountText) Then
                    remarksFull &= accountText
                End If
                If Not String.IsNullOrEmpty(remarksText) Then
                    ' Mac-table remarks are cut to their first 50 characters.
                    If remarksText.Length > 50 Then
                        remarksText = remarksText.Substring(0, 50)
                    End If
                    If Not String.IsNullOrEmpty(accountText) Then
                        remarksFull &= "，" & remarksText
                    Else
                        remarksFull &= remarksText
                    End If
                End If
                ' Example: account A, remarks R and nums2 12 give "备注：A，R 累计票数：12".
                If nums2 > 0 Then
                    remarksFull &= " 累计票数：" & nums2.ToString()
                End If
                fullRemarksPrefix.Append("；").Append(remarksFull)
            End If
            Dim remarksFinal As String = fullRemarksPrefix.ToString()

            ' Quotes are doubled only for the returned SQL text. The API calls below receive the
            ' raw values.
            Dim accountEsc As String = accountText.Replace("'", "''")
            Dim macEsc As String = _mac.Replace("'", "''")

            ' === 9. 检查今天首次 ===
            Dim checkParams As New DictionaryCOM.DictionaryCOM()
            checkParams.Add("网卡地址", _mac, False)
            checkParams.Add("传入帐户", If(String.IsNullOrEmpty(accountText), "", accountText), False)
            ' Fetches only the newest accesslog row for this adapter and account, ordered by id
            ' descending. That single row decides whether today has already been logged.
            Dim accessList = _client.GetRecords("accesslog", checkParams, "id,访问时间", "id DESC", 1, 0, 1)
            Dim todayCount As Integer = 0
            If accessList IsNot Nothing Then
                todayCount = accessList.Count
            End If

            Dim isToday As Boolean = False
            Dim recordId As String = ""
            If todayCount > 0 Then
                Dim oneRecord As DictionaryCOM.DictionaryCOM = TryCast(accessList(0), DictionaryCOM.DictionaryCOM)
                If oneRecord IsNot Nothing Then
                    If oneRecord.Exists("id") Then
                        If oneRecord("id") IsNot Nothing Then recordId = oneRecord("id").ToString()
                    End If
                    If oneRecord.Exists("访问时间") Then
                        If oneRecord("访问时间") IsNot Nothing Then
                            Dim accessTime As DateTime
                            If DateTime.TryParse(oneRecord("访问时间").ToString(), accessTime) Then
                                ' The row counts as today only if its stored time parses and falls
                                ' on the local current date. An unparsable time counts as not
                                ' today, so a new row is inserted.
                                isToday = (accessTime.Date = Date.Today)
                            End If
                        End If
                    End If
                End If
            End If

            ' === 10. 组装访问日志，返回sql ===
            Dim accessSql As String = ""
            ' On a same-day visit the row's remarks are read again, the vote total is replaced or
            ' added, and one operation segment is appended.
            If isToday AndAlso Not String.IsNullOrEmpty(recordId) Then
                ' 今日重复访问：查询已有Remarks，更新票数和追加本次操作
                Dim selectParams As New DictionaryCOM.DictionaryCOM()
                selectParams.Add("id", recordId, False)
                Dim oldRecord As DictionaryCOM.DictionaryCOM = _client.GetRecord("accesslog", selectParams, "备注", 1)
                Dim oldRemarks As String = ""
                If oldRecord IsNot Nothing AndAlso oldRecord.Exists("备注") AndAlso oldRecord("备注") IsNot Nothing Then
                    oldRemarks = oldRecord("备注").ToString()
                End If
                If nums2 > 0 Then
                    If System.Text.RegularExpressions.Regex.IsMatch(oldRemarks, "累计票数：\d+") Then
                        ' Example: old remarks containing "累计票数：5" with nums2 8 become "累计票数：8".
                        ' Every matching occurrence is replaced.
                        oldRemarks = System.Text.RegularExpressions.Regex.Replace(oldRemarks, "累计票数：\d+", "累计票数：" & nums2.ToString())
                    Else
                        oldRemarks &= " 累计票数：" & nums2.ToString()
                    End If
                End If
                ' Each same-day call appends one segment, so a row gathers the day's operations.
                ' For example, tag 助手 and num 3 add "｜助手3 "; this path appends the segment even
                ' when num is 0.
                Dim accessLogAppend As String = oldRemarks & String.Format("｜{0}{1} ", votesTagResolved, num)

                Dim updateData As New DictionaryCOM.DictionaryCOM()
                updateData.Add("备注", accessLogAppend, False)
                Dim updateCond As New DictionaryCOM.DictionaryCOM()
                updateCond.Add("id", recordId, False)
                ' The update is sent through the client, and the returned UPDATE text only mirrors
                ' it for the caller.
                _client.UpdateRecord("accesslog", updateData, updateCond)

                accessSql = String.Format("UPDATE accesslog SET 备注 = '{0}' WHERE id = {1}",
                                          accessLogAppend.Replace("'", "''"), recordId)
            Else
                ' A new row gets the operation segment only when num is greater than 0.
                If num > 0 Then
                    remarksFinal &= String.Format("｜{0}{1} ", votesTagResolved, num)
                End If

                Dim logData As New DictionaryCOM.DictionaryCOM()
                logData.Add("网卡地址", _mac, False)
                logData.Add("传入帐户", If(String.IsNullOrEmpty(accountText), "", accountText), False)
                logData.Add("访问时间", DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"), False)
                logData.Add("备注", remarksFinal, False)
                _client.InsertRecord("accesslog", logData)

                ' The returned INSERT text repeats the inserted values, with single quotes
                ' doubled.
                accessSql = String.Format("INSERT INTO accesslog (网卡地址, 传入帐户, 访问时间, 备注) VALUES ('{0}', '{1}', '{2}', '{3}')",
                                          macEsc, accountEsc, DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"),
                                          remarksFinal.Replace("'", "''"))
            End If

            Return accessSql

        Catch ex As Exception
            _lastErrorMsg = "访问日志登记失败: " & ex.Message
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' 获取操作系统信息(版本号+位数)
    ''' 缓存复用，避免重复查询WMI
    ''' </summary>
    Private Function GetOsVersionInfo() As String
        ' Once a description has been built, every later call in the process returns it without
        ' querying WMI.
        If _osVersionCache IsNot Nothing Then Return _osVersionCache

        Try
            Using searcher As New System.Management.ManagementObjectSearcher("SELECT Caption, Version, OSArchitecture FROM Win32_OperatingSystem")
            Using results As System.Management.ManagementObjectCollection = searcher.Get()
            For Each os As System.Management.ManagementObject In results
                Dim caption As String = ""
                Dim version As String = ""
                Dim arch As String = ""
                If os("Caption") IsNot Nothing Then caption = os("Caption").ToString().Trim()
                If os("Version") IsNot Nothing Then version = os("Version").ToString().Trim()
                If os("OSArchitecture") IsNot Nothing Then arch = os("OSArchitecture").ToString().Trim()
                os.Dispose()

                ' 拼接: Caption（如 Microsoft Windows 10 专业版）+ 空格 + Version（如 10.0.19045）+ 空格 + OSArchitecture（如 64位）
                Dim sb As New StringBuilder()
                If Not String.IsNullOrEmpty(caption) Then sb.Append(caption)
                If Not String.IsNullOrEmpty(version) Then
                    If sb.Length > 0 Then sb.Append(" ")
                    sb.Append(version)
                End If
                If Not String.IsNullOrEmpty(arch) Then
                    If sb.Length > 0 Then sb.Append(" ")
                    sb.Append(arch)
                End If

                If sb.Length > 0 Then
                    _osVersionCache = sb.ToString()
                    Return _osVersionCache
                End If
            Next
            End Using
            End Using
        Catch ex As Exception
            DebugLog(String.Format("[GetOsVersionInfo] WMI查询失败: {0}", ex.Message))
        End Try

        ' 回退: 使用Environment.OSVersion
        Try
            ' The fallback is not cached, so the next call tries WMI again.
            Return "Windows " & System.Environment.OSVersion.Version.ToString()
        Catch ex As Exception
            DebugLog(String.Format("[GetOsVersionInfo] 回退失败: {0}", ex.Message))
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' 更新记录
    ''' </summary>
    Public Function UpdateRecord(table As String, data As DictionaryCOM.DictionaryCOM, conditions As DictionaryCOM.DictionaryCOM) As Integer Implements IApiHelper.UpdateRecord
        Try
            ' A failed license check returns 0, while an exception returns -1.
            If Not EnsureLicenseValid(True, _app) Then Return 0
            Return _client.UpdateRecord(table, data, conditions)
        Catch ex As Exception
            _lastErrorMsg = "更新失败: " & ex.Message
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' 删除记录
    ''' </summary>
    Public Function DeleteRecord(table As String, conditions As DictionaryCOM.DictionaryCOM) As Integer Implements IApiHelper.DeleteRecord
        Try
            ' Uses the same return convention as UpdateRecord: 0 when the license is refused, -1
            ' on an exception.
            If Not EnsureLicenseValid(True, _app) Then Return 0
            Return _client.DeleteRecord(table, conditions)
        Catch ex As Exception
            _lastErrorMsg = "删除失败: " & ex.Message
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' 执行SQL查询
    ''' </summary>
    Public Function QuerySql(sql As String, params As DictionaryCOM.DictionaryCOM) As ListCOM.ListCOM Implements IApiHelper.QuerySql
        Try
            ' A refused license returns a one-item list holding an _ERROR_ marker, while an
            ' exception returns an empty list, so callers can tell the two cases apart.
            If Not EnsureLicenseValid(True, _app) Then
                Dim errList = New ListCOM.ListCOM()
                errList.Add("_ERROR_:授权验证未通过")
                Return errList
            End If
            Return _client.ExecuteQuery(sql, params, 1)
        Catch ex As Exception
            _lastErrorMsg = "SQL查询失败: " & ex.Message
            Return New ListCOM.ListCOM()
        End Try
    End Function

    ''' <summary>
    ''' 执行带|分隔字符串的SQL查询
    ''' </summary>
    ''' <param name="sql">SQL语句</param>
    ''' <param name="strValues">|分隔的值字符串</param>
    ''' <returns>结果列表</returns>
    Public Function QuerySqlStrKeyValue(sql As String, Optional strValues As String = "") As ListCOM.ListCOM Implements IApiHelper.QuerySqlStrKeyValue
        Try
            If Not EnsureLicenseValid(True, _app) Then
                Dim errList = New ListCOM.ListCOM()
                errList.Add("_ERROR_:授权验证未通过")
                Return errList
            End If

            Dim params As New DictionaryCOM.DictionaryCOM()

            ' 解析参数值，使用p0, p1, p2...作为参数名
            If Not String.IsNullOrEmpty(strValues.Trim()) Then
                ' The separator is "|" if one appears anywhere, otherwise ",". Example: "a|b,c"
                ' gives p0="a" and p1="b,c", and "a, b" gives p0="a" and p1="b". Empty pieces are
                ' kept as empty parameters.
                Dim sep As String = If(strValues.Contains("|"), "|", ",")
                Dim values = strValues.Split(New String() {sep}, StringSplitOptions.None)
                For i = 0 To values.Length - 1
                    params.Add("p" & i, values(i).Trim(), False)
                Next
            End If

            Return _client.ExecuteQuery(sql, params, 1)
        Catch ex As Exception
            _lastErrorMsg = "查询失败: " & ex.Message
            Return New ListCOM.ListCOM()
        End Try
    End Function

    ''' <summary>
    ''' 执行SQL查询(无参数版本)
    ''' </summary>
    Public Function QuerySqlRaw(sql As String) As ListCOM.ListCOM Implements IApiHelper.QuerySqlRaw
        ' A refusal here returns an empty list rather than the _ERROR_ list that QuerySql returns.
        If Not EnsureLicenseValid(True, _app) Then Return New ListCOM.ListCOM()
        Dim emptyParams As New DictionaryCOM.DictionaryCOM()
        Return QuerySql(sql, emptyParams)
    End Function

    ''' <summary>
    ''' SQL构建器查询
    ''' </summary>
    ''' <param name="baseSql">基础SQL</param>
    ''' <param name="whereConditions">WHERE条件</param>
    ''' <param name="orderBy">排序字段</param>
    ''' <param name="limit">限制记录数</param>
    ''' <param name="offset">偏移量</param>
    ''' <param name="mode2">模糊匹配模式：1=精确匹配(=),2=包含匹配(%value%),3=末尾匹配(%value),4=开头匹配(value%),5=IN匹配,7=大于(&gt;),8=大于等于(&gt;=),9=小于(&lt;),10=小于等于(&lt;=),11=不等于(&lt;&gt;)</param>
    ''' <returns>结果列表</returns>
    Public Function QuerySqlBuilder(baseSql As String,
                                   Optional whereConditions As DictionaryCOM.DictionaryCOM = Nothing,
                                   Optional orderBy As String = "",
                                   Optional limit As Integer = 0,
                                   Optional offset As Integer = 0,
                                   Optional mode2 As Integer = 1) As ListCOM.ListCOM Implements IApiHelper.QuerySqlBuilder
        Try
            If Not EnsureLicenseValid(True, _app) Then
                Dim errList = New ListCOM.ListCOM()
                errList.Add("_ERROR_:授权验证未通过")
                Return errList
            End If

            ' 验证基础SQL
            If String.IsNullOrEmpty(baseSql.Trim()) Then
                _lastErrorMsg = "基础SQL不能为空"
                Return New ListCOM.ListCOM()
            End If

            ' 构建SQL语句
            Dim sqlBuilder As New System.Text.StringBuilder(baseSql.Trim())
            Dim params As New DictionaryCOM.DictionaryCOM()

            ' 添加WHERE条件
            If whereConditions IsNot Nothing AndAlso whereConditions.Count > 0 Then
                Dim whereClauses As New List(Of String)
                ' 使用ICollection接口访问Keys集合
                Dim keysCollection As ICollection = DirectCast(whereConditions.Keys(False), ICollection)
                Dim paramIndex As Integer = 0

                For Each key As String In keysCollection
                    Dim value = whereConditions(key)
                    ' Nothing values are skipped and do not use up a parameter number.
                    If value Is Nothing Then Continue For

                    ' paramIndex counts placeholders, not conditions, so names after an IN list
                    ' continue from the next free number.
                    Dim paramName As String = "p" & paramIndex
                    Dim paramValue As String = value.ToString()

                    ' mode2 applies to every condition alike. Any value outside the listed cases,
                    ' 6 included, falls back to "=".
                    Select Case mode2
                        Case 1 ' 精确匹配
                            whereClauses.Add(String.Format("{0} = ?", key))
                            params.Add(paramName, paramValue, False)
                            paramIndex += 1
                        Case 2 ' 包含匹配
                            whereClauses.Add(String.Format("{0} LIKE ?", key))
                            params.Add(paramName, "%" & paramValue & "%", False)
                            paramIndex += 1
                        Case 3 ' 末尾匹配
                            whereClauses.Add(String.Format("{0} LIKE ?", key))
                            params.Add(paramName, "%" & paramValue, False)
                            paramIndex += 1
                        Case 4 ' 开头匹配
                            whereClauses.Add(String.Format("{0} LIKE ?", key))
                            params.Add(paramName, paramValue & "%", False)
                            paramIndex += 1
                        Case 5 ' 等于任何一个 (IN)
                            ' Example: key k with the value "a, b,c" adds p0="a", p1="b", p2="c"
                            ' and the clause "k IN (?,?,?)".
                            Dim values = paramValue.Split(","c)
                            Dim placeholders As New List(Of String)
                            For i = 0 To values.Length - 1
                                Dim pName As String = "p" & paramIndex
                                params.Add(pName, values(i).Trim(), False)
                                placeholders.Add("?")
                                paramIndex += 1
                            Next
                            whereClauses.Add(String.Format("{0} IN ({1})", key, String.Join(",", placeholders)))
                        Case 7 ' 大于 (>)
                            whereClauses.Add(String.Format("{0} > ?", key))
                            params.Add(paramName, paramValue, False)
                            paramIndex += 1
                        Case 8 ' 大于等于 (>=)
                            whereClauses.Add(String.Format("{0} >= ?", key))
                            params.Add(paramName, paramValue, False)
                            paramIndex += 1
                        Case 9 ' 小于 (<)
                            whereClauses.Add(String.Format("{0} < ?", key))
                            params.Add(paramName, paramValue, False)
                            paramIndex += 1
                        Case 10 ' 小于等于 (<=)
                            whereClauses.Add(String.Format("{0} <= ?", key))
                            params.Add(paramName, paramValue, False)
                            paramIndex += 1
                        Case 11 ' 不等于 (<>)
                            whereClauses.Add(String.Format("{0} <> ?", key))
                            params.Add(paramName, paramValue, False)
                            paramIndex += 1
                        Case Else ' 默认使用精确匹配
                            whereClauses.Add(String.Format("{0} = ?", key))
                            params.Add(paramName, paramValue, False)
                            paramIndex += 1
                    End Select
                Next

                If whereClauses.Count > 0 Then
                    sqlBuilder.Append(" WHERE ")
                    ' Example: conditions a=1 and b=2 in mode 2 produce " WHERE a LIKE ? AND b
                    ' LIKE ?" with p0="%1%" and p1="%2%".
                    sqlBuilder.Append(String.Join(" AND ", whereClauses))
                End If
            End If

            ' 添加ORDER BY
            If Not String.IsNullOrEmpty(orderBy.Trim()) Then
                sqlBuilder.Append(" ORDER BY ")
                sqlBuilder.Append(orderBy.Trim())
            End If

            ' 添加LIMIT
            If limit > 0 Then
                ' The offset is written first, so limit 10 with offset 20 gives " LIMIT 20, 10",
                ' and offset 0 gives " LIMIT 10". A limit of 0 or less adds nothing.
                If offset > 0 Then
                    sqlBuilder.Append(String.Format(" LIMIT {0}, {1}", offset, limit))
                Else
                    sqlBuilder.Append(String.Format(" LIMIT {0}", limit))
                End If
            End If

            ' 执行查询
            Dim sql As String = sqlBuilder.ToString()
            DebugLog(String.Format("QuerySqlBuilder 组装SQL: {0}", sql))

            Return _client.ExecuteQuery(sql, params, 1)
        Catch ex As Exception
            _lastErrorMsg = "SQL构建器查询失败: " & ex.Message
            Return New ListCOM.ListCOM()
        End Try
    End Function

    ''' <summary>
    ''' 执行SQL语句
    ''' </summary>
    Public Function ExecuteNonQuery(sql As String) As Integer Implements IApiHelper.ExecuteNonQuery
        Try
            If Not EnsureLicenseValid(True, _app) Then
                _lastErrorMsg = "授权验证未通过"
                ' -2 marks a refused license and -1 an exception.
                Return -2
            End If
            Dim params As New DictionaryCOM.DictionaryCOM()
            Return _client.ExecuteNonQuery(sql, params)
        Catch ex As Exception
            _lastErrorMsg = "执行失败: " & ex.Message
            Return -1
        End Try
    End Function

#Region "保留方法"
    ''' <summary>
    ''' 状态码-消息文本拆分
    ''' </summary>
    Private Function ParseLogicResponse(rawText As String, includeDetail As Boolean) As DictionaryCOM.DictionaryCOM
        Dim result As New DictionaryCOM.DictionaryCOM()
        Dim detail As New DictionaryCOM.DictionaryCOM()

        ' The text is split at the first space only. "3.2 X 正常" gives code "3.2" and msg "X 正常";
        ' with no space, code and msg are both the whole text.
        Dim parts = rawText.Split(New Char() {" "c}, 2)
        Dim code As String = parts(0).Trim()
        Dim msg As String = If(parts.Length > 1, parts(1).Trim(), rawText)
        ' The result is valid only if msg contains a space followed by 正常. A msg of just "正常" has
        ' no leading space after Trim, so it counts as an error.
        Dim status As String = If(msg.Contains(" 正常"), "ok", "error")

        result.Add("code", code, False)
        result.Add("status", status, False)
        result.Add("msg", msg, False)
        result.Add("is_valid", status = "ok", False)
        result.Add("raw_response", rawText, False)

        If includeDetail Then
            detail.Add("local_mac", _mac, False)
            detail.Add("local_computer", Environment.MachineName, False)
            detail.Add("local_user", Environment.UserName, False)
            detail.Add("app_name", _app, False)
            detail.Add("check_time", Now.ToString("yyyy-MM-dd HH:mm:ss"), False)

            ' Extra detail depends on the code: 2.2 adds the used votes and a limit of 200, 2.3
            ' and 2.4 the first trial date, 3.2 the contract expiry, and 4.6 and 4.8 the contract
            ' account. Any other code gets only the local fields.
            Select Case code
                Case "2.2"
                    detail.Add("trial_votes_used", GetTrialVotes(), False)
                    detail.Add("trial_votes_limit", "200", False)
                Case "2.3", "2.4"
                    Dim trialInfo As DictionaryCOM.DictionaryCOM = GetTrialDetail()
                    If trialInfo.Exists("first_date") Then detail.Add("trial_start", trialInfo("first_date"), False)
                Case "3.2"
                    Dim contractInfo As DictionaryCOM.DictionaryCOM = GetContractInfo()
                    If contractInfo.Exists("exp_date") Then detail.Add("contract_expire", contractInfo("exp_date"), False)
                Case "4.6", "4.8"
                    Dim contractAccount As String = GetAccountInfo()
                    detail.Add("contract_account", contractAccount, False)
            End Select

            result.Add("detail", detail, False)
        End If

        Return result
    End Function

    Private Function GetTrialVotes() As String
        Try
            Dim params As New DictionaryCOM.DictionaryCOM()
            params.Add("网卡地址", _mac, False)
            ' Sums a column of write_checking for this adapter. Any failure, or a reply without
            ' votes, yields "0".
            Dim resp = _client.GetRecord("write_checking", params, "SUM(电脑用户名) as votes", 1)
            If resp.Exists("votes") Then Return resp("votes").ToString()
        Catch ex As Exception
            DebugLog(String.Format("[Phase2a-Catch] {0}: {1}", ex.GetType().Name, ex.Message))
        End Try
        Return "0"
    End Function

    Private Function GetTrialDetail() As DictionaryCOM.DictionaryCOM
        Try
            Dim params As New DictionaryCOM.DictionaryCOM()
            params.Add("网卡地址", _mac, False)
            ' Returns the earliest submission date for this adapter as first_date, or an empty
            ' dictionary on failure.
            Return _client.GetRecord("write_checking", params, "MIN(提交日期) as first_date", 1)
        Catch ex As Exception
            DebugLog(String.Format("[Phase2a-Catch] {0}: {1}", ex.GetType().Name, ex.Message))
        End Try
        Return New DictionaryCOM.DictionaryCOM()
    End Function

    Private Function GetContractInfo() As DictionaryCOM.DictionaryCOM
        Try
            Dim params As New DictionaryCOM.DictionaryCOM()
            params.Add("网卡地址", _mac, False)
            ' Two lookups: the adapter's contract account from mac, then the earliest 有效期 for that
            ' account from contract, returned as exp_date.
            Dim macResp As DictionaryCOM.DictionaryCOM = _client.GetRecord("mac", params, "签约帐户", 1)
            If macResp.Exists("签约帐户") Then
                Dim contractAccount As String = macResp("签约帐户").ToString()
                Dim contractParams As New DictionaryCOM.DictionaryCOM()
                contractParams.Add("签约帐户", contractAccount, False)
                Return _client.GetRecord("contract", contractParams, "MIN(有效期) as exp_date", 1)
            End If
        Catch ex As Exception
            DebugLog(String.Format("[Phase2a-Catch] {0}: {1}", ex.GetType().Name, ex.Message))
        End Try
        Return New DictionaryCOM.DictionaryCOM()
    End Function

    Private Function GetAccountInfo() As String
        Try
            Dim params As New DictionaryCOM.DictionaryCOM()
            params.Add("网卡地址", _mac, False)
            Dim resp = _client.GetRecord("mac", params, "签约帐户", 1)
            If resp.Exists("签约帐户") Then
                Return resp("签约帐户").ToString()
            End If
        Catch ex As Exception
            DebugLog(String.Format("[Phase2a-Catch] {0}: {1}", ex.GetType().Name, ex.Message))
        End Try
        Return ""
    End Function
#End Region

    ''' <summary>
    ''' 获取MAC地址
    ''' </summary>
    Public Function GetMacAddress() As String Implements IApiHelper.GetMacAddress
        Try
            Dim objWMI As New ManagementClass("Win32_NetworkAdapterConfiguration")
            Dim objMOC As ManagementObjectCollection = objWMI.GetInstances()
            For Each objMO As ManagementObject In objMOC
                ' Returns the address of the first IP-enabled adapter in WMI order. With none, or
                ' on an error, a fixed fallback address is returned, and it still becomes part of
                ' every cache key.
                If CBool(objMO("IPEnabled")) Then
                    Return objMO("MacAddress").ToString()
                End If
            Next
            Return "00:00:00:00:00:00"
        Catch ex As Exception
            DebugLog(String.Format("[Phase2a-Catch] {0}: {1}", ex.GetType().Name, ex.Message))
            Return "00:00:00:00:00:00"
        End Try
    End Function

    ''' <summary>
    ''' 解密并缓存字符串值
    ''' </summary>
    Private Function DecryptAndCache(encryptedData As String, cacheKey As String) As String
        Try
            ' The adapter address is the decryption key, so values decrypt only on the machine
            ' whose address they were prepared for.
            Dim decrypted As String = DecryptFromPhp(encryptedData, _mac)

            SyncLock _cacheLock
                If _validationCache.ContainsKey(_currentCacheKey) Then
                    Dim context = _validationCache(_currentCacheKey)
                    ' The value is cached only if the current key already has a context; otherwise
                    ' it is returned without caching.
                    context.Params.Add(cacheKey, decrypted, False)
                End If
            End SyncLock

            Return decrypted
        Catch ex As Exception
            DebugLog(String.Format("[DecryptAndCache] 解密失败: {0}", ex.Message))
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' 解密PHP发送的数据 - 自适应 AES 或传统 XOR
    ''' </summary>
    Private Function DecryptFromPhp(encryptedBase64 As String, key As String) As String
        ' AES is tried first. An empty result, from a bad format, padding or key, falls back to
        ' the XOR scheme, and so does a value that really decrypts to "".
        Dim aesResult = TryDecryptAes(encryptedBase64, key)
        If Not String.IsNullOrEmpty(aesResult) Then
            Return aesResult
        End If
        Return DecryptLegacyXor(encryptedBase64, key)
    End Function

End Class
End Namespace
