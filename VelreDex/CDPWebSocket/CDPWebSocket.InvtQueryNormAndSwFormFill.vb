' Drives the inventory and document query page in the browser through injected JavaScript, and
' gives generic read and fill access to forms on that page. The trade-code helper reads the first
' preset entry of the #selTradeCode autocompleter. The date reader pulls the start and end
' controls and parses them with SwDecQueryParseDate into a pipe-delimited yyyyMMdd pair. The
' normalizers turn loosely typed status, enterprise-type, declaration-type, import/export and
' clearance inputs into canonical codes or labels. The swForm members call SwFormEnsureFrame and
' then SwFormGetFq, and use the returned query object and base selector to scope every lookup; on
' failure they return an empty result or Nothing.
Option Strict Off
Option Explicit On
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Windows.Forms
Imports SuperSocket.ClientEngine.Proxy
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Threading
Imports System.Text.RegularExpressions
Imports MySql.Data.MySqlClient
Imports Microsoft.Web.WebView2.Core
Imports VelreDex.ForSW
Namespace CDPWebSocket
Partial Public Class CDPWebSocket
	Implements ICDPWebSocket

#Region "核注清单实操/单证查询-通用 (DEBUG 验证 Helper)"

    ' 核注清单实操/单证查询页：交易主体代码 #selTradeCode 是 autocompleter，列表首项即页面预设的选项。
    ' 本函数：先读列表首项；未就绪时激活下拉（focus + 键盘/鼠标事件）并轮询，读回首项 data-value/data-label；
    ' 若下拉是本函数打开的则收起（Escape/失焦）。返回首项的值，取不到返回 ""。
    Private Function SwInvtQueryPickFirstTradeCode() As String
        Try
            ' ASCII 31, the same separator the read script emits through String.fromCharCode(31),
            ' so a value can't collide with it.
            Dim Us As String = Chr(31)
            ' Read script codes: 'nf' when the input is absent; '0' when there is no container, no
            ' list item, or the first item's value is blank; 'E' plus the message on a script
            ' error. Otherwise it returns 'li', the value and the item count joined by the
            ' separator. An empty data-value falls back to data-label.
            Dim readJs As String = "(function(){try{var el=document.querySelector('#selTradeCode');if(!el)return 'nf';" & _
                "var box=el.closest('.input-group')||el.parentElement;if(!box)return '0';" & _
                "var lis=box.querySelectorAll('.autocompleter .autocompleter-list li');if(lis.length===0)lis=box.querySelectorAll('.autocompleter-list li');if(lis.length===0)return '0';" & _
                "var dv=(lis[0].getAttribute('data-value')||(lis[0].getAttribute('data-label')||'')).trim();" & _
                "if(dv==='')return '0';return 'li'+String.fromCharCode(31)+dv+String.fromCharCode(31)+lis.length;}catch(e){return 'E'+e.message;}})()"
            ' Focuses the input, then fires a Space key sequence followed by mouse down, up and
            ' click to open the list. keyCode and which are forced to 32 because the KeyboardEvent
            ' constructor leaves these legacy properties at 0, and handlers that check them would
            ' ignore the event.
            Dim activateJs As String = "(function(){try{var el=document.querySelector('#selTradeCode');if(!el)return '';el.focus();" & _
                "function fire(t){var e=new KeyboardEvent(t,{bubbles:true,cancelable:true,key:' ',code:'Space'}); " & _
                " Object.defineProperty(e,'keyCode',{get:function(){return 32;}}); " & _
                " Object.defineProperty(e,'which',{get:function(){return 32;}}); " & _
                " el.dispatchEvent(e);}fire('keydown');fire('keypress');fire('keyup');" & _
                "el.dispatchEvent(new MouseEvent('mousedown',{bubbles:true}));el.dispatchEvent(new MouseEvent('mouseup',{bubbles:true}));el.dispatchEvent(new MouseEvent('click',{bubbles:true}));return '1';}" & _
                "catch(e){return '';}})()"
            ' Dismisses the list with an Escape keydown (keyCode forced to 27), a blur, and a
            ' click on the body so it also closes from the outside.
            Dim closeJs As String = "(function(){try{var el=document.querySelector('#selTradeCode');if(!el)return '';" & _
                "var e=new KeyboardEvent('keydown',{bubbles:true,cancelable:true,key:'Escape',code:'Escape'});Object.defineProperty(e,'keyCode',{get:function(){return 27;}});Object.defineProperty(e,'which',{get:function(){return 27;}});el.dispatchEvent(e);try{el.blur();}catch(e2){}document.body.dispatchEvent(new MouseEvent('mousedown',{bubbles:true}));document.body.dispatchEvent(new MouseEvent('mouseup',{bubbles:true}));document.body.dispatchEvent(new MouseEvent('click',{bubbles:true}));return '1';}catch(ex){return '';}})()"

            ' A Nothing result is turned into an empty string so the prefix checks below can't
            ' throw.
            Dim rd As String = ExecuteScript(readJs, Nothing, 3000, False)
            If rd Is Nothing Then rd = ""
            Dim openedByUs As Boolean = False
            If rd.StartsWith("E") Then
                DebugLog("[SwInvtQueryPickFirstTradeCode] 读值脚本异常: " & rd)
                Return ""
            End If
            If rd = "nf" Then
                DebugLog("[SwInvtQueryPickFirstTradeCode] 未找到 #selTradeCode 控件")
                Return ""
            End If
            ' Both '0' and an empty result mean the list is not populated yet, so the code
            ' activates the list and polls.
            If rd = "0" OrElse rd = "" Then
                ' 预设 li 还没出现 —— 模拟一次下拉点击触发它，轮询获取列表首项
                DebugLog("[SwInvtQueryPickFirstTradeCode] 预设 li 未就绪，激活下拉框重取")
                ' Each pass activates, waits 400 ms and rereads, until 4000 ms have elapsed. With
                ' the 400 ms sleep that allows about ten passes at most. The loop exits early on
                ' 'li', or on 'E' or 'nf', because retrying cannot cure those.
                Dim sw As Stopwatch = Stopwatch.StartNew()
                Do While sw.ElapsedMilliseconds < 4000
                    ExecuteScript(activateJs, Nothing, 3000, False)
                    Thread.Sleep(400)
                    rd = ExecuteScript(readJs, Nothing, 3000, False)
                    If rd Is Nothing Then rd = ""
                    If rd.StartsWith("li") Then openedByUs = True : Exit Do
                    If rd.StartsWith("E") OrElse rd = "nf" Then Exit Do
                Loop
                If Not rd.StartsWith("li") Then
                    ' Only the first 20 characters of the last result are logged.
                    DebugLog("[SwInvtQueryPickFirstTradeCode] 激活后仍未取到预设项（返回=" & If(rd = "", "空", rd.Substring(0, Math.Min(20, rd.Length))) & "）")
                    Return ""
                End If
            End If
            ' After the split, parts(0) is 'li', parts(1) is the value and parts(2) is the
            ' candidate count, so at least two parts and a nonblank value are required.
            Dim parts() As String = rd.Split(Us)
            If parts.Length < 2 OrElse parts(1).Trim() = "" Then
                DebugLog("[SwInvtQueryPickFirstTradeCode] 返回无法解析: " & rd.Substring(0, Math.Min(60, rd.Length)))
                Return ""
            End If
            ' 是我们打开的下拉框才收起
            If openedByUs Then
                ExecuteScript(closeJs, Nothing, 3000, False)
                Thread.Sleep(150)
                DebugLog("[SwInvtQueryPickFirstTradeCode] 已收起下拉框")
            End If
            DebugLog("[SwInvtQueryPickFirstTradeCode] 取到预设首项 " & _
                "候选数=" & If(parts.Length > 2, parts(2), "?") & _
                " 值=" & parts(1).Trim())
            ' Every failure path above returns "", so callers can treat an empty result as no
            ' preset found.
            Return parts(1).Trim()
        Catch ex As Exception
            DebugLog("[SwInvtQueryPickFirstTradeCode] 异常: " & ex.Message)
            Return ""
        End Try
    End Function

    ''' <summary>读取核注清单实操/单证查询页面起止日期控件的当前值（dateMode=1 取 #inputDateStart / #inputDateEnd，否则取 #dclDateStart / #dclDateEnd）。</summary>
    ''' <returns>成功："ok|yyyyMMdd|yyyyMMdd"（起|止）；失败："error:..."</returns>
    Public Function swInvtQueryReadPageDates(Optional dateMode As Integer = 1) As String Implements ICDPWebSocket.swInvtQueryReadPageDates
        Try
            Dim startId As String = If(dateMode = 1, "inputDateStart", "dclDateStart")
            Dim endId As String = If(dateMode = 1, "inputDateEnd", "dclDateEnd")
            ' Targets the first iframe that has a name attribute and whose inline style text lacks
            ' "display: none;", which is the frame currently shown.
            SwitchToFrame(False, "iframe[name]:not([style*=""display: none;""])", Nothing)
            Dim startVal As String = ""
            Dim endVal As String = ""
            ' Each read is isolated, so a control that throws leaves its value "" and falls into
            ' the empty-date error below rather than aborting.
            Try : startVal = swFormValue(startId, "") : Catch : End Try
            Try : endVal = swFormValue(endId, "") : Catch : End Try
            If startVal = "" OrElse endVal = "" Then Return "error:页面日期为空（请先在核注清单查询页确认默认区间）"
            Dim d1 As DateTime = Nothing, d2 As DateTime = Nothing
            ' Both ends must parse. The message echoes the raw text so the unparsed form is
            ' visible.
            If Not SwDecQueryParseDate(startVal, d1) OrElse Not SwDecQueryParseDate(endVal, d2) Then
                Return "error:页面日期无法解析：" & startVal & " ~ " & endVal
            End If
            ' Success is prefixed "ok|" and every failure "error:", so callers can branch on the
            ' prefix alone.
            Return "ok|" & d1.ToString("yyyyMMdd") & "|" & d2.ToString("yyyyMMdd")
        Catch ex As Exception
            DebugLog("[swInvtQueryReadPageDates] 异常: " & ex.Message)
            Return "error:异常：" & ex.Message
        End Try
    End Function

