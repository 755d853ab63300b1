' Fills a form in the connected browser page from JSON data and returns per-field counts.
' ImportToForm serializes the input, folds section sub-objects into one flat object with
' SwMergeHeaderSections, and keeps only the first row of an array. If a trigger chain is given, it
' types those fields level by level and waits for network idle after each level so dependent
' fields can load. It then runs one injected script that finds and fills every field. When
' _lastImportDateFieldsJson (only read here) lists date fields, a polling guard re-sets date
' inputs the page resets. ImportToForm2DArray converts a 2D array to JSON and hands it to
' ImportToForm.
Imports System.Threading

Namespace CDPWebSocket
Partial Public Class CDPWebSocket
    Implements ICDPWebSocket

#Region "表单导入（独立于 browser.js）"

    ''' <summary>
    ''' 基于 JSON 数据导入表单（核心入口）
    ''' </summary>
    Public Function ImportToForm(data As Object,
                            Optional fieldMapping As Object = Nothing,
                            Optional baseSelector As String = "form[id]:eq(0)",
                            Optional matchStrategy As Integer = 0,
                            Optional triggerFields As String = "",
                            Optional applyAgentSpecial As Boolean = False) As Object Implements ICDPWebSocket.ImportToForm

        ' Any exception below is caught and returned as CreateResultDict(0, 0, {message}), so
        ' callers may receive either that dictionary or the script's stats dictionary.
        Try
            ' ===== 步骤1: 确保连接 =====
            If Not IsConnected("") Then ConnectCurrent(False)

            ' baseSelector 传纯数字时自动包成伪类（如"4"→form[id]:eq(4)）
            If IsNumeric(baseSelector) Then
                ' A numeric selector is wrapped, e.g. "4" becomes "form[id]:eq(4)", and other
                ' strings pass unchanged. The script adds this value as a prefix to descendant
                ' selectors and runs them through $(), so the jQuery-only :eq pseudo-class works
                ' there.
                baseSelector = String.Format("form[id]:eq({0})", baseSelector)
            End If

            ' ===== 步骤2: 将数据转换为JSON字符串 =====
            Dim jsonData As String = mJson.SerializeObject(data, False, "")
            ' The merge runs before the array unwrap below, and SwMergeHeaderSections returns
            ' non-object text unchanged, so data serialized as [{...}] reaches the page without
            ' its sections folded in.
            jsonData = SwMergeHeaderSections(jsonData)   '  合并分段表头（顶层模式）
            ' _lastJson holds the merged text before array unwrapping, agent processing and date
            ' normalization.
            _lastJson = jsonData

            ' 仅在数据确实为空时跳过
            If String.IsNullOrEmpty(jsonData) OrElse jsonData = "[]" OrElse jsonData = "{}" Then
                ' Only the exact compact strings "[]" and "{}" count as empty here, alongside null
                ' or empty text.
                DebugLog("[ImportToForm] 数据为空")
                ' Returns before any trigger typing or script run, so the page is left untouched.
                Return CreateResultDict(0, 0, New List(Of String) From {"数据为空"})
            End If

            ' ===== 2.5: 数组数据取首个元素 =====
            ' 触发条件：SerializeObject 返回了 [{...}]
            If mJson.GetJsonType(jsonData) = "array" Then
                ' Only element 0 is imported and any later rows are dropped. An empty array never
                ' gets here because "[]" returned above.
                jsonData = mJson.GetArrayItem(jsonData, 0)
            End If

            ' Agent-specific header processing is opt-in. It runs on the single unwrapped object
            ' and before date normalization.
            If applyAgentSpecial Then jsonData = SwAgentSpecialProcessHeader(jsonData)

            ' Runs last among the data transforms, so the script and the date guard both embed
            ' this final text.
            jsonData = SwNormalizeHeaderDateFields(jsonData)  ' 表头日期字段归一

            ' ===== 步骤3: 序列化字段映射为JSON =====
            Dim mappingJson As String = "null"
            ' mappingJson is pasted into the script as a raw JS literal, not a quoted string.
            ' "null" makes the script use each data key itself as the field name.
            If fieldMapping IsNot Nothing Then
                ' Whatever SerializeVBAData returns must be a valid JS expression, or the whole
                ' import script fails to parse.
                mappingJson = SerializeVBAData(fieldMapping)
            End If

            ' ===== 步骤4: 执行导入JS =====
            DebugLog($"[ImportToForm] 开始导入，策略={matchStrategy}, 数据长度={jsonData.Length}")

            '  ===== 步骤4.5: 触发框架联动链 =====
            ' 等待网络空闲（触发框架加载后续字段的 AJAX）
            If Not String.IsNullOrEmpty(triggerFields) Then

                ' Parsed here only to read the values to type. A parse failure is swallowed and
                ' leaves Nothing, so every trigger field is then skipped as empty.
                Dim upperData As Dictionary(Of String, Object) = Nothing
                Try
                    ' jsonData was already unwrapped above, so this branch is taken only when the
                    ' first row was itself an array.
                    If mJson.GetJsonType(jsonData) = "array" Then
                        ' Takes element 0 of that nested array as the dictionary.
                        upperData = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(
                        mJson.GetArrayItem(jsonData, 0))
                    Else
                        ' Normal case: the flattened single object becomes a key-to-value
                        ' dictionary.
                        upperData = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(jsonData)
                    End If
                Catch

                End Try

                ' 若传入了 fieldMapping，则解析为内部映射
                Dim internalMapping As Dictionary(Of String, Object) = Nothing
                ' The mapping is used here to turn data keys into element ids for the SendKeys
                ' selectors.
                If fieldMapping IsNot Nothing Then
                    ' Serialized again from the original argument rather than reusing mappingJson.
                    Dim fieldMappingData As String = SerializeVBAData(fieldMapping)
                    Try
                        ' If the mapping is not a JSON object, the failure is swallowed and data
                        ' keys are used directly as ids.
                        internalMapping = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(fieldMappingData)
                    Catch

                    End Try
                End If

                ' Format is levels separated by "|", with fields inside a level separated by ",".
                ' For example, "A,B|C" types A and B, waits for network idle, then types C.
                Dim levels() As String = triggerFields.Split("|"c)
                For i As Integer = 0 To levels.Length - 1

                    ' Items are trimmed again one by one below, so "A, B" works as well as "A,B".
                    Dim levelFields() As String = levels(i).Trim().Split(","c)
                    ' The level number is logged 1-based.
                    Console.WriteLine($"[ImportToForm] 触发链 Level {i + 1}: {levels(i).Trim()}")

                    ' 预触发：在网络空闲等待前，先 SendKeys 可见值
                    Dim triggered As Boolean = False           ' 本级是否真键入了值
                    For Each fn As String In levelFields
                        Dim trimmed As String = fn.Trim()
                        ' Empty items, such as from "A,,B" or a trailing comma, are ignored.
                        If trimmed = "" Then Continue For

                        ' 获取本级字段的数据值（SendKeys 源值）
                        Dim visibleValue As String = ""
                        ' A missing key or a null value leaves visibleValue empty, and the field
                        ' is then skipped.
                        If upperData IsNot Nothing AndAlso upperData.ContainsKey(trimmed) Then
                            visibleValue = If(upperData(trimmed) IsNot Nothing, CStr(upperData(trimmed)), "")
                        End If

                        ' An empty value is never typed, because typing nothing would not trigger
                        ' the page's dependent loading.
                        If String.IsNullOrEmpty(visibleValue) Then
                            Console.WriteLine($"[ImportToForm] 跳过（值为空）: {trimmed}")
                            Continue For
                        End If

                        ' 解析字段的表单真实标识（mapping 映射）
                        Dim visibleSelector As String = trimmed
                        ' A mapped name replaces the data key as the element id, e.g. key "X"
                        ' mapped to "fieldX" types into "#fieldX".
                        If internalMapping IsNot Nothing AndAlso internalMapping.ContainsKey(trimmed) Then
                            visibleSelector = CStr(internalMapping(trimmed))
                        End If

                        ' 添加 # 前缀
                        Dim pendingSelectorDisp As String = visibleSelector
                        ' Values already starting with "#" or "." are used as given; any other
                        ' value is treated as an id.
                        If Not pendingSelectorDisp.StartsWith("#") AndAlso Not pendingSelectorDisp.StartsWith(".") Then
                            ' For example, "consignee" becomes "#consignee".
                            pendingSelectorDisp = "#" & pendingSelectorDisp
                        End If

                        Console.WriteLine($"[ImportToForm] 预触发 SendKeys: {pendingSelectorDisp} = '{visibleValue}'")
                        ' Set before the keystrokes are sent, so this level counts as typed once
                        ' any non-empty value is reached.
                        triggered = True
                        ' Real keystrokes run before the bulk script, so the page's own handlers
                        ' fire and can load the fields that depend on this one.
                        SendKeys(pendingSelectorDisp, visibleValue, 30, False)
                    Next
                    ' The wait happens once per level, not per field, so all fields in a level are
                    ' typed before the single wait.
                    If triggered Then
                        ' 键入了就等待网络空闲
                        Console.WriteLine("[ImportToForm] 等待网络空闲（框架联动解锁）")
                        ' Each level must settle before the next level types, because later levels
                        ' may depend on options this load brings in.
                        WaitForNetworkIdle(10, 500, 200)
                    Else
                        ' 本级字段值全空未键入，跳过网络空闲等待
                        Console.WriteLine("[ImportToForm] 本级字段值全空未键入，跳过网络空闲等待")
                    End If
                Next
            End If

            ' 构建导入脚本
            Dim importJs As String = $"(function(){{
                            try {{
                                var data = JSON.parse('{EscapeJsString(jsonData)}');
                                var mapping = {mappingJson};
                                var dateFields = {_lastImportDateFieldsJson};
                                var baseSel = '{EscapeJsString(baseSelector)}';
                                var strategy = {matchStrategy};

                                var stats = {{ Total: 0, Success: 0, Failed: 0, Skipped: 0, Details: [] }};

                                for (var key in data) {{
                                    if (!data.hasOwnProperty(key)) continue;
                                    stats.Total++;

                                    var value = data[key];
                                    var fieldName = (mapping && mapping[key]) ? mapping[key] : key;
                                    var $el = null;
                                    var foundBy = '';

                                    try {{
                                        if (strategy === 0 || strategy === 2) {{
                                            var selectors = [
                                                baseSel + ' #' + fieldName,
                                                baseSel + ' [name=""' + fieldName + '""]',
                                                baseSel + ' input[placeholder=""' + fieldName + '""]',
                                                baseSel + ' input[data-field=""' + fieldName + '""]',
                                                // dev 2026-10-10 表头弹窗字段融入：价格说明/业务事项是独立form（不在主form范围内，
                                                // 主范围搜不到=8/7 实测全部 Element not found 的真因）。追加弹窗范围候选，
                                                // 放数组末尾不抢既有字段匹配优先级（先主form后弹窗）
                                                '#promiseItem_form #' + fieldName,
                                                '#promiseItem_form [name=""' + fieldName + '""]',
                                                '#cusRemark_form #' + fieldName,
                                                '#cusRemark_form [name=""' + fieldName + '""]',
                                                '#specDeclFlagDiv #' + fieldName,
                                                '#specDeclFlagDiv [name=""' + fieldName + '""]'
                                            ];
                                            for (var i = 0; i < selectors.length; i++) {{
                                                $el = $(selectors[i]).first();
                                                if ($el.length) {{ foundBy = 'selector'; break; }}
                                            }}
                                        }}

                                        if ((!$el || !$el.length) && (strategy === 1 || strategy === 2)) {{
                                            var $label = $(baseSel + ' label:contains(""' + fieldName + '"")').filter(function() {{
                                                return $(this).text().trim() === fieldName;
                                            }}).first();
                                            if ($label.length) {{
                                                var forId = $label.attr('for');
                                                if (forId) {{ $el = $('#' + forId); if ($el.length) foundBy = 'label-for'; }}
                                                if (!$el || !$el.length) {{ $el = $label.find('input, select, textarea').first(); if ($el.length) foundBy = 'label-nested'; }}
                                                if (!$el || !$el.length) {{ $el = $label.parent().find('input, select, textarea').not($label.find('*')).first(); if ($el.length) foundBy = 'label-sibling'; }}
                                            }}
                                        }}

                                        if (!$el || !$el.length) {{
                                            stats.Failed++;
                                            stats.Details.push({{ Field: key, Status: 'Failed', Reason: 'Element not found' }});
                                            continue;
                                        }}

                                        var _skipReason = '';
                                        if ($el[0].disabled) {{ _skipReason = 'disabled'; }}
                                        else if ($el[0].readOnly) {{
                                            // dev 2026-10-10 表头弹窗字段融入：弹窗容器内字段（价格说明等关闭态自带 readonly）
                                            // 强制解锁后填——后台赋值不弹窗，通道已实测（2026-10-10 保存重载持久验证）
                                            if ($el.closest('#promiseItem_form,#cusRemark_form,#specDeclFlagDiv').length) {{
                                                $el.removeAttr('readonly');
                                            }} else {{
                                                _skipReason = 'readonly';
                                            }}
                                        }}
                                        if (_skipReason) {{
                                            stats.Skipped++;
                                            stats.Details.push({{ Field: key, Status: 'Skipped', Reason: 'Element is ' + _skipReason }});
                                            continue;
                                        }}

                                        var tagName = $el[0].tagName.toLowerCase();
                                        var inputType = ($el.attr('type') || '').toLowerCase();
                                        var isBootstrapSelect = $el.parent().hasClass('bootstrap-select') || $el.data('selectpicker');

                                        if (tagName === 'input' && (inputType === 'checkbox' || inputType === 'radio')) {{
                                            var boolVal = (value === true || value === 'true' || value === '1' || value === 1);
                                            $el.prop('checked', boolVal);
                                            $el[0].dispatchEvent(new Event('change', {{ bubbles: true }}));
                                            $el.trigger('change');
                                        }} else if (tagName === 'select' || isBootstrapSelect) {{
                                            $el.val(value == null ? '' : value.toString());
                                            if (isBootstrapSelect && $el.selectpicker) {{ $el.selectpicker('refresh'); $el.selectpicker('val', value == null ? '' : value.toString()); }}
                                            $el[0].dispatchEvent(new Event('focus', {{ bubbles: true }}));
                                            $el[0].dispatchEvent(new Event('input', {{ bubbles: true }}));
                                            $el[0].dispatchEvent(new Event('change', {{ bubbles: true }}));
                                            $el[0].dispatchEvent(new Event('blur', {{ bubbles: true }}));
                                            $el.trigger('change').trigger('select:change');
                                        }} else if (tagName === 'input' || tagName === 'textarea') {{
                                            if (dateFields.indexOf(key) >= 0) {{
                                                // 2026-11-12 测试台实证配方：原生 value setter 赋 8 位+
                                                // input 事件——页面模型同步（class=valid 暂存通过）。
                                                // 标准链（val+focus/input/change/blur）会让 laydate 弹面板
                                                // 处理后转异常态；键盘键入被 laydate 键盘处理器拦截。
                                                // 2026-11-12 全链实证补充：数据日期为空时跳过不填——新建页
                                                // 面默认今天日期，忠实赋空串会把默认值清掉（VBA 原语义=
                                                // 空值跳过，守门日志实证 iEDate 数据本身为空串）
                                                if (value === '' || value === null || value === undefined) {{
                                                    stats.Skipped++;
                                                    stats.Details.push({{ Field: key, Status: 'Skipped', Reason: 'Date empty - keep page default' }});
                                                    continue;
                                                }}
                                                var dsc = Object.getOwnPropertyDescriptor(window.HTMLInputElement.prototype, 'value');
                                                dsc.set.call($el[0], value.toString());
                                                $el[0].dispatchEvent(new Event('input', {{ bubbles: true }}));
                                            }} else {{
                                            $el.val('').val(value == null ? '' : value.toString());
                                            $el[0].dispatchEvent(new Event('focus', {{ bubbles: true }}));
                                            $el[0].dispatchEvent(new Event('input', {{ bubbles: true }}));
                                            $el[0].dispatchEvent(new Event('change', {{ bubbles: true }}));
                                            $el[0].dispatchEvent(new Event('blur', {{ bubbles: true }}));
                                            $el.trigger('change');
                                            }}
                                            if ($el.hasClass('datepicker') || $el.attr('data-provide') === 'datepicker') {{ $el.datepicker('update', value); }}
                                        }}

                                        stats.Success++;
                                        stats.Details.push({{ Field: key, Status: 'Success', FoundBy: foundBy, Value: value }});
                                    }} catch(e) {{
                                        stats.Failed++;
                                        stats.Details.push({{ Field: key, Status: 'Error', Reason: e.message }});
                                    }}
                                }}

                                                // 日期字段终态复核（2026-11-12 全链实证）：后续字段事件可能
                                                // 让 laydate 面板弹出并重置日期输入——收尾统一关面板+空值重赋
                                                var bx = document.getElementById('laydate_box');
                                                if (bx && bx.style.display !== 'none') {{ bx.style.display = 'none'; }}
                                                for (var di = 0; di < dateFields.length; di++) {{
                                                    var dName = (mapping && mapping[dateFields[di]]) ? mapping[dateFields[di]] : dateFields[di];
                                                    var dEl = document.getElementById(dName) || document.getElementsByName(dName)[0];
                                                    if (!dEl) continue;
                                                    if (data[dateFields[di]] === '' || data[dateFields[di]] === undefined || data[dateFields[di]] === null) continue;
                                                    if (!dEl.value || dEl.value === '') {{
                                                        var dsc2 = Object.getOwnPropertyDescriptor(window.HTMLInputElement.prototype, 'value');
                                                        dsc2.set.call(dEl, String(data[dateFields[di]] === undefined ? '' : data[dateFields[di]]));
                                                        dEl.dispatchEvent(new Event('input', {{ bubbles: true }}));
                                                    }}
                                                }}

                                return JSON.stringify(stats);
                            }} catch(e) {{
                                return JSON.stringify({{ Total: 0, Success: 0, Failed: 0, Error: e.message }});
                            }}
                        }})()"

            ' ===== 步骤5: 执行脚本（含iFrame上下文透传）=====
            Dim resultJson As String
            ' The script looks up each data key, or its mapped name. Strategy 0 uses selectors
            ' only, 1 uses labels only, and 2 tries selectors and then labels; any other value
            ' matches nothing, so every field counts as Failed. Selectors are tried under baseSel
            ' by id, name, placeholder and data-field, then inside the three popup containers.
            ' Label matching needs exact trimmed text and follows the label's for attribute, then
            ' a nested control, then a sibling control. jsonData and baseSelector go through
            ' EscapeJsString because they sit inside single-quoted JS strings.
            If Not String.IsNullOrEmpty(_currentFrameSelector) Then
                ' With a frame selector set, the script is wrapped so it runs inside that frame.
                resultJson = ExecuteScript(BuildScriptWithFrameContext(importJs, False), Nothing, 15000, False)
            Else
                ' In the script, disabled elements are counted as Skipped, and so are readonly
                ' ones unless they sit inside a popup container, where readonly is removed and the
                ' field filled. Checkboxes and radios are checked for true, 'true', '1' or 1.
                ' Listed date fields are set through the native value setter plus one input event
                ' and are skipped when empty, which keeps the page default. A closing pass hides
                ' the date panel and re-sets date inputs the page left empty.
                resultJson = ExecuteScript(importJs, Nothing, 15000, False)
            End If

            ' ===== 步骤6: 解析结果 =====
            Dim result As Object = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(resultJson)
            ' The script always returns a JSON object. On a script-level error it has Total,
            ' Success and Failed all 0 plus Error but no Skipped, so it still takes the branch
            ' below, with Skipped logged as 0.
            Dim resultDict As Dictionary(Of String, Object) = TryCast(result, Dictionary(Of String, Object))
            ' A missing Total means the returned text is not in the expected stats shape, and it
            ' is only logged.
            If resultDict IsNot Nothing AndAlso resultDict.ContainsKey("Total") Then
                Dim skippedCount As Integer = 0
                ' Skipped arrives as a JSON integer, which CInt converts for the log line.
                If resultDict.ContainsKey("Skipped") Then skippedCount = CInt(resultDict("Skipped"))
                Console.WriteLine($"[ImportToForm] 完成: Total={resultDict("Total")}, Success={resultDict("Success")}, Failed={resultDict("Failed")}, Skipped={skippedCount}")
            Else
                ' The odd result is still returned to the caller below and is not turned into an
                ' error.
                Console.WriteLine($"[ImportToForm] 完成，返回格式异常: {result}")
            End If

            ' ===== 导入后：日期字段终态守门 =====
            ' laydate 可能异步重置日期输入，短轮询复检并重赋；连续 2 轮无需重赋即退出，最多 6 轮
            If _lastImportDateFieldsJson <> "[]" Then
                ' The guard re-reads each listed date input and compares it with the wanted string
                ' from the data. Unlike the script's closing pass, it re-sets any differing value,
                ' not only empty ones, using the same native setter and input event. It returns
                ' the names it re-set and each field's value and wanted value. Fields whose wanted
                ' value is empty are only recorded, never written.
                Dim guardJs As String = "(function(){try{var dateFields=" & _lastImportDateFieldsJson &
                    ";var mapping=" & mappingJson & ";var data=JSON.parse('" & EscapeJsString(jsonData) & "');" &
                    "var bx=document.getElementById('laydate_box');if(bx)bx.style.display='none';" &
                    "var refilled=[];var states=[];for(var i=0;i<dateFields.length;i++){var k=dateFields[i];" &
                    "var dName=(mapping&&mapping[k])?mapping[k]:k;" &
                    "var el=document.getElementById(dName)||document.getElementsByName(dName)[0];if(!el)continue;" &
                    "var want=String(data[k]===undefined?'':data[k]);" &
                    "states.push(dName+'='+el.value+'/'+want);" &
                    "if(want==='')continue;" &
                    "if(el.value!==want){var dsc=Object.getOwnPropertyDescriptor(window.HTMLInputElement.prototype,'value');" &
                    "dsc.set.call(el,want);el.dispatchEvent(new Event('input',{bubbles:true}));" &
                    "refilled.push(dName);}}return JSON.stringify({refilled:refilled,states:states});}" &
                    "catch(e){return JSON.stringify({err:e.message});}})()"
                ' Counts consecutive rounds that needed no re-set.
                Dim stableRounds As Integer = 0
                ' For example, if round 1 re-sets a field, the count stays 0; rounds 2 and 3 are
                ' clean, the count reaches 2, and the loop stops after three rounds of 600 ms.
                ' Without two clean rounds in a row it stops after six.
                For guardRound As Integer = 1 To 6
                    Thread.Sleep(600)
                    ' This script is not wrapped for the frame, so it runs in the top-level page
                    ' context.
                    Dim guardJson As String = ExecuteScript(guardJs, Nothing, 15000, False)
                    ' True only when the refilled array has at least one entry. A result holding
                    ' only err has no refilled key and counts as a clean round.
                    Dim BaseType As Boolean = guardJson.Contains("""refilled"":[""") OrElse (guardJson.Contains("""refilled"":[") AndAlso Not guardJson.Contains("""refilled"":[]"))
                    DebugLog($"[ImportToForm] 日期守门第{guardRound}轮：" & guardJson)
                    If Not BaseType Then
                        stableRounds += 1
                        If stableRounds >= 2 Then Exit For
                    Else
                        ' A re-set starts the stability count over, so two clean rounds must be
                        ' consecutive.
                        stableRounds = 0
                    End If
                Next
            End If

            ' Returns the parsed stats dictionary with Total, Success, Failed, Skipped and
            ' Details, or whatever the script returned.
            Return result
        Catch ex As Exception
            DebugLog($"[ImportToForm] 异常: {ex.Message}")
            ' Returns zero counts and the exception message, the same shape as the empty-data
            ' case.
            Return CreateResultDict(0, 0, New List(Of String) From {ex.Message})
        End Try
    End Function

    ' ===== 数据合并：将分段表头（表头/价格说明/业务事项/特殊业务）合并为顶层模式 =====
    ' 触发条件：JSON顶层存在任一分段键
    ' 处理方式：先复制顶层字段，再展开分段字段（分段字段覆盖同名顶层字段）
    Private Function SwMergeHeaderSections(jsonData As String) As String
        ' Any failure returns the input unchanged, so a bad merge never stops the import.
        Try
            If String.IsNullOrEmpty(jsonData) Then Return jsonData
            Dim trimmed As String = jsonData.TrimStart()
            ' Only a JSON object can hold section keys, so arrays and other text pass through
            ' unmerged.
            If Not trimmed.StartsWith("{") Then Return jsonData

            ' Parsed from the left-trimmed text. Unmerged input returns the untrimmed original.
            Dim root As Newtonsoft.Json.Linq.JObject =
                Newtonsoft.Json.Linq.JObject.Parse(trimmed)

            ' 分段名单
            Dim sectionNames() As String = {"表头", "表头clean", "价格说明", "业务事项", "特殊业务"}
            ' 顶层模式的非合并键（不并入结果）
            Dim preserveKeys() As String = {"集装箱", "随附单据", "随附单证", "检验检疫", "其他包装", "status"}

            ' 仅当顶层存在分段键时才合并
            Dim hasSection As Boolean = False
            For Each key As String In sectionNames
                ' With the current lists no section name is in preserveKeys, so whether the key is
                ' present decides alone.
                If Not Array.IndexOf(preserveKeys, key) >= 0 AndAlso root.ContainsKey(key) Then
                    hasSection = True
                    Exit For
                End If
            Next
            ' Without any section key the text is returned as is, keeping its formatting and the
            ' preserved keys.
            If Not hasSection Then Return jsonData

            ' The result is built fresh, so section keys and preserved keys are absent from the
            ' output rather than kept alongside.
            Dim merged As New Newtonsoft.Json.Linq.JObject()

            ' 第一轮：复制所有顶层字段（跳过分段键与非合并键）
            For Each prop As Newtonsoft.Json.Linq.JProperty In root.Properties()
                ' Section keys are expanded in the second pass instead of being copied as strings.
                If Array.IndexOf(sectionNames, prop.Name) >= 0 Then Continue For
                ' Preserved keys such as "集装箱" are dropped from the merged form data entirely.
                If Array.IndexOf(preserveKeys, prop.Name) >= 0 Then Continue For
                ' Top-level fields are written first so that section fields with the same name
                ' overwrite them.
                merged(prop.Name) = prop.Value
            Next

            ' 第二轮：展开分段的内置 JSON，写入字段
            For Each key As String In sectionNames
                ' Sections are expanded in list order, so for a duplicate name "特殊业务" overrides
                ' "价格说明", which overrides "表头".
                If Not root.ContainsKey(key) Then Continue For
                Dim sectionToken As Newtonsoft.Json.Linq.JToken = root(key)
                ' A section must be a JSON string holding an object. A section that is already a
                ' nested object, or is null or a number, is skipped.
                If sectionToken Is Nothing OrElse sectionToken.Type <> Newtonsoft.Json.Linq.JTokenType.String Then
                    Continue For
                End If
                Dim sectionStr As String = CStr(sectionToken).Trim()
                ' For example, "{}" passes and adds nothing, while "" or "abc" are skipped.
                If sectionStr.Length < 2 OrElse Not sectionStr.StartsWith("{") Then Continue For

                Dim sectionObj As Newtonsoft.Json.Linq.JObject = Nothing
                Try
                    sectionObj = Newtonsoft.Json.Linq.JObject.Parse(sectionStr)
                Catch
                    ' A section with broken JSON is skipped alone, and the other sections still
                    ' merge.
                    Continue For
                End Try

                For Each prop As Newtonsoft.Json.Linq.JProperty In sectionObj.Properties()
                    ' Example: {"a":1,"表头":"{\"a\":2,\"b\":3}"} becomes {"a":2,"b":3}.
                    merged(prop.Name) = prop.Value
                Next
            Next

            DebugLog("[SwMergeHeaderSections] 分段已合并，字段数=" & CStr(merged.Count))
            ' Compact output keeps the text small for embedding in the import script.
            Return merged.ToString(Newtonsoft.Json.Formatting.None)
        Catch ex As Exception
            DebugLog("[SwMergeHeaderSections] 合并异常原样返回: " & ex.Message)
            Return jsonData
        End Try
    End Function

    ' ===== 2D数组方式导入表单 =====
    ' formSelector 传纯数字时自动包成 form[id]:eq(n)
    Public Function ImportToForm2DArray(data As Object,
                        Optional formSelector As String = "form[id]:eq(0)",
                        Optional section As FieldMapping.DataSection = FieldMapping.DataSection.HeaderAuto,
                        Optional titles As Object = Nothing,
                        Optional keyMapping As Object = Nothing,
                        Optional isImport As Boolean = True,
                        Optional extend As Boolean = True,
                        Optional triggerFields As String = "") As Object Implements ICDPWebSocket.ImportToForm2DArray
        ' Exceptions here return the integer 0, unlike ImportToForm's dictionary results.
        Try
            ' formSelector 数字传入 "4" → 自动 form[id]:eq(4)
            If IsNumeric(formSelector) Then
                ' Wrapped here as well, so ImportToForm receives a non-numeric selector and leaves
                ' it unchanged.
                formSelector = String.Format("form[id]:eq({0})", formSelector)
            End If
            ' 将2D数组的数据转换成 json 格式的字符串
            Dim jsonStr As String = mArr.Convert2DToJson(data, section, titles, keyMapping, isImport, extend)
            ' 使用 JSON 方式导入，触发链字段由调用方显式传入
            Return ImportToForm(jsonStr, Nothing, formSelector, 0, triggerFields, False)

        Catch ex As Exception
            DebugLog($"[ImportToTable2DArray] 异常: {ex.Message}")
            ' Exceptions thrown inside ImportToForm are handled there and never reach this catch.
            Return 0
        End Try
    End Function

#End Region

End Class
End Namespace
