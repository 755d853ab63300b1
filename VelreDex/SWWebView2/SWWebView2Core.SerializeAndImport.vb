' Bridges VBA-style callers and the page running in WebView2 by building JavaScript strings,
' running them through ExecuteJS or ExecuteScriptOnElement, and turning the JSON text they return
' into arrays, JObjects, DictionaryCOM or ListCOM results. Selectors, field names and values are
' embedded into scripts only through JsonConvert, so they arrive in JavaScript as string, object
' or array literals. Selectors go to jQuery when IsJQuerySelector says so, and to querySelector or
' querySelectorAll otherwise. The form helpers funnel into SerializeForm, the table helpers into
' SerializeTable, and the row extractors into ExtractRowsTextCore, each reshaping that JSON;
' ImportToForm writes values back one field per script. Most methods catch exceptions, log them
' and return an empty or zero-count result instead of throwing.
Imports System.Threading
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Namespace SWWebView2
    Partial Public Class SWWebView2Core

#Region "DOM性能优化 - 反锁死系统 - 2026-02-28"

        ''' <summary>
        ''' 按文本查找选择器（支持如 box:text("1")）
        ''' 根据 baseSelector 匹配元素后，按 searchText 过滤元素（匹配文本或 value），再生成稳定的选择器
        ''' </summary>
        ''' <param name="baseSelector">基础选择器（如 box 或 #idA）</param>
        ''' <param name="searchText">搜索文本（空或 * = 返回所有匹配元素）</param>
        ''' <param name="returnIdOnly">true 对有 id 的元素返回 id（去掉 #），false 返回完整路径</param>
        ''' <param name="maxResults">最多返回数量（0=无限制）</param>
        ''' <returns>所有匹配元素的选择器数组（若 baseSelector 为空或无匹配则返回空数组）</returns>
        Public Function FindSelectorsSearchByText(ByVal baseSelector As String,
                                                  ByVal searchText As String,
                                                  Optional ByVal returnIdOnly As Boolean = False,
                                                  Optional ByVal maxResults As Integer = 0,
                                                  Optional ByVal 返回searchText对应元素 As String = "") As String()
            ' A blank base selector returns an empty array (upper bound -1) before any script
            ' runs.
            If String.IsNullOrWhiteSpace(baseSelector) Then Return New String(-1) {}

            ' A blank search text becomes the wildcard "*", which the script treats as "every
            ' element matching baseSelector, no text filter". Passing both values through
            ' JsonConvert.ToString keeps quotes and backslashes in them from breaking the
            ' generated script.
            Dim searchTextJs As String = JsonConvert.ToString(If(String.IsNullOrWhiteSpace(searchText), "*", searchText))
            Dim baseSelectorJs As String = JsonConvert.ToString(baseSelector)

            ' Non-wildcard text is matched in two passes: if jQuery exists, its :contains
            ' (case-sensitive, raw text) runs first; then every querySelectorAll match not yet in
            ' the seen set is kept if its textContent or value contains the text, both sides
            ' lower-cased with whitespace runs (including non-breaking spaces) collapsed.
            ' generatePath climbs from the element, adding nth-of-type only when an earlier
            ' sibling shares the tag, and stops at the first ancestor with an id, so the third li
            ' in ul#menu gives "ul#menu > li:nth-of-type(3)". Any script error returns ''.
            Dim script As String = $"(function(){{ const searchText={searchTextJs}; const baseSelector={baseSelectorJs}; function generatePath(el,idOnly){{ if(!el) return null; if(idOnly&&el.id) return '#'+el.id; const path=[]; while(el&&el.nodeType===1){{ let selector=el.tagName.toLowerCase(); if(el.id){{ selector+='#'+CSS.escape(el.id); path.unshift(selector); break; }} let sibling=el,sameTagCount=1; while(sibling=sibling.previousElementSibling) if(sibling.tagName===el.tagName) sameTagCount++; if(sameTagCount>1) selector+=':nth-of-type('+sameTagCount+')'; path.unshift(selector); el=el.parentElement; }} return path.join(' > '); }} function normalizeText(text){{ return (text||'').toString().replace(/[\s\u00A0]+/g,' ').trim().toLowerCase(); }} try{{ const normalizedSearchText=normalizeText(searchText); const matchedElements=[]; const seen=new Set(); if(searchText==='*'){{ const elements=document.querySelectorAll(baseSelector); elements.forEach(el=>{{ if(!seen.has(el)){{ seen.add(el); matchedElements.push(el); }} }}); }} else {{ if(window.jQuery){{ try{{ const escapedText=searchText.replace(/[\\'""]/g,'\\$&'); const selector=baseSelector+':contains(\""'+escapedText+'\"")'; const $results=$(selector); $results.each(function(){{ if(!seen.has(this)){{ seen.add(this); matchedElements.push(this); }} }}); }}catch(e){{ }} }} const elements=document.querySelectorAll(baseSelector); elements.forEach(el=>{{ if(seen.has(el)) return; const text=normalizeText(el.textContent); if(text.includes(normalizedSearchText)){{ seen.add(el); matchedElements.push(el); return; }} if(el.value!==undefined&&el.value!==null){{ const value=normalizeText(el.value); if(value.includes(normalizedSearchText)){{ seen.add(el); matchedElements.push(el); return; }} }} }}); }} const selectors=[]; matchedElements.forEach(el=>{{ const selector=generatePath(el,{returnIdOnly.ToString().ToLower()}); if(selector) selectors.push(selector); }}); return selectors.join('\\n'); }}catch(error){{ return ''; }} }})()"

            Try
                Dim selectorsStr As String = ExecuteJS(script)
                Dim selectorList As New List(Of String)
                If Not String.IsNullOrEmpty(selectorsStr) Then
                    ' The returned text is split on CR and LF, with empty pieces dropped.
                    selectorList = selectorsStr.Split(New String() {vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries).ToList()
                    If returnIdOnly Then
                        ' Only a leading "#" is stripped: "#idA" becomes "idA", while a full path
                        ' such as "div#a > span" is kept because it starts with a tag name.
                        selectorList = selectorList.Select(Function(s) If(s.StartsWith("#"), s.Substring(1), s)).ToList()
                    End If
                    ' The limit is applied after the script has already collected every match, so
                    ' it trims the output but not the page work; 0 or a negative value means no
                    ' limit.
                    If maxResults > 0 Then selectorList = selectorList.Take(maxResults).ToList()
                End If
                Return selectorList.ToArray()
            Catch ex As Exception
                Log($"[Phase2a-Catch] {ex.GetType().Name}: {ex.Message}")
                ' Any failure is logged and yields an empty array rather than an exception.
                Return New String(-1) {}
            End Try
        End Function

        ''' <summary>
        ''' 构建查找元素的脚本
        ''' 根据选择器类型生成对应的JavaScript查找代码
        ''' </summary>
        ''' <param name="selector">CSS选择器或jQuery选择器</param>
        ''' <returns>查找脚本字符串</returns>
        Private Function BuildFindElementScript(ByVal selector As String) As String
            ' A jQuery selector runs only if $ exists on the page; otherwise the script returns
            ' null, the same as no match. Both branches give the first matching element only.
            Dim isJQuery As Boolean = IsJQuerySelector(selector)
            Dim selectorJs As String = JsonConvert.ToString(selector)

            If isJQuery Then
                Return $"(function(){{ if(typeof $!=='undefined'){{ var $element=$({selectorJs}); return $element.length>0 ? $element[0] : null; }} return null; }})()"
            Else
                Return $"(function(){{ return document.querySelector({selectorJs}); }})()"
            End If
        End Function

        ''' <summary>
        ''' 获取元素签名 - 用于重建查询后重新定位
        ''' 签名优先使用 id 或 name，否则为 标签名.class:文本前缀，特征为空时附加 HashCode
        ''' </summary>
        ''' <param name="elem">要获取签名的元素</param>
        ''' <returns>元素签名字符串</returns>
        Private Function GetElementSignature(ByVal elem As ISWWebElement) As String
            Try
                Dim webElem As SWWebElement = TryCast(elem, SWWebElement)
                ' Only SWWebElement instances with a remote object id can be inspected; anything
                ' else gets the fixed signature "invalid".
                If webElem Is Nothing OrElse String.IsNullOrEmpty(webElem._objectId) Then Return "invalid"

                ' One batch call fetches all five values; "tag" and "text" are filled by the
                ' script itself (lower-case tag name and the first 30 characters of textContent),
                ' not read as attributes.
                Dim attrs As JObject = GetElementAttributesBatch(webElem._objectId, "id", "name", "class", "tag", "text")
                Dim id As String = If(attrs("id") IsNot Nothing, attrs("id").ToString(), "")
                Dim name As String = If(attrs("name") IsNot Nothing, attrs("name").ToString(), "")
                Dim class_ As String = If(attrs("class") IsNot Nothing, attrs("class").ToString(), "")
                Dim tag As String = If(attrs("tag") IsNot Nothing, attrs("tag").ToString(), "")
                Dim text As String = If(attrs("text") IsNot Nothing, attrs("text").ToString(), "")

                ' id outranks name, and both return early, so their values keep any colon or line
                ' break untouched.
                If Not String.IsNullOrEmpty(id) Then Return "id:" & id
                If Not String.IsNullOrEmpty(name) Then Return "name:" & name
                If String.IsNullOrEmpty(class_) Then class_ = ""
                ' A missing tag name gets the placeholder "unknown" so the signature still starts
                ' with a tag part.
                If String.IsNullOrEmpty(tag) Then tag = "unknown"

                Dim signature As String = tag & "." & class_ & ":" & text
                ' Every colon is replaced, the separator included, so "button.btn primary:OK"
                ' becomes "button.btn primary_OK".
                signature = signature.Replace(vbCr, "").Replace(vbLf, "").Replace(":", "_")
                If signature = tag & ".:" Then signature = signature & "_" & elem.GetHashCode().ToString()
                Return signature
            Catch ex As Exception
                Log($"[Phase2a-Catch] {ex.GetType().Name}: {ex.Message}")
                ' A failure yields a fresh GUID-based string, so two failed lookups never produce
                ' equal signatures.
                Return "error_" & Guid.NewGuid().ToString()
            End Try
        End Function

        ''' <summary>
        ''' 批量获取元素属性（2026性能优化 - 2026-02-26）
        ''' 一次CDP调用获取所有属性，而非逐个属性获取
        ''' 性能提升：每个元素减少N次CDP调用
        ''' </summary>
        ''' <param name="elementObjId">元素objectId</param>
        ''' <param name="attributeNames">要获取的属性名数组</param>
        ''' <returns>JObject: 属性名=>值 的映射</returns>
        Private Function GetElementAttributesBatch(ByVal elementObjId As String, ByVal ParamArray attributeNames() As String) As JObject
            Try
                ' Without an object id there is nothing to run the script on, so callers get an
                ' empty JObject and see every key as missing.
                If String.IsNullOrEmpty(elementObjId) Then Return New JObject()
                ' The names are serialized to a JSON array and inlined into the script as attrs.
                Dim namesJson As String = JsonConvert.SerializeObject(attributeNames)
                ' The function reads the element through this, so it relies on being run against
                ' the object named by elementObjId. Absent attributes become '' through ||''. The
                ' tag and text keys are written after the loop, overwriting any attribute of those
                ' names. A script error comes back as an object with an error key instead of the
                ' requested names.
                Dim script As String = $"(function(){{ try{{ var el=this; var attrs={namesJson}; var result={{}}; for(var i=0;i<attrs.length;i++){{ try{{ result[attrs[i]]=el.getAttribute(attrs[i])||''; }}catch(e){{ result[attrs[i]]=''; }} }} result.tag=el.tagName?el.tagName.toLowerCase():''; result.text=(el.textContent||'').substring(0,30); return JSON.stringify(result); }}catch(e){{ return JSON.stringify({{error:e.message}}); }} }})()"
                Dim json As String = ExecuteScriptOnElement(elementObjId, script)
                ' An empty reply gives an empty JObject; a non-JSON reply makes JObject.Parse
                ' throw, and the catch turns that into an empty JObject too.
                If String.IsNullOrEmpty(json) Then Return New JObject()
                Return JObject.Parse(json)
            Catch ex As Exception
                Log($"[Phase2a-Catch] {ex.GetType().Name}: {ex.Message}")
                Return New JObject()
            End Try
        End Function

#End Region

        ' ==================== 表单序列化导出模块 ====================

#Region "表单序列化导出模块 - SerializeForm"

        ''' <summary>
        ''' 表单数据序列化导出（将表单字段名映射为值，用于VBA赋值或JS导出）
        ''' </summary>
        ''' <param name="baseSelector">表单选择器，默认 "form[id]"</param>
        ''' <param name="searchText">搜索文本过滤字段（空=所有字段，带*=通配符如 *phone* 模糊匹配含phone的字段，普通文本=包含匹配）</param>
        ''' <param name="fieldList">字段名过滤（逗号分隔的字段名称，空=所有字段，只导出指定字段）</param>
        ''' <param name="includeHidden">是否包含隐藏字段，默认 True</param>
        ''' <param name="includeDisabled">是否包含禁用字段，默认 True</param>
        ''' <returns>JSON对象字符串</returns>
        Public Function SerializeForm(Optional ByVal baseSelector As String = "form[id]",
                                      Optional ByVal searchText As String = "",
                                      Optional ByVal fieldList As String = "",
                                      Optional ByVal includeHidden As Boolean = True,
                                      Optional ByVal includeDisabled As Boolean = True,
                                      Optional ByVal waitS As Single = 0,
                                      Optional ByVal baseSelector_当前表单1税费当前表单2 As String = "") As String
            Try
                ' The async worker is started once; the code below only decides how to wait for
                ' it.
                Dim task As Task(Of String) = SerializeFormAsync(baseSelector, searchText, fieldList, includeHidden, includeDisabled, waitS, baseSelector_当前表单1税费当前表单2)
                ' On the thread owning the captured synchronization context, a blocking Wait would
                ' keep that context from running any continuation SerializeFormAsync posts to it.
                ' The loop therefore pumps Windows messages with DoEvents and sleeps 10 ms between
                ' checks, until completion or 15 seconds.
                If _syncContext IsNot Nothing AndAlso SynchronizationContext.Current Is _syncContext Then
                    Dim sw As Stopwatch = Stopwatch.StartNew()
                    While Not task.IsCompleted
                        If sw.ElapsedMilliseconds > 15000 Then Return "{""error"":""SerializeForm 超时""}"
                        System.Windows.Forms.Application.DoEvents()
                        Thread.Sleep(10)
                    End While
                ElseIf Not task.Wait(15000) Then
                    Return "{""error"":""SerializeForm 超时""}"
                End If
                ' Only the first inner exception's message is reported, wrapped in an object with
                ' an error key, so failures reach callers as text rather than as exceptions.
                If task.IsFaulted Then Return "{""error"":""" & task.Exception.InnerExceptions(0).Message & """}"
                Return task.Result
            Catch ex As Exception
                Return "{""error"":""" & ex.Message & """}"
            End Try
        End Function

        ''' <summary>
        ''' 表单数据序列化导出（返回 VBA 对象：嵌套 Dictionary/Collection）
        ''' </summary>
        Public Function SerializeFormToObj(Optional ByVal baseSelector As String = "form[id]",
                                            Optional ByVal searchText As String = "",
                                            Optional ByVal fieldList As String = "",
                                            Optional ByVal includeHidden As Boolean = True,
                                            Optional ByVal includeDisabled As Boolean = True,
                                            Optional No As Integer = 2,
                                            Optional ByVal waitS As Single = 0,
                                            Optional ByVal baseSelector_当前表单1税费当前表单2 As String = "",
                                            Optional No_对象0_一维数组1键一维数组11_二维数组2键值二维数组21_列嵌套数组3 As String = "") As Object
            ' Whatever SerializeForm returns, including its error object after a timeout or
            ' failure, is handed to JsonParseToVba.
            Dim json As String = SerializeForm(baseSelector, searchText, fieldList, includeHidden, includeDisabled, waitS, "")
            Return JsonParseToVba(json)
        End Function

        ''' <summary>
        ''' 表单数据序列化导出（返回 COM DictionaryCOM 对象）
        ''' </summary>
        Public Function SerializeFormToDic(Optional ByVal baseSelector As String = "form[id]",
                                           Optional ByVal searchText As String = "",
                                           Optional ByVal fieldList As String = "",
                                           Optional ByVal includeHidden As Boolean = True,
                                           Optional ByVal includeDisabled As Boolean = True,
                                           Optional No As Integer = 2,
                                           Optional ByVal waitS As Single = 0,
                                           Optional ByVal baseSelector_当前表单1税费当前表单2 As String = "",
                                           Optional No_对象0_一维数组1键一维数组11_二维数组2键值二维数组21_列嵌套数组3 As String = "") As DictionaryCOM.DictionaryCOM
            ' Same JSON as SerializeForm, converted by JsonToDictionaryCOM; an error object is
            ' converted like any other result.
            Dim json As String = SerializeForm(baseSelector, searchText, fieldList, includeHidden, includeDisabled, waitS, "")
            Return JsonToDictionaryCOM(json)
        End Function

        ''' <summary>
        ''' Builds a blank form template with the field names SerializeForm would export, each value
        ''' set to an empty string. Example: {"user":"Tom","age":"3"} becomes {"user":"","age":""}.
        ''' Output that is not a JSON object is logged and gives "{}", and an error object from
        ''' SerializeForm becomes {"error":""}.
        ''' </summary>
        Public Function GetFormEmptyJson(Optional ByVal baseSelector As String = "form[id]",
                                         Optional ByVal fieldList As String = "",
                                         Optional ByVal includeHidden As Boolean = True,
                                         Optional ByVal includeDisabled As Boolean = True) As String
            ' No search filter and no wait are passed, so the template covers every field allowed
            ' by fieldList and the hidden and disabled flags.
            Dim formJson As String = SerializeForm(baseSelector, "", fieldList, includeHidden, includeDisabled, 0, "")
            Try
                Dim jobj As JObject = JObject.Parse(formJson)
                For Each prop As JProperty In jobj.Properties()
                    prop.Value = ""
                Next
                Return jobj.ToString(Formatting.None)
            Catch ex As Exception
                Log($"[Phase2a-Catch] {ex.GetType().Name}: {ex.Message}")
                Return "{}"
            End Try
        End Function

#End Region

#Region "表格序列化导出模块 - SerializeTable"

        ''' <summary>表格数据序列化 - 返回VBA原生对象</summary>
        Public Function SerializeTableToObj(
            Optional ByVal baseSelector As String = "table[id][style]",
            Optional ByVal searchText As String = "",
            Optional ByVal part As String = "body",
            Optional ByVal fieldList As String = "",
            Optional ByVal useDisplayTitle As Boolean = False,
            Optional ByVal mode As Object = "alldata",
            Optional ByVal [No] As Integer = 2,
            Optional ByVal No2 As Integer = 1,
            Optional ByVal waitS As Single = 0,
            Optional ByVal baseSelector_当前列表1税费单列表2 As String = "",
            Optional ByVal No_对象0_一维数组1键一维数组11_二维数组2键值二维数组21_列嵌套数组3 As String = "",
            Optional ByVal No2_所有行1选中行2 As String = "",
            Optional ByVal mode_visible0_alldom1_alldata2 As String = "",
            Optional ByVal part_header_body_all As String = "") As Object
            ' Passes the shaping arguments and No2 to SerializeTable and converts the resulting
            ' JSON with JsonParseToVba.
            Dim json As String = SerializeTable(baseSelector, searchText, part, fieldList, useDisplayTitle, mode, No2, waitS, "", "", "", "")
            Return JsonParseToVba(json)
        End Function

        ''' <summary>表格数据序列化 - 返回COM友好的ListCOM对象</summary>
        Public Function SerializeTableToList(
            Optional ByVal baseSelector As String = "table[id][style]",
            Optional ByVal searchText As String = "",
            Optional ByVal part As String = "body",
            Optional ByVal fieldList As String = "",
            Optional ByVal useDisplayTitle As Boolean = False,
            Optional ByVal mode As Object = "alldata",
            Optional ByVal [No] As Integer = 2,
            Optional ByVal No2 As Integer = 1,
            Optional ByVal waitS As Single = 0,
            Optional ByVal baseSelector_当前列表1税费单列表2 As String = "",
            Optional ByVal No_对象0_一维数组1键一维数组11_二维数组2键值二维数组21_列嵌套数组3 As String = "",
            Optional ByVal No2_所有行1选中行2 As String = "",
            Optional ByVal mode_visible0_alldom1_alldata2 As String = "",
            Optional ByVal part_header_body_all As String = "") As ListCOM.ListCOM
            ' Same SerializeTable call as SerializeTableToObj; JsonToListCOM turns its JSON into a
            ' ListCOM.
            Dim json As String = SerializeTable(baseSelector, searchText, part, fieldList, useDisplayTitle, mode, No2, waitS, "", "", "", "")
            Return JsonToListCOM(json)
        End Function

        ''' <summary>
        ''' Builds a one-row blank template from a table: the keys of the first body row, each set
        ''' to "". Example: [{"no":"1","name":"A"},{"no":"2","name":"B"}] becomes
        ''' [{"no":"","name":""}]. An empty table gives "[{}]", and output that is not a JSON array
        ''' is logged and gives "[]".
        ''' </summary>
        Public Function GetTableEmptyJson(Optional ByVal baseSelector As String = "table[id][style]",
                                          Optional ByVal fieldList As String = "",
                                          Optional ByVal useDisplayTitle As Boolean = False) As String
            ' The call is fixed to body rows, all data, no display titles and no wait.
            Dim tableJson As String = SerializeTable(baseSelector, "", "body", fieldList, False, "alldata", 1, 0, "", "", "", "")
            Try
                Dim jarr As JArray = JArray.Parse(tableJson)
                Dim jobj As New JObject()
                If jarr.Count > 0 Then
                    ' A first row that is not an object is ignored, leaving the template empty.
                    Dim firstRow As JObject = TryCast(jarr(0), JObject)
                    If firstRow IsNot Nothing Then
                        For Each prop As JProperty In firstRow.Properties()
                            jobj(prop.Name) = ""
                        Next
                    End If
                End If

                Return "[" & jobj.ToString(Formatting.None) & "]"
            Catch ex As Exception
                Log("[GetTableEmptyJson] " & ex.Message)
                Return "[]"
            End Try
        End Function

        ''' <summary>
        ''' Polls SerializeTable every 500 ms, for up to waitS seconds, until some row's field value
        ''' contains waitText; it returns True at the first hit and False when time runs out. The
        ''' test is case-sensitive, and an empty waitText matches any row that has the field. With
        ''' waitS = 0 the loop never runs and the result is False at once.
        ''' </summary>
        Public Function SerializeTableWaitText(Optional ByVal baseSelector As String = "table[id][style]",
                                               Optional ByVal searchText As String = "",
                                               Optional ByVal jsonPath As String = "$[?(@.arg0=='arg1')]",
                                               Optional ByVal field As String = "preNo",
                                               Optional ByVal waitText As String = "",
                                               Optional ByVal Slice As String = "*",
                                               Optional ByVal waitS As Single = 10,
                                               Optional ByVal baseSelectorAlt As String = "") As Boolean
            Try
                Dim sw As Stopwatch = Stopwatch.StartNew()

                While sw.ElapsedMilliseconds < waitS * 1000
                    ' Each round rereads the table with part "all" and no wait, so changes on the
                    ' page show up on the next poll.
                    Dim json As String = SerializeTable(baseSelector, searchText, "all", "", False, "alldata", 1, 0, "", "", "", "")

                    Try
                        ' The reply is read as an object whose "data" array holds the rows; a
                        ' reply that does not parse is logged, one without rows is skipped, and
                        ' the loop retries either way.
                        Dim obj = JObject.Parse(json)
                        Dim dataToken = TryCast(obj("data"), JArray)
                        If dataToken IsNot Nothing AndAlso dataToken.Count > 0 Then
                            For Each row As JToken In dataToken
                                If row(field) IsNot Nothing AndAlso row(field).ToString().Contains(waitText) Then
                                    Return True
                                End If
                            Next
                        End If
                    Catch ex As Exception
                        Log($"[Phase2a-Catch] {ex.GetType().Name}: {ex.Message}")
                    End Try
                    ' The deadline is checked only at the top of the loop, so the last round can
                    ' finish a little after waitS.
                    Thread.Sleep(500)
                End While

                Return False
            Catch ex As Exception
                Log("[Phase2a-Catch] " & ex.GetType().Name & ": " & ex.Message)
                Return False
            End Try
        End Function

#End Region

        ' ==================== 行文本提取模块 ====================

#Region "行文本提取模块 - ExtractRowsText"

        ''' <summary>
        ''' 提取指定行元素的内容文本。
        ''' 先通过 rowsSelector 获取行集合，再在每一行内通过 fieldSelectors（键=字段名，值=子元素选择器）定位子元素提取文本，
        ''' 返回 ListCOM（每行一个 DictionaryCOM）。
        ''' 例如：rowsSelector 为 "tbody tr"；fieldSelectors 为 prNo=td:nth-child(8) 等。
        ''' </summary>
        Public Function ExtractRowsTextDic(ByVal rowsSelector As String,
                                           ByVal fieldSelectors As DictionaryCOM.DictionaryCOM) As ListCOM.ListCOM
            Try
                ' Without a selector map there is nothing to extract, so an empty list is
                ' returned.
                If fieldSelectors Is Nothing Then Return New ListCOM.ListCOM()

                Dim dict As New Dictionary(Of String, String)
                ' Keys are read as one comma-joined string and split again; blank keys are
                ' skipped, and a Nothing value becomes an empty selector, which makes that field
                ' come back as ''.
                Dim keysStr = fieldSelectors.KeysStr(",")
                If String.IsNullOrEmpty(keysStr) Then Return New ListCOM.ListCOM()
                For Each k In keysStr.Split(","c)
                    Dim key = k.Trim()
                    If key = "" Then Continue For
                    Dim val = fieldSelectors(key)
                    dict(key) = If(val Is Nothing, "", val.ToString())
                Next

                Return ExtractRowsTextCore(rowsSelector, dict)

            Catch ex As Exception
                Log($"[Phase2a-Catch] {ex.GetType().Name}: {ex.Message}")
                Return New ListCOM.ListCOM()
            End Try
        End Function

        ''' <summary>
        ''' 核心提取逻辑：接收字段名=>选择器字典，返回ListCOM对象
        ''' </summary>
        Private Function ExtractRowsTextCore(ByVal rowsSelector As String,
                                             ByVal fieldMap As Dictionary(Of String, String)) As ListCOM.ListCOM
            Try
                Dim rowsSelJs As String
                ' Rows come from jQuery's .get() when the rows selector needs jQuery, otherwise
                ' from querySelectorAll; if jQuery is missing on the page the rows array is empty
                ' and so is the result.
                If IsJQuerySelector(rowsSelector) Then
                    rowsSelJs = $"(typeof $!=='undefined'? $({JsonConvert.ToString(rowsSelector)}).get() : [])"
                Else
                    rowsSelJs = $"document.querySelectorAll({JsonConvert.ToString(rowsSelector)})"
                End If

                ' Fields are split by selector type because the script resolves plain selectors
                ' with the row's querySelector and jQuery selectors with $(row).find, both scoped
                ' to the current row.
                Dim normalKeys As New List(Of String)
                Dim jqueryKeys As New List(Of String)
                For Each kv In fieldMap
                    If IsJQuerySelector(kv.Value) Then
                        jqueryKeys.Add(kv.Key)
                    Else
                        normalKeys.Add(kv.Key)
                    End If
                Next

                ' The map and both key lists are inlined as JSON, which JavaScript reads as object
                ' and array literals.
                Dim mapJson As String = JsonConvert.SerializeObject(fieldMap)
                Dim normalKeysJson As String = JsonConvert.SerializeObject(normalKeys)
                Dim jqueryKeysJson As String = JsonConvert.SerializeObject(jqueryKeys)

                ' For each field the first matching cell gives innerText, else value, else ''. A
                ' selector that throws, such as an empty one, gives '' instead of aborting the
                ' row. jQuery keys are filled only when $ exists and are otherwise absent from the
                ' row. Each row object lists the plain keys first, then the jQuery ones.
                Dim script As String =
                    $"(function(){{ " &
                    $"var rows={rowsSelJs}; " &
                    $"var result=[]; " &
                    $"for(var i=0;i<rows.length;i++){{ " &
                        $"var row={{}}; " &
                        $"var r=rows[i]; " &
                        $"var map={mapJson}; " &
                        $"var normalKeys={normalKeysJson}; " &
                        $"var jqueryKeys={jqueryKeysJson}; " &
                        $"for(var ki=0;ki<normalKeys.length;ki++){{ " &
                            $"var key=normalKeys[ki]; " &
                            $"var sel=map[key]; " &
                            $"try{{ " &
                                $"var cell=r.querySelector(sel); " &
                                $"row[key]=cell?(cell.innerText||cell.value||''):''; " &
                            $"}}catch(e){{ row[key]=''; }} " &
                        $"}} " &
                        $"if(typeof $!=='undefined'&&jqueryKeys.length>0){{ " &
                            $"for(var ji=0;ji<jqueryKeys.length;ji++){{ " &
                                $"var key=jqueryKeys[ji]; " &
                                $"var sel=map[key]; " &
                                $"try{{ " &
                                    $"var $cell=$(r).find(sel); " &
                                    $"row[key]=$cell.length>0?($cell[0].innerText||$cell[0].value||''):''; " &
                                $"}}catch(e){{ row[key]=''; }} " &
                            $"}} " &
                        $"}} " &
                        $"result.push(row); " &
                    $"}} " &
                    $"return JSON.stringify(result); " &
                    $"}})()"

                Dim resultStr As String = ExecuteJS(script)
                ' An empty reply or an empty array short-circuits to a new empty list.
                If String.IsNullOrEmpty(resultStr) OrElse resultStr = "[]" Then Return New ListCOM.ListCOM()

                Dim resultList As New ListCOM.ListCOM()
                Dim arr = JArray.Parse(resultStr)
                ' Each row object becomes one DictionaryCOM holding the string form of every JSON
                ' value, in the key order the script produced.
                For Each item As JObject In arr
                    Dim dicCOM As New DictionaryCOM.DictionaryCOM()
                    For Each prop As JProperty In item.Properties()
                        dicCOM.Add(prop.Name, If(prop.Value Is Nothing, "", prop.Value.ToString()), False)
                    Next
                    resultList.Add(dicCOM)
                Next

                Return resultList

            Catch ex As Exception
                Log($"[Phase2a-Catch] {ex.GetType().Name}: {ex.Message}")
                Return New ListCOM.ListCOM()
            End Try
        End Function

        ''' <summary>
        ''' 【保留，不推荐】提取指定行元素的内容文本，返回 ListCOM。
        ''' fieldNames 与 fieldSelectors 通过 delimiter 分隔，一一对应，
        ''' 例如 fieldNames="prNo,origin_depart", delimiter="," 对应 fieldSelectors="td:nth-child(8),td:nth-child(9)"。
        ''' </summary>
        Public Function ExtractRowsText(ByVal rowsSelector As String,
                                        ByVal fieldNames As String,
                                        ByVal fieldSelectors As String,
                                        Optional ByVal delimiter As String = ",") As Object
            Try
                ' Names and selectors are split the same way and paired by position, so the
                ' delimiter must appear in no selector; with the default comma, a selector list
                ' such as "td, th" would be cut in two.
                Dim namesArr = fieldNames.Split(New String() {delimiter}, StringSplitOptions.RemoveEmptyEntries)
                Dim selsArr = fieldSelectors.Split(New String() {delimiter}, StringSplitOptions.RemoveEmptyEntries)
                Dim fieldMap As New Dictionary(Of String, String)
                ' Extra entries on the longer side are ignored, and a repeated name keeps the
                ' selector of its last occurrence. Example: names "a,b,c" with selectors
                ' "td:nth-child(1),td:nth-child(2)" map a and b only.
                Dim count = Math.Min(namesArr.Length, selsArr.Length)
                For i = 0 To count - 1
                    fieldMap(namesArr(i).Trim()) = selsArr(i).Trim()
                Next

                Return ExtractRowsTextCore(rowsSelector, fieldMap)

            Catch ex As Exception
                Log($"[Phase2a-Catch] {ex.GetType().Name}: {ex.Message}")
                ' Unlike ExtractRowsTextDic, a failure here returns Nothing rather than an empty
                ' list.
                Return Nothing
            End Try
        End Function

#End Region

#Region "表单数据导入模块 - ImportToForm"

        ''' <summary>
        ''' 将数据导入表单字段（支持Dictionary直接导入或COM Dictionary兼容）
        ''' 按 name 或 id 匹配表单内的元素，直接赋值到DOM元素
        ''' </summary>
        ''' <param name="data">要导入的数据，支持Dictionary(Of String,Object)或COM Dictionary(key,值)格式</param>
        ''' <param name="fieldMapping">保留参数，当前未使用</param>
        ''' <param name="baseSelector">表单选择器，默认 "form[id]"</param>
        ''' <param name="matchStrategy">保留参数，当前未使用</param>
        ''' <returns>Dictionary(Total/Success/Failed) 导入成功/失败的字段统计</returns>
        Public Function ImportToForm(ByVal data As Object,
                                     Optional ByVal fieldMapping As Object = Nothing,
                                     Optional ByVal baseSelector As String = "form[id]",
                                     Optional ByVal matchStrategy As Integer = 0) As Object
            Try
                ' A typed Dictionary(Of String, Object) is used as it is.
                Dim dataDic As Dictionary(Of String, Object) = TryCast(data, Dictionary(Of String, Object))

                ' Input that is neither that nor an IDictionary is first normalized to JSON: an
                ' array contributes only its first object row, and a single object is used whole.
                ' Conversion errors are logged and fall through to the COM path.
                If dataDic Is Nothing AndAlso Not TypeOf data Is System.Collections.IDictionary Then
                    Try
                        Dim json As String = NormalizeTableDataJson(data)
                        If json.StartsWith("[") Then
                            Dim arr As JArray = JArray.Parse(json)
                            If arr.Count > 0 AndAlso TypeOf arr(0) Is JObject Then
                                dataDic = CType(arr(0), JObject).ToObject(Of Dictionary(Of String, Object))()
                            End If
                        ElseIf json.StartsWith("{") Then
                            dataDic = JObject.Parse(json).ToObject(Of Dictionary(Of String, Object))()
                        End If
                    Catch ex As Exception
                        Log("[ImportToForm] COM数据转换失败: " & ex.Message)
                    End Try
                End If

                ' IDictionary inputs, and values the JSON path could not convert, go through
                ' ComObjectToDictionary.
                If dataDic Is Nothing Then
                    dataDic = ComObjectToDictionary(data)
                End If

                ' With no usable dictionary the method reports zero counts instead of failing.
                If dataDic Is Nothing Then Return New Dictionary(Of String, Object) From {{"Total", 0}, {"Success", 0}, {"Failed", 0}}

                Dim successCount As Integer = 0
                Dim failedCount As Integer = 0

                For Each pair In dataDic
                    Dim fieldName As String = pair.Key
                    ' Every value is imported as text; Nothing becomes an empty string.
                    Dim fieldValue As String = If(pair.Value IsNot Nothing, pair.Value.ToString(), "")

                    Try

                        ' One script runs per field. The form is the first match of baseSelector,
                        ' and the field is the first element inside it whose name or id equals the
                        ' key, escaped with CSS.escape. Checkboxes and radios get checked from a
                        ' literal decided in .NET ("true" in any case, or "1", means checked);
                        ' other elements get value. The bubbling input and change events let page
                        ' listeners react as if the user had typed.
                        Dim setScript As String =
                            $"(function(){{ " &
                            $"var form=document.querySelector({JsonConvert.ToString(baseSelector)}); " &
                            $"if(!form) return 'no_form'; " &
                            $"var n={JsonConvert.ToString(fieldName)}; " &
                            $"var el=form.querySelector('[name=""'+CSS.escape(n)+'""],[id=""'+CSS.escape(n)+'""]'); " &
                            $"if(!el) return 'not_found'; " &
                            $"if(el.type==='checkbox'||el.type==='radio'){{ el.checked={(fieldValue.ToLower() = "true" OrElse fieldValue = "1").ToString().ToLower()}; }} else {{ el.value={JsonConvert.ToString(fieldValue)}; }} " &
                            $"el.dispatchEvent(new Event('input',{{bubbles:true}})); " &
                            $"el.dispatchEvent(new Event('change',{{bubbles:true}})); " &
                            $"return 'ok'; " &
                            $"}})()"

                        Dim result As String = ExecuteJS(setScript)
                        ' Only the reply "ok" counts as success; "no_form", "not_found" and any
                        ' other reply count as failed, so a missing form fails every field.
                        If result = "ok" Then successCount += 1 Else failedCount += 1

                    Catch ex As Exception
                        Log($"[Phase2a-Catch] {ex.GetType().Name}: {ex.Message}")
                        failedCount += 1
                    End Try
                Next

                ' Each key adds exactly one to Success or Failed, so Total, the number of keys
                ' tried, equals their sum.
                Return New Dictionary(Of String, Object) From {{"Total", dataDic.Count}, {"Success", successCount}, {"Failed", failedCount}}

            Catch ex As Exception
                Log($"[Phase2a-Catch] {ex.GetType().Name}: {ex.Message}")
                Return New Dictionary(Of String, Object) From {{"Total", 0}, {"Success", 0}, {"Failed", 0}}
            End Try
        End Function

#End Region

    End Class

End Namespace
