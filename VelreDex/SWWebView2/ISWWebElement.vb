Imports System.Runtime.InteropServices

Namespace SWWebView2

    ''' <summary>网页元素封装接口 (IDispatch)</summary>
    ''' <remarks>
    ''' VBS 用法:
    '''   Set elem = wv.FindByAttribute("input", "id", "#ymPrompt")
    '''   elem.Click
    '''   
    '''   Set iframe = wv.ChildElement("#topFrame")
    '''   Set frameDoc = iframe.FindByAttribute("input", "id", "btn")
    ''' </remarks>
    <ComVisible(True)>
    <Guid("61FFCF58-0668-43D9-9EAC-4CDB858B232B")>
    <InterfaceType(ComInterfaceType.InterfaceIsDual)>
    Public Interface ISWWebElement

        ' ==================== 基础操作 ====================

        ''' <summary>模拟 MouseDown→MouseUp→Click→DblClick 全过程</summary>
        ''' <remarks>可选等待导航完成（短超时 2 秒）</remarks>
        Function Click(Optional ByVal wait As Boolean = False) As ISWWebElement

        ''' <summary>确保元素获得焦点（修复 dispatchMouseEvent 不生成焦点的问题）</summary>
        ''' <remarks>Win32 层面操作前自动调用</remarks>
        Sub EnsureFocus()

        ''' <summary>取消元素焦点（模拟 JS el.blur()）</summary>
        Sub Blur()

        ''' <summary>设置值（通过 setNativeValue，可选 SendKeys 模式）</summary>
        Sub SetValue(ByVal value As String, Optional ByVal IsSendkeys As Boolean = False)

        ''' <summary>通过 JS setNativeValue 设置文本值（返回 Me，兼容旧调用方式）</summary>
        ''' <remarks>IsSendkeys=True 时调用 SendKeys 逐字输入模式</remarks>
        Function SetText(ByVal value As String, Optional ByVal IsSendkeys As Boolean = False) As ISWWebElement

        ''' <summary>发送按键序列（直接通过 DispatchMouseEvent 和 DispatchKeyEvent 发送到 WebView2 控件）</summary>
        ''' <remarks>
        ''' 需要控件处于可点击/可编辑状态
        ''' 对于后台窗口（非激活状态），请使用 SendKeyText 异步 Win32 消息
        ''' </remarks>
        Function SendKeys(ByVal text As String, Optional ByVal delayMs As Integer = 5, Optional ByVal wait As Boolean = False, Optional ByVal clearBeforeInput As Boolean = True) As ISWWebElement

        ''' <summary>发送清空按键序列（Ctrl+A → Delete → Backspace → Delete）</summary>
        Function SendKeysClear(Optional ByVal wait As Boolean = False) As ISWWebElement

        ''' <summary>获取元素的值</summary>
        Function GetValue() As String

        ''' <summary>获取纯净文本内容，可指定选项位掩码</summary>
        Function GetPureText(Optional ByVal options As Integer = 7) As String

        ''' <summary>获取标准 HTML 属性值（HTML attribute，区分于 DOM property）</summary>
        Function GetAttribute(Optional ByVal name As String = "id") As String

        ''' <summary>设置标准 HTML 属性（el.setAttribute）</summary>
        ''' <remarks>设置 XPath 表达式而不是属性 name 的值避免大小写敏感问题</remarks>
        Function SetAttribute(ByVal name As String, ByVal value As String) As Boolean

        ''' <summary>获取属性值（.value/.checked/.innerText 等）</summary>
        ''' <remarks>获取不能用 XPath 表达式的属性值，获取布尔属性的值 例如readOnly是一个布尔属性，表示元素是否为只读状态，布尔属性存在（出现在标签中）表示 true，布尔属性不存在表示 false，.getAttribute("checked") 存在时返回 ""，Boolean.TryParse("") 是 false</remarks>
        Function GetProperty(Optional ByVal attrName As String = "value") As String

        ''' <summary>获取 CSS class 名称（className 优先，回退 getAttribute）</summary>
        Function GetCssClass() As String

        ''' <summary>判断是否有指定属性</summary>
        Function HasAttribute(ByVal name As String) As Boolean

        ''' <summary>获取计算后的 CSS 样式值（window.getComputedStyle）</summary>
        Function GetComputedStyle(ByVal propertyName As String) As String

        ' ==================== 属性访问 ====================

        ''' <summary>获取标签名（小写）</summary>
        Function TagName() As String

        ''' <summary>获取 outerHTML（元素本身+全部后代）</summary>
        Function OuterHtml() As String

        ''' <summary>获取 innerHTML（仅子元素内部）</summary>
        Function InnerHtml() As String

        ''' <summary>判断是否可见（offsetWidth>0 || offsetHeight>0）</summary>
        Function IsDisplayed() As Boolean

        ''' <summary>判断是否可用（disabled 属性为 false）</summary>
        Function IsEnabled() As Boolean

        ''' <summary>判断是否被选中（checked 或 selected）</summary>
        Function IsSelected() As Boolean

        ''' <summary>获取索引（同层同标签中的位置）</summary>
        Function GetIndex() As Integer

        ''' <summary>获取同标签类型中的索引</summary>
        Function GetIndexOfType() As Integer

        ' ==================== 遍历 ====================

        ''' <summary>查找元素</summary>
        ''' <param name="index"> -1 无索引模式，返回所有匹配 >=0 返回第 index 个匹配的同标签元素</param>
        ''' <param name="R"> 1   K1为true的属性过滤 0  K1为true的元素查询</param>
        ''' <param name="C"> 1   将基础属性生成的选择器与Base2的K2-K3进行contains匹配  0 直接将基础属性生成的选择器与Base2的K2-K3载生成的层次选择器拼接 2  将基础属性生成的选择器与Base2的K2-K3进行匹配相等</param>
        ''' <param name="mode"> 0 表示只要有一个基础属性+基础属性2 匹配，就算匹配 1表示需要全部基础属性+基础属性2 匹配才算匹配</param>
        ''' <param name="multi"> and或or，其他为and</param>
        ''' <returns> 如果找到直接返回元素对象，找到多个返回集合，用group().item()获取里面的元素</returns>
        Function FindElement(ByVal baseSelector As String, Optional ByVal index As Integer = -1, Optional ByVal R As Integer = 1, Optional ByVal C As Integer = 2, Optional ByVal base2 As String = "", Optional ByVal mode As Integer = 0, Optional ByVal multi As String = "and或or") As ISWWebElement

        ''' <summary>查找所有元素（返回 SWWebElementCollection）</summary>
        Function FindElements(ByVal baseSelector As String, Optional ByVal index As Integer = -1, Optional ByVal R As Integer = 1, Optional ByVal C As Integer = 2, Optional ByVal base2 As String = "", Optional ByVal mode As Integer = 0, Optional ByVal multi As String = "and或or") As ISWWebElementCollection

        ' ==================== 等待（Win32 层轮询） ====================

        ''' <summary>等待元素变为可见（轮询 IsDisplayed）<para/>轮询间隔200毫秒</summary>
        Function WaitForVisible(Optional ByVal timeoutSeconds As Single = 10, Optional ByVal pollIntervalMs As Integer = 200) As Boolean

        ''' <summary>等待元素隐藏/消失（轮询 IsDisplayed）<para/>轮询间隔200毫秒</summary>
        Function WaitForHidden(Optional ByVal timeoutSeconds As Single = 10, Optional ByVal pollIntervalMs As Integer = 200) As Boolean

        ''' <summary>等待元素变为可用（轮询 IsEnabled）<para/>轮询间隔200毫秒</summary>
        Function WaitForEnabled(Optional ByVal timeoutSeconds As Single = 10, Optional ByVal pollIntervalMs As Integer = 200) As Boolean

        ''' <summary>等待元素文本等于期望值（轮询 innerText）<para/>轮询间隔200毫秒。pureText=True时，先按当前默认参数的GetPureText提取纯文本，再与预期值进行比较；pureText=False时，直接使用innerText获取文本进行比较。</summary>
        Function WaitForTextEquals(ByVal expectedText As String, Optional ByVal timeoutSeconds As Single = 10, Optional ByVal pollIntervalMs As Integer = 200, Optional ByVal caseSensitive As Boolean = False, Optional ByVal pureText As Boolean = False) As Boolean

        ''' <summary>等待元素值等于期望值（轮询 GetValue）<para/>轮询间隔200毫秒</summary>
        Function WaitForValueEquals(ByVal expectedValue As String, Optional ByVal timeoutSeconds As Single = 10, Optional ByVal pollIntervalMs As Integer = 200, Optional ByVal caseSensitive As Boolean = False) As Boolean

        ''' <summary>等待属性值等于期望值（轮询 getAttribute）<para/>轮询间隔200毫秒</summary>
        Function WaitForAttributeEquals(ByVal attributeName As String, ByVal expectedValue As String, Optional ByVal timeoutSeconds As Single = 10, Optional ByVal pollIntervalMs As Integer = 200, Optional ByVal caseSensitive As Boolean = False) As Boolean

        ' ==================== JS 执行 ====================

        ''' <summary>在元素上执行 JavaScript 脚本</summary>
        ''' <param name="script">script内部直接使用 this 表示当前元素对象，例如 "this.className='active';"。</param>
        Function Exec(ByVal script As String, Optional ByVal wait As Boolean = False) As ISWWebElement

        ''' <summary>在元素上执行 JavaScript 脚本（不关心返回值）</summary>
        ''' <param name="script">script内部直接使用 this 表示当前元素对象，例如 "this.className='active';"。</param>
        Function ExecAll(ByVal script As String, Optional ByVal wait As Boolean = False) As ISWWebElementCollection

        ''' <summary>在元素上执行 JavaScript 脚本并返回结果值（string）</summary>
        ''' <param name="script">script内部直接使用 this 表示当前元素对象，例如 "this.className='active';"。</param>
        Function ExecValue(ByVal script As String) As String

        ''' <summary>获取父节点</summary>
        Function Parent(Optional ByVal expr As String = Nothing) As ISWWebElementCollection

        ''' <summary>获取所有祖先节点</summary>
        ''' <returns>返回所有祖先节点SWWebElementCollection集合，包括文本节点，注释节点，元素节点等，</returns>
        Function Parents(Optional ByVal expr As String = Nothing) As ISWWebElementCollection

        ''' <summary>获取所有子节点</summary>
        ''' <returns>返回所有子节点SWWebElementCollection集合，包括文本节点，注释节点，元素节点等，</returns>
        Function Children(Optional ByVal expr As String = Nothing) As ISWWebElementCollection

        ''' <summary>获取前一个兄弟元素</summary>
        Function Prev(Optional ByVal expr As String = Nothing) As ISWWebElement

        ''' <summary>获取前面所有的兄弟元素集合</summary>
        Function PrevAll(Optional ByVal expr As String = Nothing) As ISWWebElementCollection

        ''' <summary>获取后一个兄弟元素</summary>
        Function [Next](Optional ByVal expr As String = Nothing) As ISWWebElement

        ''' <summary>获取后面所有的兄弟元素集合</summary>
        Function NextAll(Optional ByVal expr As String = Nothing) As ISWWebElementCollection

        ''' <summary>获取所有兄弟元素集合</summary>
        Function Siblings(Optional ByVal expr As String = Nothing) As ISWWebElementCollection

        ''' <summary>获取所有后代节点</summary>
        ''' <returns>返回所有后代节点SWWebElementCollection集合，包括文本节点，注释节点，元素节点等，</returns>
        Function Find(ByVal expr As String) As ISWWebElementCollection

        ''' <summary>唯一标识，获取元素的 id 或生成路径标识，用于缓存/遍历</summary>
        Function GetIdOrPath() As String

        ''' <summary>如果是 table，把整个表格转 JSON</summary>
        Function asTableToJSON(Optional ByVal fieldList As String = "", Optional ByVal mode As Object = "visible") As String

        ''' <summary>如果是 table，把整个表格转 二维数组</summary>
        Function asTableTo2DArray(Optional ByVal fieldList As String = "", Optional ByVal mode As Object = "visible") As Object

        ''' <summary>如果是 form/div，把表单字段转 JSON</summary>
        Function asFormToJSON(Optional ByVal fieldList As String = "", Optional ByVal includeHidden As Boolean = True, Optional ByVal includeDisabled As Boolean = True) As String

        ''' <summary>如果是 form/div，把表单字段转 Dictionary</summary>
        Function asFormToDict(Optional ByVal fieldList As String = "", Optional ByVal includeHidden As Boolean = True, Optional ByVal includeDisabled As Boolean = True) As Object

        ''' <summary>元素文本；pureText=True 时经 CleanText 清理</summary>
        Property Text(Optional ByVal pureText As Boolean = False) As String

        ''' <summary>默认属性，e(pureText) 即 e.Text(pureText)</summary>
        Default ReadOnly Property Item(ByVal pureText As Boolean) As String

        ''' <summary>元素是否仍在文档中</summary>
        ReadOnly Property Exists As Boolean

    End Interface


    ''' <summary>网页元素集合封装接口 (IDispatch)</summary>
    ''' <remarks>
    ''' VBS 访问示例:
    '''   Set coll = wv.FindAllByClass("div", "item")
    '''   count = coll.Count
    '''   
    '''   ' 方式1: 传统数组 (VBS 新手)
    '''   arr = coll.ToArray
    '''   For Each elem In arr
    '''       pos = elem.GetPureText()
    '''   Next
    '''   
    '''   ' 方式2: ListCOM (VBS 方便)
    '''   list = coll.ToListCOM
    '''   pos = list.Item(1)
    ''' </remarks>
    <ComVisible(True)>
    <Guid("DD723685-7A95-4926-B68E-C0432C12EBE4")>
    <InterfaceType(ComInterfaceType.InterfaceIsDual)>
    Public Interface ISWWebElementCollection

        ''' <summary>获取集合中元素的数量</summary>
        ReadOnly Property Count As Integer

        ''' <summary>获取所有元素的 COM 安全数组（VBS: arr(i)）</summary>
        Function ToArray() As ISWWebElement()

        ''' <summary>返回 ListCOM 供 VBS For Each 迭代 元素</summary>
        ''' <remarks>
        ''' VBS 用法:
        '''   Set coll = wv.FindAllByClass("div", "item")
        '''   Set list = coll.ToListCOM
        '''   For Each elem In list
        '''       ' 获取纯文本
        '''       pos = elem.GetPureText()
        '''   Next
        ''' </remarks>
        Function ToListCOM() As Object

    End Interface

End Namespace
