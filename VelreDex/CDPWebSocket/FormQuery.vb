' Wraps a CDPWebSocket connection so that one form, identified by a CSS selector, can be read,
' filled, cleared, validated and serialized by field names instead of raw selectors. Most
' operations start in ResolveFieldSelector, which runs up to four small page scripts (name, id,
' label text, placeholder) and caches the first absolute selector found for each field.
' GetFieldElement then turns that selector into an element plus a coarse kind string, and
' SetField, ClearField, GetFieldOptions and PickOption branch on that kind. Fill and FillFromJson
' flatten their input into a string dictionary and pass it entry by entry into SetField, while
' Import, ImportElements, ToJson and GetEmptyTemplate hand the work to CDPWebSocket with the
' stored base selector. Every script embeds the base selector and field text into single-quoted
' JavaScript literals after escaping apostrophes, and the public methods catch exceptions and
' return False, zero, an empty string or an empty list instead.
Imports System.Runtime.InteropServices
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Namespace CDPWebSocket
    ''' <summary>
    ''' ComVisible, ClassInterfaceType.None and ComDefaultInterface together expose the class to COM
    ''' through IFormQuery, so COM clients see the members declared on that interface rather than a
    ''' generated class interface.
    ''' </summary>
    <ComVisible(True)>
    <Guid("61503C66-4BE1-476D-9F9D-D13DBEB00654")>
    <ClassInterface(ClassInterfaceType.None)>
    <ComDefaultInterface(GetType(IFormQuery))>
    Public Class FormQuery
        Implements IFormQuery

#Region "内部依赖"
        Friend mArr As New VelreDex.ArrayCOM.ArrayCOM()
        ''' <summary>
        ''' Used by ToDictionary and GetEmptyTemplate to turn the JSON text returned from
        ''' CDPWebSocket into a DictionaryCOM.
        ''' </summary>
        Friend mJson As New VelreDex.JsonCOM.JsonCOM()
        Friend mApi As New VelreDex.ApiHelper.ApiHelper()
        Friend mDic As New VelreDex.DictionaryCOM.DictionaryCOM()
        Friend mList As New VelreDex.ListCOM.ListCOM()
        Friend mMd As New VelreDex.MethodCOM.MethodCOM()
#End Region

        ' ═══════════════════════════════════════════════════════════════
        '  字段
        ' ═══════════════════════════════════════════════════════════════

        Private ReadOnly _cdp As CDPWebSocket
        ''' <summary>
        ''' CSS selector of the form container that every page script resolves with
        ''' document.querySelector before it searches inside. Cached field selectors are this text,
        ''' a space, and then a relative part. PickRadio treats an empty value as the whole
        ''' document; in the other scripts querySelector('') throws inside the script's try, and the
        ''' script returns its failure value.
        ''' </summary>
        Private ReadOnly _baseSelector As String

        ''' <summary>
        ''' 元素缓存：field -> 展开后的绝对CSS选择器（相对于页面）
        ''' </summary>
        Private ReadOnly _fieldCache As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        ''' <summary>
        ''' Guards every read and write of _fieldCache. The lookup scripts run outside the lock, so
        ''' two threads resolving the same new field can both query the page, and the later write
        ''' replaces the earlier one. Keys compare case-insensitively, so "Phone" and "phone" share
        ''' one entry, and nothing in this class removes an entry once it is stored.
        ''' </summary>
        Private ReadOnly _cacheLock As New Object()

        ' ═══════════════════════════════════════════════════════════════
        '  构造（由工厂方法 From 调用，不对外暴露）
        ' ═══════════════════════════════════════════════════════════════

        Friend Sub New(cdp As CDPWebSocket, baseSelector As String)
            ' Stores the connection and the selector without touching the page; a selector that
            ' matches nothing only shows up later as failed lookups.
            _cdp = cdp
            _baseSelector = baseSelector
        End Sub

        ' ═══════════════════════════════════════════════════════════════
        '  工厂方法
        ' ═══════════════════════════════════════════════════════════════

        Public Shared Function From(cdp As CDPWebSocket, baseSelector As String) As FormQuery
            ' Public way to create an instance, because the constructor is Friend and cannot be
            ' called from outside the assembly or from COM.
            Return New FormQuery(cdp, baseSelector)
        End Function

        ' ═══════════════════════════════════════════════════════════════
        '  内部：字段定位
        ' ═══════════════════════════════════════════════════════════════

        ''' <summary>
        ''' 通过 base_selector（相对路径）和 field（name/label/placeholder）定位元素
        ''' 缓存 key = field，value = 展开后的绝对 CSS 选择器
        ''' </summary>
        Private Function ResolveFieldSelector(field As String) As String
            ' An empty or null field name returns the empty string at once, which every caller
            ' treats as "not found".
            If String.IsNullOrEmpty(field) Then Return ""

            ' 查询缓存（线程安全）
            SyncLock _cacheLock
                ' A cache hit skips all page scripts. Only successful resolutions are stored, so a
                ' field that was missing is queried again on every call, which is what lets
                ' WaitForField poll for it.
                If _fieldCache.ContainsKey(field) Then Return _fieldCache(field)
            End SyncLock

            ' Both values go into single-quoted JavaScript literals, so each apostrophe becomes \'
            ' first; for example the field O'Neil reaches the script as O\'Neil. Backslashes and
            ' double quotes are left as they are here.
            Dim escBase = _baseSelector.Replace("'", "\'")
            Dim escField = field.Replace("'", "\'")
            Dim resultSelector = ""
            Dim js As String
            Dim result As String

            ' 策略1: name 匹配
            js = $"(function(){{ try{{ var base = document.querySelector('{escBase}'); if(!base) return ''; var el = base.querySelector('[name=""{escField}""]'); if(el) return el.tagName.toLowerCase() + '[name=""{escField}""]'; return ''; }}catch(e){{ return ''; }} }})()"
            ' Strategy 1 looks inside the base for an element whose name attribute equals the
            ' field and returns the tag plus an attribute selector, e.g. input[name="mobile"].
            ' With base #f1 the cached selector then becomes #f1 input[name="mobile"].
            result = _cdp.ExecuteScript(js, Nothing, 15000, False)
            If Not String.IsNullOrEmpty(result) Then
                resultSelector = $"{_baseSelector} {result}"
            End If

            ' 策略1.5: id 匹配
            If String.IsNullOrEmpty(resultSelector) Then
                ' Strategy 1.5 runs only when the name probe found nothing and treats the field as
                ' an element id, returning #field. A field such as "a b", or one starting with a
                ' digit, is not a valid id selector; querySelector then throws, the script's catch
                ' handles it, and the result is empty.
                js = $"(function(){{ try{{ var base = document.querySelector('{escBase}'); if(!base) return ''; var el = base.querySelector('#{escField}'); if(el) return '#' + '{escField}'; return ''; }}catch(e){{ return ''; }} }})()"
                result = _cdp.ExecuteScript(js, Nothing, 15000, False)
                If Not String.IsNullOrEmpty(result) Then
                    resultSelector = $"{_baseSelector} {result}"
                End If
            End If

            ' 策略2: label 文本匹配
            If String.IsNullOrEmpty(resultSelector) Then
                ' Strategy 2 matches visible label text. The first label or span.control-label
                ' whose trimmed text equals or contains the field wins, so field "Name" can bind
                ' to a label reading "User Name" if that label comes first in document order. From
                ' the label's nearest enclosing div it walks forward through the siblings to the
                ' first div.itswInput. If there is none, it takes the first div.itswInput under
                ' that div's parent, then the first input, select or textarea inside. The returned
                ' selector prefers name, then id, and otherwise uses :nth-child(1).
                js = $"(function(){{
                    try{{
                        var base = document.querySelector('{escBase}');
                        if(!base) return '';

                        // 查找所有 label，进行文本模糊匹配
                        var labels = base.querySelectorAll('label, span.control-label, div.itswLable label');
                        var targetLabel = null;

                        for(var i=0; i<labels.length; i++){{
                            var txt = (labels[i].textContent || '').trim();
                            // 支持完全匹配或包含匹配
                            if(txt === '{escField}' || txt.indexOf('{escField}') !== -1){{
                                targetLabel = labels[i];
                                break;
                            }}
                        }}

                        if(!targetLabel) return '';

                        // 向上查找 div.itswLable 或直接父级 div
                        var lableContainer = targetLabel.closest('div.itswLable, div');
                        if(!lableContainer) return '';

                        // 查找相邻的 div.itswInput（紧邻兄弟）
                        var inputContainer = lableContainer.nextElementSibling;
                        while(inputContainer && !inputContainer.classList.contains('itswInput')){{
                            inputContainer = inputContainer.nextElementSibling;
                        }}

                        // 若没找到 itswInput，尝试查找父级下的所有 itswInput（处理复杂并列结构）
                        if(!inputContainer){{
                            var parent = lableContainer.parentElement;
                            if(parent){{
                                var siblings = parent.querySelectorAll('div.itswInput');
                                if(siblings.length > 0){{
                                    inputContainer = siblings[0];
                                }}
                            }}
                        }}

                        if(!inputContainer) return '';

                        // 在 inputContainer 内查找表单元素
                        var inputs = inputContainer.querySelectorAll('input, select, textarea');
                        if(inputs.length === 0) return '';

                        // 返回第一个匹配元素的选择器（优先name，其次id）
                        var first = inputs[0];
                        var sel = first.tagName.toLowerCase();
                        if(first.name) sel += '[name=""' + first.name + '""]';
                        else if(first.id) sel += '#' + first.id;
                        else sel += ':nth-child(1)';

                        return sel;

                    }}catch(e){{
                        console.error('label定位错误:', e);
                        return '';
                    }}
                }})()"
                ' Any non-empty string from the script counts as success. The script returns ''
                ' for every miss and for every exception, so the VB side does no further checking.
                result = _cdp.ExecuteScript(js, Nothing, 15000, False)
                If Not String.IsNullOrEmpty(result) Then
                    resultSelector = $"{_baseSelector} {result}"
                End If
            End If

            ' 策略2.5: placeholder 匹配
            If String.IsNullOrEmpty(resultSelector) Then
                ' Strategy 2.5 is the last resort. It takes the first input or textarea whose
                ' placeholder contains the field text and describes it by name, then id. When the
                ' element has neither, the selector ends in :nth-child built from the loop
                ' position i+1.
                js = $"(function(){{ try{{ var base = document.querySelector('{escBase}'); if(!base) return ''; var inputs = base.querySelectorAll('input,textarea'); for(var i=0;i<inputs.length;i++){{ var ph = (inputs[i].getAttribute('placeholder') || '').trim(); if(ph.indexOf('{escField}') !== -1){{ return inputs[i].tagName.toLowerCase() + (inputs[i].name ? '[name=""' + inputs[i].name + '""]' : (inputs[i].id ? '#' + inputs[i].id : ':nth-child(' + (i+1) + ')')); }} }} return ''; }}catch(e){{ return ''; }} }})()"
                result = _cdp.ExecuteScript(js, Nothing, 15000, False)
                If Not String.IsNullOrEmpty(result) Then
                    resultSelector = $"{_baseSelector} {result}"
                End If
            End If

            ' 缓存有效结果
            If Not String.IsNullOrEmpty(resultSelector) Then
                ' Only non-empty results are cached, under the same lock that the lookup uses.
                SyncLock _cacheLock
                    _fieldCache(field) = resultSelector
                End SyncLock
            End If

            ' Returns '' when all four strategies fail; callers use that value as the not-found
            ' signal.
            Return resultSelector
        End Function

        ''' <summary>
        ''' 查找字段元素及其类型（带缓存）
        ''' 返回：(元素, 类型) 。类型："text","select","radio","checkbox","button","textarea","file"
        ''' </summary>
        Private Function GetFieldElement(field As String) As Tuple(Of IWebElement, String)
            ' 解析选择器（缓存优先）
            Dim fullSel = ResolveFieldSelector(field)
            ' A field that cannot be resolved yields a Nothing element with kind "unknown", the
            ' pair that every caller checks before acting.
            If String.IsNullOrEmpty(fullSel) Then
                Return Tuple.Create(DirectCast(Nothing, IWebElement), "unknown")
            End If

            ' 用完整绝对选择器查找元素（不传 base_selector，用 fullSel 作为主选择器）
            Dim el = _cdp.FindElementByCss(fullSel, "", 0, 1, 2, "", 0F, 0, "and或or", "", "")
            ' The selector came from the page, and possibly from the cache, so the element can
            ' still be absent now, for example after the page re-rendered. That case is reported
            ' the same way as an unresolved field.
            If el Is Nothing Then
                Return Tuple.Create(DirectCast(Nothing, IWebElement), "unknown")
            End If

            ' 确定元素类型
            Dim tag = el.TagName().ToLower()
            ' Maps the tag and input type to one of text, radio, checkbox, file, button, select or
            ' textarea. Any other tag stays "unknown", and SetField sends unknown kinds to a plain
            ' SetValue.
            Dim ftype As String = "unknown"

            ' Input types that are not listed, such as date or color, fall into Case Else and are
            ' handled as text. Hidden inputs are also treated as text, so SetField will write into
            ' them.
            If tag = "input" Then
                ' Lower-casing makes type="Radio" and type="radio" compare the same.
                Dim t = el.GetAttribute("type").ToLower()
                Select Case t
                    Case "text", "password", "email", "number", "tel", "url", "search", "hidden"
                        ftype = "text"
                    Case "radio"
                        ftype = "radio"
                    Case "checkbox"
                        ftype = "checkbox"
                    Case "file"
                        ftype = "file"
                    Case "button", "submit", "reset"
                        ftype = "button"
                    Case Else
                        ftype = "text"
                End Select
            ElseIf tag = "select" Then
                ftype = "select"
            ElseIf tag = "textarea" Then
                ftype = "textarea"
            ElseIf tag = "button" Then
                ftype = "button"
            End If

            Return Tuple.Create(el, ftype)
        End Function

        ' ═══════════════════════════════════════════════════════════════
        '  set / get / clear
        ' ═══════════════════════════════════════════════════════════════

        ''' <summary>
        ''' 根据 field 名称设置对应表单项的值
        ''' </summary>
        Public Function SetField(field As String, value As String, Optional isSendKeys As Boolean = False) As Boolean Implements IFormQuery.SetField
            ' Dispatches on the kind returned by GetFieldElement, and each branch returns on its
            ' own. An exception from the lookup or from any element call becomes False.
            Try
                Dim fieldResult = GetFieldElement(field)
                Dim el = fieldResult.Item1
                Dim ftype = fieldResult.Item2

                If el Is Nothing Then Return False

                ' 文本类 / textarea
                If ftype = "text" OrElse ftype = "textarea" Then
                    If isSendKeys Then
                        ' With isSendKeys the value is typed through SendKeys instead of being
                        ' assigned, and no extra input or change events are dispatched on this
                        ' path.
                        el.SendKeys(value, 5, False, True)
                    Else
                        ' After the direct assignment, a script finds the element again through
                        ' GetIdOrPath and fires bubbling input and change events, so listeners
                        ' that watch those events see the new value.
                        el.SetValue(value, False)
                        ' 触发 input/change 事件
                        _cdp.ExecuteScript($"var el = document.querySelector('{el.GetIdOrPath().Replace("'", "\'")}'); if(el){{ el.dispatchEvent(new Event('input',{{bubbles:true}})); el.dispatchEvent(new Event('change',{{bubbles:true}})); }}", Nothing, 15000, False)
                    End If
                    Return True
                End If

                ' <select> 元素：使用原生 JS 设置选项
                If ftype = "select" Then
                    ' 方法1: 原生 JS 设置 select 的值
                    Dim js = $"(function(){{ try{{ var sel = document.querySelector('{el.GetIdOrPath().Replace("'", "\'")}'); if(!sel) return false; sel.value = '{value.Replace("'", "\'")}'; if(sel.selectedIndex < 0) return false; sel.dispatchEvent(new Event('change',{{bubbles:true}})); return true; }}catch(e){{ return false; }} }})()"
                    ' The first attempt assigns the value to select.value. If no option carries
                    ' that value, the browser leaves selectedIndex at -1 and the script reports
                    ' false, which moves on to matching option text. Example: for an option with
                    ' value 110 and text Beijing, SetField(f, "Beijing") fails here and succeeds
                    ' in the fallback.
                    Dim result = _cdp.ExecuteScript(js, Nothing, 15000, False)
                    ' The script result is compared with the literal text "true", so only the
                    ' script's true return counts as success.
                    If result = "true" Then Return True

                    ' 方法2: 通过匹配选项文本选择
                    Dim jsFallback = $"(function(){{ try{{ var sel = document.querySelector('{el.GetIdOrPath().Replace("'", "\'")}'); if(!sel) return false; var opts = sel.querySelectorAll('option'); for(var i=0;i<opts.length;i++){{ if((opts[i].textContent || '').trim() === '{value.Replace("'", "\'")}'){{ sel.selectedIndex = i; sel.dispatchEvent(new Event('change',{{bubbles:true}})); return true; }} }} return false; }}catch(e){{ return false; }} }})()"
                    ' The fallback picks the first option whose trimmed text equals the value
                    ' exactly and case-sensitively, sets selectedIndex to it and fires change.
                    result = _cdp.ExecuteScript(jsFallback, Nothing, 15000, False)
                    Return result = "true"
                End If

                ' radio 按钮：按 field（name）或 value 查找
                If ftype = "radio" Then
                    ' 重新用 JS 查找所有可能的 radio
                    Dim escBase = _baseSelector.Replace("'", "\'")
                    ' Radios are not set through the resolved element. The script rescans the base
                    ' for radios whose name equals the field or whose value equals the requested
                    ' value. Among those it checks the first one whose label[for=id] text or own
                    ' value equals the value, and fires change on it.
                    Dim escField = field.Replace("'", "\'")
                    Dim escValue = value.Replace("'", "\'")
                    Dim js = $"(function(){{ try{{ var base = document.querySelector('{escBase}'); if(!base) return false; var radios = base.querySelectorAll('input[type=""radio""]'); for(var i=0;i<radios.length;i++){{ if(radios[i].name === '{escField}' || radios[i].value === '{escValue}'){{ var lbl = base.querySelector('label[for=""' + radios[i].id + '""]'); if(lbl && (lbl.textContent || '').trim() === '{escValue}'){{ radios[i].checked = true; radios[i].dispatchEvent(new Event('change',{{bubbles:true}})); return true; }} if(radios[i].value === '{escValue}'){{ radios[i].checked = true; radios[i].dispatchEvent(new Event('change',{{bubbles:true}})); return true; }} }} }} return false; }}catch(e){{ return false; }} }})()"
                    Dim result = _cdp.ExecuteScript(js, Nothing, 15000, False)
                    Return result = "true"
                End If

                ' checkbox
                If ftype = "checkbox" Then
                    ' "true" or "checked" in any case, or "1", checks the box; every other value,
                    ' including "yes" or "", unchecks it. True is returned once SetBool returns,
                    ' without reading the state back.
                    el.SetBool(If(value.ToLower() = "true" OrElse value = "1" OrElse value.ToLower() = "checked", "true", "false"), 0, "")
                    Return True
                End If

                ' file input：file 只能通过 SetFileInputFile 设置，直接返回 False
                If ftype = "file" Then Return False

                ' default
                el.SetValue(value, False)
                ' Button and unknown kinds end here with a plain SetValue.
                Return True

            Catch
                Return False
            End Try
        End Function

        ''' <summary>
        ''' 设置某 field 下第 index 个（从 1 开始）表单元素的值
        ''' 查找逻辑：找到包含 field 文本的标签 → 取紧邻的下一个 div（包含 input/select/textarea）→ 取其中第 index 个表单元素
        ''' </summary>
        Public Function SetFieldIndex(field As String, index As Integer, value As String, Optional isSendKeys As Boolean = False) As Boolean Implements IFormQuery.SetFieldIndex
            ' Works without the field cache: each call reruns the label search, so a control
            ' beside a label can be addressed by position even when several controls share one
            ' label. For example, index 2 picks the second of two inputs under the same label.
            Try
                ' 用 JS 动态定位到目标表单元素，返回其相对于 base 的选择器
                Dim escBase = _baseSelector.Replace("'", "\'")
                Dim escField = field.Replace("'", "\'")
                Dim jsLocate = $"(function(){{ 
                    try{{ 
                        var base = document.querySelector('{escBase}'); 
                        if(!base) return ''; 
                        var labels = base.querySelectorAll('label, span.control-label');
                        var targetLabel = null;
                        for(var i=0; i<labels.length; i++){{ 
                            var txt = (labels[i].textContent || '').trim(); 
                            if(txt === '{escField}' || txt.indexOf('{escField}') !== -1){{ 
                                targetLabel = labels[i]; break; 
                            }} 
                        }} 
                        if(!targetLabel) return '';
                        var container = targetLabel.closest('div.itswLable, div');
                        if(!container) return '';
                        var inputContainer = container.nextElementSibling;
                        while(inputContainer && !inputContainer.classList.contains('itswInput')){{ 
                            inputContainer = inputContainer.nextElementSibling; 
                        }} 
                        if(!inputContainer){{ 
                            var parent = container.parentElement;
                            if(parent){{ 
                                var siblings = parent.querySelectorAll('div.itswInput');
                                if(siblings.length > 0) inputContainer = siblings[0]; 
                            }} 
                        }} 
                        if(!inputContainer) return '';
                        var inputs = inputContainer.querySelectorAll('input, select, textarea');
                        var idx = {index} - 1; // 1-based 转 0-based
                        if(idx < 0 || idx >= inputs.length) return '';
                        var target = inputs[idx];
                        var sel = target.tagName.toLowerCase() + (target.name ? '[name=""' + target.name + '""]' : (target.id ? '#' + target.id : ''));
                        return sel;
                    }}catch(e){{ return ''; }} 
                }})()"
                ' The script converts the 1-based index to 0-based and returns '' when the index
                ' is below 1 or beyond the number of controls; index 3 with two controls therefore
                ' ends in False. The returned part is the tag plus [name] or #id, or only the tag
                ' when the control has neither.
                Dim relativeSel = _cdp.ExecuteScript(jsLocate, Nothing, 15000, False)

                If String.IsNullOrEmpty(relativeSel) Then
                    Return False
                End If

                ' Joined to the base with a space, the same shape that ResolveFieldSelector
                ' produces, but the result is not stored in _fieldCache.
                Dim fullSel = $"{_baseSelector} {relativeSel}"

                ' 找到元素
                Dim el = _cdp.FindElementByCss(fullSel, "", 0, 1, 2, "", 0F, 0, "and或or", "", "")
                If el Is Nothing Then Return False

                If isSendKeys Then
                    el.SendKeys(value, 5, False, True)
                Else
                    el.SetValue(value, False)
                End If

                ' 触发 input/change 事件，确保框架（Vue/React 等）能捕获值变化
                Try
                    ' Event dispatch has its own Try, so a failure here still returns True because
                    ' the value was already written. Unlike SetField, events fire here after
                    ' SendKeys too. The selector is escaped again because it goes into a new
                    ' script literal.
                    Dim escDispatchSel = $"{_baseSelector.Replace("'", "\'")} {relativeSel.Replace("'", "\'")}"
                    Dim jsDispatch = $"(function(){{ try{{ var el = document.querySelector('{escDispatchSel}'); if(!el) return; el.dispatchEvent(new Event('input', {{bubbles:true}})); el.dispatchEvent(new Event('change', {{bubbles:true}})); }}catch(e){{}} }})()"
                    _cdp.ExecuteScript(jsDispatch, Nothing, 15000, False)
                Catch
                    ' 事件分发失败不影响已设置的值
                End Try

                Return True
            Catch
                Return False
            End Try
        End Function

        ''' <summary>
        ''' 根据 field 名称获取对应表单项的值
        ''' </summary>
        Public Function GetField(field As String) As String Implements IFormQuery.GetField
            ' Returns whatever the element's GetValue gives. It returns "" when the field is not
            ' found or when any call throws, so an empty result alone does not show that the field
            ' exists and is blank.
            Try
                Dim fieldResult = GetFieldElement(field)
                Dim el = fieldResult.Item1
                If el Is Nothing Then Return ""
                Return el.GetValue()
            Catch
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' 根据 field 名称清除对应表单项的值
        ''' </summary>
        Public Function ClearField(field As String, Optional triggerEvent As Boolean = True) As Boolean Implements IFormQuery.ClearField
            ' Branches on the kind like SetField does. triggerEvent controls event dispatch only
            ' on the text and textarea path.
            Try
                Dim fieldResult = GetFieldElement(field)
                Dim el = fieldResult.Item1
                Dim ftype = fieldResult.Item2

                If el Is Nothing Then Return False

                If ftype = "text" OrElse ftype = "textarea" Then
                    el.SetValue("", False)
                    If triggerEvent Then
                        _cdp.ExecuteScript($"var el = document.querySelector('{el.GetIdOrPath().Replace("'", "\'")}'); if(el){{ el.dispatchEvent(new Event('input',{{bubbles:true}})); el.dispatchEvent(new Event('change',{{bubbles:true}})); }}", Nothing, 15000, False)
                    End If
                    Return True
                End If

                ' select：清除选中项
                If ftype = "select" Then
                    ' For selects, selectedIndex -1 plus an empty value leaves no option chosen.
                    ' Change and input are fired here whether or not triggerEvent is set.
                    _cdp.ExecuteScript($"var el = document.querySelector('{el.GetIdOrPath().Replace("'", "\'")}'); if(el){{ el.selectedIndex = -1; el.value = ''; el.dispatchEvent(new Event('change',{{bubbles:true}})); el.dispatchEvent(new Event('input',{{bubbles:true}})); }}", Nothing, 15000, False)
                    Return True
                End If

                ' checkbox / radio：取消选中
                If ftype = "checkbox" OrElse ftype = "radio" Then
                    ' Both checkbox and radio kinds are unchecked through SetBool on the resolved
                    ' element.
                    el.SetBool("false", 0, "")
                    Return True
                End If

                ' 其他：清空 value
                el.SetValue("", False)
                Return True

            Catch
                Return False
            End Try
        End Function

        ' ═══════════════════════════════════════════════════════════════
        '  等待就绪 / 状态查询
        ' ═══════════════════════════════════════════════════════════════

        ''' <summary>判断字段是否存在</summary>
        Public Function HasField(field As String) As Boolean Implements IFormQuery.HasField
            ' A field counts as present when a selector can be resolved; the element itself is not
            ' fetched. Once a selector is cached, the answer comes from _fieldCache without
            ' querying the page again.
            Return Not String.IsNullOrEmpty(ResolveFieldSelector(field))
        End Function

        ''' <summary>判断字段值是否为空</summary>
        Public Function IsFieldEmpty(field As String) As Boolean Implements IFormQuery.IsFieldEmpty
            ' A field that cannot be found also reads as "", so this returns True for missing
            ' fields as well as for blank or whitespace-only ones.
            Dim value As String = GetField(field)
            Return String.IsNullOrWhiteSpace(value)
        End Function

        ''' <summary>获取字段类型</summary>
        Public Function GetFieldType(field As String) As String Implements IFormQuery.GetFieldType
            ' Returns "unknown" both when the field cannot be found and when the lookup throws.
            Try
                Dim fieldResult = GetFieldElement(field)
                Dim ftype = fieldResult.Item2
                If String.IsNullOrEmpty(ftype) Then Return "unknown"
                Return ftype
            Catch
                Return "unknown"
            End Try
        End Function

        ''' <summary>
        ''' 等待指定字段的元素出现（最多 timeout 秒）
        ''' </summary>
        Public Function WaitForField(field As String, Optional timeoutSeconds As Single = 10) As Boolean Implements IFormQuery.WaitForField
            Try
                ' An empty field is rejected up front. Otherwise one immediate check avoids any
                ' sleep when the field is already present.
                If String.IsNullOrEmpty(field) Then
                    Return False
                End If
                If HasField(field) Then Return True

                Dim sw = Stopwatch.StartNew()
                ' Seconds become milliseconds through CInt, so 2.5 gives 2500. A negative timeout
                ' is replaced by 30000, and 0 leaves only the initial check.
                Dim timeoutMs = CInt(timeoutSeconds * 1000)
                If timeoutMs < 0 Then timeoutMs = 30000
                ' Each round sleeps 200 ms before it checks, so a 2500 ms timeout allows about a
                ' dozen checks. A failed HasField can run up to four page scripts, so a round can
                ' take longer than the sleep, and the last round may end after the timeout has
                ' passed.
                While sw.ElapsedMilliseconds < timeoutMs
                    System.Threading.Thread.Sleep(200)
                    If HasField(field) Then Return True
                End While
                Return False
            Catch
                Return False
            End Try
        End Function

        ' ═══════════════════════════════════════════════════════════════
        '  Picker 公开方法（绑定 base_selector）
        ' ═══════════════════════════════════════════════════════════════

        ''' <summary>获取当前表单所有可用字段名</summary>
        Public Function GetFieldNames() As VelreDex.ListCOM.ListCOM Implements IFormQuery.GetFieldNames
            ' Builds a new list on each call. On any failure the list is returned as far as it was
            ' filled, which is usually empty.
            Dim mList As New VelreDex.ListCOM.ListCOM()
            Try
                Dim escBase = _baseSelector.Replace("'", "\'")
                ' The script collects names, ids and trimmed label texts as keys of one object, so
                ' duplicates collapse; an input named city plus a label reading city yields one
                ' entry. JavaScript puts integer-like keys first in ascending order and the rest
                ' in insertion order. Each entry is a string that one of ResolveFieldSelector's
                ' strategies could match.
                Dim js As String = $"(function(){{
                    try{{
                        var base = document.querySelector('{escBase}');
                        if(!base) return '[]';
                        var names = {{}};
                        // input/select/textarea 的 name 和 id
                        var els = base.querySelectorAll('input[name], select[name], textarea[name], input[id], select[id], textarea[id]');
                        for(var i=0;i<els.length;i++){{
                            if(els[i].name) names[els[i].name] = 1;
                            if(els[i].id) names[els[i].id] = 1;
                        }}
                        // label 文本
                        var labels = base.querySelectorAll('label, span.control-label, div.itswLable label');
                        for(var i=0;i<labels.length;i++){{
                            var txt = (labels[i].textContent || '').trim();
                            if(txt) names[txt] = 1;
                        }}
                        return JSON.stringify(Object.keys(names));
                    }}catch(e){{
                        return '[]';
                    }}
                }})()"
                Dim json As String = _cdp.ExecuteScript(js, Nothing, 15000, False)
                If Not String.IsNullOrEmpty(json) Then
                    ' The JSON array is deserialized into strings. Output that cannot be parsed
                    ' throws, and the Catch swallows it, so the list comes back empty.
                    Dim arr As String() = JsonConvert.DeserializeObject(Of String())(json)
                    If arr IsNot Nothing Then
                        For Each s As String In arr
                            mList.Add(s)
                        Next
                    End If
                End If
            Catch
            End Try
            Return mList
        End Function

        ''' <summary>获取指定字段的所有可选项（用于 select/radio/checkbox）</summary>
        Public Function GetFieldOptions(field As String) As VelreDex.ListCOM.ListCOM Implements IFormQuery.GetFieldOptions
            ' Returns an empty list for an empty field, an unresolved field, or any kind other
            ' than select, radio and checkbox.
            Dim mList As New VelreDex.ListCOM.ListCOM()
            Try
                If String.IsNullOrEmpty(field) Then Return mList

                Dim fieldResult = GetFieldElement(field)
                Dim el = fieldResult.Item1
                Dim ftype = fieldResult.Item2
                If el Is Nothing Then Return mList

                Dim escBase = _baseSelector.Replace("'", "\'")
                Dim escField = field.Replace("'", "\'")

                ' For a select, the options' trimmed texts are returned and blank ones are
                ' skipped. These texts, not the option values, are what SetField's text fallback
                ' and PickOption can match.
                If ftype = "select" Then
                    ' 所有 select option 文本
                    Dim js As String = $"(function(){{
                            try{{
                                var base = document.querySelector('{escBase}');
                                if(!base) return '[]';
                                var sel = document.querySelector('{el.GetIdOrPath().Replace("'", "\'")}');
                                if(!sel) return '[]';
                                var opts = sel.querySelectorAll('option');
                                var arr = [];
                                for(var i=0;i<opts.length;i++){{
                                    var t = (opts[i].textContent || '').trim();
                                    if(t) arr.push(t);
                                }}
                                return JSON.stringify(arr);
                            }}catch(e){{ return '[]'; }}
                        }})()"
                    Dim json As String = _cdp.ExecuteScript(js, Nothing, 15000, False)
                    If Not String.IsNullOrEmpty(json) Then
                        Dim arr As String() = JsonConvert.DeserializeObject(Of String())(json)
                        If arr IsNot Nothing Then
                            For Each s As String In arr
                                mList.Add(s)
                            Next
                        End If
                    End If
                ElseIf ftype = "radio" OrElse ftype = "checkbox" Then
                    ' 所有同名 radio/checkbox 的 label 文本
                    Dim js As String = $"(function(){{
                            try{{
                                var base = document.querySelector('{escBase}');
                                if(!base) return '[]';
                                var inputs = base.querySelectorAll('input[type=""{ftype}""][name=""{escField}""]');
                                if(inputs.length === 0){{
                                    // 按 id 关联 label
                                    inputs = base.querySelectorAll('input[type=""{ftype}""]');
                                }}
                                var arr = [];
                                for(var i=0;i<inputs.length;i++){{
                                    var lbl = null;
                                    if(inputs[i].id){{
                                        lbl = base.querySelector('label[for=""' + inputs[i].id + '""]');
                                    }}
                                    if(!lbl){{
                                        // 向上查找父级 label
                                        lbl = inputs[i].closest('label');
                                    }}
                                    var t = lbl ? (lbl.textContent || '').trim() : (inputs[i].value || '');
                                    if(t) arr.push(t);
                                }}
                                return JSON.stringify(arr);
                            }}catch(e){{ return '[]'; }}
                        }})()"
                    ' For radios and checkboxes, the script first takes inputs of that type whose
                    ' name equals the field. If none has that name, for instance when the field
                    ' was found by id or label, it widens to every input of that type in the base.
                    ' Each entry is the text of label[for=id], else of the enclosing label, else
                    ' the input's value; blanks are skipped.
                    Dim json As String = _cdp.ExecuteScript(js, Nothing, 15000, False)
                    If Not String.IsNullOrEmpty(json) Then
                        Dim arr As String() = JsonConvert.DeserializeObject(Of String())(json)
                        If arr IsNot Nothing Then
                            For Each s As String In arr
                                mList.Add(s)
                            Next
                        End If
                    End If
                End If
            Catch
            End Try
            Return mList
        End Function

        ''' <summary>
        ''' 通过文本内容从下拉列表/单选/复选中选取项（模拟用户选择）。
        ''' 对 select：优先用文本匹配选择；对 text/input：尝试 SendKeys 输入文本。
        ''' </summary>
        Public Function PickOption(field As String, optionText As String, Optional trySendKeys As Boolean = True) As Boolean Implements IFormQuery.PickOption
            Try
                ' Both the field and the option text are required; either one empty returns False
                ' before any page access.
                If String.IsNullOrEmpty(field) OrElse String.IsNullOrEmpty(optionText) Then Return False

                Dim fieldResult = GetFieldElement(field)
                Dim el = fieldResult.Item1
                Dim ftype = fieldResult.Item2

                ' radio：通过 label 文本匹配
                If ftype = "radio" Then
                    ' Radios go to PickRadio with mode -1, which skips its direct selector attempt
                    ' and goes straight to its scripted search.
                    Return PickRadio(field, optionText, -1, "")
                End If

                ' select：使用 SetField（内部已处理文本匹配）
                If ftype = "select" Then
                    ' Selects reuse SetField, which tries the text as an option value first and
                    ' then as exact option text.
                    Return SetField(field, optionText, False)
                End If

                ' 其他 input/text：尝试 SendKeys
                If trySendKeys AndAlso el IsNot Nothing Then
                    ' For any other element that was found, the field is focused and emptied, then
                    ' the text is typed. After a 200 ms sleep the string {ENTER} is sent through
                    ' SendKeys. This path returns True without checking that anything was chosen.
                    el.EnsureFocus("")
                    el.SetValue("", False)
                    el.SendKeys(optionText, 5, False, True)
                    System.Threading.Thread.Sleep(200)
                    el.SendKeys("{ENTER}", 5, False, True)
                    Return True
                End If

                ' fallback：直接 SetField
                Return SetField(field, optionText, False)
            Catch
                Return False
            End Try
        End Function

        ''' <summary>
        ''' 点击单选按钮，选中对应 value 的项
        ''' </summary>
        Public Function PickRadio(field As String, value As String, Optional mode As Integer = -1, Optional mode_报关查询表单元素24税费表单元素25报关详情表头文本框27商品信息文本框28 As String = "") As Boolean Implements IFormQuery.PickRadio
            ' Accepts a radio group name, a value, or both. When the field is empty, every radio
            ' in the base is a candidate; when the base selector is empty, the whole document is
            ' searched.
            Try
                If String.IsNullOrEmpty(field) AndAlso String.IsNullOrEmpty(value) Then Return False

                ' ══ 优先尝试：直接通过选择器点击 ══
                If mode >= 0 Then
                    Try
                        ' When mode is zero or more, a direct lookup is tried first: CStr(mode)
                        ' and value are passed to FindElementByCss and the result is clicked. A
                        ' miss or any exception falls through to the script search.
                        Dim mElement = _cdp.FindElementByCss(CStr(mode), value, 0, 1, 2, "", 0F, 0, "and或or", "", "")
                        If mElement IsNot Nothing Then
                            mElement.Click(False)
                            Return True
                        End If
                    Catch
                    End Try
                End If

                ' ══ 回退：JS 精准搜索，手动设置 checked + 触发事件 ══
                If String.IsNullOrEmpty(value) Then Return False

                ' 路径1: base_selector 有值
                ' 路径2: base_selector 为空 → 全页搜索
                Dim escBase As String = If(String.IsNullOrEmpty(_baseSelector), "", _baseSelector).Replace("\", "\\").Replace("'", "\'")
                ' Unlike the other methods, this one doubles backslashes before escaping
                ' apostrophes, so values containing \ stay intact inside the script's
                ' single-quoted literals. An empty field is sent as '', and the script's if ('')
                ' test then selects all radios in the base.
                Dim escField As String = If(String.IsNullOrEmpty(field), "", field).Replace("\", "\\").Replace("'", "\'")
                Dim escValue As String = value.Replace("\", "\\").Replace("'", "\'")

                ' Matching runs in three passes. First comes an exact value match. Next is text
                ' around each radio containing the value: the enclosing label text and the parent
                ' text with the value removed, plus the next sibling's text. Last is any label
                ' whose text contains the value and whose for attribute names a radio id. The
                ' chosen radio is scrolled into view, focused and clicked, then forced to checked
                ' if the click did not check it, and given change and input events. Every other
                ' radio with the same name anywhere in the document then gets a change event.
                Dim js As String = "(function() { try { var base = " + If(String.IsNullOrEmpty(escBase), "document.documentElement", "document.querySelector('" + escBase + "')") + "; if (!base || base.nodeType !== 1) return '__FAIL__:base_not_found'; var radios = []; if ('" + escField + "') { radios = Array.prototype.slice.call(base.querySelectorAll('input[type=""radio""][name=""' + '" + escField + "' + '""]')); } else { radios = Array.prototype.slice.call(base.querySelectorAll('input[type=""radio""]')); } if (radios.length === 0) return '__FAIL__:no_radios'; var target = null; for (var i = 0; i < radios.length; i++) { if (radios[i].value === '" + escValue + "') { target = radios[i]; break; } } if (!target) { for (var i = 0; i < radios.length; i++) { var r = radios[i], texts = []; var lbl = r.closest ? r.closest('label') : null; if (lbl) texts.push(lbl.innerText.replace(r.value, '').trim()); var sib = r.nextElementSibling; if (sib) texts.push(sib.innerText.trim()); var par = r.parentElement; if (par && par !== base) texts.push(par.innerText.replace(r.value, '').trim()); for (var t = 0; t < texts.length; t++) { if (texts[t].indexOf('" + escValue + "') !== -1) { target = r; break; } } if (target) break; } } if (!target) { var allLabels = base.querySelectorAll('label'); for (var i = 0; i < allLabels.length; i++) { if (allLabels[i].innerText.indexOf('" + escValue + "') !== -1) { var f = allLabels[i].getAttribute('for'); if (f) { var r = base.querySelector('input[type=""radio""][id=""' + f + '""]'); if (r) { target = r; break; } } } } } if (!target) return '__FAIL__:no_match'; if (target.scrollIntoView) target.scrollIntoView(); if (target.focus) target.focus(); target.click(); if (!target.checked) target.checked = true; target.dispatchEvent(new Event('change', {bubbles: true})); target.dispatchEvent(new Event('input', {bubbles: true})); if (target.name) { var grp = document.querySelectorAll('input[type=""radio""][name=""' + target.name + '""]'); for (var i = 0; i < grp.length; i++) { if (grp[i] !== target) { grp[i].dispatchEvent(new Event('change', {bubbles: true})); } } } return '__OK__'; } catch (e) { return '__FAIL__:js_exception:' + (e.message || e); }})()"

                ' 应用前缀处理
                Dim cleaned As String = js.TrimStart()
                ' The trimmed script gets a leading "return " when it begins with "(function"; the
                ' other methods in this class send their scripts without this prefix.
                If cleaned.StartsWith("(function", StringComparison.OrdinalIgnoreCase) AndAlso Not cleaned.StartsWith("return", StringComparison.OrdinalIgnoreCase) Then cleaned = "return " + cleaned

                Dim result As String = _cdp.ExecuteScript(cleaned, Nothing, 10000, False)

                ' Only the exact marker __OK__ means success. Any failure marker (__FAIL__ with
                ' base_not_found, no_radios, no_match, or js_exception plus its message) is
                ' written to the console before the method returns False.
                If result = "__OK__" Then Return True
                Console.WriteLine(" [INFO:PickRadio] 返回: " + result)

                Return False
            Catch
                Return False
            End Try
        End Function

        ''' <summary>设置 checkbox 状态</summary>
        Public Function SetCheck(field As String, checked As Boolean) As Boolean Implements IFormQuery.SetCheck
            ' Calls SetBool on whatever element the field resolves to, whatever its kind, and
            ' returns True once the call does not throw.
            Try
                Dim fieldResult = GetFieldElement(field)
                Dim el = fieldResult.Item1
                If el Is Nothing Then Return False
                el.SetBool(If(checked, "true", "false"), 0, "")
                Return True
            Catch
                Return False
            End Try
        End Function

        ' ═══════════════════════════════════════════════════════════════
        '  批量填充 / 提交 / 校验 / 转换
        ' ═══════════════════════════════════════════════════════════════

        ''' <summary>
        ''' 批量填充表单。data 支持以下类型：
        ''' ① Dictionary(Key→Value)：key 作为字段名直接匹配
        ''' ② ListCOM（元素为 DictionaryCOM 或 Dictionary(String, Object)）：列表中每个字典合并后填充
        ''' ③ DictionaryCOM：同 ①
        ''' ④ JSON 字符串：自动解析为字段
        ''' fieldMapping 字典用于将字典 key 映射到实际 field 名称（如 "手机号码"→"SIGNUSERCELLPHONE"）
        ''' skipEmpty: 跳过值为 null 或空字符串的字段
        ''' 返回成功填充的字段数。
        ''' </summary>
        Public Function Fill(data As Object, Optional fieldMapping As Object = Nothing, Optional skipEmpty As Boolean = True) As Integer Implements IFormQuery.Fill
            ' A Nothing data value yields 0, and so does any unsupported type, without an error.
            Try
                If data Is Nothing Then Return 0

                ' All input shapes are flattened into this case-insensitive dictionary, so a later
                ' key overwrites an earlier one that differs only in case. For example, a list
                ' holding {name: A} and then {Name: B} fills name once, with B.
                Dim valueDict As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

                ' 统一将数据转为 Dictionary(Of String, String)
                If TypeOf data Is VelreDex.DictionaryCOM.DictionaryCOM Then
                    Dim d = TryCast(data, VelreDex.DictionaryCOM.DictionaryCOM)
                    ' DictionaryCOM keys come back as an Object array. Nothing values become ""
                    ' and others become their ToString text, so the number 5 is sent as "5".
                    For Each key In DirectCast(d.Keys(False), Object())
                        Dim val = d(key)
                        valueDict(key) = If(val Is Nothing, "", val.ToString())
                    Next
                ElseIf TypeOf data Is VelreDex.ListCOM.ListCOM Then
                    Dim l = TryCast(data, VelreDex.ListCOM.ListCOM)
                    ' List items are merged in order. Items that are neither DictionaryCOM nor
                    ' Dictionary(Of String, Object) are ignored.
                    For i = 0 To l.Count - 1
                        Dim item = l(i)
                        If TypeOf item Is VelreDex.DictionaryCOM.DictionaryCOM Then
                            Dim itemDic = TryCast(item, VelreDex.DictionaryCOM.DictionaryCOM)
                            For Each key In DirectCast(itemDic.Keys(False), Object())
                                Dim val = itemDic(key)
                                valueDict(key) = If(val Is Nothing, "", val.ToString())
                            Next
                        ElseIf TypeOf item Is Dictionary(Of String, Object) Then
                            For Each kvp As KeyValuePair(Of String, Object) In DirectCast(item, Dictionary(Of String, Object))
                                valueDict(kvp.Key) = If(kvp.Value Is Nothing, "", kvp.Value.ToString())
                            Next
                        End If
                    Next
                ElseIf TypeOf data Is Dictionary(Of String, Object) Then
                    For Each kvp As KeyValuePair(Of String, Object) In DirectCast(data, Dictionary(Of String, Object))
                        valueDict(kvp.Key) = If(kvp.Value Is Nothing, "", kvp.Value.ToString())
                    Next
                ElseIf TypeOf data Is Dictionary(Of String, String) Then
                    For Each kvp As KeyValuePair(Of String, String) In DirectCast(data, Dictionary(Of String, String))
                        valueDict(kvp.Key) = If(kvp.Value Is Nothing, "", kvp.Value)
                    Next
                ElseIf TypeOf data Is String Then
                    ' A string is treated as a JSON object and handed to FillFromJson. That method
                    ' parses it and calls Fill again with a Dictionary(Of String, String), so the
                    ' second call takes that branch and does not come back here.
                    Return FillFromJson(DirectCast(data, String), fieldMapping, skipEmpty)
                Else
                    Return 0
                End If

                ' 将 fieldMapping 转为 Dictionary(Of String, String)
                Dim realFieldMap As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                ' fieldMapping translates data keys to field names, and keys without a mapping are
                ' used as field names directly. For example, {phone: "123"} with the mapping
                ' {phone: mobile} calls SetField("mobile", "123"). Mapping objects of any other
                ' type are ignored.
                If fieldMapping IsNot Nothing Then
                    If TypeOf fieldMapping Is VelreDex.DictionaryCOM.DictionaryCOM Then
                        Dim d = TryCast(fieldMapping, VelreDex.DictionaryCOM.DictionaryCOM)
                        For Each key In DirectCast(d.Keys(False), Object())
                            realFieldMap(key) = CStr(d(key))
                        Next
                    ElseIf TypeOf fieldMapping Is Dictionary(Of String, Object) Then
                        For Each kvp As KeyValuePair(Of String, Object) In DirectCast(fieldMapping, Dictionary(Of String, Object))
                            realFieldMap(kvp.Key) = CStr(kvp.Value)
                        Next
                    ElseIf TypeOf fieldMapping Is Dictionary(Of String, String) Then
                        For Each kvp As KeyValuePair(Of String, String) In DirectCast(fieldMapping, Dictionary(Of String, String))
                            realFieldMap(kvp.Key) = kvp.Value
                        Next
                    End If
                End If

                ' 逐一设置字段
                Dim count As Integer = 0
                For Each kvp As KeyValuePair(Of String, String) In valueDict
                    Dim dictKey As String = kvp.Key
                    Dim actualField As String = dictKey
                    If realFieldMap.ContainsKey(dictKey) Then actualField = realFieldMap(dictKey)

                    ' skipEmpty: 跳过空值
                    If skipEmpty AndAlso String.IsNullOrWhiteSpace(kvp.Value) Then Continue For

                    ' With skipEmpty, whitespace-only values are skipped as well as empty ones.
                    ' count grows only when SetField returns True, so unresolved fields, file
                    ' inputs and unmatched select values are not counted.
                    If SetField(actualField, kvp.Value, False) Then count += 1
                Next
                Return count

            Catch
                ' Any exception discards the running count and returns 0, even if some fields were
                ' already written.
                Return 0
            End Try
        End Function

        ''' <summary>JSON 字符串批量填充（解析后调用 Fill）</summary>
        Public Function FillFromJson(jsonString As String, Optional fieldMapping As Object = Nothing, Optional skipEmpty As Boolean = True) As Integer Implements IFormQuery.FillFromJson
            Try
                ' Blank text returns 0. JObject.Parse accepts only a JSON object, so an array or
                ' invalid text throws and the method returns 0.
                If String.IsNullOrWhiteSpace(jsonString) Then Return 0
                Dim jsonObj As JObject = JObject.Parse(jsonString)
                Dim valueDict As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                For Each prop As JProperty In jsonObj.Properties()
                    ' Nested objects and arrays are passed on as their JSON text from ToString,
                    ' while plain strings come out without surrounding quotes.
                    valueDict(prop.Name) = If(prop.Value Is Nothing, "", prop.Value.ToString())
                Next
                Return Fill(valueDict, fieldMapping, skipEmpty)
            Catch
                Return 0
            End Try
        End Function

        ''' <summary>
        ''' 导入数据到表单（委托给 ImportToForm）
        ''' fieldMapping：字典 key → field 名称映射
        ''' triggerFields：需要触发事件的字段列表
        ''' </summary>
        Public Function Import(data As Object, Optional fieldMapping As Object = Nothing, Optional matchStrategy As Integer = 0, Optional triggerFields As String = "") As Object Implements IFormQuery.Import
            Try
                ' Delegates to CDPWebSocket.ImportToForm with this form's base selector as scope;
                ' exceptions become Nothing.
                Return _cdp.ImportToForm(data, fieldMapping, _baseSelector, matchStrategy, triggerFields, False)
            Catch
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' 直接按元素定位并赋值（委托给 ImportToElements）
        ''' triggerEvents：是否触发事件
        ''' skipNotFound：找不到元素是否跳过
        ''' </summary>
        Public Function ImportElements(data As Object, Optional triggerEvents As Boolean = True, Optional skipNotFound As Boolean = True) As Object Implements IFormQuery.ImportElements
            Try
                ' Unlike Import, this call does not pass the base selector, so ImportToElements
                ' does all the element lookup itself.
                Return _cdp.ImportToElements(data, triggerEvents, skipNotFound)
            Catch
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' 上传文件到表单文件输入框
        ''' </summary>
        Public Function UploadFile(field As String, filePath As String) As Boolean Implements IFormQuery.UploadFile
            Try
                Dim fieldResult = GetFieldElement(field)
                Dim el = fieldResult.Item1
                Dim ftype = fieldResult.Item2

                ' 对于 file 字段，直接用完整选择器调用 SetFileInputFile
                If el Is Nothing OrElse ftype <> "file" Then
                    ' 尝试直接用 field 选择器
                    Dim fullSel = ResolveFieldSelector(field)
                    ' When the field is missing or not typed as file, the resolved selector is
                    ' used if there is one. Otherwise the form's first file input is used through
                    ' {base} input[type='file'], so base #f1 gives #f1 input[type='file'].
                    If String.IsNullOrEmpty(fullSel) Then
                        ' 取表单内的文件输入框
                        fullSel = $"{_baseSelector} input[type='file']"
                    End If
                    Return _cdp.SetFileInputFile(fullSel, filePath, 100)
                End If

                ' A field typed as file is addressed through the element's GetIdOrPath, and the
                ' result of SetFileInputFile is returned unchanged.
                Return _cdp.SetFileInputFile(el.GetIdOrPath(), filePath, 100)
            Catch
                Return False
            End Try
        End Function

        ''' <summary>
        ''' 点击表单内的按钮（按按钮文本匹配）
        ''' </summary>
        Public Function ClickButton(buttonText As String, Optional wait As Boolean = False) As Boolean Implements IFormQuery.ClickButton
            Try
                ' Looks under the base for buttons, submit inputs and button inputs by their text,
                ' then retries with every button in the page body. Submit and button inputs are
                ' not part of the page-wide retry.
                Dim btn = _cdp.FindTextForButton(buttonText, _baseSelector & " button, " & _baseSelector & " input[type='submit'], " & _baseSelector & " input[type='button']", -1, "and或or")
                If btn Is Nothing Then
                    ' 再试不限定父容器的全页搜索
                    btn = _cdp.FindTextForButton(buttonText, "body button", -1, "and或or")
                End If
                If btn Is Nothing Then Return False
                btn.Click(False)
                If wait Then
                    ' With wait, the method also blocks in WaitForNetworkIdle after the click; the
                    ' wait does not change the return value.
                    _cdp.WaitForNetworkIdle(30.0F, 300, 100)
                End If
                Return True
            Catch
                Return False
            End Try
        End Function

        ''' <summary>
        ''' 清空整个表单的所有字段（文本框清空、下拉取消选中、取消勾选）
        ''' </summary>
        Public Function Clear(Optional triggerEvent As Boolean = True) As Integer Implements IFormQuery.Clear
            Try
                ' 收集所有可编辑的表单元素
                Dim js As String = $"(function(){{ try{{ var base = document.querySelector('{_baseSelector.Replace("'", "\'")}'); if(!base) return 0; var inputs = base.querySelectorAll('input:not([type=""hidden""]):not([type=""submit""]):not([type=""button""]), select, textarea'); var count = 0; for(var i=0;i<inputs.length;i++){{ var el = inputs[i]; var tag = el.tagName.toLowerCase(); var type = el.getAttribute('type') || 'text'; if(tag === 'input' && (type === 'text' || type === 'password' || type === 'email' || type === 'number' || type === 'tel' || type === 'url' || type === 'search')){{ el.value = ''; count++; }} else if(tag === 'textarea'){{ el.value = ''; count++; }} else if(tag === 'select'){{ el.selectedIndex = -1; count++; }} else if(tag === 'input' && type === 'checkbox'){{ el.checked = false; count++; }} else if(tag === 'input' && type === 'radio'){{ el.checked = false; count++; }} }} return count; }}catch(e){{ return 0; }} }})()"
                ' Only text-like inputs, textareas, selects, checkboxes and radios are cleared and
                ' counted. Hidden, submit and button inputs are excluded by the selector, while
                ' other types such as date or file pass the selector but match no branch. An input
                ' without a type attribute counts as text.
                Dim result As String = _cdp.ExecuteScript(js, Nothing, 15000, False)
                Dim count As Integer = 0
                ' A non-numeric result leaves count at 0, which also skips the event pass.
                Integer.TryParse(result, count)
                ' Events go to every input, select and textarea in the base, hidden ones included,
                ' and only after at least one control was cleared.
                If triggerEvent AndAlso count > 0 Then
                    ' 触发 change 事件
                    _cdp.ExecuteScript($"var base = document.querySelector('{_baseSelector.Replace("'", "\'")}'); if(base){{ var inputs = base.querySelectorAll('input, select, textarea'); for(var i=0;i<inputs.length;i++){{ inputs[i].dispatchEvent(new Event('change',{{bubbles:true}})); inputs[i].dispatchEvent(new Event('input',{{bubbles:true}})); }} }}", Nothing, 15000, False)
                End If
                Return count
            Catch
                Return 0
            End Try
        End Function

        ''' <summary>
        ''' 重置表单到初始状态（调用 HTML 表单的 reset()）
        ''' </summary>
        Public Function Reset() As Boolean Implements IFormQuery.Reset
            Try
                ' Works only when the base selector itself matches a form element; any other
                ' container returns False.
                Dim js As String = $"(function(){{ try{{ var form = document.querySelector('{_baseSelector.Replace("'", "\'")}'); if(!form || form.tagName.toLowerCase() !== 'form') return false; form.reset(); return true; }}catch(e){{ return false; }} }})()"
                Dim result As String = _cdp.ExecuteScript(js, Nothing, 15000, False)
                Return result = "true"
            Catch
                Return False
            End Try
        End Function

        ''' <summary>
        ''' 提交表单（点击提交按钮或调用 form.submit()）
        ''' wait: 是否等待网络空闲
        ''' </summary>
        Public Function Submit(Optional wait As Boolean = True) As Boolean Implements IFormQuery.Submit
            Try
                ' 找到表单的提交按钮并点击，或直接调用 form.submit()
                Dim js As String = $"(function(){{ try{{ var form = document.querySelector('{_baseSelector.Replace("'", "\'")}'); if(!form) return false; var btn = form.querySelector('input[type=""submit""], button[type=""submit""]'); if(btn){{ btn.click(); }} else {{ form.submit(); }} return true; }}catch(e){{ return false; }} }})()"
                ' Clicking a submit button lets the page's submit handlers run. form.submit(),
                ' used when there is no such button, does not fire the submit event. Either way
                ' the script returns true once it has acted.
                Dim result As String = _cdp.ExecuteScript(js, Nothing, 15000, False)
                If wait Then
                    ' The network wait runs whenever wait is True, even when the script reported
                    ' failure.
                    _cdp.WaitForNetworkIdle(30.0F, 300, 100)
                End If
                Return result = "true"
            Catch
                Return False
            End Try
        End Function

        ''' <summary>
        ''' 校验必填项是否为空
        ''' fieldList: 逗号或分号分隔的必填字段名列表，空则只检查有 required 属性的字段
        ''' 返回未填写的字段列表（空列表=全部已填写）
        ''' </summary>
        Public Function Validate(Optional fieldList As String = "") As VelreDex.ListCOM.ListCOM Implements IFormQuery.Validate
            Dim mList As New VelreDex.ListCOM.ListCOM()
            Try
                Dim js As String
                Dim escBase = _baseSelector.Replace("'", "\'")
                ' Without a list, required inputs, selects and textareas whose trimmed value is
                ' blank are reported by their label[for=id] text, falling back to name and then
                ' id.
                If String.IsNullOrWhiteSpace(fieldList) Then
                    ' 检查有 required 属性的字段
                    js = $"(function(){{ try{{ var base = document.querySelector('{escBase}'); if(!base) return '[]'; var inputs = base.querySelectorAll('input[required], select[required], textarea[required]'); var empty = []; for(var i=0;i<inputs.length;i++){{ var val = inputs[i].value || ''; if(!val.trim()){{ var name = inputs[i].name || inputs[i].id || ''; var lbl = base.querySelector('label[for=""' + inputs[i].id + '""]'); var labelText = lbl ? (lbl.textContent || '').trim() : name; empty.push(labelText || name); }} }} return JSON.stringify(empty); }}catch(e){{ return '[]'; }} }})()"
                Else
                    ' 检查指定字段列表
                    Dim fields = fieldList.Split(New Char() {","c, "，"c, ";"c, "；"c}, StringSplitOptions.RemoveEmptyEntries)
                    Dim jsChecks As New List(Of String)
                    For Each f In fields
                        Dim trimmed = f.Trim().Replace("'", "\'")
                        jsChecks.Add($"(function(){{ var el = base.querySelector('[name=""{trimmed}""],#{trimmed}'); if(el && !(el.value || '').trim()){{ var lbl = base.querySelector('label[for=""' + el.id + '""]'); return (lbl ? (lbl.textContent || '').trim() : '{trimmed}'); }} return null; }})")
                    Next
                    ' With a list, the names are split on ASCII and full-width commas and
                    ' semicolons, trimmed, and embedded as a JSON array, so JsonConvert escapes
                    ' any quotes in them. Each name is looked up by name or id attribute. A
                    ' missing element is reported the same way as an empty one, using the name as
                    ' given, so "a, b；c" checks a, b and c.
                    js = $"(function(){{ try{{ var base = document.querySelector('{escBase}'); if(!base) return '[]'; var checkFields = {JsonConvert.SerializeObject(fields.Select(Function(f) f.Trim()).ToArray())}; var empty = []; for(var i=0;i<checkFields.length;i++){{ var el = base.querySelector('[name=""' + checkFields[i] + '""],[id=""' + checkFields[i] + '""]'); if(!el || !(el.value || '').trim()){{ empty.push(checkFields[i]); }} }} return JSON.stringify(empty); }}catch(e){{ return '[]'; }} }})()"
                End If

                Dim json As String = _cdp.ExecuteScript(js, Nothing, 15000, False)
                If String.IsNullOrEmpty(json) Then Return mList
                ' An empty list means every checked field has a value. If the text cannot be
                ' parsed, the Catch returns the list as filled so far, which is empty.
                Dim arr As String() = JsonConvert.DeserializeObject(Of String())(json)
                If arr IsNot Nothing Then
                    For Each s In arr
                        mList.Add(s)
                    Next
                End If
            Catch
            End Try
            Return mList
        End Function

        ''' <summary>
        ''' 将表单内容序列化为 JSON 字符串
        ''' fieldList: 逗号或分号分隔的字段列表，空则序列化全部
        ''' includeHidden: 包含隐藏字段
        ''' includeDisabled: 包含禁用字段
        ''' </summary>
        Public Function ToJson(Optional fieldList As String = "", Optional includeHidden As Boolean = True, Optional includeDisabled As Boolean = True) As String Implements IFormQuery.ToJson
            Try
                ' Serialization is delegated to CDPWebSocket.SerializeForm, scoped by the base
                ' selector. On an exception, "{}" is returned, so callers get an empty JSON object
                ' instead of an error.
                Return _cdp.SerializeForm(_baseSelector, "", fieldList, includeHidden, includeDisabled, 0F, "")
            Catch
                Return "{}"
            End Try
        End Function

        ''' <summary>
        ''' 将表单内容序列化为 Dictionary（便于后续处理）
        ''' </summary>
        Public Function ToDictionary(Optional fieldList As String = "", Optional includeHidden As Boolean = True, Optional includeDisabled As Boolean = True) As VelreDex.DictionaryCOM.DictionaryCOM Implements IFormQuery.ToDictionary
            Try
                Dim json As String = ToJson(fieldList, includeHidden, includeDisabled)
                ' Goes through ToJson, so fieldList and the include flags mean the same as there.
                ' Conversion errors yield an empty DictionaryCOM.
                Return mJson.JsonToDictionaryCOM(json, "")
            Catch
                Return New VelreDex.DictionaryCOM.DictionaryCOM()
            End Try
        End Function

        ''' <summary>
        ''' 获取表单空模板（所有字段为空的结构示例，方便后续填充）
        ''' fieldList: 逗号分隔的字段列表（可选，默认全部字段）
        ''' </summary>
        Public Function GetEmptyTemplate(Optional fieldList As String = "") As VelreDex.DictionaryCOM.DictionaryCOM Implements IFormQuery.GetEmptyTemplate
            Try
                ' GetFormEmptyJson is asked for the form's field structure with both flags True,
                ' and the result is converted to a DictionaryCOM. Any failure yields an empty one.
                Dim json As String = _cdp.GetFormEmptyJson(_baseSelector, fieldList, True, True)
                Return mJson.JsonToDictionaryCOM(json, "")
            Catch
                Return New VelreDex.DictionaryCOM.DictionaryCOM()
            End Try
        End Function

    End Class

End Namespace
