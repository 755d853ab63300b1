' Defines two dual COM interfaces, one for a browser element and one for a list of elements, which
' scripts get back and keep calling. IWebElement covers input, reading text, values, attributes
' and properties, finding related elements, exporting tables and forms, running script on the
' element, and polling waits. Many members return IWebElement or IWebElementCollection so calls
' can be chained. asTableToQuery and asFormToQuery lead into ITableQuery and IFormQuery.
' IWebElementCollection adds bulk actions, subsetting, filtering, export and count waits over a
' set of IWebElement values.
Imports VelreDex.ListCOM
Imports VelreDex.DictionaryCOM

Namespace CDPWebSocket
'向元素输入文本，延迟和等待是关键，不然容易视为复制粘贴不触发事件。
    <System.Runtime.InteropServices.ComVisible(True)>
    <System.Runtime.InteropServices.Guid("A1B2C3D4-E5F6-4A5B-9C8D-7E6F5A4B3C2E")>
    <System.Runtime.InteropServices.InterfaceType(System.Runtime.InteropServices.ComInterfaceType.InterfaceIsDual)>
    Public Interface IWebElement
        ''' <summary>
        ''' Returns the element itself, so a call like Click().SetText(...) can follow. wait
        ''' defaults to False.
        ''' </summary>
        Function Click(Optional wait As Boolean = False) As IWebElement
        Sub EnsureFocus(Optional 获取焦点并取消全选 As String = "")
        Sub Blur()
        ''' <summary>
        ''' SetValue is a Sub with nothing to chain, while SetText takes the same arguments and
        ''' returns the element.
        ''' </summary>
        Sub SetValue(value As String, Optional IsSendkeys As Boolean = False)
        Function SetText(value As String, Optional IsSendkeys As Boolean = False) As IWebElement
        ''' <summary>
        ''' value is a String defaulting to "true", not a Boolean, and timeoutMs defaults to 0.
        ''' </summary>
        Function SetBool(Optional value As String = "true", Optional timeoutMs As Integer = 0, Optional 仅给选项赋值 As String = "") As Boolean
        Sub SetNextValue(values As Object)
        ''' <summary>
        ''' options is an Integer defaulting to 7; the second String parameter defaults to empty.
        ''' </summary>
        Function GetPureText(Optional options As Integer = 7, Optional options_1Trim2去换行4去问号8去所有空白_7为124_15为1248_31为全部 As String = "") As String
        Function GetValue() As String
        ''' <summary>
        ''' delayMs defaults to 5 and clearBeforeInput to True. SendKeysClear and SendKeysNextValue
        ''' share the same wait switch and also return the element.
        ''' </summary>
        Function SendKeys(text As String, Optional delayMs As Integer = 5, Optional wait As Boolean = False, Optional clearBeforeInput As Boolean = True) As IWebElement
        Function SendKeysClear(Optional wait As Boolean = False) As IWebElement
        Function SendKeysNextValue(values As Object, Optional wait As Boolean = False) As IWebElement
        ''' <summary>
        ''' With no name given, the "id" attribute is read.
        ''' </summary>
        Function GetAttribute(Optional name As String = "id") As String
        ''' <summary>
        ''' Reports success as a Boolean, unlike the Sub-based SetAttributes on the collection.
        ''' </summary>
        Function SetAttribute(name As String, value As String) As Boolean
        ''' <summary>
        ''' With no argument the "value" property is read; the second String parameter defaults to
        ''' empty.
        ''' </summary>
        Function GetProperty(Optional attrName As String = "value", Optional value1text2textContent3innerText4_checked5cellIndex6rowIndex7_tagName8type9style10_nextElementSibling11previousElementSibling12parentElement13 As String = "") As String
        Function GetCssClass() As String
        Function HasAttribute(name As String) As Boolean
        Function GetComputedStyle(propertyName As String) As String
        ''' <summary>
        ''' GetIdOrPath returns a String, while GetIndex and GetIndexOfType return Integers.
        ''' </summary>
        Function GetIdOrPath() As String
        Function GetIndex() As Integer
        Function GetIndexOfType() As Integer
        'FindElement/Elements中的前四个参数必须即便只填一个时也不能省略默认值。mode模式0表示base是当前元素在后代元素中查找，1表示当前元素是base的同辈或后代元素。因只在当前元素id位于form表中时才可使用
        Function FindElement(baseSelector As String, Optional index As Integer = -1, Optional R As Integer = 1, Optional C As Integer = 2, Optional base2 As String = "", Optional mode As Integer = 0, Optional multi As String = "and或or", Optional mode_当前列表1指定RC行11指定RC列12_当前表单3文本input31_侧边栏41顶标签栏42顶标签栏关闭43 As String = "") As IWebElement
        ''' <summary>
        ''' Takes exactly FindElement's parameters and defaults (index -1, R 1, C 2, mode 0) but
        ''' returns a collection instead of one element.
        ''' </summary>
        Function FindElements(baseSelector As String, Optional index As Integer = -1, Optional R As Integer = 1, Optional C As Integer = 2, Optional base2 As String = "", Optional mode As Integer = 0, Optional multi As String = "and或or", Optional mode_当前列表1指定RC行11指定RC列12_当前表单3文本input31_侧边栏41顶标签栏42顶标签栏关闭43 As String = "") As IWebElementCollection
        Function asTableTo2DArray(Optional fieldList As String = "", Optional mode As Object = "visible", Optional mode_visible0_alldom1_alldata2 As String = "") As Object 'Dictionary:0rowCount行数,1colCount列数,2selector选择器,3mode模式,4cells二维数组(rows-cols)-二级索引
        ''' <summary>
        ''' Same parameters as asTableTo2DArray; the shape of the result differs.
        ''' </summary>
        Function asTableToColl(Optional fieldList As String = "", Optional mode As Object = "visible", Optional mode_visible0_alldom1_alldata2 As String = "") As Object
        Function asTableToJSON(Optional fieldList As String = "", Optional mode As Object = "visible", Optional mode_visible0_alldom1_alldata2 As String = "") As String
        ''' <summary>
        ''' includeHidden and includeDisabled both default to True. asFormToDict takes the same
        ''' three parameters and returns a Variant instead of a String.
        ''' </summary>
        Function asFormToJSON(Optional fieldList As String = "", Optional includeHidden As Boolean = True, Optional includeDisabled As Boolean = True) As String
        Function asFormToDict(Optional fieldList As String = "", Optional includeHidden As Boolean = True, Optional includeDisabled As Boolean = True) As Object
        ''' <summary>
        ''' These two hand off to the richer ITableQuery and IFormQuery contracts for this element.
        ''' </summary>
        Function asFormToQuery() As IFormQuery
        Function asTableToQuery() As ITableQuery
        Function TagName() As String
        Function OuterHtml() As String
        Function InnerHtml() As String
        ''' <summary>
        ''' IsDisplayed, IsEnabled and IsSelected each give a one-shot Boolean; the WaitFor members
        ''' below poll for such states instead.
        ''' </summary>
        Function IsDisplayed() As Boolean
        Function IsEnabled() As Boolean
        Function IsSelected() As Boolean
        ''' <summary>
        ''' Exec returns an IWebElement, ExecAll returns an IWebElementCollection, and ExecValue
        ''' returns a String. The caller picks the one whose result type fits the script.
        ''' </summary>
        Function Exec(script As String, Optional wait As Boolean = False) As IWebElement
        Function ExecAll(script As String, Optional wait As Boolean = False) As IWebElementCollection
        Function ExecValue(script As String) As String
        'Find all
        Function Parent(Optional expr As String = Nothing, Optional 最近的一层父元素_可CSS过滤 As String = "") As IWebElementCollection
        Function Parents(Optional expr As String = Nothing, Optional 所有祖先_可过滤 As String = "") As IWebElementCollection
        Function Children(Optional expr As String = Nothing, Optional 直接子元素_可过滤 As String = "") As IWebElementCollection
        Function Contents(Optional 所有含含文本节点的子节点 As String = "") As IWebElementCollection
        ''' <summary>
        ''' Prev and Next return a single IWebElement instead of a collection.
        ''' </summary>
        Function Prev(Optional expr As String = Nothing, Optional 紧邻的前一个兄弟元素 As String = "") As IWebElement
        Function PrevAll(Optional expr As String = Nothing, Optional 前面所有兄弟元素 As String = "") As IWebElementCollection
        ''' <summary>
        ''' The square brackets are needed because Next is a reserved word in Visual Basic; COM
        ''' callers still see the name Next.
        ''' </summary>
        Function [Next](Optional expr As String = Nothing, Optional 紧邻的后一个兄弟元素 As String = "") As IWebElement
        Function NextAll(Optional expr As String = Nothing, Optional 后面所有兄弟元素 As String = "") As IWebElementCollection
        Function Siblings(Optional expr As String = Nothing, Optional 所有不含自己的兄弟 As String = "") As IWebElementCollection
        ''' <summary>
        ''' Find has no default for expr, so a selector must always be given.
        ''' </summary>
        Function Find(expr As String, Optional 在当前元素执行querySelectorAll As String = "") As IWebElementCollection
        'Wait for
        Function WaitForVisible(Optional timeoutSeconds As Single = 10, Optional pollIntervalMs As Integer = 200) As Boolean
        Function WaitForHidden(Optional timeoutSeconds As Single = 10, Optional pollIntervalMs As Integer = 200) As Boolean
        Function WaitForEnabled(Optional timeoutSeconds As Single = 10, Optional pollIntervalMs As Integer = 200) As Boolean
        Function WaitForDisabled(Optional timeoutSeconds As Single = 10, Optional pollIntervalMs As Integer = 200) As Boolean
        ''' <summary>
        ''' Text comparisons are case-insensitive by default, and pureText, off by default, selects
        ''' GetPureText-style reading.
        ''' </summary>
        Function WaitForTextEquals(expectedText As String, Optional timeoutSeconds As Single = 10, Optional pollIntervalMs As Integer = 200, Optional caseSensitive As Boolean = False, Optional pureText As Boolean = False) As Boolean
        Function WaitForTextNotEquals(unexpectedText As String, Optional timeoutSeconds As Single = 10, Optional pollIntervalMs As Integer = 200, Optional caseSensitive As Boolean = False, Optional pureText As Boolean = False) As Boolean
        ''' <summary>
        ''' The regex-style waits take caseSensitive but have no pureText switch.
        ''' </summary>
        Function WaitForTextMatches(pattern As String, Optional timeoutSeconds As Single = 10, Optional pollIntervalMs As Integer = 200, Optional caseSensitive As Boolean = False) As Boolean
        Function WaitForTextNotMatches(pattern As String, Optional timeoutSeconds As Single = 10, Optional pollIntervalMs As Integer = 200, Optional caseSensitive As Boolean = False) As Boolean
        ''' <summary>
        ''' Value waits compare against the element's value and, like the regex waits, have no
        ''' pureText option.
        ''' </summary>
        Function WaitForValueEquals(expectedValue As String, Optional timeoutSeconds As Single = 10, Optional pollIntervalMs As Integer = 200, Optional caseSensitive As Boolean = False) As Boolean
        Function WaitForValueNotEquals(unexpectedValue As String, Optional timeoutSeconds As Single = 10, Optional pollIntervalMs As Integer = 200, Optional caseSensitive As Boolean = False) As Boolean
        ''' <summary>
        ''' Attribute waits take the attribute name first and then the value, case-insensitive by
        ''' default.
        ''' </summary>
        Function WaitForAttributeEquals(attributeName As String, expectedValue As String, Optional timeoutSeconds As Single = 10, Optional pollIntervalMs As Integer = 200, Optional caseSensitive As Boolean = False) As Boolean
        Function WaitForAttributeNotEquals(attributeName As String, unexpectedValue As String, Optional timeoutSeconds As Single = 10, Optional pollIntervalMs As Integer = 200, Optional caseSensitive As Boolean = False) As Boolean
        ''' <summary>
        ''' Takes a JavaScript condition string and uses the same timeout and interval defaults as
        ''' the other waits.
        ''' </summary>
        Function WaitForCondition(jsCondition As String, Optional timeoutSeconds As Single = 10, Optional pollIntervalMs As Integer = 200) As Boolean
        ''' <summary>
        ''' A read-write property with an argument; Visual Basic allows this, and COM exposes it
        ''' with that extra parameter on both get and put.
        ''' </summary>
        Property Text(Optional pureText As Boolean = False) As String
        ' element(pureText) reads Text
        Default ReadOnly Property Item(pureText As Boolean) As String
    End Interface

    '可在选择后面的具数量多个元素的
    <System.Runtime.InteropServices.ComVisible(True)>
    <System.Runtime.InteropServices.Guid("3545DDA7-C36A-4C62-8756-9D43C22C298B")>
    <System.Runtime.InteropServices.InterfaceType(System.Runtime.InteropServices.ComInterfaceType.InterfaceIsDual)>
    Public Interface IWebElementCollection
        ' 添加元素
        Sub Add(element As IWebElement)
        ''' <summary>
        ''' AddRange merges another IWebElementCollection, while Add takes one element.
        ''' </summary>
        Sub AddRange(collection As IWebElementCollection)
        Sub Clear()
        ''' <summary>
        ''' Clicks, SetValues and SetTexts return the concrete WebElementCollection type rather than
        ''' IWebElementCollection.
        ''' </summary>
        Function Clicks(Optional wait As Boolean = False) As WebElementCollection
        Function SetValues(value As Object) As WebElementCollection
        Function SetTexts(value As Object) As WebElementCollection
        ''' <summary>
        ''' A Sub, so no result or chaining follows.
        ''' </summary>
        Sub SetAttributes(name As String, value As String)
        ''' <summary>
        ''' Contains and Remove both answer with a Boolean.
        ''' </summary>
        Function Contains(element As IWebElement) As Boolean
        Function Remove(element As IWebElement) As Boolean
        ReadOnly Property Count As Integer
        ''' <summary>
        ''' Elements returns a plain IWebElement array, and Count gives its length as an Integer.
        ''' </summary>
        ReadOnly Property Elements As IWebElement()
        ''' <summary>
        ''' Reads the named attribute from each element into a ListCOM, using "id" when no name is
        ''' given.
        ''' </summary>
        Function Attributes(Optional name As String = "id") As ListCOM.ListCOM
        ''' <summary>
        ''' First and Last are read-only properties without arguments.
        ''' </summary>
        ReadOnly Property First As IWebElement
        ReadOnly Property Last As IWebElement
        ''' <summary>
        ''' Even and Odd are read-only properties that take an argument and return a new collection.
        ''' </summary>
        ReadOnly Property Even(Optional 偶数索引含0 As String = "") As IWebElementCollection
        ReadOnly Property Odd(Optional 奇数索引 As String = "") As IWebElementCollection
        ''' <summary>
        ''' GE, Lt and Slice also return new collections built from index bounds.
        ''' </summary>
        Function GE(index As Integer, Optional 大于等于指定索引 As String = "") As IWebElementCollection
        Function Lt(index As Integer, Optional 小于指定索引 As String = "") As IWebElementCollection
        ''' <summary>
        ''' endIndex is a nullable Integer defaulting to Nothing rather than a number.
        ''' </summary>
        Function Slice(startIndex As Integer, Optional endIndex As Integer? = Nothing, Optional 切片取元素 As String = "") As IWebElementCollection
        ''' <summary>
        ''' Text and Values have the same signature and both return a ListCOM.
        ''' </summary>
        ReadOnly Property Text(Optional pureText As Boolean = False, Optional 与values属性相同 As String = "") As ListCOM.ListCOM
        ReadOnly Property Values(Optional pureText As Boolean = False, Optional 与text属性相同 As String = "") As ListCOM.ListCOM
        ''' <summary>
        ''' keyName defaults to "id" in both ToJson and ToDict. ToDict also takes No, defaulting to
        ''' 1.
        ''' </summary>
        Function ToJson(Optional keyName As String = "id", Optional 返回keyName与值的json字符串 As String = "") As String
        Function ToDict(Optional keyName As String = "id", Optional No As Integer = 1, Optional No_返回keyName与值的字典1_与元素对象的字典2 As String = "") As Object
        ''' <summary>
        ''' Despite the JSON in their names, asFormsToJSON and asTablesToJSON return a
        ''' DictionaryCOM.
        ''' </summary>
        Function asFormsToJSON(Optional fieldList As String = "", Optional includeHidden As Boolean = True, Optional includeDisabled As Boolean = True) As DictionaryCOM.DictionaryCOM
        Function asTablesToJSON(Optional fieldList As String = "", Optional mode As Object = "visible") As DictionaryCOM.DictionaryCOM
        ''' <summary>
        ''' Looks up one element by key, using "id" unless another attribute name is passed.
        ''' </summary>
        Function Items(key As String, Optional attributeName As String = "id", Optional like模式匹配key As String = "") As IWebElement
        ''' <summary>
        ''' General filter with a String filterType and op defaulting to "contains",
        ''' case-insensitive. The FilterBy members below cover single filter kinds.
        ''' </summary>
        Function Filter(filterType As String, Optional condition As String = "", Optional op As String = "contains", Optional caseSensitive As Boolean = False, Optional customFunction As String = "", Optional filterType_attribute1_text2_index3_custom4 As String = "", Optional op_equals1_contains2_startsWith3endsWith4_regex5_gt6lt7_gte8lte9 As String = "") As IWebElementCollection
        Function FilterByAttribute(attributeName As String, filterValue As String, Optional op As String = "contains", Optional caseSensitive As Boolean = False, Optional op_equals1_contains2_startsWith3endsWith4_regex5_gt6lt7_gte8lte9 As String = "") As IWebElementCollection
        Function FilterByText(filterCondition As String, Optional op As String = "contains", Optional caseSensitive As Boolean = False, Optional op_equals1_contains2_startsWith3endsWith4_regex5_gt6lt7_gte8lte9 As String = "") As IWebElementCollection
        Function FilterByIndex(indexCondition As String) As IWebElementCollection
        Function FilterByCustom(customFunction As String) As IWebElementCollection
        ''' <summary>
        ''' The count waits share the 10-second and 200 ms defaults, and each compares the count in
        ''' its own way against expectedCount.
        ''' </summary>
        Function WaitForCountGE(expectedCount As Integer, Optional timeoutSeconds As Single = 10, Optional pollIntervalMs As Integer = 200, Optional 大于等于 As String = "") As Boolean
        Function WaitForCountEQ(expectedCount As Integer, Optional timeoutSeconds As Single = 10, Optional pollIntervalMs As Integer = 200, Optional 等于 As String = "") As Boolean
        Function WaitForCountLT(expectedCount As Integer, Optional timeoutSeconds As Single = 10, Optional pollIntervalMs As Integer = 200, Optional 小于 As String = "") As Boolean
        Default ReadOnly Property Item(index As Integer, Optional 支持负索引_可省略item名称 As String = "") As IWebElement
    End Interface
End Namespace
