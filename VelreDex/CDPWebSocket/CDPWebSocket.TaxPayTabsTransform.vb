' Drives a browser page by building JavaScript, running some of it through ExecuteScript and
' returning the rest as text for callers to run. The scripts read and close layui dialogs, work
' the tax-payment tab strip, and find, click or close entries in the left sidebar and the top tab
' bar. Helpers then turn JSON replies into positional ListCOM rows and rename fields between the
' import and export forms of a declaration. DetectDeclarationDirection is the common step:
' SwNeedIETransform uses it to skip renaming when source and target direction already match, and
' TransformDeclarationJson uses it when asked for AUTO. Tab selectors come from the shared
' _taxPayTabMap.
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Threading

Namespace CDPWebSocket
Partial Public Class CDPWebSocket
    Implements ICDPWebSocket

#Region "税费支付选项卡"

    ' 税费支付选项卡映射 (tab_id -> 面板内元素选择器)

    ''' <summary>读取指定标题的layui弹窗内的表单字段（span[name]）</summary>
    Private Function ReadLayerFormFields(layerTitle As String) As Dictionary(Of String, String)
        ' Never returns Nothing: a missing dialog, an empty script result or any exception all
        ' leave this dictionary empty.
        Dim result As New Dictionary(Of String, String)()
        Try
            ' Braces are doubled because String.Format treats single braces as placeholders. Only
            ' the first layer whose title contains the text is read, and its #taxationGoodsDetail
            ' block is preferred over the whole content. When two spans share a name, the later
            ' value wins.
            Dim js As String = String.Format("
                    (function() {{
                        var layers = document.querySelectorAll('.layui-layer');
                        var container = null;
                        for (var i = 0; i < layers.length; i++) {{
                            var title = layers[i].querySelector('.layui-layer-title');
                            if (title && title.textContent.indexOf('{0}') >= 0) {{
                                container = layers[i].querySelector('#taxationGoodsDetail') || layers[i].querySelector('.layui-layer-content');
                                break;
                            }}
                        }}
                        if (!container) return '';
                        var fields = container.querySelectorAll('span[name]');
                        var obj = {{}};
                        for (var i = 0; i < fields.length; i++) {{
                            var name = fields[i].getAttribute('name');
                            obj[name] = (fields[i].textContent || '').trim();
                        }}
                        return JSON.stringify(obj);
                    }})()
                ", layerTitle)
            Dim resultJson As String = ExecuteScript(js, Nothing, 15000, False)
            If String.IsNullOrEmpty(resultJson) Then Return result
            ' The script returns '' when no dialog matches, so only a real JSON object reaches
            ' this parse. Values are copied by name into the result.
            Dim jObj As JObject = JObject.Parse(resultJson)
            For Each prop As JProperty In jObj.Properties()
                result(prop.Name) = prop.Value.ToString()
            Next
        Catch ex As Exception
            DebugLog($"[ReadLayerFormFields] 异常: {ex.Message}")
        End Try
        Return result
    End Function

    ''' <summary>关闭指定标题的layui弹窗，返回是否成功</summary>
    Private Function CloseLayerByTitle(layerTitle As String) As Boolean
        Try
            ' The scan runs from the last layer back to the first, so the match latest in DOM
            ' order is the one closed. A matching layer without a close button is skipped and the
            ' search goes on, and at most one dialog is closed per call.
            Dim js As String = String.Format("
                    (function() {{
                        var layers = document.querySelectorAll('.layui-layer');
                        for (var i = layers.length - 1; i >= 0; i--) {{
                            var title = layers[i].querySelector('.layui-layer-title');
                            if (title && title.textContent.indexOf('{0}') >= 0) {{
                                var closeBtn = layers[i].querySelector('.layui-layer-close');
                                if (closeBtn) {{ closeBtn.click(); return '1'; }}
                            }}
                        }}
                        return '0';
                    }})()
                ", layerTitle)
            ' The 300 ms wait happens only after a close button was clicked, so a failed lookup
            ' returns at once.
            Dim result As String = ExecuteScript(js, Nothing, 15000, False)
            If result = "1" Then
                Thread.Sleep(300) ' 等待动画
                Return True
            End If
            Return False
        Catch ex As Exception
            DebugLog($"[CloseLayerByTitle] 异常: {ex.Message}")
            Return False
        End Try
    End Function

    ''' <summary>字段字典安全取值</summary>
    Private Function DictGet(dict As Dictionary(Of String, String), key As String) As String
        ' A null dictionary and a missing key both read as "", so callers cannot tell an absent
        ' field from an empty one.
        If dict Is Nothing Then Return ""
        Return If(dict.ContainsKey(key), dict(key), "")
    End Function

    ''' <summary>将"当前"/"未..."等文本名解析为tab_id。"当前"或空=当前活动Tab；无法识别返回空</summary>
    Private Function ResolveTaxPayTabId(action As String) As String
        ' In VB, comparing Nothing with "" is True, so a Nothing action also falls back to the
        ' active tab.
        If action = "" OrElse action = "当前" Then
            Return GetActiveTaxPayTabId()
        End If
        ' The order of checks decides overlaps: "未完成" contains both 未 and 完成 and resolves to
        ' unPay, and "已处理" resolves to payProcess before the 已 test is reached.
        If action.Contains("未") Then Return "unPay"
        If action.Contains("处理") OrElse action.Contains("中") Then Return "payProcess"
        If action.Contains("完成") OrElse action.Contains("已") Then Return "payFinish"
        Return ""
    End Function

    ''' <summary>根据tab_id和元素类型获取选择器: pane/form/table/toolbar/pagination</summary>
    Private Function GetTaxPaySelector(tabId As String, elementType As String) As String
        ' An unknown tab id returns "" instead of throwing. The map value is read by position, 0
        ' through 4, in the order listed in the summary.
        If Not _taxPayTabMap.ContainsKey(tabId) Then Return ""
        Dim selectors = _taxPayTabMap(tabId)
        ' The match on elementType is case-sensitive, so "Pane" falls to the empty default.
        Select Case elementType
            Case "pane" : Return selectors(0)
            Case "form" : Return selectors(1)
            Case "table" : Return selectors(2)
            Case "toolbar" : Return selectors(3)
            Case "pagination" : Return selectors(4)
            Case Else : Return ""
        End Select
    End Function

    ''' <summary>获取当前处于active状态的选项卡tab_id（先找aria-expanded的ul.nav链接，失败则查找带active类的li）</summary>
    Private Function GetActiveTaxPayTabId() As String
        Try
            ' Each of the two lookups has its own swallowed Try, so a failure in the first still
            ' lets the li-based fallback run.
            Dim tab = FE("ul.nav a[aria-expanded='true']", "", 0, 1, 2, "", 0F, 0, "and或or", "", "")
            If tab IsNot Nothing Then
                Dim tabId As String = tab.GetAttribute("id")
                If tabId <> "" Then
                    ' Strips a trailing "Tab" so link ids line up with map keys, for example
                    ' "unPayTab" becomes "unPay". An empty id falls through to the fallback.
                    If tabId.EndsWith("Tab") Then Return tabId.Substring(0, tabId.Length - 3)
                    Return tabId
                End If
            End If
        Catch ex As Exception
        End Try

        Try
            ' The li id is returned as it stands, without the suffix stripping applied above, and
            ' "" means neither stage found a tab.
            Dim li = FE("ul.nav li[class*='active']", "", 0, 1, 2, "", 0F, 0, "and或or", "", "")
            If li IsNot Nothing Then
                Return li.GetAttribute("id")
            End If
        Catch ex As Exception
        End Try

        Return ""
    End Function

    ''' <summary>点击指定名称的选项卡Tab。成功返回True</summary>
    Private Function ClickTaxPayTab(tabText As String) As Boolean
        Try
            ' True means only that a click was issued. Nothing here waits for or checks that the
            ' tab became active.
            Dim tabLink = FE("ul.nav a", tabText, 0, 1, 2, "", 0F, 0, "and或or", "", "")
            If tabLink Is Nothing Then Return False
            tabLink.Click(True)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>收集左侧侧边栏菜单项（span.nav-label可见文本、title属性、menuid、data-href、data-leavel、data-index）。JSON数组文本</summary>
    Private Function SwSidebarCollectJs() As String
        ' Each entry's name is the span.nav-label text if that span exists, otherwise the title or
        ' the link text. Missing attributes become "", and a script error yields '[]'.
        Return "(function(){try{var links=document.querySelectorAll('#menu_li a[data-href]');var arr=[];for(var i=0;i<links.length;i++){var a=links[i];var lbl=a.querySelector('span.nav-label');var nm=lbl?(lbl.textContent||'').trim():((a.title||a.textContent||'').trim());arr.push({name:nm,title:a.title||'',menuid:a.getAttribute('menuid')||'',href:a.getAttribute('data-href')||'',level:a.getAttribute('data-leavel')||'',index:a.getAttribute('data-index')||''});}return JSON.stringify(arr);}catch(e){return '[]';}})()"
    End Function

    ''' <summary>按正则或精确匹配点击左侧侧边栏菜单项。返回 "1|命中数"=成功，"0"=未找到，"-2"=正则错误，"-1"=js异常。matchIndex为1基，命中多个时选第N个</summary>
    Private Function SwSidebarClickJs(patternJson As String, matchIndex As Integer) As String
        ' patternJson is concatenated in as JavaScript code, so it must already be a quoted string
        ' literal. A case-insensitive exact name match beats regex hits on name or title. k is
        ' clamped at both ends: with 3 hits, matchIndex 5 gives k=4, which becomes 2 (the third
        ' hit), and matchIndex 0 gives 0.
        Return "(function(){try{var pat=" & patternJson & ";var re=null;try{re=new RegExp(pat,'i');}catch(e){return '-2';}var pl=pat.toLowerCase();var links=document.querySelectorAll('#menu_li a[data-href]');var exact=[];var fuzzy=[];for(var i=0;i<links.length;i++){var a=links[i];var lbl=a.querySelector('span.nav-label');var nm=lbl?(lbl.textContent||'').trim():((a.title||a.textContent||'').trim());if(nm.toLowerCase()===pl){exact.push(a);}else if(re.test(nm)||(a.title&&re.test(a.title))){fuzzy.push(a);}}var hits=exact.length>0?exact:fuzzy;if(hits.length===0)return '0';var k=" & Math.Max(0, matchIndex - 1).ToString() & ";if(k>=hits.length)k=hits.length-1;hits[k].click();return '1|'+hits.length;}catch(e){return '-1';}})()"
    End Function

    ''' <summary>收集已打开的顶部选项卡标签（.J_menuTab，含标签文本、data-id、是否激活、是否可关闭）。JSON数组文本</summary>
    Private Function SwTopbarCollectJs() As String
        ' Each tab is cloned and its first <i> is removed from the copy, so icon text stays out of
        ' the name while the live tab is untouched. Whitespace runs collapse to one space. active
        ' is a substring test on className, and closable means a .fa-times-circle icon is present.
        Return "(function(){try{var tabs=document.querySelectorAll('.page-tabs-content a.J_menuTab');var arr=[];for(var i=0;i<tabs.length;i++){var a=tabs[i];var c=a.cloneNode(true);var ic=c.querySelector('i');if(ic)ic.remove();var nm=(c.textContent||'').replace(/\s+/g,' ').trim();arr.push({name:nm,url:a.getAttribute('data-id')||'',active:a.className.indexOf('active')>=0,closable:!!a.querySelector('.fa-times-circle')});}return JSON.stringify(arr);}catch(e){return '[]';}})()"
    End Function

    ''' <summary>收集当前激活的顶部选项卡标题文本和data-id。返回JSON对象文本</summary>
    Private Function SwTopbarActiveJs() As String
        ' Returns '{}' when no tab is active. The name is trimmed but its inner whitespace is not
        ' collapsed as it is in SwTopbarCollectJs.
        Return "(function(){try{var a=document.querySelector('.page-tabs-content a.active.J_menuTab');if(!a)return '{}';var c=a.cloneNode(true);var ic=c.querySelector('i');if(ic)ic.remove();return JSON.stringify({name:(c.textContent||'').trim(),url:a.getAttribute('data-id')||''});}catch(e){return '{}';}})()"
    End Function

    ''' <summary>检测当前激活标签是否匹配指定文本模式，返回 1 命中 0 未匹配</summary>
    Private Function SwTopbarActiveMatchJs(patternJson As String) As String
        ' An invalid regex throws inside the try and returns '0', the same as a failed match.
        Return "(function(){try{var a=document.querySelector('.page-tabs-content a.active.J_menuTab');if(!a)return '0';var c=a.cloneNode(true);var ic=c.querySelector('i');if(ic)ic.remove();var nm=(c.textContent||'').trim();return (new RegExp(" & patternJson & ",'i')).test(nm)?'1':'0';}catch(e){return '0';}})()"
    End Function

    ''' <summary>点击指定顶部选项卡标签（按索引或模式）。返回 "1|总数" 表示命中；"0" 表示未找到；"-2" 正则错误；"-1" 异常</summary>
    Private Function SwTopbarClickJs(isIndex As Boolean, idx As Integer, patternJson As String, matchIndex As Integer) As String
        Dim head = "(function(){try{var tabs=document.querySelectorAll('.page-tabs-content a.J_menuTab');var target=null;var n=0;"
        If isIndex Then
            ' idx is 1-based, so idx=0 gives k=-1 and the script returns '0', as does any idx past
            ' the last tab.
            head &= "var k=" & (idx - 1).ToString() & ";if(k>=0&&k<tabs.length){target=tabs[k];n=1;}"
        Else
            ' Matching uses the tab text only, not a title as the sidebar does. An exact
            ' case-insensitive match wins over regex hits, n reports the size of the chosen hit
            ' list, and matchIndex is clamped the same way as in SwSidebarClickJs.
            head &= "var re=null;try{re=new RegExp(" & patternJson & ",'i');}catch(e){return '-2';}var pl=" & patternJson & ".toLowerCase();var exact=[];var fuzzy=[];for(var i=0;i<tabs.length;i++){var a=tabs[i];var c=a.cloneNode(true);var ic=c.querySelector('i');if(ic)ic.remove();var nm=((c.textContent||'').replace(/\s+/g,' ')).trim();if(nm.toLowerCase()===pl){exact.push(a);}else if(re.test(nm)){fuzzy.push(a);}}var hits=exact.length>0?exact:fuzzy;n=hits.length;var k=" & Math.Max(0, matchIndex - 1).ToString() & ";if(k>=hits.length)k=hits.length-1;if(hits.length>0)target=hits[k];"
        End If
        Return head & "if(!target)return '0';target.click();return '1|'+n;}catch(e){return '-1';}})()"
    End Function

    ''' <summary>关闭指定位置的顶部选项卡（点击 .fa-times-circle 图标）。按索引或模式。返回关闭数量，正则错误返回 "-2"</summary>
    Private Function SwTopbarCloseMatchJs(isIndex As Boolean, idx As Integer, patternJson As String, matchIndex As Integer) As String
        Dim head = "(function(){try{var tabs=document.querySelectorAll('.page-tabs-content a.J_menuTab');var targets=[];"
        If isIndex Then
            ' In index mode the tab is picked even if it has no close icon, and the loop below
            ' then counts it as 0 closed.
            head &= "var k=" & (idx - 1).ToString() & ";if(k>=0&&k<tabs.length)targets.push(tabs[k]);"
        Else
            ' In pattern mode, tabs without a .fa-times-circle icon are skipped before matching,
            ' and every closable match is closed, not just one.
            head &= "var re=null;try{re=new RegExp(" & patternJson & ",'i');}catch(e){return '-2';}for(var i=0;i<tabs.length;i++){var a=tabs[i];if(!a.querySelector('.fa-times-circle'))continue;var c=a.cloneNode(true);var ic=c.querySelector('i');if(ic)ic.remove();if(re.test((c.textContent||'').trim()))targets.push(a);}"
        End If
        ' The count is returned as text, so "0" means nothing matched or nothing was closable,
        ' while '-1' still signals a script error.
        Return head & "var closed=0;for(var j=0;j<targets.length;j++){var x=targets[j].querySelector('.fa-times-circle');if(x){x.click();closed++;}}return String(closed);}catch(e){return '-1';}})()"
    End Function

    ''' <summary>关闭当前激活的顶部选项卡（点击其 .fa-times-circle 图标），返回 "1" 成功</summary>
    Private Function SwTopbarCloseActiveJs() As String
        Return "(function(){try{var a=document.querySelector('.page-tabs-content a.active.J_menuTab');if(!a)return '0';var x=a.querySelector('.fa-times-circle');if(!x)return '0';x.click();return '1';}catch(e){return '-1';}})()"
    End Function

    ''' <summary>点击菜单内置“关闭其他 / 关闭全部”按钮。其他=true，全部=false</summary>
    Private Function SwTopbarCloseBuiltInJs(otherNotAll As Boolean) As String
        ' A missing button returns '-1', the same code as a thrown error.
        Dim sel As String = If(otherNotAll, "li.J_tabCloseOther > a", "li.J_tabCloseAll > a")
        Return "(function(){try{var el=document.querySelector('" & sel & "');if(!el)return '-1';el.click();return '1';}catch(e){return '-1';}})()"
    End Function
#End Region
    ''' <summary>swGet族: 根据mode自动设置URL/method/payload模板，执行XHR获取，可按jsonPath抽取JSON值</summary>
    Public Function swFetchByXHR(Optional mode As Integer = 0, Optional payload As String = "", Optional jsonPath As String = "", Optional url As String = "", Optional method As String = "POST",
                           Optional headers As Object = Nothing, Optional contentType As String = "application/json;charset=UTF-8", Optional timeoutMs As Integer = 15000,
                           Optional mode_电子委托1_报关回执2_监管类别名称3_税则信息4_申报要素5 As String = "") As String Implements ICDPWebSocket.swFetchByXHR
        ' Modes 1 to 5 overwrite url, method and the request body, and they treat the incoming
        ' payload as the single value to embed. headers, contentType and timeoutMs are passed
        ' through unchanged in every mode.
        Select Case mode
            Case 1 '电子委托
                url = "https://swapp.singlewindow.cn/decserver/sw/dec/merge/queryDecAcdAgr"
                ' Wraps the value in a one-element list, for example payload "ABC" becomes
                ' {"paraList":["ABC"]}.
                payload = $"{{""paraList"":[""{payload}""]}}"
                method = "POST"
            Case 2 '报关回执
                ' The GET modes 2 and 4 put the value in the query string and clear the body.
                url = $"https://swapp.singlewindow.cn/decserver/sw/dec/common/queryCusDecRet?cusCiqNo={payload}&cusRemark=00000000000000000003&limit=10&offset=0&stName=noticeDate&stOrder=desc&_=1776997778288"
                payload = ""
                method = "GET"
            Case 3 '监管类别名称
                url = "https://swapp.singlewindow.cn/decserver/sw/dec/ciq/FLSrImw9C"
                payload = $"{{""codeTs"": ""{payload}""}}"
                method = "POST"
            Case 4 '税则信息
                url = $"https://swapp.singlewindow.cn/decserver/sw/dec/common/FLSrImw9D?keyValue={payload}&cusCiqNo=&_=1780541015258"
                payload = ""
                method = "GET"
            Case 5 '申报要素
                url = "https://swapp.singlewindow.cn/decserver/sw/dec/common/FLSrImw9E"
                payload = $"{{""codeTs"": ""{payload}"", ""ieFlag"": """", ""cusCountryCode"": """"}}"
                method = "POST"
            Case Else
                '不设置任何模板，完全使用调用者传入的url/method/payload
        End Select
        '执行XHR获取
        Dim text As String = FetchByXHR(url, method, payload, headers, contentType, timeoutMs)
        '如果指定了jsonPath，则抽取JSON值
        If Not String.IsNullOrEmpty(jsonPath) Then
            ' With a jsonPath, the raw reply is replaced by whatever mJson.GetJsonValue extracts
            ' from it. Without one, the response text is returned as is.
            Return mJson.GetJsonValue(text, jsonPath)
        Else
            Return text
        End If

    End Function

    ''' <summary>从JSON对象字符串中提取指定字段，返回ListCOM</summary>
    ''' <param name="jsonStr">JSON对象字符串</param>
    ''' <param name="fields">字段名列表（ListCOM/数组/集合/单个字符串）</param>
    ''' <returns>ListCOM，每个元素对应一个字段值</returns>
    Private Function ExtractFieldsFromJson(jsonStr As String, fields As Object) As Global.VelreDex.ListCOM.ListCOM
        Dim result As New Global.VelreDex.ListCOM.ListCOM()
        ' The fields are converted before the Try, so every path below can return exactly one
        ' entry per field in order.
        Dim fieldList As List(Of String) = ConvertToStringList(fields)
        Try
            ' An empty input or "[]" still yields one blank per field, which keeps positions
            ' aligned with the caller's field list.
            If String.IsNullOrWhiteSpace(jsonStr) OrElse jsonStr = "[]" Then
                For i As Integer = 0 To fieldList.Count - 1
                    result.Add("")
                Next
                Return result
            End If
            ' A JSON array other than "[]" fails here, and the catch then returns all blanks.
            Dim obj As JObject = JObject.Parse(jsonStr)
            For Each fieldName As String In fieldList
                If String.IsNullOrWhiteSpace(fieldName) Then
                    result.Add("")
                    Continue For
                End If
                ' Nested objects and arrays come back as their JSON text. For example, fields
                ' {"a","","b"} on {"a":1,"b":null} give "1", "", "".
                If obj.ContainsKey(fieldName) Then
                    Dim val As JToken = obj(fieldName)
                    If val Is Nothing OrElse val.Type = JTokenType.Null Then
                        result.Add("")
                    Else
                        result.Add(val.ToString())
                    End If
                Else
                    result.Add("") ' 字段不存在，返回空字符串
                End If
            Next
        Catch ex As Exception
            ' Values added before the failure are cleared, so a failure never leaves a partly
            ' filled list.
            result.Clear()
            For i As Integer = 0 To fieldList.Count - 1
                result.Add("")
            Next
        End Try
        Return result
    End Function

    ''' <summary>从JSON数组中提取表格（二维ListCOM）</summary>
    ''' <param name="jsonStr">JSON字符串（必须是JSON数组）</param>
    ''' <param name="fields">字段名列表</param>
    ''' <returns>ListCOM，每个元素是ListCOM（一行数据）</returns>
    Private Function ExtractTableFromJson(jsonStr As String, fields As Object) As Global.VelreDex.ListCOM.ListCOM
        Dim tableResult As New Global.VelreDex.ListCOM.ListCOM()
        Dim fieldList As List(Of String) = ConvertToStringList(fields)
        Try
            ' Unlike the single-object version, empty input gives zero rows, not a row of blanks.
            If String.IsNullOrWhiteSpace(jsonStr) OrElse jsonStr = "[]" Then
                Return tableResult ' 空表格
            End If
            Dim arr As JArray = JArray.Parse(jsonStr)
            For Each item As JToken In arr
                Dim rowData As New Global.VelreDex.ListCOM.ListCOM()
                ' Array items that are not objects are skipped, so the row count can be lower than
                ' the array length. Every row that is kept has one cell per field.
                Dim obj As JObject = TryCast(item, JObject)
                If obj IsNot Nothing Then
                    For Each fieldName As String In fieldList
                        If String.IsNullOrWhiteSpace(fieldName) Then
                            rowData.Add("")
                            Continue For
                        End If
                        If obj.ContainsKey(fieldName) Then
                            Dim val As JToken = obj(fieldName)
                            If val Is Nothing OrElse val.Type = JTokenType.Null Then
                                rowData.Add("")
                            Else
                                rowData.Add(val.ToString())
                            End If
                        Else
                            rowData.Add("")
                        End If
                    Next
                    tableResult.Add(rowData)
                End If
            Next
        Catch ex As Exception
            ' 解析失败返回空表格
        End Try
        Return tableResult
    End Function

    ''' <summary>将各种形式的字段名参数转换为List(Of String)</summary>
    Private Function ConvertToStringList(fields As Object) As List(Of String)
        Dim result As New List(Of String)()
        If fields Is Nothing Then Return result
        ' ListCOM is tested first, before the general array and enumerable branches.
        If TypeOf fields Is Global.VelreDex.ListCOM.ListCOM Then
            Dim lc As Global.VelreDex.ListCOM.ListCOM = CType(fields, Global.VelreDex.ListCOM.ListCOM)
            For i As Integer = 0 To lc.Count - 1
                result.Add(If(lc(i) IsNot Nothing, lc(i).ToString(), ""))
            Next
        ElseIf fields.GetType().IsArray Then
            ' Null array elements become "" so positions are kept.
            Dim arr As Array = CType(fields, Array)
            For Each o In arr
                result.Add(If(o IsNot Nothing, o.ToString(), ""))
            Next
        ElseIf TypeOf fields Is IEnumerable(Of String) Then
            ' This branch copies Nothing entries unchanged; the extractors treat them like blank
            ' names through IsNullOrWhiteSpace.
            result.AddRange(CType(fields, IEnumerable(Of String)))
        ElseIf TypeOf fields Is IEnumerable AndAlso Not TypeOf fields Is String Then
            ' String is excluded here so that text falls to the single-item branch, for example
            ' "a,b" becomes one field "a,b" and is not split.
            For Each o In CType(fields, IEnumerable)
                result.Add(If(o IsNot Nothing, o.ToString(), ""))
            Next
        Else
            ' 单个字符串
            result.Add(fields.ToString())
        End If
        Return result
    End Function

    ''' <summary>判断swGet族是否需要进行进出口字段名转换。
    ''' 当报文自动识别出的方向与targetIE相同，说明采集与直接数据同向，无需转换。
    ''' 例如报文为进口（含 rcvgd*/ciqEntyPort* 等字段），targetIE=I，则跳过转换。</summary>
    Private Function SwNeedIETransform(json1 As String, transIE As Boolean, targetIE As String) As Boolean
        ' Renaming is required unless the caller disabled it or the detected direction matches the
        ' target. An unclear target, an exception or an UNKNOWN detection all keep the transform
        ' on.
        If Not transIE Then Return False
        Dim tie As String = ""
        If targetIE IsNot Nothing Then tie = targetIE.Trim().ToUpper()
        ' targetIE is trimmed and upper-cased first, so " i" counts as I.
        If tie <> "I" AndAlso tie <> "E" Then Return True ' targetIE未明确，保守起见不跳过
        Dim direction As String = ""
        Try
            direction = DetectDeclarationDirection(json1)
        Catch
            Return True
        End Try
        If direction = "I2E" AndAlso tie = "I" Then
            DebugLog("[swGet族] 同向复制（进→进），跳过进出口字段名转换")
            Return False
        End If
        If direction = "E2I" AndAlso tie = "E" Then
            DebugLog("[swGet族] 同向复制（出→出），跳过进出口字段名转换")
            Return False
        End If
        Return True
    End Function
    ''' <summary>将报关单数据中的进口字段名替换为出口字段名，或反向替换</summary>
    ''' <param name="direction">转换方向：I2E（进口->出口），E2I（出口->进口），传"AUTO"或空时自动识别</param>
    ''' <returns>按照指定方向转换后的报关单JSON；失败时返回原JSON</returns>
    Public Function TransformDeclarationJson(jsonString As String, Optional direction As String = "I2E") As String Implements ICDPWebSocket.TransformDeclarationJson
        If String.IsNullOrWhiteSpace(jsonString) Then Return jsonString
        Try
            ' 进出口字段一对一映射表
            Dim importFields As String() = {"rcvgdTradeScc", "rcvgdTradeCode", "consigneeCname", "consigneeCode", "consignorCode", "consignorEname", "ciqEntyPortCodeName"}
            ' The two arrays pair up by index. The consignorCode and consigneeCode entries swap
            ' with each other in both directions, which is why the renaming below is done in two
            ' stages.
            Dim exportFields As String() = {"cnsnTradeScc", "cnsnTradeCode", "consignorCname", "consignorCode", "consigneeCode", "consigneeEname", "despPortCodeName"}
            Dim importToExport As New Dictionary(Of String, String)()
            Dim exportToImport As New Dictionary(Of String, String)()
            ' Dictionary.Add throws on a duplicate key, so each name may appear only once in each
            ' array.
            For i As Integer = 0 To importFields.Length - 1
                importToExport.Add(importFields(i), exportFields(i))
                exportToImport.Add(exportFields(i), importFields(i))
            Next
            ' 处理方向参数：大写 + trim，支持AUTO自动识别
            Dim dir As String = (If(direction, "")).Trim().ToUpper()
            ' AUTO or a blank direction defers to detection, and an undecidable document comes
            ' back unchanged.
            If dir = "AUTO" OrElse String.IsNullOrWhiteSpace(dir) Then
                dir = DetectDeclarationDirection(jsonString)
                If dir = "UNKNOWN" Then
                    DebugLog("[TransformDeclarationJson] 无法自动判断进出口类型，返回原JSON")
                    Return jsonString
                End If
                DebugLog($"[TransformDeclarationJson] 自动识别转换方向: {dir}")
            End If
            Dim mapping As Dictionary(Of String, String)
            If dir = "I2E" Then
                mapping = importToExport
            ElseIf dir = "E2I" Then
                mapping = exportToImport
            Else
                ' This throw is caught below, so an invalid direction returns the input JSON
                ' unchanged.
                Throw New ArgumentException("direction参数必须是 I2E、E2I 或 AUTO")
            End If
            ' ========== 两阶段替换：避免环链映射导致的重复替换 ==========
            ' 例如 mapping=importToExport 时：
            '   逐个直接替换会先 consignorCode→consigneeCode 再 consigneeCode→consignorCode，互相抵消
            ' 两阶段替换通过临时字段名打破这种环链
            Dim uid As String = "__SWTMP_" & Guid.NewGuid().ToString("N").Substring(0, 8) & "_"
            ' The random prefix keeps the temporary names from matching real field names. For
            ' example, consigneeCode goes to "<uid>3" in the first pass and then to consignorCode
            ' in the second, while consignorCode becomes consigneeCode without being undone.
            Dim toTmp As New Dictionary(Of String, String)()
            Dim fromTmp As New Dictionary(Of String, String)()
            Dim idx As Integer = 0
            For Each kv In mapping
                Dim tmp As String = uid & idx
                toTmp.Add(kv.Key, tmp)
                fromTmp.Add(tmp, kv.Value)
                idx += 1
            Next
            ' The output is re-serialized without indentation, so the formatting of the input is
            ' not kept.
            Dim token As JToken = JToken.Parse(jsonString)
            ReplaceFieldNamesRecursive(token, toTmp)
            ReplaceFieldNamesRecursive(token, fromTmp)
            Return token.ToString(Formatting.None)
        Catch ex As Exception
            ' Parse errors and other failures return the original text, so the caller cannot tell
            ' them from a document that needed no change.
            Return jsonString
        End Try
    End Function

    ''' <summary>递归遍历JSON树，删除名称在指定列表中的属性（不区分大小写）</summary>
    Private Sub RemoveFieldsRecursive(token As JToken, fieldsToRemove As String())
        If token Is Nothing Then Return
        If token.Type = JTokenType.Object Then
            Dim obj As JObject = DirectCast(token, JObject)
            ' 收集需要删除的属性名（避免在遍历中修改）
            Dim propsToRemove As New List(Of String)()
            For Each p As JProperty In obj.Properties()
                ' Matching ignores case, so a listed "ID" also removes "id".
                If fieldsToRemove.Contains(p.Name, StringComparer.OrdinalIgnoreCase) Then
                    propsToRemove.Add(p.Name)
                End If
            Next
            ' 执行删除
            For Each propName As String In propsToRemove
                obj.Remove(propName)
            Next
            ' 递归处理子属性
            For Each p As JProperty In obj.Properties()
                ' Recursion runs after removal, so the subtrees of removed properties are never
                ' visited.
                RemoveFieldsRecursive(p.Value, fieldsToRemove)
            Next
        ElseIf token.Type = JTokenType.Array Then
            Dim arr As JArray = DirectCast(token, JArray)
            For Each item As JToken In arr
                RemoveFieldsRecursive(item, fieldsToRemove)
            Next
        End If
    End Sub

    ''' <summary>根据特征字段自动识别报关单方向：进口单返回I2E，出口单返回E2I，无法判断返回UNKNOWN</summary>
    Private Function DetectDeclarationDirection(jsonString As String) As String
        Try
            ' A parse failure is caught below and reported as UNKNOWN, not thrown.
            Dim token As JToken = JToken.Parse(jsonString)
            ' 进口特征字段组
            Dim importSigFields As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
                "rcvgdTradeScc", "rcvgdTradeCode", "consigneeCname", "ciqEntyPortCodeName"}
            ' 出口特征字段组
            Dim exportSigFields As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
                "cnsnTradeScc", "cnsnTradeCode", "consignorCname", "despPortCodeName"}
            Dim importScore As Integer = 0
            Dim exportScore As Integer = 0
            CollectFieldPresence(token, importSigFields, exportSigFields, importScore, exportScore)
            ' 同时含有禁限管制字段则判定为出口单
            If ContainsBothFieldsRecursive(token, "controlExplainName", "controlExplainModel") Then
                ' The pair of control fields overrides the scores, so a document with many import
                ' fields is still judged E2I when both are present.
                DebugLog("[DetectDeclarationDirection] 检测到禁限管制字段(controlExplainName/controlExplainModel)，判定为出口单 → E2I")
                Return "E2I"
            End If
            DebugLog($"[DetectDeclarationDirection] 进口特征命中={importScore}, 出口特征命中={exportScore}")
            ' Ties, including 0 against 0, give UNKNOWN. For example, 2 import hits against 1
            ' export hit give I2E.
            If importScore > exportScore Then
                Return "I2E"
            ElseIf exportScore > importScore Then
                Return "E2I"
            Else
                Return "UNKNOWN"
            End If
        Catch ex As Exception
            DebugLog($"[DetectDeclarationDirection] 异常: {ex.Message}")
            Return "UNKNOWN"
        End Try
    End Function

    ''' <summary>递归判断JSON树中是否同时存在两个指定字段</summary>
    Private Function ContainsBothFieldsRecursive(token As JToken, field1 As String, field2 As String) As Boolean
        Dim found1 As Boolean = False
        Dim found2 As Boolean = False
        ' Returns True only when the walk has set both flags, so finding one field alone returns
        ' False.
        WalkTokenForFields(token, field1, field2, found1, found2)
        Return found1 AndAlso found2
    End Function
End Class
End Namespace
