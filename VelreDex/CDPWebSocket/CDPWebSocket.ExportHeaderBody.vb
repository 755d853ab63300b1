' Reads a customs-declaration page in the browser through this class's form and table serializers
' and hands the data to callers in two shapes. swGetHeader and swGetBody return dictionaries and
' keep them in _dicHeaders and _dicBody for later cached calls, while swGetHeaderJson and
' swGetBodyJson build one JSON string from the same sections. Each function checks the license
' first and returns an error status on failure, then switches into the visible named iframe so
' later selectors resolve inside it. Each section is read in its own Try block, so a missing form
' or table leaves that section empty or absent instead of aborting the export. swFlattenHeaderJson
' takes header JSON shaped like swGetHeaderJson's output and merges its sections into one flat
' object, also reading some values from the live page.
Imports System.Net.WebSockets
Imports System.Windows.Forms
Imports Newtonsoft.Json.Linq
Imports System.Net.Http

Namespace CDPWebSocket
    Partial Public Class CDPWebSocket
        ' 主程序共用变量

#Region "x9_导出数据"

        ''' <summary>一次性获取整单表头数据字典。每项单独 Try-Catch，缓存到 _dicHeaders，返回 DictionaryCOM。</summary>
        ''' <param name="appName">应用名，用于授权校验</param>
        ''' <param name="fieldList">字段白名单或 "NOT|黑名单"</param>
        ''' <param name="cache">True 则返回缓存，False 则重新获取</param>
        ''' <param name="TransIE">是否按需转换表头字段名（经 SwNeedIETransform 判断）</param>
        ''' <returns>DictionaryCOM，含表头、表头clean、status、价格说明、业务事项、特殊业务、集装箱、随附单据、随附单证、检验检疫、其他包装</returns>
        ''' <remarks>缓存于 _dicHeaders。用法：Set dic = mCDP.swGetHeader("sw")</remarks>
        Public Function swGetHeader(Optional ByVal appName As String = "", Optional ByVal fieldList As String = "", Optional ByVal cache As Boolean = False, Optional ByVal TransIE As Boolean = False, Optional ByVal targetIE As String = "") As DictionaryCOM.DictionaryCOM Implements ICDPWebSocket.swGetHeader
            ' The license check runs before the cache lookup, so even a cached dictionary is
            ' handed only to a caller that passes it; on failure the result is a new dictionary
            ' whose only key is "status".
            If mApi.CheckLicenseFast(appName, 0, 0, False, True) = False Then
                Dim dicErr As New DictionaryCOM.DictionaryCOM
                dicErr.Add("status", "error:授权验证未通过（本功能需授权使用，请联系软件提供方获取授权后重试）", False)
                Return dicErr
            End If

            ' With cache True and an earlier result, the stored dictionary is returned without
            ' reading the page, so it can be stale if the form changed since. Otherwise the cache
            ' is reset and holds an empty dictionary until the finished one is assigned at the
            ' end.
            If cache AndAlso _dicHeaders IsNot Nothing Then
                Return _dicHeaders
            Else
                _dicHeaders = New DictionaryCOM.DictionaryCOM()
            End If

            Dim dic As New DictionaryCOM.DictionaryCOM()
            Dim str_表头clean As String = ""

            ' 先组清洁版表头json
            Dim str_表头 As String = ""
            Dim str_price As String = ""
            Dim str_title As String = ""

            ' A failed frame switch is ignored, and serialization then runs in whatever context is
            ' current. The selector matches an iframe with a name attribute whose style text does
            ' not contain "display: none;".
            Try
                ' 切换至表单所在iframe，节省耗时
                SwitchToFrame(False, "iframe[name]:not([style*=""display: none;""])", Nothing)
            Catch ex1 As Exception
            End Try

            ' If the header form cannot be serialized, the header becomes an empty string, which
            ' later makes status "" instead of "ok".
            Try
                ' 改进.严格锁定表头form，避开右侧form
                str_表头 = SerializeForm(SW_TRV_FORM_SEL, "", fieldList, True, True, 0F, "")
            Catch ex2 As Exception
                str_表头 = ""
            End Try
            ' SwNeedIETransform decides from the header text and the TransIE and targetIE
            ' arguments whether to convert; if the conversion throws, the untransformed header is
            ' kept.
            If SwNeedIETransform(str_表头, TransIE, targetIE) Then
                ' 主动IE转换：将表头从IE字段名转为SWDec字段名
                Try
                    str_表头 = TransformDeclarationJson(str_表头, "auto")
                Catch : End Try
            End If

            Try
                dic.Add("表头", str_表头, False)
            Catch : End Try

            ' 在内存中先准备好表头clean，然后同时赋值给变量和字典
            Try
                ' The clean copy sets these ten paths to empty strings and leaves every other
                ' field as read; the raw text under 表头 is not changed.
                Dim ClearFields As String = ".cusDecStatusName,.cusDecStatus,.spDecSeqNo,.cusCiqNo,.preEntryId,.entryId,.dDate,.iEDate,.contaCount,.attaDocuCdstr"

                str_表头clean = mJson.SetJsonValues(str_表头, ClearFields, "", True, True, 0)
                dic.Add("表头clean", str_表头clean, False)
            Catch : End Try

            Try
                ' status depends only on the header form: "ok" when it produced non-empty text, ""
                ' otherwise. Failures in the sections below do not change it.
                If String.IsNullOrEmpty(str_表头) Then
                    dic.Add("status", "", False)
                Else
                    dic.Add("status", "ok", False)
                End If
            Catch : End Try

            ' Each remaining section follows the same pattern: the serialized text on success, or
            ' an empty string under the same key when serialization throws, so the key is present
            ' even when the element is missing.
            Try
                str_price = SerializeForm("#promiseItem_form", "", "", True, True, 0F, "")
                dic.Add("价格说明", str_price, False)
            Catch
                dic.Add("价格说明", "", False)
            End Try ' 取价格说明返回文本型JSON

            Try
                str_title = SerializeForm("#cusRemark_form", "", "", True, True, 0F, "")
                dic.Add("业务事项", str_title, False)
            Catch
                dic.Add("业务事项", "", False)
            End Try ' 业务事项表单

            Try
                ' Here 特殊业务 is the whole #specDeclFlagDiv serialized as a form, whereas
                ' swGetHeaderJson reads only the #specDeclFlagInput element; swFlattenHeaderJson
                ' later replaces the flag names inside this text with readable labels.
                str_title = SerializeForm("#specDeclFlagDiv", "", "", True, True, 0F, "")
                dic.Add("特殊业务", str_title, False)
            Catch
                dic.Add("特殊业务", "", False)
            End Try ' 特殊业务表单

            ' The five detail tables use identical SerializeTable arguments and differ only in
            ' selector; downstream code compares their results with "[]" to detect an empty table.
            Try
                str_title = SerializeTable("#decContainerTable", "", "body", "", False, "alldata", 1, 0F, "", "", "", "")
                dic.Add("集装箱", str_title, False)
            Catch
                dic.Add("集装箱", "", False)
            End Try ' 取集装箱

            Try
                str_title = SerializeTable("#decDocTable", "", "body", "", False, "alldata", 1, 0F, "", "", "", "")
                dic.Add("随附单据", str_title, False)
            Catch
                dic.Add("随附单据", "", False)
            End Try ' 取随附单据

            Try
                str_title = SerializeTable("#decLicenseTable", "", "body", "", False, "alldata", 1, 0F, "", "", "", "")
                dic.Add("随附单证", str_title, False)
            Catch
                dic.Add("随附单证", "", False)
            End Try ' 取业务单证

            Try
                str_title = SerializeTable("#docReqTable", "", "body", "", False, "alldata", 1, 0F, "", "", "", "")
                dic.Add("检验检疫", str_title, False)
            Catch
                dic.Add("检验检疫", "", False)
            End Try ' 取检验检疫

            Try
                str_title = SerializeTable("#decPackageTable", "", "body", "", False, "alldata", 1, 0F, "", "", "", "")
                dic.Add("其他包装", str_title, False)
            Catch
                dic.Add("其他包装", "", False)
            End Try ' 取其他包装

            ' The cache now points at the same object that is returned, so a caller that changes
            ' the returned dictionary also changes what later calls with cache True receive.
            _dicHeaders = dic

            Return dic
        End Function

        ''' <summary>
        ''' 获取表头所有信息，组织成一个大json字符串返回
        ''' </summary>
        ''' <param name="appName">应用名，用于授权校验</param>
        ''' <returns>包含表头各项数据的JSON字符串，授权失败时返回error json</returns>
        Public Function swGetHeaderJson(Optional ByVal appName As String = "", Optional ByVal fieldList As String = "", Optional ByVal TransIE As Boolean = False, Optional ByVal targetIE As String = "") As String Implements ICDPWebSocket.swGetHeaderJson
            ' 授权校验
            If mApi.CheckLicenseFast(appName, 0, 0, False, True) = False Then
                ' On failure only a JSON literal with a status key comes back. This function keeps
                ' no cache, so each call reads the page again.
                Return "{""status"":""error:授权验证未通过（本功能需授权使用，请联系软件提供方获取授权后重试）""}"
            End If
            ' re_value is grown by successive mJson.Set_ calls, each returning the updated JSON
            ' text, so a failed step leaves the earlier keys in place.
            Dim re_value As String = ""
            Dim str_表头 As String = ""
            Dim value As String = ""

            Try
                ' 切换至表单所在iframe，节省耗时
                SwitchToFrame(False, "iframe[name]:not([style*=""display: none;""])", Nothing)
            Catch
            End Try

            Try
                ' 改进.严格锁定表头form，避开右侧form
                str_表头 = SerializeForm(SW_TRV_FORM_SEL, "", fieldList, True, True, 0F, "")
            Catch
                str_表头 = ""
            End Try
            If SwNeedIETransform(str_表头, TransIE, targetIE) Then
                Try
                    str_表头 = TransformDeclarationJson(str_表头, "auto")
                Catch
                End Try
            End If

            Try
                ' If writing the header fails, re_value falls back to "{}" so the later Set_ calls
                ' still have an object to extend.
                re_value = mJson.Set_(re_value, ".表头", str_表头, True, True, 0)
            Catch
                re_value = "{}"
            End Try

            Try
                If String.IsNullOrEmpty(str_表头) Then
                    re_value = mJson.Set_(re_value, ".status", "", True, True, 0)
                Else
                    re_value = mJson.Set_(re_value, ".status", "ok", True, True, 0)
                End If
            Catch
            End Try

            Try
                ' 取价格说明返回文本型JSON
                value = SerializeForm("#promiseItem_form", "", "", True, True, 0F, "")

                re_value = mJson.Set_(re_value, ".价格说明", value, True, True, 0)
            Catch
            End Try
            Try
                ' 业务事项表单
                value = SerializeForm("#cusRemark_form", "", "", True, True, 0F, "")

                re_value = mJson.Set_(re_value, ".业务事项", value, True, True, 0)
            Catch
            End Try
            ' Unlike swGetHeader, 特殊业务 here is taken from the #specDeclFlagInput element rather
            ' than from the whole flag div.
            Try
                ' 特殊业务
                value = FE("#specDeclFlagInput", "", 0, 1, 2, "", 0F, 0, "and或or", "", "")(False)

                re_value = mJson.Set_(re_value, ".特殊业务", value, True, True, 0)
            Catch
            End Try
            Try
                ' 集装箱
                value = SerializeTable("#decContainerTable", "", "body", "", False, "alldata", 1, 0F, "", "", "", "")

                re_value = mJson.Set_(re_value, ".集装箱", value, True, True, 0)
            Catch
            End Try

            Try
                ' 随附单据
                value = SerializeTable("#decDocTable", "", "body", "", False, "alldata", 1, 0F, "", "", "", "")

                re_value = mJson.Set_(re_value, ".随附单据", value, True, True, 0)
            Catch
            End Try

            Try
                ' 业务单证
                value = SerializeTable("#decLicenseTable", "", "body", "", False, "alldata", 1, 0F, "", "", "", "")

                re_value = mJson.Set_(re_value, ".随附单证", value, True, True, 0)
            Catch
            End Try

            Try
                ' 取检验检疫
                value = SerializeTable("#docReqTable", "", "body", "", False, "alldata", 1, 0F, "", "", "", "")

                re_value = mJson.Set_(re_value, ".检验检疫", value, True, True, 0)
            Catch
            End Try

            Try
                ' 取其他包装
                value = SerializeTable("#decPackageTable", "", "body", "", False, "alldata", 1, 0F, "", "", "", "")

                re_value = mJson.Set_(re_value, ".其他包装", value, True, True, 0)
            Catch
            End Try

            ' The goods table is read once and reused for the item count and currency below;
            ' unlike the other reads, this read and the array parse are not inside a Try.
            Dim str_body As String = SerializeTable(SW_TRV_TABLE_SEL, "", "body", "", False, "alldata", 1, 0F, "", "", "", "")
            Dim jarr As JsonCOM.JsonArray = mJson.GetJsonArray(str_body, "$")

            Try
                ' The item count is the array length, written inside 表头 so it sits beside the
                ' header fields; for example, three body rows give "3".
                re_value = mJson.Set_(re_value, ".表头.商品项数", jarr.Count.ToString, True, True, 0)
            Catch
            End Try

            Try
                ' 取商品总价
                value = FE("#totalPrice", "", 0, 1, 2, "", 0F, 0, "and或or", "", "")(False)
                re_value = mJson.Set_(re_value, ".表头.商品总价", value, True, True, 0)
            Catch
            End Try
            Try
                ' 取商品币制
                value = CStr(jarr.GetValueAny("[0].tradeCurrName")) '↓－>转jarr，字段名用jarr内的本格式（而非IE格式）！－↓
                re_value = mJson.Set_(re_value, ".表头.商品币制", value, True, True, 0)
            Catch
            End Try

            Try
                ' 在内存中先准备好表头clean
                Dim ClearFields As String = ".cusDecStatusName,.cusDecStatus,.spDecSeqNo,.cusCiqNo,.preEntryId,.entryId,.dDate,.iEDate,.contaCount,.attaDocuCdstr"
                ' The clean header is built last, from the 表头 already in re_value, so it carries
                ' 商品项数, 商品总价 and 商品币制. swGetHeader's 表头clean is taken from the raw form only and
                ' lacks them.
                Dim ValClean As String = mJson.SetJsonValues(mJson.GetJsonValue(re_value, "表头"), ClearFields, "", True, True, 0)
                re_value = mJson.Set_(re_value, ".表头clean", ValClean, True, True, 0)
            Catch
            End Try

            Return re_value
        End Function

        ''' <summary>
        ''' 将已有的表头json转换为平面json范围，包含增加的字段   //2026-1联动新增：特殊业务标记，随附单证合档单编号（仅输出档号不为空的行）   【向后拼接追加】
        ''' </summary>
        Public Function swFlattenHeaderJson(ByVal jsonHeaderS As String) As String Implements ICDPWebSocket.swFlattenHeaderJson
            ' Everything is written into one header object: the 表头 section first, then the other
            ' sections and the page values are merged or set into it.
            Dim str_表头 As String = ""
            Dim value As String = ""
            Dim readInputValue As Func(Of String, String)

            Try
                ' If the input has no readable 表头, the work starts from "{}" so the remaining
                ' merges still produce an object.
                str_表头 = mJson.Get_(jsonHeaderS, "表头") ' 从入参源数据中取表头
            Catch
                str_表头 = "{}"
            End Try

            Try
                value = mJson.Get_(jsonHeaderS, "价格说明") ' 取价格说明返回文本型JSON
                ' The price-description form fields are merged into the top level of the header
                ' object rather than nested under their own key.
                str_表头 = mJson.MergeJson(str_表头, value, "")
            Catch
            End Try

            Try
                ' Try.获取特殊业务选择标记
                Dim value_div As String = mJson.Get_(jsonHeaderS, "特殊业务") ' 取特殊业务返回文本型JSON
                ' The two comma lists are paired by position, eight names to eight labels, so the
                ' Nth name is replaced by the Nth label; for example, specPassFlag1 becomes 直通放行.
                ' The replaced text is then stored under specDeclFlagDiv.
                Dim specName As String = "specDeclFlag1,specDeclFlag2,specDeclFlag3,specDeclFlag4,specPassFlag1,specPassFlag2,specPassFlag3,specPassFlag4"
                Dim specDesc As String = "国际赛事,特殊进出军工物资,国际援助物资,国际会议,直通放行,绿色通道(取消),外交礼遇,转关"
                value_div = mStr.ReplaceBatch(value_div, specName, specDesc, 0)
                str_表头 = mJson.Set_(str_表头, ".specDeclFlagDiv", value_div, True, True, 0)
            Catch
            End Try

            ' INPUT_ reads the live page, not jsonHeaderS. The values set through readInputValue reflect the
            ' page at call time, even when jsonHeaderS came from a cached dictionary.
            readInputValue = AddressOf INPUT_
            ' Both reads share one Try, so if the first selector throws, cusRemark4 is not written
            ' either. The first selector picks an input that has a following sibling span
            ' containing the text 税单无纸化.
            Try
                str_表头 = mJson.Set_(str_表头, ".税单无纸化", readInputValue("input:has(~span:contains('税单无纸化'))"), True, True, 0)
                str_表头 = mJson.Set_(str_表头, ".cusRemark4", readInputValue("#cusRemark4"), True, True, 0)
            Catch
            End Try

            Try
                Dim value_remark As String = mJson.Get_(jsonHeaderS, "业务事项") ' 业务事项表单
                ' The remark form is merged after the page reads, into the same top level as the
                ' price fields.
                str_表头 = mJson.MergeJson(str_表头, value_remark, "")
            Catch
            End Try

            Try
                Dim preDecUserListVal As String = ""
                ' When EmbedPageValue is set it takes precedence over reading the element, and if
                ' it throws the value stays empty. The value is written only if it is non-empty
                ' and its trimmed form is not "[]", "[ ]" or blank. For example, "  " trims to ""
                ' and is skipped. The untrimmed text is what gets stored.
                If EmbedPageValue IsNot Nothing Then
                    Try
                        preDecUserListVal = EmbedPageValue("#preDecUserList")
                    Catch
                    End Try
                Else
                    Dim ePre As IWebElement = FE("#preDecUserList", "", 0, 1, 2, "", 0F, 0, "and或or", "", "")
                    If ePre IsNot Nothing Then preDecUserListVal = Convert.ToString(ePre.GetAttribute("value"))
                End If
                If Not String.IsNullOrEmpty(preDecUserListVal) Then
                    Dim preTrim As String = preDecUserListVal.Trim()
                    If preTrim <> "[]" AndAlso preTrim <> "[ ]" AndAlso preTrim <> "" Then
                        str_表头 = mJson.Set_(str_表头, ".preDecUserList", preDecUserListVal, True, True, 0)
                    End If
                End If
            Catch ex_preDecUser As Exception
                ' Unlike the other steps, a failure here is logged rather than silently ignored.
                DebugLog($"[WARN:swFlattenHeaderJson] preDecUserList提取异常: {ex_preDecUser.Message}")
            End Try

            Try

                ' 2026-1联动新增：特殊业务标记，随附单证合档单编号（仅输出档号不为空的行）
                Dim attFormCodeStr As String = ""
                ' Only acmpFormCode and acmpFormNo are kept from each 随附单证 row. When any rows
                ' remain, their joined text is wrapped as 随附单证【…】 followed by two spaces.
                Dim filter_随附单证 As String = mJson.FilterJsonFields(mJson.Get_(jsonHeaderS, "随附单证"), "acmpFormCode|acmpFormNo", False)
                If Not String.IsNullOrEmpty(filter_随附单证) AndAlso filter_随附单证 <> "[]" Then
                    attFormCodeStr = "随附单证【" & mJson.JsonToString(filter_随附单证, "", " / ", "：") & "】  "
                End If

                ' 2026-2联动新增：随附单据，分组筛选指定字段 只取 单证类 补齐后追加档号到 attaDocuCdstr
                Dim fields As String = "attTypeCodeName|entOrigFileName|attEdocNo|attEdocId|cusCiqNo|attSeqNo|attTypeCode"
                ' Seven fields are kept from each 随附单据 row, and Data_单证类列表拼接格式字符串 formats them.
                ' Its text is appended after the 随附单证 part, so the documents part always comes
                ' first.
                Dim docTypeFilter As String = mJson.FilterJsonFields(mJson.Get_(jsonHeaderS, "随附单据"), fields, False)
                If Not String.IsNullOrEmpty(docTypeFilter) AndAlso docTypeFilter <> "[]" Then
                    Dim re As String = Data_单证类列表拼接格式字符串(mJson.JsonToArrayCOM(docTypeFilter, ""), "随附单据", 1, 0)
                    attFormCodeStr += re
                End If

                ' attaDocuCdstr is written even when both parts are empty, so any attaDocuCdstr
                ' value that came in through the merged sections is replaced by "".
                str_表头 = mJson.Set_(str_表头, ".attaDocuCdstr", attFormCodeStr, True, True, 0)
            Catch
            End Try

            Try
                ' 2026-2联动新增：集装箱中集装箱编号containerNo，否则就没地方放了
                Dim json_集装箱 As String = mJson.Get_(jsonHeaderS, "集装箱")
                If Not String.IsNullOrEmpty(json_集装箱) AndAlso json_集装箱 <> "[]" Then
                    Dim sLength As Integer = 0
                    Dim lLength As Integer = 0
                    ' Both counts come from CalculateJson over containerMdCodeName, one with the
                    ' full-width （S） marker and one with （L）. The results go through CInt, so a
                    ' non-numeric result throws, and the Try then skips the containerNo entry.
                    sLength = CInt(mJson.CalculateJson(json_集装箱, "$[*]", "", 6, "containerMdCodeName", "（S）", 2))
                    lLength = CInt(mJson.CalculateJson(json_集装箱, "$[*]", "", 6, "containerMdCodeName", "（L）", 2))

                    Dim str_集装箱 As String = mJson.JsonToString(json_集装箱, "containerNo,containerMdCodeName", ";", ",")

                    ' Large containers are listed before small ones; for example, 1 large and 2
                    ' small give "1大2小 " followed by the joined container numbers and types.
                    Dim containerNoStr As String = $"{lLength}大{sLength}小 {str_集装箱}"
                    str_表头 = mJson.Set_(str_表头, ".containerNo", containerNoStr, True, True, 0)
                End If
            Catch
            End Try

            Try
                ' billTypeName is set from the page only when the path already exists in the
                ' object, while relmanNo and totalPrice are set from the page unconditionally. All
                ' three reads share one Try, so a failure skips the ones after it.
                If mJson.ExistsPath(str_表头, ".billTypeName") Then str_表头 = mJson.Set_(str_表头, ".billTypeName", readInputValue("#billTypeName"), True, True, 0) '此行用于海关直购
                str_表头 = mJson.Set_(str_表头, ".relmanNo", readInputValue("#relmanNo"), True, True, 0)
                str_表头 = mJson.Set_(str_表头, ".totalPrice", readInputValue("#totalPrice"), True, True, 0)
            Catch
            End Try

            Try
                ' 获取表体
                Dim json_body As String = ""
                ' EmbedPageTable, when set, receives the field list directly; otherwise the body
                ' table is serialized with the same two fields, gName and tradeCurrName. If
                ' EmbedPageTable throws, json_body stays "".
                If EmbedPageTable IsNot Nothing Then
                    Try
                        json_body = EmbedPageTable("gName,tradeCurrName")
                    Catch
                    End Try
                Else
                    json_body = SerializeTable(SW_TRV_TABLE_SEL, "", "body", "gName,tradeCurrName", False, "alldata", 1, 0F, "", "", "", "")
                End If
                Dim clist As ListCOM.ListCOM = mJson.GetJsonValuePure(json_body, "$", "gName", True)
                ' Goods names from all rows are joined with "、" into a single gName value, and the
                ' item count and currency follow from the same body data.
                str_表头 = mJson.Set_(str_表头, ".gName", clist.ToString("、", 2), True, True, 0)
                str_表头 = mJson.Set_(str_表头, ".商品项数", CStr(mJson.ArrayLength(json_body, "", False, "")), True, True, 0)
                str_表头 = mJson.Set_(str_表头, ".币制", mJson.GetJsonValueString(json_body, "$[0].tradeCurrName"), True, True, 0)
            Catch
            End Try


            ' The return value is a single object as text. The container and attached-document
            ' arrays do not appear as arrays, only as the derived strings set above.
            Return str_表头
        End Function

        ''' <summary>一次性获取整单表体数据并结构化缓存 [统筹函数] 缓存于 _dicBody，返回 DictionaryCOM。</summary>
        ''' <param name="appName">应用名，用于授权校验</param>
        Public Function swGetBody(Optional ByVal appName As String = "", Optional ByVal fieldList As String = "", Optional ByVal cache As Boolean = False, Optional ByVal TransIE As Boolean = False, Optional ByVal No2 As Integer = 1, Optional ByVal No2_所有行1选中行2 As String = "", Optional ByVal targetIE As String = "") As DictionaryCOM.DictionaryCOM Implements ICDPWebSocket.swGetBody
            ' Same license gate as swGetHeader: a failure returns a dictionary whose only key is
            ' "status".
            If mApi.CheckLicenseFast(appName, 0, 0, False, True) = False Then
                Dim dicErr As New DictionaryCOM.DictionaryCOM
                dicErr.Add("status", "error:授权验证未通过（本功能需授权使用，请联系软件提供方获取授权后重试）", False)
                Return dicErr
            End If


            ' With cache True and an earlier result, this call's fieldList, No2, TransIE and
            ' targetIE have no effect, because the stored dictionary is returned as-is.
            If cache AndAlso _dicBody IsNot Nothing Then
                Return _dicBody
            Else
                _dicBody = New DictionaryCOM.DictionaryCOM()
            End If


            Dim dic As New DictionaryCOM.DictionaryCOM()
            Dim OneLine As String = ""

            Try
                ' 切换至表单所在iframe，节省耗时
                SwitchToFrame(False, "iframe[name]:not([style*=""display: none;""])", Nothing)
            Catch
            End Try

            Try
                ' No2 is passed where the other table reads pass 1, and fieldList limits the
                ' serialized body fields.
                OneLine = SerializeTable(SW_TRV_TABLE_SEL, "", "body", fieldList, False, "alldata", No2, 0F, "", "", "", "")
            Catch
                OneLine = ""
            End Try
            If SwNeedIETransform(OneLine, TransIE, targetIE) Then
                Try
                    OneLine = TransformDeclarationJson(OneLine, "auto")
                Catch : End Try
            End If

            Try
                dic.Add("表体", OneLine, False)
            Catch : End Try

            ' 新增：获取并结构化税单数据
            Try
                ' The tax section is added only when #goodsTable serializes to non-empty text. The
                ' three summary values are stored as the objects SummarizeTaxDetails returned,
                ' while swGetBodyJson converts them to JSON text.
                Dim goodsData As String = SerializeTable("#goodsTable", "", "body", "", False, "alldata", 1, 0F, "", "", "", "")
                If Not String.IsNullOrEmpty(goodsData) Then
                    dic.Add("税单", goodsData, False) ' 原始JSON
                    Dim taxSummary As DictionaryCOM.DictionaryCOM = SummarizeTaxDetails(goodsData)
                    dic.Add("税单合计", taxSummary("合计"), False) ' 文本
                    dic.Add("税单明细", taxSummary("明细"), False) ' ListCOM
                    dic.Add("税单税种", taxSummary("税种"), False) ' DictionaryCOM
                End If
            Catch
            End Try

            ' As in swGetHeader, the cache and the return value are the same object.
            _dicBody = dic

            Return dic
        End Function

        ''' <summary>
        ''' 获取表体所有信息，组织成json字符串返回
        ''' </summary>
        Public Function swGetBodyJson(Optional ByVal appName As String = "", Optional ByVal fieldList As String = "", Optional ByVal TransIE As Boolean = False, Optional ByVal No2 As Integer = 1, Optional ByVal No2_所有行1选中行2 As String = "", Optional ByVal targetIE As String = "") As String Implements ICDPWebSocket.swGetBodyJson
            ' 授权校验
            If mApi.CheckLicenseFast(appName, 0, 0, False, True) = False Then
                ' On failure only a JSON literal with a status key comes back; no cache is read or
                ' written here.
                Return "{""status"":""error:授权验证未通过（本功能需授权使用，请联系软件提供方获取授权后重试）""}"
            End If
            Dim re_value As String = ""
            Dim value As String = ""

            Try
                ' 切换至表单所在iframe，节省耗时
                SwitchToFrame(False, "iframe[name]:not([style*=""display: none;""])", Nothing)
            Catch
            End Try

            Try
                value = SerializeTable(SW_TRV_TABLE_SEL, "", "body", fieldList, False, "alldata", No2, 0F, "", "", "", "")
            Catch
                value = ""
            End Try
            If SwNeedIETransform(value, TransIE, targetIE) Then
                Try
                    value = TransformDeclarationJson(value, "auto")
                Catch : End Try
            End If

            Try
                ' The object is started from "" with the 表体 path; if that throws, re_value falls
                ' back to "{}".
                re_value = mJson.Set_("", ".表体", value, True, True, 0)
            Catch
                re_value = "{}"
            End Try

            ' 新增：获取并结构化税单数据
            Try
                ' The CType casts expect 明细 to be a ListCOM and 税种 a DictionaryCOM. re_value is
                ' updated line by line, so if a later step throws, the keys already set stay in
                ' the result.
                Dim goodsData As String = SerializeTable("#goodsTable", "", "body", "", False, "alldata", 1, 0F, "", "", "", "")
                If Not String.IsNullOrEmpty(goodsData) Then
                    re_value = mJson.Set_(re_value, ".税单", goodsData, True, True, 0) ' 入json输出
                    Dim taxSummary As DictionaryCOM.DictionaryCOM = SummarizeTaxDetails(goodsData)
                    re_value = mJson.Set_(re_value, ".税单合计", CStr(taxSummary("合计")), True, True, 0) ' 入json输出
                    re_value = mJson.Set_(re_value, ".税单明细", CType(taxSummary("明细"), ListCOM.ListCOM).ToJson(False), True, True, 0) ' 入json输出
                    re_value = mJson.Set_(re_value, ".税单税种", CType(taxSummary("税种"), DictionaryCOM.DictionaryCOM).ToJson(""), True, True, 0) ' 入json输出
                End If
            Catch
            End Try

            ' When #goodsTable yields nothing, the result carries only 表体.
            Return re_value
        End Function

#End Region ' x9_导出数据


    End Class
End Namespace
