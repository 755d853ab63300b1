' Wraps an ordered list of page elements from a CDPWebSocket session and exposes it to COM callers
' as one collection with indexing, slicing, filtering, bulk reads and writes, and JSON or
' dictionary export. Most operations loop over the stored elements and call each element's own
' methods. ToJson and ToDict instead run one injected page script that re-runs the stored
' selector, but only when there are at least five elements, a selector is stored and the first
' element has a session. Slicing and filtering build new collections with no selector or session,
' so only collections made with the session-aware constructor can be refreshed. The WaitForCount
' methods poll Refresh, which replaces the stored list with a fresh query result.
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Namespace CDPWebSocket

    ''' <summary>
    ''' IWebElementCollection - 元素集合包装类
    ''' 用于管理多个 IWebElement，提供数组操作功能
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(True)>
    <System.Runtime.InteropServices.Guid("C5156B7D-DC9F-49AE-8B5C-0091F92BA5DD")>
    <System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)>
    <System.Runtime.InteropServices.ComDefaultInterface(GetType(IWebElementCollection))>
    Public Class WebElementCollection
        Implements IWebElementCollection

        ''' <summary>
        ''' 内部 CDP 会话引用（由 CDPWebSocket 设置）
        ''' </summary>
        Friend _cdp As CDPWebSocket

        ' ========== 私有字段 ==========
        ' 使用 List(Of IWebElement) 保证顺序与性能兼顾
        Private _elements As List(Of IWebElement)

        ' 存储原始选择器（用于批量操作优化）
        Friend ReadOnly _originSelector As String

        ' 所属 CDP 会话（用于 Refresh 重新查询）
        Private _cdpSession As CDPWebSocket

        ' 父元素 ID（用于父元素范围筛选）
        Private _parentElementId As String



        ' ========== 构造函数 ==========
        Friend Sub New(arr As IWebElement(), Optional originSelector As String = "")
            ' A Nothing array yields an empty list rather than a null one, so every member below
            ' can read _elements.Count without a null check. A non-null array is copied into a new
            ' list, so later edits to the caller's array do not reach this collection.
            If arr Is Nothing Then
                _elements = New List(Of IWebElement)()
            Else
                _elements = New List(Of IWebElement)(arr)
            End If
            ' An empty selector, which every derived collection passes, makes Refresh do nothing
            ' and sends ToJson and ToDict to their per-element slow paths.
            _originSelector = originSelector
            ' With no session stored, Refresh exits early, so a collection built through this
            ' constructor alone keeps its elements fixed and the wait methods only ever see its
            ' current count.
            _cdpSession = Nothing
            _parentElementId = ""
        End Sub

        ' 重载构造函数，接收 CDP 会话、父元素 ID 和原始选择器（用于 Refresh）
        Friend Sub New(arr As IWebElement(), cdpSession As CDPWebSocket, parentElementId As String, originSelector As String)
            ' Runs the basic constructor first so the list copy and selector are set, then stores
            ' the session in both fields: Clicks uses _cdp to wait for network idle, and Refresh
            ' uses _cdpSession to re-query.
            Me.New(arr, originSelector)
            _cdp = cdpSession
            _cdpSession = cdpSession
            _parentElementId = parentElementId
        End Sub

        ' ========== 添加/移除操作 ==========
        Public Sub Add(element As IWebElement) Implements IWebElementCollection.Add
            ' Nothing is ignored silently, so Add never puts a null entry in the list; duplicates
            ' are allowed and kept in insertion order.
            If element IsNot Nothing Then
                _elements.Add(element)
            End If
        End Sub

        ''' <summary>
        ''' Reads the other collection through Elements, which returns an array copy, so passing
        ''' this collection to itself doubles its contents. A Nothing argument is ignored.
        ''' </summary>
        Public Sub AddRange(collection As IWebElementCollection) Implements IWebElementCollection.AddRange
            If collection IsNot Nothing Then
                _elements.AddRange(collection.Elements)
            End If
        End Sub

        ''' <summary>
        ''' Empties the list in place, so a list obtained earlier from ElementsList is emptied too,
        ''' because it is the same object.
        ''' </summary>
        Public Sub Clear() Implements IWebElementCollection.Clear
            _elements.Clear()
        End Sub

        Public Function Contains(element As IWebElement) As Boolean Implements IWebElementCollection.Contains
            Return _elements.Contains(element)
        End Function

        ''' <summary>
        ''' Comparison uses the element objects' own Equals; Remove drops only the first matching
        ''' entry and returns False when none matches, and Contains follows the same equality.
        ''' </summary>
        Public Function Remove(element As IWebElement) As Boolean Implements IWebElementCollection.Remove
            Return _elements.Remove(element)
        End Function

        ' ========== 属性 ==========
        Public ReadOnly Property Count As Integer Implements IWebElementCollection.Count
            Get
                Return _elements.Count
            End Get
        End Property

        ''' <summary>
        ''' Returns a fresh array on each read, so a caller that changes it does not change the
        ''' collection, and each access costs a copy the size of Count.
        ''' </summary>
        Public ReadOnly Property Elements As IWebElement() Implements IWebElementCollection.Elements
            Get
                Return _elements.ToArray()
            End Get
        End Property

        ''' <summary>
        ''' 内部属性：用于 FromXxx 方法获取父元素上下文
        ''' </summary>
        Friend ReadOnly Property ElementsList As List(Of IWebElement)
            Get
                ' Hands out the live internal list, unlike Elements. Changes made through it show
                ' up in this collection, but once Refresh swaps in a new list the old reference no
                ' longer follows it.
                Return _elements
            End Get
        End Property

        ''' <summary>
        ''' 获取属性的值列表（COM 包装版本，返回 ListCOM）
        ''' 注意：COM 接口不支持方法重载和 Optional 参数
        ''' </summary>
        Public Function Attributes(Optional name As String = "id") As ListCOM.ListCOM Implements IWebElementCollection.Attributes
            ' Adds one entry per element in collection order, so position i of the result always
            ' matches element i; an element whose GetAttribute throws adds an empty string rather
            ' than shortening the list.
            Dim result As New ListCOM.ListCOM()
            For i As Integer = 0 To _elements.Count - 1
                Try
                    Dim val = _elements(i).GetAttribute(name)
                    result.Add(val)
                Catch ex As Exception
                    result.Add("")
                End Try
            Next
            Return result
        End Function

        ' ========== 访问器 ==========
        ''' <summary>
        ''' 第1个元素
        ''' </summary>
        Public ReadOnly Property First As IWebElement Implements IWebElementCollection.First
            Get
                ' First and Last both return Nothing on an empty collection instead of throwing.
                Return If(_elements.Count > 0, _elements(0), Nothing)
            End Get
        End Property

        ''' <summary>
        ''' 最后一个元素
        ''' </summary>
        Public ReadOnly Property Last As IWebElement Implements IWebElementCollection.Last
            Get
                Return If(_elements.Count > 0, _elements(_elements.Count - 1), Nothing)
            End Get
        End Property

        ''' <summary>
        ''' 偶数索引元素集合（索引为0,2,4,...的元素）
        ''' </summary>
        Public ReadOnly Property Even(Optional 偶数索引含0 As String = "") As IWebElementCollection Implements IWebElementCollection.Even
            Get
                ' The Where overload with an index keeps positions 0, 2, 4 and so on, so five
                ' elements yield indices 0, 2 and 4. The result comes from the basic constructor,
                ' so it has no selector or session and cannot be refreshed; the string parameter
                ' is not read.
                Return New WebElementCollection(
                _elements.Where(Function(x, index) index Mod 2 = 0).ToArray())
            End Get
        End Property

        ''' <summary>
        ''' 奇数索引元素集合（索引为1,3,5,...的元素）
        ''' </summary>
        Public ReadOnly Property Odd(Optional 奇数索引 As String = "") As IWebElementCollection Implements IWebElementCollection.Odd
            Get
                ' Keeps positions 1, 3, 5 and so on, so five elements yield indices 1 and 3. Like
                ' Even, the result is a snapshot with no selector.
                Return New WebElementCollection(
                _elements.Where(Function(x, index) index Mod 2 = 1).ToArray())
            End Get
        End Property

        ''' <summary>
        ''' 大于等于指定索引的元素集合（索引 >= index）
        ''' </summary>
        Public Function GE(index As Integer, Optional 大于等于指定索引 As String = "") As IWebElementCollection Implements IWebElementCollection.GE
            ' Keeps every element whose position is at least index. An index of zero or below
            ' returns them all, one at or past Count returns an empty collection, and negative
            ' values are not counted from the end.
            Return New WebElementCollection(
            _elements.Where(Function(x, i) i >= index).ToArray())
        End Function

        ''' <summary>
        ''' 小于指定索引的元素集合（索引 &lt; index）
        ''' </summary>
        Public Function Lt(index As Integer, Optional 小于指定索引 As String = "") As IWebElementCollection Implements IWebElementCollection.Lt
            ' Keeps positions below index, so Lt(3) on ten elements returns indices 0 to 2; zero
            ' or a negative index returns an empty collection.
            Return New WebElementCollection(
            _elements.Where(Function(x, i) i < index).ToArray())
        End Function


        ''' <summary>
        ''' 切片取元素集合
        ''' </summary>
        ''' <param name="startIndex">开始索引（包含），负数表示从末尾倒数</param>
        ''' <param name="endIndex">结束索引（不包含），省略则到末尾，负数表示从末尾倒数</param>
        ''' <param name="切片取元素">说明标记，不参与计算</param>
        ''' <returns>新的元素集合</returns>
        Public Function Slice(startIndex As Integer, Optional endIndex As Integer? = Nothing, Optional 切片取元素 As String = "") As IWebElementCollection Implements IWebElementCollection.Slice
            ' 处理负数索引
            Dim start = startIndex
            ' A negative start counts from the end, then is clamped into 0..Count. With ten
            ' elements, Slice(-3) gives start 7 and end 10, so three elements come back;
            ' Slice(-20) clamps start to 0.
            If start < 0 Then start = _elements.Count + startIndex
            If start < 0 Then start = 0
            If start > _elements.Count Then start = _elements.Count

            Dim [end] As Integer
            ' An omitted end means the end of the list. A given end is shifted like start when
            ' negative, capped at Count, and raised to start if it falls below it. So Slice(2, -1)
            ' on ten elements takes indices 2 to 8, and Slice(8, 3) becomes an empty range.
            If endIndex.HasValue Then
                [end] = endIndex.Value
                If [end] < 0 Then [end] = _elements.Count + [end]
                If [end] > _elements.Count Then [end] = _elements.Count
                If [end] < start Then [end] = start
            Else
                [end] = _elements.Count
            End If

            ' 计算实际取的元素数量
            Dim count = [end] - start
            ' An empty range returns a new empty collection rather than Nothing, so callers can
            ' chain further calls without a null check.
            If count <= 0 Then Return New WebElementCollection(New IWebElement() {}, "")

            ' Skip and Take copy the range out in order; the result again carries no selector, so
            ' batch export and Refresh do not apply to slices.
            Dim result = _elements.Skip(start).Take(count).ToArray()
            Return New WebElementCollection(result, "")
        End Function

        ''' <summary>
        ''' 按索引访问单个元素
        ''' </summary>
        ''' <param name="index">索引，支持负数（-1表示倒数第一个）</param>
        ''' <returns>元素，超出范围返回null</returns>
        Default Public ReadOnly Property Item(index As Integer, Optional 支持负索引_可省略item名称 As String = "") As IWebElement Implements IWebElementCollection.Item
            Get
                ' Only one wrap is applied. With five elements, -1 becomes 4 and -5 becomes 0,
                ' while -6 becomes -1, fails the range check and returns Nothing, just as an index
                ' of 5 or more does.
                Dim idx = index
                If idx < 0 Then idx = _elements.Count + index

                If idx >= 0 AndAlso idx < _elements.Count Then
                    Return _elements(idx)
                End If
                Return Nothing
            End Get
        End Property

        ' ========== 集合级属性 ==========

        ' ============================================
        ' WebElementCollection 属性读写方法
        ' 复用单元素的临时DOM注入方案，实现批量操作
        ' ============================================

        ''' <summary>
        ''' 获取所有元素的文本内容（只读属性，Get）
        ''' </summary>
        ''' <param name="pureText">False=原始文本, True=清洗文本</param>
        ''' <returns>文本集合（COM安全ListCOM）</returns>
        Public ReadOnly Property Text(Optional pureText As Boolean = False, Optional 与values属性相同 As String = "") As ListCOM.ListCOM Implements IWebElementCollection.Text
            Get
                ' The whole loop sits inside one Try, so if any element's Text call throws, the
                ' property returns Nothing instead of a partial list. Values, by contrast, puts an
                ' empty string in place of each failing element.
                Try
                    Dim result As New ListCOM.ListCOM()
                    For i As Integer = 0 To _elements.Count - 1
                        ' Both branches fetch the text with the same Text(False) call; pureText
                        ' only decides whether it then passes through CleanTextShared.
                        If pureText Then
                            result.Add(CleanTextShared(_elements(i).Text(False)))
                        Else
                            result.Add(_elements(i).Text(False))
                        End If
                    Next
                    Return result
                Catch ex As Exception
                    DebugLog(String.Format("[Phase2a-Catch] {0}: {1}", ex.GetType().Name, ex.Message))
                    Return Nothing
                End Try
            End Get
        End Property

        ''' <summary>
        ''' 获取所有元素的value值（只读属性，Get）- 复用单元素值获取方法
        ''' </summary>
        ''' <param name="pureText">False=原始值, True=清洗值</param>
        ''' <returns>值集合（COM安全ListCOM）</returns>
        Public ReadOnly Property Values(Optional pureText As Boolean = False, Optional 与text属性相同 As String = "") As ListCOM.ListCOM Implements IWebElementCollection.Values
            Get
                Dim result As New ListCOM.ListCOM()
                For i As Integer = 0 To _elements.Count - 1
                    Try
                        ' Each value is fetched on its own, so the result always has Count entries
                        ' and a failure shows up as an empty string at its own position.
                        Dim v As String = _elements(i).GetValue()
                        If pureText Then v = CleanTextShared(v)
                        result.Add(v)
                    Catch ex As Exception
                        DebugLog(String.Format("[Phase2a-Catch] {0}: {1}", ex.GetType().Name, ex.Message))
                        result.Add("")
                    End Try
                Next
                Return result
            End Get
        End Property

        ''' <summary>
        ''' 清洗文本（内部工具方法，供属性 Text/Values 调用）
        ''' 将换行符转为空格，清理半角问号（Python风格）
        ''' </summary>
        Private Shared Function CleanTextShared(text As String) As String
            ' Null or empty input returns an empty string, not Nothing; if any step below throws,
            ' the input is returned untouched.
            Try
                If String.IsNullOrEmpty(text) Then Return ""
                Dim result As String = text

                ' 第一步：将换行符（\r\n、\r、\n）替换为空格
                ' 优先处理 \r\n（Windows）再处理单独的 \r 和 \n
                result = result.Replace(vbCrLf, " ")
                result = result.Replace(vbCr, " ")
                result = result.Replace(vbLf, " ")

                ' 第二步：清理多余空格（将连续空格压缩为单个空格）
                Do While result.Contains("  ")
                    ' Repeats until no double space is left, because one Replace pass only halves
                    ' a run: four spaces become two, then one. For example "a" CRLF "  b?" reaches
                    ' this loop as "a   b?", leaves it as "a b?", and ends as "a b" once the
                    ' question mark is removed below.
                    result = result.Replace("  ", " ")
                Loop

                ' 第三步：清理特殊问号和不可见字符
                ' 常见问题字符：半角问号(?)、全角问号(？)、零宽字符
                result = result.Replace("?", "")          ' 半角问号
                ' Together with the half-width replacement above, this removes question marks that
                ' belong to the real text too, so pureText output drops every question mark the
                ' page shows.
                result = result.Replace("？", "")        ' 全角问号
                result = result.Replace(ChrW(&H200B), "") ' 零宽空格
                result = result.Replace(ChrW(&H200C), "") ' 零宽连接符
                result = result.Replace(ChrW(&H200D), "") ' 零宽连接符2
                result = result.Replace(ChrW(&HFEFF), "") ' BOM
                result = result.Replace(ChrW(&HA0), " ")  ' 不换行空格转普通空格

                ' 第四步：最终清理首尾空白
                result = result.Trim()

                Return result
            Catch
                Return text
            End Try
        End Function

        ''' <summary>
        ''' 批量点击所有元素（单沉默点击消除残影，不 Refresh + 连点）
        ''' </summary>
        ''' <param name="wait">True=等待网络空闲，False=不等待，默认 False</param>
        ''' <returns>自身引用，支持链式调用</returns>
        Public Function Clicks(Optional wait As Boolean = False) As WebElementCollection Implements IWebElementCollection.Clicks
            ' Clicks run one after another with a fixed 100 ms pause, so n elements take at least
            ' n tenths of a second before any network wait. The first click that throws ends the
            ' loop, later elements are not clicked, and the caller still gets Me back with no sign
            ' of the failure.
            Try
                ' 连点所有元素（单沉默点击，消除残影）
                For i As Integer = 0 To _elements.Count - 1
                    _elements(i).Click(False)
                    Threading.Thread.Sleep(100)
                Next
                ' wait=True 时等待网络空闲
                If wait AndAlso _cdp IsNot Nothing Then
                    ' Only collections built with the session constructor have _cdp set, so
                    ' wait=True has no effect on collections made by slicing or filtering.
                    _cdp.WaitForNetworkIdle(30.0F, 300, 100)
                End If
                Return Me
            Catch ex As Exception
                Return Me
            End Try
        End Function

        ''' <summary>
        ''' 批量设置所有元素的值
        ''' 优化版：单次执行所有赋值
        ''' </summary>
        ''' <param name="value">字符串则所有元素设同一值，数组则按顺序一一对应</param>
        ''' <returns>自身（支持链式调用）</returns>
        Public Function SetValues(value As Object) As WebElementCollection Implements IWebElementCollection.SetValues
            ' A VBA array passed in a Variant arrives in .NET as an Array and is paired element by
            ' element; a string is not an Array in .NET, so it takes the same-value branch.
            Try
                ' 检查是否是数组 - 数组要一一对应，字符串则全部相同
                If value IsNot Nothing AndAlso TypeOf value Is Array Then
                    ' 数组处理：一一对应
                    Dim arr As Array = CType(value, Array)
                    ' Only the shorter length is used. Three elements with a five-item array get
                    ' three values and the last two items are ignored, while five elements with a
                    ' three-item array leave elements 3 and 4 unchanged and print a console
                    ' warning. A null array item becomes an empty string.
                    Dim count = Math.Min(_elements.Count, arr.Length)
                    For i As Integer = 0 To count - 1
                        Dim val As String = If(arr.GetValue(i)?.ToString(), "")
                        _elements(i).SetValue(val, False)
                    Next
                    ' 如果元素多于数组，多余部分保持不变（或设为空？这里选择不动）
                    If _elements.Count > arr.Length Then
                        Console.WriteLine($"[SetValues] 警告: 元素数量({_elements.Count})多于数组长度({arr.Length})，剩余元素未设置")
                    End If
                Else
                    ' 非数组处理：所有相同值
                    Dim val As String = If(value?.ToString(), "")
                    ' Nothing becomes an empty string and any other object goes through ToString,
                    ' then the same text is written to every element.
                    For i As Integer = 0 To _elements.Count - 1
                        _elements(i).SetValue(val, False)
                    Next
                End If
                Return Me
            Catch ex As Exception
                ' An exception from any element ends the loop. Elements already set keep their new
                ' values and Me is still returned, so a chained call cannot tell that part of the
                ' batch failed.
                Console.WriteLine($"SetValues 错误: {ex.Message}")
                Return Me
            End Try
        End Function

        ''' <summary>
        ''' 批量设置所有元素的文本内容
        ''' </summary>
        ''' <param name="value">字符串则所有元素设同一值，数组则按顺序一一对应</param>
        ''' <returns>自身（支持链式调用）</returns>
        Public Function SetTexts(value As Object) As WebElementCollection Implements IWebElementCollection.SetTexts
            ' Works exactly like SetValues, except that each element receives its text through
            ' SetText instead of SetValue; the same array pairing, shortfall warning and
            ' null-to-empty conversion apply.
            Try
                ' 检查是否是数组 - 数组要一一对应，字符串则全部相同
                If value IsNot Nothing AndAlso TypeOf value Is Array Then
                    ' 数组处理：一一对应
                    Dim arr As Array = CType(value, Array)
                    Dim count = Math.Min(_elements.Count, arr.Length)
                    For i As Integer = 0 To count - 1
                        Dim val As String = If(arr.GetValue(i)?.ToString(), "")
                        _elements(i).SetText(val, False)
                    Next
                    ' 如果元素多于数组，多余部分保持不变
                    If _elements.Count > arr.Length Then
                        Console.WriteLine($"[SetTexts] 警告: 元素数量({_elements.Count})多于数组长度({arr.Length})，剩余元素未设置")
                    End If
                Else
                    ' 非数组处理：所有相同值
                    Dim val As String = If(value?.ToString(), "")
                    For i As Integer = 0 To _elements.Count - 1
                        _elements(i).SetText(val, False)
                    Next
                End If
                Return Me
            Catch ex As Exception
                Console.WriteLine($"SetTexts 错误: {ex.Message}")
                Return Me
            End Try
        End Function

        ''' <summary>
        ''' 批量设置所有元素的属性值
        ''' 遍历所有元素设置指定名称的属性
        ''' 注意：SetAttributes 使用转义，支持 &lt; &gt; 等特殊字符
        ''' </summary>
        ''' <param name="name">属性名</param>
        ''' <param name="value">属性值</param>
        Public Sub SetAttributes(name As String, value As String) Implements IWebElementCollection.SetAttributes
            ' name and value are passed unchanged to each element's SetAttribute; the first
            ' element that throws stops the loop, and the remaining elements keep their old
            ' attribute.
            Try
                For i As Integer = 0 To _elements.Count - 1
                    _elements(i).SetAttribute(name, value)
                Next
            Catch ex As Exception
                Console.WriteLine($"SetAttributes 错误: {ex.Message}")
            End Try
        End Sub

        ' ========== 获取JSON和字典 ==========

        ''' <summary>
        ''' 获取所有元素的JSON表示
        ''' 性能优化：集合5个及以上时使用批量JSON构建，避免逐个调用属性
        ''' </summary>
        ''' <param name="keyName">键名：""=selector(默认), tag, id, name, class, selector，不填默认id</param>
        ''' <returns>JSON数组字符串：[{"selector":"text","tag":"text","id":"text",...}]</returns>
        Public Function ToJson(Optional keyName As String = "id", Optional 返回keyName与值的json字符串 As String = "") As String Implements IWebElementCollection.ToJson
            ' Returns "[]" for an empty collection and on any exception. The batch script runs
            ' only when the first element is a WebElement with a session, there are at least five
            ' elements and a selector is stored; otherwise each element is read on its own.
            Try
                ' 性能优化：集合5个及以上时使用批量JSON构建
                If _elements Is Nothing OrElse _elements.Count = 0 Then Return "[]"

                ' The session for the batch script comes from the first element, not from this
                ' collection's fields, so a collection made with the basic constructor can still
                ' use it when it was given a selector.
                Dim firstWe = TryCast(_elements(0), WebElement)
                Dim cdp As CDPWebSocket = If(firstWe IsNot Nothing, firstWe._cdp, Nothing)
                If cdp Is Nothing Then
                    Return ToJsonSlow(keyName)
                End If

                ' The batch path re-runs _originSelector in the page instead of reading the stored
                ' elements. Its output therefore reflects the current document, not any additions,
                ' removals or filtering applied to this collection.
                If _elements.Count < 5 OrElse String.IsNullOrEmpty(_originSelector) Then
                    Return ToJsonSlow(keyName)
                End If

                Return ToJsonBatch(keyName, cdp)
            Catch
                Return "[]"
            End Try
        End Function

        ''' <summary>
        ''' 慢速模式：逐个调用元素属性
        ''' </summary>
        Private Function ToJsonSlow(keyName As String) As String
            ' Builds one JSON object per element in collection order. With an empty keyName each
            ' object holds selector, text, tag, id, name and class. With a named key the object
            ' has one property, named by that field, whose value is the element's text, for
            ' example {"login":"Sign in"} for keyName "id". Any other keyName produces empty
            ' objects.
            Dim result As New JArray()
            For Each elem In _elements
                Dim obj As New JObject()
                Try
                    If keyName = "" Then
                        Dim idOrPath As String = elem.GetIdOrPath()
                        obj("selector") = idOrPath
                        ' 使用索引访问器获取文本（false=原始值）
                        obj("text") = elem.Text(False)
                        obj("tag") = elem.TagName()
                        obj("id") = elem.GetAttribute("id")
                        obj("name") = elem.GetAttribute("name")
                        obj("class") = elem.GetCssClass()
                    Else
                        Select Case keyName
                            Case "selector"
                                ' Each element gets its own JObject, so two elements with the same
                                ' key still appear as separate array entries and never overwrite
                                ' each other.
                                obj(elem.GetIdOrPath()) = elem.Text(False)
                            Case "tag"
                                obj(elem.TagName()) = elem.Text(False)
                            Case "id"
                                obj(elem.GetAttribute("id")) = elem.Text(False)
                            Case "name"
                                obj(elem.GetAttribute("name")) = elem.Text(False)
                            Case "class"
                                obj(elem.GetCssClass()) = elem.Text(False)
                        End Select
                    End If
                Catch ex As Exception
                    DebugLog(String.Format("[Phase2a-Catch] {0}: {1}", ex.GetType().Name, ex.Message))
                End Try
                ' The object is added even when reading failed partway, so the output array always
                ' has exactly one entry per element.
                result.Add(obj)
            Next
            Return result.ToString(Formatting.None)
        End Function

        ''' <summary>
        ''' 批量构建JSON数组（一次JS获取所有数据，消除arguments.callee栈开销）
        ''' </summary>
        Private Function ToJsonBatch(keyName As String, cdp As CDPWebSocket) As String
            Try
                ' JsonConvert.ToString wraps the selector in double quotes and escapes it, so it
                ' can be placed in the script as a JavaScript string literal. The key name goes
                ' into single-quoted literals, so only its single quotes are backslash-escaped.
                Dim selectorJson As String = JsonConvert.ToString(_originSelector)
                Dim escaped As String = keyName.Replace("'", "\'")

                ' The script uses jQuery only when the page has it and the selector contains one
                ' of :contains(, :eq(, :first or :last; everything else goes through
                ' querySelectorAll. At most 1000 matches are read, and text is trimmed and cut to
                ' 200 characters, unlike the slow path's full text. With an empty key, the
                ' selector field is a short form: #id, tag.firstClass or the bare tag.
                Dim script As String = $"
                        (function() {{
                            try {{
                                // 判断是否为 jQuery 选择器
                                var isJQuery = typeof $ !== 'undefined' && $.fn && $.fn.jquery;
                                var elements;
        
                                if (isJQuery && /:contains\(|:eq\(|:first|:last/.test({selectorJson})) {{
                                    elements = $.makeArray($({selectorJson}));
                                }} else {{
                                    elements = Array.from(document.querySelectorAll({selectorJson}));
                                }}
        
                                var result = [];
                                var max = Math.min(elements.length, 1000);
        
                                for (var i = 0; i < max; i++) {{
                                    var el = elements[i];
                                    var item = {{}};
            
                                    if ('{escaped}' === '') {{
                                        // 生成简化选择器（性能优先，不计算完整路径）
                                        var simpleSel = el.id ? '#' + el.id : 
                                                       el.className ? el.tagName.toLowerCase() + '.' + el.className.split(' ')[0] :
                                                       el.tagName.toLowerCase();
                
                                        item.selector = simpleSel;
                                        item.text = (el.textContent || el.innerText || '').trim().substring(0, 200);
                                        item.tag = el.tagName.toLowerCase();
                                        item.id = el.id || '';
                                        item.name = el.getAttribute('name') || '';
                                        item.class = el.className || '';
                                    }} else {{
                                        var k = '';
                                        switch('{escaped}') {{
                                            case 'selector': k = el.id ? '#' + el.id : el.tagName.toLowerCase(); break;
                                            case 'tag': k = el.tagName.toLowerCase(); break;
                                            case 'id': k = el.id || ''; break;
                                            case 'name': k = el.getAttribute('name') || ''; break;
                                            case 'class': k = el.className || ''; break;
                                            default: k = '';
                                        }}
                                        item[k] = (el.textContent || '').trim().substring(0, 200);
                                    }}
                                    result.push(item);
                                }}
        
                                return JSON.stringify(result);
                            }} catch(e) {{
                                console.error('ToJsonBatch error:', e);
                                return '[]';
                            }}
                        }})()
                        "

                ' When the session has a current frame selector, the script is first passed
                ' through BuildScriptWithFrameContext, so the query runs in that frame context
                ' rather than as written.
                If Not String.IsNullOrEmpty(cdp.CurrentFrameSelector) Then
                    script = cdp.BuildScriptWithFrameContext(script, True)
                End If
                Dim result As String = cdp.ExecuteScript(script, Nothing, 15000, False)

                ' An empty reply becomes "[]"; errors inside the page script are caught there and
                ' also come back as "[]".
                Return If(String.IsNullOrEmpty(result), "[]", result)
            Catch
                ' A failure on the .NET side falls back to reading the elements one by one, so the
                ' caller still gets JSON, in the slow path's full-text form.
                Return ToJsonSlow(keyName)
            End Try
        End Function
        ''' <summary>
        ''' 获取所有表单元素的JSON表示（性能优化版）
        ''' 调用每个元素的asFormToJSON()方法，返回Dictionary格式
        ''' </summary>
        ''' <param name="fieldList">可选，按优先级筛选字段，多个用逗号分隔（如"id,name"）。默认为空，获取所有存在的属性</param>
        ''' <param name="includeHidden">是否包含hidden类型字段，默认true</param>
        ''' <param name="includeDisabled">是否包含disabled字段，默认true</param>
        ''' <returns>Dictionary对象，每个元素是 {key: 表单元素的JSON}</returns>
        Public Function asFormsToJSON(Optional fieldList As String = "", Optional includeHidden As Boolean = True, Optional includeDisabled As Boolean = True) As DictionaryCOM.DictionaryCOM Implements IWebElementCollection.asFormsToJSON
            ' Each element adds one entry, keyed by GetElementKey, holding the string returned by
            ' its own asFormToJSON. The running index feeds the element_N fallback key and counts
            ' every element. There is no Try here, so an exception from any element reaches the
            ' caller and no dictionary is returned.
            Dim result As New DictionaryCOM.DictionaryCOM()

            Dim index As Integer = 0
            For Each elem In _elements
                Dim key As String = GetElementKey(elem, index)
                Dim value As String = elem.asFormToJSON(fieldList, includeHidden, includeDisabled)
                result.Set_(key, value)
                index += 1
            Next

            Return result
        End Function

        ''' <summary>
        ''' 获取所有表格元素的JSON表示（性能优化版）
        ''' 调用每个元素的asTableToJSON()方法，返回Dictionary格式
        ''' </summary>
        ''' <param name="fieldList">可选，按优先级筛选字段，多个用逗号分隔。默认为空，获取所有存在的属性</param>
        ''' <param name="mode">visible：只获取可见元素；tag名称：只获取指定tag元素（默认visible）</param>
        ''' <returns>Dictionary对象，每个元素是 {key: 表格元素的JSON}</returns>
        Public Function asTablesToJSON(Optional ByVal fieldList As String = "", Optional ByVal mode As Object = "visible") As DictionaryCOM.DictionaryCOM Implements IWebElementCollection.asTablesToJSON
            ' Follows the same pattern as asFormsToJSON, calling asTableToJSON with the field
            ' list, the mode and an empty third argument; an exception from any element also
            ' propagates to the caller.
            Dim result As New DictionaryCOM.DictionaryCOM()

            Dim index As Integer = 0
            For Each elem In _elements
                Dim key As String = GetElementKey(elem, index)
                Dim value As String = elem.asTableToJSON(fieldList, mode, "")
                result.Set_(key, value)
                index += 1
            Next

            Return result
        End Function

        ''' <summary>
        ''' 获取元素的key（轻量级方法）
        ''' </summary>
        Private Function GetElementKey(elem As IWebElement, index As Integer) As String
            ' Key order is "#" plus the id attribute, then GetIdOrPath unless it is empty or
            ' equals "unknown" in any letter case, then "element_" plus the position. An element
            ' with id "user" gives "#user", and the third element with neither gives "element_2";
            ' a failure while reading also drops to the positional key.
            Try
                ' 1. 尝试获取 #id
                Dim id = elem.GetAttribute("id")
                If Not String.IsNullOrEmpty(id) Then
                    Return "#" & id
                End If

                ' 2. 尝试获取 selectorPath
                Dim selectorPath As String = elem.GetIdOrPath()
                If Not String.IsNullOrEmpty(selectorPath) AndAlso selectorPath.ToLower() <> "unknown" Then
                    Return selectorPath
                End If
            Catch ex As Exception
                DebugLog(String.Format("[Phase2a-Catch] {0}: {1}", ex.GetType().Name, ex.Message))
            End Try

            ' 3. 返回 element_0, element_1...
            Return "element_" & index.ToString()
        End Function

        ''' <summary>
        ''' 将元素集合转换为字典结构
        ''' 性能优化：集合5个及以上时使用批量字典构建，避免逐个调用属性
        ''' </summary>
        Public Function ToDict(Optional keyName As String = "id", Optional No As Integer = 1, Optional No_返回keyName与值的字典1_与元素对象的字典2 As String = "") As Object Implements IWebElementCollection.ToDict
            ' No chooses the value type: 1 maps keys to text values, any other number maps keys to
            ' the element objects themselves. Fewer than five elements, no stored selector, or no
            ' session on the first element send the call to the slow path; an exception returns
            ' Nothing rather than an empty dictionary.
            Try
                ' 集合5个以下，直接用传统方法
                If _elements.Count < 5 OrElse String.IsNullOrEmpty(_originSelector) Then
                    Return ToDictSlow(keyName, No)
                End If

                ' 集合5个及以上，使用批量原生JS方案
                Dim firstWebElement = TryCast(_elements(0), WebElement)
                Dim cdp As CDPWebSocket = If(firstWebElement IsNot Nothing, firstWebElement._cdp, Nothing)
                If cdp Is Nothing Then
                    Return ToDictSlow(keyName, No)
                End If

                If No = 1 Then
                    Return ToDictBatch(keyName, cdp)
                Else
                    Return ToDictBatchWithObjects(keyName, cdp)
                End If
            Catch ex As Exception
                DebugLog($"ToDict 异常: {ex.Message}")
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' 慢速模式：逐个获取元素属性（集合少于5个时使用）
        ''' </summary>
        Private Function ToDictSlow(keyName As String, No As Integer) As Object
            ' Creates the Scripting.Dictionary by ProgID and fills it through CallByName, so no
            ' type library reference is needed; if the ProgID cannot be resolved or instantiated,
            ' the method returns Nothing.
            Dim result As Object

            Try
                Dim dictType As Type = Type.GetTypeFromProgID("Scripting.Dictionary")
                If dictType Is Nothing Then
                    DebugLog("错误：无法创建 Scripting.Dictionary")
                    Return Nothing
                End If

                result = Activator.CreateInstance(dictType)
                If result Is Nothing Then
                    DebugLog("错误：Activator.CreateInstance 返回 Nothing")
                    Return Nothing
                End If

                Dim keyCount As New Dictionary(Of String, Integer)

                ' Entries are gathered first in a .NET dictionary with case-insensitive keys, so
                ' "Name" and "name" count as duplicates and one gets a suffix, even though
                ' Scripting.Dictionary compares case-sensitively by default.
                Dim dictData As New Dictionary(Of String, [Object])(StringComparer.OrdinalIgnoreCase)

                For t As Integer = 0 To _elements.Count - 1
                    Try
                        Dim element = _elements(t)
                        Dim we = TryCast(element, WebElement)
                        ' An element that is not a WebElement or lacks a remote object id gets an
                        ' invalid_ key with its position and a Nothing value, so the dictionary
                        ' still has one entry per element.
                        If we Is Nothing OrElse String.IsNullOrEmpty(we._remoteObjId) Then
                            Dim placeholderKey = "invalid_" & t.ToString()
                            If dictData.ContainsKey(placeholderKey) Then
                                placeholderKey &= "_" & t.ToString() & "_" & Guid.NewGuid().ToString("N").Substring(0, 4)
                            End If
                            dictData.Add(placeholderKey, Nothing)
                            Continue For
                        End If

                        Dim cdp As CDPWebSocket = we._cdp
                        Dim remoteObjId As String = we._remoteObjId

                        ' keyName is inserted as a JSON string literal so quotes in it cannot
                        ' break the script; an error inside the page yields an empty string.
                        Dim keyScript = $"try {{ return this.getAttribute({JsonConvert.ToString(keyName)}) || ''; }} catch(e) {{ return ''; }}"
                        Dim keyValue As String = cdp.ExecuteScriptOnElement(remoteObjId, keyScript)

                        ' A missing or blank attribute falls back to the 1-based position, so the
                        ' third element without the attribute is keyed "3".
                        Dim key As String = If(String.IsNullOrWhiteSpace(keyValue), (t + 1).ToString(), keyValue)

                        ' Duplicates get a number from a counter kept per key, so three elements
                        ' with id "x" become "x", "x_1" and "x_2". If a suffixed key itself
                        ' already exists, Add throws, and the catch below stores an error_ entry
                        ' for that position instead.
                        If dictData.ContainsKey(key) Then
                            If Not keyCount.ContainsKey(key) Then keyCount(key) = 0
                            keyCount(key) += 1
                            key = key & "_" & keyCount(key).ToString()
                        End If

                        Dim value As [Object]

                        ' For No = 1, the value is the element's value property, or else its
                        ' textContent, or else innerText, read in one page call; for any other No,
                        ' the element object itself is stored.
                        If No = 1 Then
                            Dim valueScript = "try { return this.value || this.textContent || this.innerText || ''; } catch(e) { return ''; }"
                            value = cdp.ExecuteScriptOnElement(remoteObjId, valueScript)
                        Else
                            value = element
                        End If

                        dictData.Add(key, value)
                    Catch ex As Exception
                        ' A failure on one element is stored as an error_ entry with its position,
                        ' holding the exception message, so one bad element does not abort the
                        ' whole dictionary.
                        Try
                            Dim errorKey = "error_" & t.ToString()
                            If dictData.ContainsKey(errorKey) Then
                                errorKey = errorKey & "_" & t.ToString()
                            End If
                            dictData.Add(errorKey, ex.Message)
                        Catch ex2 As Exception
                            DebugLog(String.Format("[Phase2a-Catch] {0}: {1}", ex2.GetType().Name, ex2.Message))
                        End Try
                    End Try
                Next

                ' Each staged pair is copied by calling the COM object's Add through CallByName; a
                ' key the COM dictionary rejects is skipped, and the rest are still copied.
                For Each kvp In dictData
                    Try
                        CallByName(result, "Add", CallType.Method, kvp.Key, kvp.Value)
                    Catch ex As Exception
                        DebugLog($"添加到VBA字典失败 [{kvp.Key}]: {ex.Message}")
                    End Try
                Next

            Catch ex As Exception
                DebugLog($"ToDict 异常: {ex.Message}")
                Return Nothing
            End Try

            Return result
        End Function

        ''' <summary>
        ''' 批量模式：一次JS获取所有key-value，返回 Scripting.Dictionary（VBA Dictionary）
        ''' </summary>
        ''' <param name="keyName">属性名</param>
        ''' <param name="cdp">CDP会话</param>
        ''' <returns>字典对象（Scripting.Dictionary）</returns>
        Private Function ToDictBatch(keyName As String, cdp As CDPWebSocket) As Object
            ' One page script returns the whole key-to-text map as JSON, which is then copied into
            ' a Scripting.Dictionary; any failure on the .NET side falls back to ToDictSlow with
            ' No = 1.
            Try
                Dim selectorJson As String = JsonConvert.ToString(_originSelector)
                Dim escaped As String = keyName.Replace("'", "\'")

                ' Keys follow the slow path's rule: the attribute, or the 1-based position when it
                ' is missing or empty. For three elements keyed "x", the first sets keyCount to 0,
                ' the second finds 0, sets it to 1 and increments it to 2, giving "x_2", and the
                ' third gives "x_3". Values are trimmed and cut to 500 characters, for at most
                ' 1000 elements.
                Dim script As String = $"
                        (function() {{
                            try {{
                                var isJQuery = typeof $ !== 'undefined' && $.fn && $.fn.jquery;
                                var elements;
        
                                if (isJQuery && /:contains\(|:eq\(|:first|:last/.test({selectorJson})) {{
                                    elements = $.makeArray($({selectorJson}));
                                }} else {{
                                    elements = Array.from(document.querySelectorAll({selectorJson}));
                                }}
        
                                var result = {{}};
                                var keyCount = {{}};  // 处理重复 key
        
                                for (var i = 0; i < elements.length && i < 1000; i++) {{
                                    var el = elements[i];
                                    var rawKey = el.getAttribute('{escaped}') || (i + 1).toString();
                                    var key = rawKey;
            
                                    // 处理重复 key（加序号后缀）
                                    if (result.hasOwnProperty(key)) {{
                                        if (!keyCount[key]) keyCount[key] = 1;
                                        keyCount[key]++;
                                        key = key + '_' + keyCount[key];
                                    }} else {{
                                        keyCount[key] = 0;
                                    }}
            
                                    // 获取 value/text
                                    var val = el.value || el.textContent || el.innerText || '';
                                    result[key] = val.trim().substring(0, 500);  // 限制长度避免过大
                                }}
        
                                return JSON.stringify(result);
                            }} catch(e) {{
                                console.error('ToDictBatch error:', e);
                                return '{{}}';
                            }}
                        }})()
                        "

                If Not String.IsNullOrEmpty(cdp.CurrentFrameSelector) Then
                    script = cdp.BuildScriptWithFrameContext(script, True)
                End If
                Dim result As String = cdp.ExecuteScript(script, Nothing, 15000, False)

                ' An empty reply or an empty object yields a new empty dictionary rather than
                ' Nothing, so callers can always read Count on the result.
                If String.IsNullOrEmpty(result) OrElse result = "{}" Then
                    Return CreateEmptyVbaDict()
                End If

                ' 解析 JSON 为 VBA Dictionary
                Return ConvertJsonToVbaDict(result)

            Catch ex As Exception
                DebugLog($"[ToDictBatch] 失败，回退到慢速模式: {ex.Message}")
                Return ToDictSlow(keyName, 1)
            End Try
        End Function

        ''' <summary>
        ''' 批量带元素模式：一次JS获取key，返回 Scripting.Dictionary（VBA Dictionary）
        ''' </summary>
        Private Function ToDictBatchWithObjects(keyName As String, cdp As CDPWebSocket) As Object
            ' Keys come from one page script, but the values are this collection's stored element
            ' objects, paired by position. Pairing happens only when the script returns exactly
            ' one key per stored element. A mismatch, such as when the page now has a different
            ' number of matches or more than 1000, falls back to ToDictSlow with No = 2.
            Try
                ' 先一次JS获取所有 key（属性值）
                Dim keys As List(Of String) = BatchGetElementKeys(keyName, cdp)
                If keys Is Nothing OrElse keys.Count <> _elements.Count Then
                    Return ToDictSlow(keyName, 2)
                End If

                ' 创建 Scripting.Dictionary
                Dim dictType As Type = Type.GetTypeFromProgID("Scripting.Dictionary")
                ' When the ProgID is unknown, GetTypeFromProgID returns Nothing, CreateInstance
                ' then throws, and the catch below falls back to the slow path.
                Dim dict = Activator.CreateInstance(dictType)
                Dim keyCount As New Dictionary(Of String, Integer)

                ' 构建字典（值是元素对象）
                For i As Integer = 0 To _elements.Count - 1
                    Dim key As String = keys(i)
                    If String.IsNullOrWhiteSpace(key) Then key = (i + 1).ToString()

                    ' 处理重复 key
                    If keyCount.ContainsKey(key) Then
                        ' Numbering starts at 1 for the second occurrence, so three "x" keys
                        ' become "x", "x_1" and "x_2", the same as in ToDictSlow.
                        keyCount(key) += 1
                        key &= "_" & keyCount(key).ToString()
                    Else
                        keyCount(key) = 0
                    End If

                    ' 直接添加元素对象（不是 JS 返回的值）
                    CallByName(dict, "Add", CallType.Method, key, _elements(i))
                Next

                Return dict

            Catch ex As Exception
                Return ToDictSlow(keyName, 2)
            End Try
        End Function

        ''' <summary>
        ''' 一次JS获取所有元素的属性值（key列表）
        ''' </summary>
        ''' <param name="keyName">属性名</param>
        ''' <param name="cdp">CDP会话</param>
        ''' <returns>key列表</returns>
        Private Function BatchGetElementKeys(keyName As String, cdp As CDPWebSocket) As List(Of String)
            ' Returns Nothing on an empty reply or any exception, which the caller treats as a
            ' count mismatch. Keys use the same attribute-or-position fallback as ToDictBatch and
            ' stop at 1000 elements; a page-side error returns an empty array.
            Try
                Dim selectorJson As String = JsonConvert.ToString(_originSelector)
                Dim escaped As String = keyName.Replace("'", "\'")

                Dim script As String = $"
                        (function() {{
                            try {{
                                var isJQuery = typeof $ !== 'undefined' && $.fn && $.fn.jquery;
                                var elements;
        
                                if (isJQuery && /:contains\(|:eq\(|:first|:last/.test({selectorJson})) {{
                                    elements = $.makeArray($({selectorJson}));
                                }} else {{
                                    elements = Array.from(document.querySelectorAll({selectorJson}));
                                }}
        
                                var keys = [];
                                for (var i = 0; i < elements.length && i < 1000; i++) {{
                                    keys.push(elements[i].getAttribute('{escaped}') || (i + 1).toString());
                                }}
                                return JSON.stringify(keys);
                            }} catch(e) {{
                                return '[]';
                            }}
                        }})()
                        "

                If Not String.IsNullOrEmpty(cdp.CurrentFrameSelector) Then
                    script = cdp.BuildScriptWithFrameContext(script, True)
                End If
                Dim result As String = cdp.ExecuteScript(script, Nothing, 15000, False)

                If String.IsNullOrEmpty(result) Then Return Nothing

                ' The reply must be a JSON array of strings; anything else makes deserialization
                ' throw, and the method returns Nothing.
                Dim keys As List(Of String) = JsonConvert.DeserializeObject(Of List(Of String))(result)
                Return keys

            Catch ex As Exception
                DebugLog($"[BatchGetElementKeys] 失败: {ex.Message}")
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' 创建空的 VBA Dictionary
        ''' </summary>
        Private Function CreateEmptyVbaDict() As Object
            ' Needs the Scripting.Dictionary ProgID to be registered; when it is not,
            ' CreateInstance receives Nothing and throws.
            Dim dictType As Type = Type.GetTypeFromProgID("Scripting.Dictionary")
            Return Activator.CreateInstance(dictType)
        End Function

        ''' <summary>
        ''' 将 JSON 字符串解析为 VBA Dictionary（Scripting.Dictionary）
        ''' </summary>
        Private Function ConvertJsonToVbaDict(json As String) As Object
            Try
                Dim dictType As Type = Type.GetTypeFromProgID("Scripting.Dictionary")
                Dim dict = Activator.CreateInstance(dictType)

                ' Each top-level property becomes one entry, and values are stored through
                ' JToken.ToString, so a JSON string value arrives without its quotes. A parse
                ' failure returns an empty dictionary.
                Dim jObj As JObject = JObject.Parse(json)
                For Each prop As JProperty In jObj.Properties()
                    CallByName(dict, "Add", CallType.Method, prop.Name, prop.Value.ToString())
                Next

                Return dict
            Catch ex As Exception
                DebugLog(String.Format("[Phase2a-Catch] {0}: {1}", ex.GetType().Name, ex.Message))
                Return CreateEmptyVbaDict()
            End Try
        End Function

        ' ========== 高级查询 ==========

        ''' <summary>
        ''' 根据属性名和值查找第一个匹配的元素
        ''' 先区分大小写精确匹配，再忽略大小写匹配
        ''' 若值包含"*"或"?"则使用填空匹配（通配符）
        ''' </summary>
        ''' <param name="key">要匹配的属性值：空则返回null；包含*或?则使用填空匹配模式</param>
        ''' <param name="attributeName">属性名，默认id</param>
        ''' <param name="like模式匹配key">说明标记，不参与计算</param>
        ''' <returns>第一个匹配的元素，找不到返回null</returns>
        Public Function Items(key As String, Optional attributeName As String = "id", Optional like模式匹配key As String = "") As IWebElement Implements IWebElementCollection.Items
            ' 空key直接返回null
            If String.IsNullOrEmpty(key) OrElse _elements.Count = 0 Then
                ' An empty key or an empty collection returns Nothing without reading any
                ' attribute.
                Return Nothing
            End If

            ' 检查是否使用填空匹配模式（包含 * 或 ?）
            Dim useLike = key.Contains("*") OrElse key.Contains("?")

            ' Elements are checked in collection order and the first match wins, so later elements
            ' with the same attribute value are never returned.
            For Each elem In _elements
                Try
                    Dim attrValue = elem.GetAttribute(attributeName)

                    ' 属性名无效或获取失败，跳过
                    If String.IsNullOrEmpty(attrValue) Then
                        ' Elements whose attribute is empty are skipped, so no key can ever match
                        ' them.
                        Continue For
                    End If

                    If useLike Then
                        ' 填空匹配：转换通配符为正则
                        Dim pattern As String = "^" & Regex.Escape(key).Replace("\*", ".*").Replace("\?", ".") & "$"
                        ' Regex.Escape turns * into \* and ? into \?, which are then replaced by
                        ' .* and ., and the pattern is anchored at both ends. Key "btn*" becomes
                        ' ^btn.*$, which matches "BTN_save" but not "save_btn"; wildcard matching
                        ' is always case-insensitive.
                        If Regex.IsMatch(attrValue, pattern, RegexOptions.IgnoreCase) Then
                            Return elem
                        End If
                    Else
                        ' 精确匹配，再忽略大小写匹配
                        If attrValue = key OrElse attrValue.Equals(key, StringComparison.OrdinalIgnoreCase) Then
                            ' Both tests run per element, so an earlier element that matches only
                            ' when case is ignored is returned before a later exact match.
                            Return elem
                        End If
                    End If
                Catch
                    ' An element whose attribute read throws is skipped rather than ending the
                    ' search.
                    Continue For
                End Try
            Next

            ' 未找到匹配元素，返回null
            Return Nothing
        End Function

        ' ========== 筛选方法 ==========

        ''' <summary>
        ''' 统一筛选入口
        ''' 
        ''' 参数表格：
        ''' | filterType | condition | op | customFunction |
        ''' |------------|-----------|----|----------------|
        ''' | attribute  | 属性名=值 | |                |
        ''' | text       | 文本内容  | contains | |
        ''' | index      | "0,2,4"  |    |                |
        ''' | custom     |          |    | 'function(...){...}' |
        ''' </summary>
        Public Function Filter(filterType As String, Optional condition As String = "", Optional op As String = "contains", Optional caseSensitive As Boolean = False, Optional customFunction As String = "", Optional filterType_attribute1_text2_index3_custom4 As String = "", Optional op_equals1_contains2_startsWith3endsWith4_regex5_gt6lt7_gte8lte9 As String = "") As IWebElementCollection Implements IWebElementCollection.Filter
            ' An empty collection returns an empty result for any filterType, even an unsupported
            ' one, because the type is checked only after this line.
            If _elements.Count = 0 Then Return New WebElementCollection(New IWebElement() {}, "")

            ' filterType is lowercased before matching, so "Text" and "TEXT" both work, and the
            ' codes "1" to "4" are accepted as aliases; Nothing would throw on ToLower.
            Select Case filterType.ToLower()
                Case "attribute", "1"
                    Dim attrName = condition
                    Dim attrValue = ""
                    ' The condition is split at the first equals sign only, so "href=a=b" looks
                    ' for attribute href with value "a=b". Without an equals sign, the whole
                    ' condition is the attribute name and the value stays empty, which keeps the
                    ' elements that have a non-empty value for it.
                    If condition.Contains("=") Then
                        Dim parts = condition.Split(New Char() {"="c}, 2)
                        attrName = parts(0).Trim()
                        attrValue = parts(1).Trim()
                    End If
                    Return FilterByAttribute(attrName, attrValue, op, caseSensitive, "")

                Case "text", "2"
                    Return FilterByText(condition, op, caseSensitive, "")

                Case "index", "3"
                    Return FilterByIndex(condition)

                Case "custom", "4"
                    Return FilterByCustom(customFunction)

                Case Else
                    ' The exception is not caught here, so an unsupported type reaches the caller.
                    Throw New ArgumentException($"不支持的筛选类型: {filterType}")
            End Select
        End Function

        ''' <summary>
        ''' 按属性筛选
        ''' </summary>
        Public Function FilterByAttribute(attributeName As String, filterValue As String, Optional op As String = "contains", Optional caseSensitive As Boolean = False, Optional op_equals1_contains2_startsWith3endsWith4_regex5_gt6lt7_gte8lte9 As String = "") As IWebElementCollection Implements IWebElementCollection.FilterByAttribute
            Dim result As New List(Of IWebElement)()

            ' An empty attribute name returns every element in a new collection.
            If String.IsNullOrEmpty(attributeName) Then
                result.AddRange(_elements)
                Return New WebElementCollection(result.ToArray(), "")
            End If

            For Each elem In _elements
                Try
                    Dim value = ""
                    Try
                        ' An element whose attribute cannot be read is left out of the result.
                        value = elem.GetAttribute(attributeName)
                    Catch ex As Exception
                        DebugLog(String.Format("获取属性失败: {0}", ex.Message))
                        Continue For
                    End Try

                    ' With no filter value, only presence is tested: a non-empty attribute passes
                    ' whatever op is.
                    If String.IsNullOrEmpty(filterValue) Then
                        If Not String.IsNullOrEmpty(value) Then
                            result.Add(elem)
                        End If
                    Else
                        If MeetsCondition(value, filterValue, op, caseSensitive) Then
                            result.Add(elem)
                        End If
                    End If
                Catch
                End Try
            Next

            ' Results keep collection order and carry no selector, so batch export and Refresh do
            ' not apply to them.
            Return New WebElementCollection(result.ToArray(), "")
        End Function

        ''' <summary>
        ''' 按文本筛选
        ''' </summary>
        Public Function FilterByText(filterCondition As String, Optional op As String = "contains", Optional caseSensitive As Boolean = False, Optional op_equals1_contains2_startsWith3endsWith4_regex5_gt6lt7_gte8lte9 As String = "") As IWebElementCollection Implements IWebElementCollection.FilterByText
            Dim result As New List(Of IWebElement)()

            ' An empty condition keeps every element in a new collection.
            If String.IsNullOrEmpty(filterCondition) Then
                result.AddRange(_elements)
                Return New WebElementCollection(result.ToArray(), "")
            End If

            For Each elem In _elements
                Try
                    Dim value As String = ""
                    Try
                        value = elem.Text()
                    Catch ex As Exception
                        DebugLog(String.Format("获取文本失败: {0}", ex.Message))
                        Continue For
                    End Try
                    ' Elements whose text is empty are always dropped, whatever op says, so even
                    ' notequals and notcontains never keep them.
                    If String.IsNullOrEmpty(value) Then
                        If op.ToLower() = "equals" AndAlso String.IsNullOrEmpty(filterCondition) Then
                            result.Add(elem)
                        End If
                        Continue For
                    End If
                    If MeetsCondition(value, filterCondition, op, caseSensitive) Then
                        result.Add(elem)
                    End If
                Catch
                End Try
            Next

            Return New WebElementCollection(result.ToArray(), "")
        End Function

        ''' <summary>
        ''' 按索引筛选
        ''' </summary>
        Public Function FilterByIndex(indexCondition As String) As IWebElementCollection Implements IWebElementCollection.FilterByIndex
            ' Accepts comma-separated tokens, each either a single index or an inclusive range
            ' a-b; negative numbers count from the end.
            Dim result As New List(Of IWebElement)()

            If String.IsNullOrEmpty(indexCondition) Then
                result.AddRange(_elements)
                Return New WebElementCollection(result.ToArray(), "")
            End If

            Dim validIndices As New HashSet(Of Integer)()

            Dim parts = indexCondition.Split(","c)
            For Each partRaw In parts
                Dim part = partRaw.Trim()
                If String.IsNullOrEmpty(part) Then Continue For

                ' The dash search starts at position 1, so a leading minus sign is not taken as a
                ' range separator. "-2" is a single index, while "-3--1" splits at the dash after
                ' "-3", giving start -3 and end -1, which covers 7 to 9 for ten elements.
                If part.IndexOf("-"c, 1) > 0 Then
                    Dim dashIdx = part.IndexOf("-"c, 1)
                    If dashIdx > 0 Then
                        Dim startStr = part.Substring(0, dashIdx).Trim()
                        Dim endStr = part.Substring(dashIdx + 1).Trim()

                        Dim startIdx As Integer
                        Dim endIdx As Integer
                        If Integer.TryParse(startStr, startIdx) Then
                            If startIdx < 0 Then startIdx = _elements.Count + startIdx
                            If Integer.TryParse(endStr, endIdx) Then
                                If endIdx < 0 Then endIdx = _elements.Count + endIdx
                                ' Range ends are clamped into the list, so "3-99" on five elements
                                ' adds 3 and 4. A range whose start is past its end adds nothing,
                                ' and tokens that do not parse are ignored silently.
                                Dim rs = Math.Max(0, startIdx)
                                Dim re = Math.Min(_elements.Count - 1, endIdx)
                                For i As Integer = rs To re
                                    validIndices.Add(i)
                                Next
                            End If
                        End If
                    End If
                Else
                    Dim idx As Integer
                    If Integer.TryParse(part, idx) Then
                        ' A single index is wrapped once and kept only if it then lies inside the
                        ' list; out-of-range values are dropped.
                        If idx < 0 Then idx = _elements.Count + idx
                        If idx >= 0 AndAlso idx < _elements.Count Then
                            validIndices.Add(idx)
                        End If
                    End If
                End If
            Next

            ' The HashSet removes repeats and sorting restores collection order, so "4,0,0-1" on
            ' five elements returns indices 0, 1 and 4, each once and in that order.
            Dim sortedIndices = validIndices.OrderBy(Function(x) x).ToList()
            For Each idx In sortedIndices
                If idx >= 0 AndAlso idx < _elements.Count Then
                    result.Add(_elements(idx))
                End If
            Next

            Return New WebElementCollection(result.ToArray(), "")
        End Function

        ''' <summary>
        ''' 自定义筛选
        ''' </summary>
        Public Function FilterByCustom(customFunction As String) As IWebElementCollection Implements IWebElementCollection.FilterByCustom
            Dim result As New List(Of IWebElement)()
            If String.IsNullOrEmpty(customFunction) Then
                result.AddRange(_elements)
                Return New WebElementCollection(result.ToArray(), "")
            End If

            Dim funcStr = customFunction.Trim()

            Dim processedFunc As String
            ' Turns the text into a JavaScript function. One starting with "function" is used as
            ' given. An arrow such as "(e, i) => e.id == 'x'" becomes "function(e, i) { return
            ' e.id == 'x'; }". A braced body containing return gets a function(ele, ind) header, a
            ' bare body containing return is wrapped in braces, and anything else becomes an
            ' expression, with "this." rewritten to "ele.", that must equal true.
            If funcStr.StartsWith("function") Then
                processedFunc = funcStr
            ElseIf funcStr.StartsWith("(") AndAlso funcStr.Contains("=>") Then
                processedFunc = "function" & funcStr.Replace("=>", "{ return") & "; }"
                If Not processedFunc.EndsWith("; }") Then processedFunc &= "; }"
            ElseIf funcStr.StartsWith("{") AndAlso funcStr.Contains("return") Then
                processedFunc = $"function(ele, ind) {funcStr}"
            ElseIf funcStr.Contains("return") Then
                processedFunc = $"function(ele, ind) {{ {funcStr} }}"
            Else
                Dim expr = funcStr.Replace("this.", "ele.")
                processedFunc = $"function(ele, ind) {{ return ({expr}) === true; }}"
            End If

            ' 对集合中的每个元素执行筛选
            For i As Integer = 0 To _elements.Count - 1
                Dim elem = _elements(i)
                Dim we = TryCast(elem, WebElement)
                ' Only WebElement instances with a remote object id and a session can be
                ' evaluated; every other element is left out of the result.
                If we IsNot Nothing AndAlso Not String.IsNullOrEmpty(we._remoteObjId) AndAlso we._cdp IsNot Nothing Then
                    Try
                        ' The generated function receives this and the element's position in this
                        ' collection, so the index is its position before filtering. An error
                        ' thrown by the user function is caught in the page and counts as false.
                        Dim es = $"(function(){{ 
                                            try {{ 
                                                var fn = {processedFunc}; 
                                                return fn(this, {i}) === true; 
                                            }} catch(e) {{ 
                                                console.error('自定义筛选错误:', e); 
                                                return false; 
                                            }} 
                                        }})()"
                        Dim rv = we._cdp.ExecuteScriptOnElement(we._remoteObjId, es)
                        ' Only a reply equal to the text "true" keeps the element, because the
                        ' wrapper compares with === true; truthy values such as 1 or a non-empty
                        ' string do not count.
                        If rv = "true" Then
                            result.Add(elem)
                        End If
                    Catch ex As Exception
                        ' A failing call for one element leaves that element out, and the loop
                        ' goes on.
                        DebugLog(String.Format("自定义筛选元素[{0}]时出错: {1}", i, ex.Message))
                    End Try
                End If
            Next

            Return New WebElementCollection(result.ToArray(), "")
        End Function

        ''' <summary>
        ''' 检查值是否满足条件
        ''' </summary>
        Private Function MeetsCondition(value As String, filterCondition As String, op As String, caseSensitive As Boolean) As Boolean
            ' Null inputs are treated as empty strings, so an empty condition with contains always
            ' matches, since every string contains the empty string.
            If value Is Nothing Then value = ""
            If filterCondition Is Nothing Then filterCondition = ""

            Dim v As String = value
            Dim c As String = filterCondition
            ' Case-insensitive mode lowercases both sides with the current culture before
            ' comparing; the regex branch instead uses the original strings with
            ' RegexOptions.IgnoreCase.
            If Not caseSensitive Then
                v = v.ToLower()
                c = c.ToLower()
            End If

            ' op is lowercased too, and most operators also have a symbol and a digit alias, so
            ' "contains", "*" and "2" mean the same. notequals and notcontains have no digit code,
            ' and any unknown op falls back to equality.
            Select Case op.ToLower()
                Case "equals", "=", "1"
                    Return v = c
                Case "contains", "*", "2"
                    Return v.Contains(c)
                Case "startswith", "^", "3"
                    Return v.StartsWith(c)
                Case "endswith", "$", "4"
                    Return v.EndsWith(c)
                Case "regex", "~", "5"
                    Try
                        Dim opts = If(caseSensitive, RegexOptions.None, RegexOptions.IgnoreCase)
                        Return Regex.IsMatch(value, filterCondition, opts)
                    Catch ex As Exception
                        DebugLog(String.Format("[Phase2a-Catch] {0}: {1}", ex.GetType().Name, ex.Message))
                        Return False
                    End Try
                ' Numeric operators need both sides to parse as Double in the current culture.
                ' "12.5" against "10" passes gt, while "n/a" fails every numeric operator.
                Case "gt", ">", "6"
                    Dim n1, n2 As Double
                    Return Double.TryParse(v, n1) AndAlso Double.TryParse(c, n2) AndAlso n1 > n2
                Case "lt", "<", "7"
                    Dim n1, n2 As Double
                    Return Double.TryParse(v, n1) AndAlso Double.TryParse(c, n2) AndAlso n1 < n2
                Case "gte", ">=", "8"
                    Dim n1, n2 As Double
                    Return Double.TryParse(v, n1) AndAlso Double.TryParse(c, n2) AndAlso n1 >= n2
                Case "lte", "<=", "9"
                    Dim n1, n2 As Double
                    Return Double.TryParse(v, n1) AndAlso Double.TryParse(c, n2) AndAlso n1 <= n2
                Case "notequals", "!=", "<>"
                    Return v <> c
                Case "notcontains"
                    Return Not v.Contains(c)
                Case Else
                    Return v = c
            End Select
        End Function

        ' ========== 等待方法 ==========

        Public Function WaitForCountGE(expectedCount As Integer, Optional timeoutSeconds As Single = 10.0,
                                                 Optional pollIntervalMs As Integer = 200, Optional ByVal 大于等于 As String = "") As Boolean Implements IWebElementCollection.WaitForCountGE
            ' Each round re-queries through Refresh and tests the count before the timeout check,
            ' so at least one fresh query runs even with a zero timeout. With the default 10
            ' seconds and 200 ms, that is roughly fifty rounds, fewer when each query takes time.
            DebugLog($"等待元素数量 >= {expectedCount}，超时: {timeoutSeconds}秒")
            Dim stopwatch As Stopwatch = Stopwatch.StartNew()

            Try
                Do
                    ' When Refresh cannot run, because there is no session or selector, the count
                    ' never changes, and the first check decides the outcome unless the wait runs
                    ' out.
                    Refresh()

                    If _elements.Count >= expectedCount Then
                        DebugLog($"条件满足: {_elements.Count} < {expectedCount}")
                        Return True
                    End If

                    ' The limit is compared in milliseconds, so a timeout of 0.5 means about 500
                    ' ms; because the time is checked only once per round, the total can run past
                    ' it by one poll interval plus one query.
                    If stopwatch.ElapsedMilliseconds >= timeoutSeconds * 1000 Then
                        Exit Do
                    End If

                    Threading.Thread.Sleep(pollIntervalMs)
                Loop

                DebugLog($"等待超时，最终数量: {_elements.Count}")
                Return False
            Catch ex As Exception
                ' Any exception ends the wait with False, the same result as a timeout.
                DebugLog($"等待异常: {ex.Message}")
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Uses the same polling loop as WaitForCountGE but succeeds only when the refreshed count
        ''' equals expectedCount exactly, so a count that passes through the target between two
        ''' polls is not seen.
        ''' </summary>
        Public Function WaitForCountEQ(expectedCount As Integer, Optional timeoutSeconds As Single = 10.0,
                                               Optional pollIntervalMs As Integer = 200, Optional ByVal 等于 As String = "") As Boolean Implements IWebElementCollection.WaitForCountEQ
            DebugLog($"等待元素数量 = {expectedCount}，超时: {timeoutSeconds}秒")
            Dim stopwatch As Stopwatch = Stopwatch.StartNew()

            Try
                Do
                    Refresh()

                    If _elements.Count = expectedCount Then
                        DebugLog($"条件满足: {_elements.Count} < {expectedCount}")
                        Return True
                    End If

                    If stopwatch.ElapsedMilliseconds >= timeoutSeconds * 1000 Then
                        Exit Do
                    End If

                    Threading.Thread.Sleep(pollIntervalMs)
                Loop

                DebugLog($"等待超时，最终数量: {_elements.Count}")
                Return False
            Catch ex As Exception
                DebugLog($"等待异常: {ex.Message}")
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Uses the same polling loop but succeeds once the refreshed count falls below
        ''' expectedCount, for example when waiting for matches to disappear from the page.
        ''' </summary>
        Public Function WaitForCountLT(expectedCount As Integer, Optional timeoutSeconds As Single = 10.0,
                                               Optional pollIntervalMs As Integer = 200, Optional ByVal 小于 As String = "") As Boolean Implements IWebElementCollection.WaitForCountLT
            DebugLog($"等待元素数量 < {expectedCount}，超时: {timeoutSeconds}秒")
            Dim stopwatch As Stopwatch = Stopwatch.StartNew()

            Try
                Do
                    Refresh()

                    If _elements.Count < expectedCount Then
                        DebugLog($"条件满足: {_elements.Count} < {expectedCount}")
                        Return True
                    End If

                    If stopwatch.ElapsedMilliseconds >= timeoutSeconds * 1000 Then
                        Exit Do
                    End If

                    Threading.Thread.Sleep(pollIntervalMs)
                Loop

                DebugLog($"等待超时，最终数量: {_elements.Count}")
                Return False
            Catch ex As Exception
                DebugLog($"等待异常: {ex.Message}")
                Return False
            End Try
        End Function

        ''' <summary>
        ''' 刷新元素集合
        ''' 重新执行原始选择器查询，填充新的元素集合
        ''' </summary>
        Public Sub Refresh()
            ' Needs both a session and a stored selector, which only the session-aware constructor
            ' supplies together; otherwise the collection is left as it is.
            Try
                If _cdpSession Is Nothing Then
                    DebugLog("[Refresh] 跳过：无CDP会话")
                    Exit Sub
                End If

                If String.IsNullOrEmpty(_originSelector) Then
                    DebugLog("[Refresh] 跳过：无原始选择器")
                    Exit Sub
                End If

                ' 直接用保存的原始选择器查询，不转换
                Dim elements = _cdpSession.FindElementsByCssForRefresh(_originSelector)

                ' 重新初始化列表（原地扩充）
                _elements = New List(Of IWebElement)(elements)

                ' The stored list has been replaced by a new List object rather than changed. A
                ' reference taken earlier through ElementsList still points at the old elements,
                ' and anything added with Add before the refresh is gone.
                DebugLog($"[Refresh] 已刷新，选择器='{_originSelector}', 数量={_elements.Count}")

            Catch ex As Exception
                ' A failed query leaves the previous elements in place, so a wait loop keeps
                ' testing the old count.
                DebugLog($"[Refresh] 失败: {ex.Message}")
            End Try
        End Sub

        Private Sub DebugLog(msg As String)
        End Sub

    End Class

End Namespace
