Imports System.Runtime.InteropServices

Namespace SWWebView2

    ''' <summary>
    ''' JavaScript 网页元素封装接口
    ''' </summary>
    <ComVisible(True)>
    <Guid("E5CEB080-FC25-41C8-B81B-FEF962F61331")>
    <InterfaceType(ComInterfaceType.InterfaceIsDual)>
    Public Interface IJSWebElement

        ' ==================== 内置属性 ====================

        ''' <summary>获取元素的标签名（如 "input", "div"）</summary>
        ReadOnly Property TagName As String

        ''' <summary>获取元素的可见文本内容</summary>
        ReadOnly Property Text As String

        ''' <summary>获取或设置元素的 value 值</summary>
        Property Value As String

        ''' <summary>获取元素的 innerText</summary>
        ReadOnly Property InnerText As String

        ''' <summary>获取元素的 innerHTML</summary>
        ReadOnly Property InnerHtml As String

        ''' <summary>获取元素的 outerHTML</summary>
        ReadOnly Property OuterHtml As String

        ''' <summary>获取元素的 className</summary>
        ReadOnly Property ClassName As String

        ''' <summary>获取元素的 CSS 选择器</summary>
        ReadOnly Property Selector As String

        ''' <summary>判断元素是否存在于页面中</summary>
        ReadOnly Property Exists As Boolean

        ''' <summary>判断元素是否可见（offsetParent 非空）</summary>
        ReadOnly Property IsDisplayed As Boolean

        ''' <summary>判断元素是否启用（disabled 属性为 false）</summary>
        ReadOnly Property IsEnabled As Boolean

        ''' <summary>判断元素是否被选中（checked 或 selected）</summary>
        ReadOnly Property IsSelected As Boolean


        ' ==================== 操作方法 ====================

        ''' <summary>单击元素，可选等待页面加载完成</summary>
        Function Click(Optional ByVal wait As Boolean = False) As IJSWebElement

        ''' <summary>聚焦元素</summary>
        Sub Focus()

        ''' <summary>使元素失去焦点</summary>
        Sub Blur()

        ''' <summary>将元素滚动到视图中央</summary>
        Sub ScrollIntoView()

        ''' <summary>确保元素获得焦点（先尝试 focus()，再检查 activeElement）</summary>
        Sub EnsureFocus()

        ' ==================== 属性/样式方法 ====================

        ''' <summary>获取标准 HTML 属性值</summary>
        Function GetAttribute(ByVal name As String) As String

        ''' <summary>设置标准 HTML 属性值</summary>
        Sub SetAttribute(ByVal name As String, ByVal value As String)

        ''' <summary>判断是否有指定属性</summary>
        Function HasAttribute(ByVal name As String) As Boolean

        ''' <summary>获取 DOM 属性值（区分于 HTML attribute）</summary>
        Function GetProperty(ByVal name As String) As String

        ''' <summary>获取计算后的 CSS 样式值</summary>
        Function GetComputedStyle(ByVal propertyName As String) As String


        ' ==================== 遍历方法 ====================

        ''' <summary>获取父元素</summary>
        Function Parent() As IJSWebElement

        ''' <summary>获取下一个兄弟元素</summary>
        Function NextElement() As IJSWebElement

        ''' <summary>获取上一个兄弟元素</summary>
        Function PrevElement() As IJSWebElement

        ''' <summary>获取所有子元素集合</summary>
        Function Children() As IJSWebElementCollection

        ''' <summary>在当前元素下查找第一个匹配的后代元素</summary>
        Function Find(ByVal selector As String) As IJSWebElement

        ''' <summary>在当前元素下查找所有匹配的后代元素</summary>
        Function FindAll(ByVal selector As String) As IJSWebElementCollection


        ' ==================== 等待条件方法 ====================

        ''' <summary>等待元素可见</summary>
        Function WaitForVisible(Optional ByVal timeoutSeconds As Single = 10) As Boolean

        ''' <summary>等待元素隐藏</summary>
        Function WaitForHidden(Optional ByVal timeoutSeconds As Single = 10) As Boolean

        ''' <summary>等待元素可用</summary>
        Function WaitForEnabled(Optional ByVal timeoutSeconds As Single = 10, Optional ByVal pollIntervalMs As Integer = 200) As Boolean

        ''' <summary>等待元素文本等于期望值</summary>
        Function WaitForTextEquals(ByVal expectedText As String, Optional ByVal timeoutSeconds As Single = 10, Optional ByVal pollIntervalMs As Integer = 200, Optional ByVal caseSensitive As Boolean = False, Optional ByVal pureText As Boolean = False) As Boolean

        ''' <summary>等待元素值等于期望值</summary>
        Function WaitForValueEquals(ByVal expectedValue As String, Optional ByVal timeoutSeconds As Single = 10, Optional ByVal pollIntervalMs As Integer = 200, Optional ByVal caseSensitive As Boolean = False) As Boolean

        ''' <summary>等待元素属性值等于期望值</summary>
        Function WaitForAttributeEquals(ByVal attributeName As String, ByVal expectedValue As String, Optional ByVal timeoutSeconds As Single = 10, Optional ByVal pollIntervalMs As Integer = 200, Optional ByVal caseSensitive As Boolean = False) As Boolean

        ' ==================== 高级查询方法 ====================

        ''' <summary>获取元素的 value 或 text 值</summary>
        Function GetValue() As String

        ''' <summary>获取纯净文本内容，可指定选项位掩码</summary>
        Function GetPureText(Optional ByVal options As Integer = 7) As String

        ''' <summary>获取元素的 id 或路径标识</summary>
        Function GetIdOrPath() As String

        ''' <summary>获取元素在所有同类型元素中的索引</summary>
        Function GetIndex() As Integer

        ''' <summary>获取元素在同类型元素中的索引</summary>
        Function GetIndexOfType() As Integer

        ' ==================== 发送键/设置文本方法 ====================

        ''' <summary>发送键盘事件（逐字符输入）</summary>
        Function SendKeys(ByVal text As String, Optional ByVal delayMs As Integer = 5, Optional ByVal wait As Boolean = False, Optional ByVal clearBeforeInput As Boolean = True) As IJSWebElement

        ''' <summary>清空输入框的值</summary>
        Function SendKeysClear(Optional ByVal wait As Boolean = False) As IJSWebElement

        ''' <summary>设置 checkbox/radio 的选中状态</summary>
        Function SetBool(Optional ByVal value As String = "true", Optional ByVal timeoutMs As Integer = 0) As Boolean

        ''' <summary>从值列表中取下一个有效值并发送键</summary>
        Function SendKeysNextValue(ByVal values As Object, Optional ByVal wait As Boolean = False) As IJSWebElement

        ''' <summary>智能设置文本（根据元素类型调用对应 SendKeys 方式）</summary>
        Function SetText(ByVal value As String, Optional ByVal IsSendkeys As Boolean = False, Optional ByVal wait As Boolean = False) As IJSWebElement

        ' ==================== 执行 JavaScript 方法 ====================

        ''' <summary>在元素上执行 JavaScript 脚本</summary>
        Function Exec(ByVal script As String, Optional ByVal wait As Boolean = False) As IJSWebElement

        ''' <summary>在元素上执行 JavaScript 脚本，返回所有元素结果</summary>
        Function ExecAll(ByVal script As String, Optional ByVal wait As Boolean = False) As IJSWebElementCollection

        ''' <summary>在元素上执行 JavaScript 脚本并返回结果值</summary>
        Function ExecValue(ByVal script As String) As String

        ' ==================== 遍历方法（XPath 语法）====================

        ''' <summary>获取所有祖先元素集合</summary>
        Function Parents(Optional ByVal expr As String = Nothing) As IJSWebElementCollection

        ''' <summary>向前获取所有前面的兄弟元素集合</summary>
        Function PrevAll(Optional ByVal expr As String = Nothing) As IJSWebElementCollection

        ''' <summary>向后获取所有后面的兄弟元素集合</summary>
        Function NextAll(Optional ByVal expr As String = Nothing) As IJSWebElementCollection

        ''' <summary>获取所有兄弟元素集合</summary>
        Function Siblings(Optional ByVal expr As String = Nothing) As IJSWebElementCollection

    End Interface


    ''' <summary>
    ''' JavaScript 网页元素集合接口
    ''' </summary>
    <ComVisible(True)>
    <Guid("719DC081-A5DC-42A8-98A7-7F4A37744FBB")>
    <InterfaceType(ComInterfaceType.InterfaceIsDual)>
    Public Interface IJSWebElementCollection

        ''' <summary>获取集合中元素的数量</summary>
        ReadOnly Property Count As Integer

        ''' <summary>获取集合中指定索引的元素</summary>
        Function Item(ByVal index As Integer) As IJSWebElement

        ''' <summary>获取集合中的第一个元素</summary>
        ReadOnly Property First As IJSWebElement

        ''' <summary>获取集合中的最后一个元素</summary>
        ReadOnly Property Last As IJSWebElement

        ''' <summary>将集合转换为 COM 数组（VBS 兼容）</summary>
        Function ToArray() As Object

        ''' <summary>将集合转换为 VBS 友好的 ListCOM</summary>
        Function ToListCOM() As Object

        ''' <summary>批量单击集合中的所有元素</summary>
        Function Clicks(Optional ByVal wait As Boolean = False) As IJSWebElementCollection

        ''' <summary>为集合中所有元素设置相同的值</summary>
        Function SetValues(ByVal value As String) As IJSWebElementCollection

        ''' <summary>为集合中所有元素设置相同的文本值</summary>
        Function SetTexts(ByVal value As String, Optional ByVal wait As Boolean = False) As IJSWebElementCollection

        ''' <summary>为集合中所有元素设置相同的属性值</summary>
        Function SetAttributes(ByVal name As String, ByVal value As String) As IJSWebElementCollection

        ''' <summary>按属性过滤集合，返回符合条件的子集</summary>
        Function FilterByAttribute(ByVal attributeName As String, ByVal filterValue As String, Optional ByVal op As String = "contains", Optional ByVal caseSensitive As Boolean = False) As IJSWebElementCollection

        ''' <summary>按文本过滤集合，返回符合条件的子集</summary>
        Function FilterByText(ByVal filterCondition As String, Optional ByVal op As String = "contains", Optional ByVal caseSensitive As Boolean = False) As IJSWebElementCollection

        ''' <summary>等待集合元素数量大于或等于期望值</summary>
        Function WaitForCountGE(ByVal expectedCount As Integer, Optional ByVal timeoutSeconds As Single = 10, Optional ByVal pollIntervalMs As Integer = 200) As Boolean

    End Interface

End Namespace