#End Region

#Region "核注清单实操/单证查询-字段值规范化 (DEBUG 验证)"

    ' ---------------------------------------------------------------
    '  核注清单查询：状态 / 企业类别(交易主体) 输入值 多样化 → 规范值（含代码）
    '  状态  : "0-暂存"→"0"   失败返 False
    '  企业类别: "经营单位/A" → oCode="A", oName="经营单位"   失败返 False；
    '    映射：A=经营单位 / B=加工单位 / C=申报单位 / D=录入单位
    ' ---------------------------------------------------------------

    ''' <summary>核注清单查询·状态 输入多样值 → 规范代码。成功返 True 并赋 oCode/oName，失败返 False。</summary>
    Private Function SwInvtQueryStatusNorm(ByVal val As String, ByRef oCode As String, ByRef oName As String) As Boolean
        ' Nothing is treated as empty, and the function returns False without touching oCode or
        ' oName.
        Dim source As String = (If(val, "")).Trim()
        If source = "" Then Return False
        ' 状态一般形式为"0-暂存"；若含"-"只取前段
        If source.Contains("-") Then source = source.Split("-")(0).Trim()
        Dim codes As String() = { " -全部", "0-暂存", "1-申报成功", "4-成功发送海关", "5-海关接收成功", "6-海关接收失败", "B-海关终审通过", "C-海关退单", "E-删除", "P-预审批通过", "T-转人工" }
        For Each item As String In codes
            ' Matching is substring containment against the whole entry, and the first hit in
            ' array order wins. "0" hits "0-暂存" and gives oCode "0" and oName "暂存". Input "全部"
            ' hits the first entry and gives oCode " " (a single space).
            If item.Contains(source) Then oCode = item.Split("-")(0) : oName = item.Split("-")(1) : Return True
        Next
        Return False
    End Function

    ''' <summary>核注清单查询·企业类别(交易主体) 输入多样值 → 规范缩写。成功返 True 并把 oCode/oName 赋值(缩写 / 中文)，失败返 False。</summary>
    Private Function SwInvtQueryEntTypeNorm(ByVal val As String, ByRef oCode As String, ByRef oName As String) As Boolean
        Dim source As String = (If(val, "")).Trim()
        If source = "" Then Return False
        ' 如 "A-经营单位"
        If source.Contains("-") Then source = source.Split("-")(0).Trim()
        ' Select Case compares exactly, so lower-case letters are listed explicitly. Any other
        ' spelling returns False and leaves the outputs unchanged.
        Select Case source
            Case "A", "a", "经营单位" : oCode = "A" : oName = "经营单位"
            Case "B", "b", "加工单位" : oCode = "B" : oName = "加工单位"
            Case "C", "c", "申报单位" : oCode = "C" : oName = "申报单位"
            Case "D", "d", "录入单位" : oCode = "D" : oName = "录入单位"
            Case Else : Return False
        End Select
        Return True
    End Function

#End Region

#Region "核注清单实操/单证查询-字段值规范化 (DEBUG 验证)"

    ' ---------------------------------------------------------------
    '  核注清单实操/单证查询页面：字段值 多样化 → 规范值
    '  done:
    '    - 报关单类型
    '    - 进出口标志
    '    - 企业类别(交易主体)
    '    - 是否结关
    '  failure: "?";  对于空白、"忽略"、"全部"的值，输出都是 ""
    ' ---------------------------------------------------------------
    Private Function SwDecQueryNorm(ByVal field As String, ByVal val As String) As String
        Dim source As String = (If(val, "")).Trim()
        ' "" means no filter was requested, which is kept distinct from "?" for an unrecognised
        ' value.
        If source = "" OrElse source = "忽略" OrElse source = "全部" Then Return ""
        Select Case field
            '---- 报关单类型 ----
            ' 合法值仅：0一般报关单 1转关提前报关单 2备案清单 3转关提前备案清单 4出口二次转关 5内贸货物备案清单
            '   无论文本还是数字，均返规范文本；找不到返"?"
            Case "报关单类型"
                ' A numeric code and an exact label both yield the label. "2" and "备案清单" each
                ' return "备案清单".
                Select Case source
                    Case "0" : Return "一般报关单"
                    Case "1" : Return "转关提前报关单"
                    Case "2" : Return "备案清单"
                    Case "3" : Return "转关提前备案清单"
                    Case "4" : Return "出口二次转关"
                    Case "5" : Return "内贸货物备案清单"
                    Case "一般报关单", "转关提前报关单", "备案清单", "转关提前备案清单", "出口二次转关", "内贸货物备案清单"
                        Return source
                End Select
                Return "?"
            '---- 进出口标志 ----
            Case "进出口标志"
                ' Upper-casing lets "i", "import" and "e" match. "J" is also accepted as import.
                Dim s = source.ToUpper()
                If s = "I" OrElse s = "进口" OrElse s = "IMPORT" OrElse s = "J" Then Return "进口"
                If s = "E" OrElse s = "出口" OrElse s = "EXPORT" Then Return "出口"
                ' Hyphenated forms keep the part after the hyphen, so "I-进口" and "E-出口" resolve
                ' through the second pair of checks.
                If s.Contains("-") Then s = s.Split("-")(1).Trim()
                If s = "I" OrElse s = "进口" Then Return "进口"
                If s = "E" OrElse s = "出口" Then Return "出口"
                Return "?"
            ' 是否结关：0/否/N/No→否  ;  1/是/Y/Yes→是 ;  其他："?"
            Case "是否结关"
                ' Digits and Chinese match exactly, and letter forms are compared
                ' case-insensitively.
                If source = "0" OrElse source = "否" OrElse source.ToUpper() = "N" OrElse source.ToUpper() = "NO" Then Return "否"
                If source = "1" OrElse source = "是" OrElse source.ToUpper() = "Y" OrElse source.ToUpper() = "YES" Then Return "是"
                Return "?"
            '---- 企业类别(交易主体) ----
            ' 映射：A=报关申报单位 C=消费使用/生产销售单位 D=报关收发货人
            Case "企业类别"
                ' Exact and case-sensitive. "报关录入单位" has no letter code, and B is not accepted.
                Select Case source
                    Case "A", "报关申报单位" : Return "报关申报单位"
                    Case "C", "消费使用/生产销售单位", "消费使用单位", "生产销售单位" : Return "消费使用/生产销售单位"
                    Case "D", "报关收发货人" : Return "报关收发货人"
                    Case "报关录入单位" : Return "报关录入单位"
                    Case Else : Return "?"
                End Select
        End Select

        ' Reached only for a field name not handled above.
        Return "?"
    End Function

    ''' <summary>解析日期短文本：兼容 "yyyyMMdd" / "yyyy-MM-dd"（含 /、.、无分隔）。返 True 成功</summary>
    Private Function SwDecQueryParseDate(ByVal s As String, ByRef d As DateTime) As Boolean
        ' Slashes and dots become hyphens, so "yyyy/MM/dd" and "yyyy.MM.dd" take the hyphen path.
        Dim t As String = (If(s, "")).Trim().Replace("/", "-").Replace(".", "-")
        ' "yyyyMMdd" 无分隔
        If t.Length = 8 AndAlso IsNumeric(t) Then
            Dim yy As Integer, mm As Integer, dd As Integer
            If Int32.TryParse(t.Substring(0, 4), yy) AndAlso Int32.TryParse(t.Substring(4, 2), mm) AndAlso Int32.TryParse(t.Substring(6, 2), dd) Then
                Try : d = New DateTime(yy, mm, dd) : Return True : Catch : End Try
            End If
            Return False
        End If
        ' "yyyy-MM-dd"
        If t.Contains("-") Then
            ' DateTime.Parse follows the current culture. Input that is neither eight digits nor
            ' hyphenated returns False.
            Try : d = DateTime.Parse(t) : Return True : Catch : End Try
        End If
        Return False
    End Function
#End Region


    ''' <summary>
    ''' 读取表单字段信息（字段名、类型、当前值、可见、可用）；未指定字段时返回整个表单的序列化结果。
    ''' </summary>
    Public Function swFormInfo(Optional field As String = "", Optional formSel As String = "") As DictionaryCOM.DictionaryCOM Implements ICDPWebSocket.swFormInfo
        ' Returned empty whenever the frame, the form query or a later step fails.
        Dim dic As New DictionaryCOM.DictionaryCOM()

        Try
            If Not SwFormEnsureFrame() Then Return dic

            Dim baseSel As String = ""
            Dim fq As IFormQuery = SwFormGetFq(formSel, baseSel)
            If fq Is Nothing Then Return dic

            ' A blank field serializes the whole form within baseSel. An empty or "{}" result, or
            ' JSON that does not parse to a DictionaryCOM, gives the empty dictionary.
            If String.IsNullOrWhiteSpace(field) Then
                ' ===== 序列化整个表单 =====
                Dim dataJson As String = SerializeForm(baseSel, "", "", True, True, 0.0F, "")
                If Not String.IsNullOrEmpty(dataJson) AndAlso dataJson <> "{}" Then
                    Dim obj As Object = mJson.ParseJson(dataJson, "", 0, False, vbTab, vbCrLf, "")
                    Dim d As DictionaryCOM.DictionaryCOM = TryCast(obj, DictionaryCOM.DictionaryCOM)
                    If d IsNot Nothing Then Return d
                End If
                Return dic
            End If

            ' ===== 单字段 =====
            Dim fn As String = SwFormResolveField(field, baseSel)
            Dim fieldType As String = fq.GetFieldType(fn)
            Dim fieldValue As String = fq.GetField(fn)

            ' JsonConvert.ToString embeds the selector and name as quoted JS literals. The element
            ' is found by name first, then by id. Visible means offsetParent is non-null, and
            ' enabled means neither disabled nor readOnly.
            Dim visEnJs As String = "(function(){try{var base=document.querySelector(" & JsonConvert.ToString(baseSel) & ");if(!base)return '[false,false]';var el=base.querySelector('[name=""'+" & JsonConvert.ToString(fn) & "+'""]')||base.querySelector('#'+" & JsonConvert.ToString(fn) & ");if(!el)return '[false,false]';var vis=el.offsetParent!==null;var en=!el.disabled&&!el.readOnly;return '['+vis+','+en+']';}catch(e){return '[false,false]';}})()"
            Dim visEnStr As String = ExecuteScript(visEnJs, Nothing, 3000, False)
            ' The script returns "[vis,en]". "[true,false]" gives visible True and enabled False,
            ' and a missing element gives both False.
            Dim isVisible As Boolean = visEnStr.Contains("[true")
            Dim isEnabled As Boolean = visEnStr.EndsWith("true]")

            ' Each value is stored under an English key and a Chinese key, so callers can use
            ' either.
            dic.Add("field", fn, False)
            dic.Add("字段名", fn, False)
            dic.Add("input", field, False)
            dic.Add("传入标识", field, False)
            dic.Add("type", fieldType, False)
            dic.Add("类型", fieldType, False)
            dic.Add("value", fieldValue, False)
            dic.Add("当前值", fieldValue, False)
            dic.Add("visible", isVisible.ToString(), False)
            dic.Add("可见", isVisible.ToString(), False)
            dic.Add("enabled", isEnabled.ToString(), False)
            dic.Add("可用", isEnabled.ToString(), False)

            ' Records a one-line summary of the last lookup, for example the input alias, the
            ' resolved name, the type and the value.
            _pubInfo = $"swFormInfo[{field}]: {fn}({fieldType})='{fieldValue}'"

        Catch ex As Exception
            DebugLog($"[swFormInfo] 异常: {ex.Message}")
        End Try

        Return dic
    End Function

    ''' <summary>返回表单字段名列表（ListCOM 对象）。</summary>
    Public Function swFormFields(Optional formSel As String = "") As ListCOM.ListCOM Implements ICDPWebSocket.swFormFields
        Try
            If Not SwFormEnsureFrame() Then Return New ListCOM.ListCOM()
            Dim baseSel As String = ""
            Dim fq As IFormQuery = SwFormGetFq(formSel, baseSel)
            If fq Is Nothing Then Return New ListCOM.ListCOM()
            ' Any failure along the way yields a new empty list instead of Nothing.
            Return fq.GetFieldNames()
        Catch ex As Exception
            DebugLog($"[swFormFields] 异常: {ex.Message}")
            Return New ListCOM.ListCOM()
        End Try
    End Function

    ''' <summary>把数据（JSON 字符串或字典）填入表单，传入的键自动解析为真实字段名。</summary>
    Public Function swFormFill(data As Object, Optional formSel As String = "",
                               Optional triggerFields As String = "",
                               Optional data_字典或json As String = "") As Object Implements ICDPWebSocket.swFormFill
        Try
            If data Is Nothing Then Return Nothing
            If Not SwFormEnsureFrame() Then Return Nothing
            Dim baseSel As String = ""
            Dim fq As IFormQuery = SwFormGetFq(formSel, baseSel)
            If fq Is Nothing Then Return Nothing

            ' --- 字段别名自动映射：提取传入的 key，解析为 baseSel 域内的真实字段名，
            '     构建 原始key→真实fn 映射字典，交给 Import ---
            Dim rawKeys As New List(Of String)
            ' Keys are collected from a JSON string, a DictionaryCOM or a Dictionary(Of String,
            ' Object). Other types leave the list empty, and the fill still runs without aliasing.
            Try
                If TypeOf data Is String Then
                    Dim jObj As JObject = JObject.Parse(CStr(data))
                    For Each prop As JProperty In jObj.Properties()
                        rawKeys.Add(prop.Name)
                    Next
                ElseIf TypeOf data Is DictionaryCOM.DictionaryCOM Then
                    Dim d As DictionaryCOM.DictionaryCOM = CType(data, DictionaryCOM.DictionaryCOM)
                    For Each k As Object In d.Keys(False)
                        rawKeys.Add(k.ToString())
                    Next
                ElseIf TypeOf data Is Dictionary(Of String, Object) Then
                    For Each kv In CType(data, Dictionary(Of String, Object))
                        rawKeys.Add(kv.Key)
                    Next
                End If
            Catch ex As Exception
                ' A key-extraction error only disables aliasing; the data is still passed to
                ' Import.
                DebugLog($"[swFormFill] 提取键失败（将跳过别名映射）: {ex.Message}")
            End Try

            Dim aliasMap As New DictionaryCOM.DictionaryCOM()
            For Each k As String In rawKeys
                Dim fn As String = SwFormResolveField(k, baseSel)
                ' Only keys that resolve to a different real name are mapped, so keys that are
                ' already real names pass through unchanged.
                If fn <> k Then aliasMap.Add(k, fn, False)
            Next

            ' Nothing is passed when no key needed remapping.
            Dim fieldMap As Object = If(aliasMap.Count > 0, CType(aliasMap, Object), Nothing)
            ' Import receives the original data along with the alias map and the trigger fields.
            Return fq.Import(data, fieldMap, 0, triggerFields)
        Catch ex As Exception
            DebugLog($"[swFormFill] 异常: {ex.Message}")
            Return Nothing
        End Try
    End Function

End Class
End Namespace
