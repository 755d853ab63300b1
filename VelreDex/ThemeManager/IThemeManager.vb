' Declares the dual COM interface through which clients drive a theme manager bound to a form.
' Init supplies the form, frame tag and anchor cell; Load, Save and the sheet storage members move
' serialized state in and out; the value API reads group and switch state; and the color, layout
' and mouse members restyle controls. Several members return DF.DictionaryCOM, tying this contract
' to the DictionaryCOM type. DispIds are explicit and not in declaration order, because 14 to 16
' are declared after 28. Late-bound clients depend on those numbers, while vtable clients depend
' on member order.
Imports System.Runtime.InteropServices
Imports WinForm = System.Windows.Forms
Imports DF = VelreDex.DictionaryCOM
Imports TextM = VelreDex.StringCOM

Namespace ThemeManager
    ''' <summary>
    ''' IThemeManager 定义 COM 和 .NET 客户端可用的通用主题框架接口。它包括：
    ''' -'主题'生命周期：初始化、加载及保存状态。
    ''' -窗体控件绑定：解析和管理窗体控件、主题块、水平菜单和布局逻辑。
    ''' -颜色和样式管理：应用主题颜色、文字样式和色彩方案。
    ''' -复选框逻辑：组复选框（单选模式）和独立的开关复选框。
    ''' 它已独立于任何客户端的业务模块，严禁客户端特定的卡片业务逻辑。
    ''' 客户端应该使用值 API（GetChecked、GetSwitch 等）来实现业务逻辑。
    ''' </summary>
    <Guid("C4D5E6F7-A8B9-0123-4567-89ABCDEF0138")>
    <InterfaceType(ComInterfaceType.InterfaceIsDual)>
    <ComVisible(True)>
    Public Interface IThemeManager

        ' ========== 1. 初始化 ==========

        ''' <summary>
        ''' 使用窗体对象和主框架标识初始化主题管理器.
        ''' </summary>
        <DispId(1)>
        Function Init(Optional form As Object = Nothing, Optional mainFrameTag As String = "自制主题框架", Optional anchorCell As Object = Nothing) As Boolean

        ' ========== 2. 状态加载/保存 ==========

        ''' <summary>
        ''' 从文本值加载主题状态.
        ''' </summary>
        <DispId(2)>
        Function Load(text As String) As Boolean

        ''' <summary>返回当前主题状态的序列化字符串.</summary>
        <DispId(3)>
        Function [Save]() As String

        ' ========== 3. 值 API ==========

        ''' <summary>返回选定分组的选定选项文本.</summary>
        <DispId(4)>
        Function GetChecked(groupName As String) As String

        ''' <summary>返回开关项的布尔开/关状态.</summary>
        <DispId(5)>
        Function GetSwitch(item As String) As Boolean

        ''' <summary>在单选模式下切换分组内的项目.</summary>
        <DispId(6)>
        Function ToggleRadio(Optional groupName As String = "", Optional item As String = "") As Boolean
        ''' <summary>
        ''' Takes the same item name as GetSwitch and reports its result as a Boolean.
        ''' </summary>
        <DispId(7)>
        Function ToggleSwitch(item As String) As Boolean

        ' ========== 4. 卡片切换 ==========

        ''' <summary>切换到下一个/上一个卡片.</summary>
        <DispId(8)>
        Function SwitchCard(Optional direction As Integer = 1) As String

        ' ========== 5. 颜色/样式管理 ==========

        ''' <summary>返回当前选中卡片的颜色值.</summary>
        <DispId(9)>
        Function GetSelectedCardColor(Optional colorType As String = "back") As Object

        ''' <summary>设置当前选中主题块的颜色.</summary>
        <DispId(10)>
        Function SetSelectedCardColor(Optional colorType As String = "back", Optional color As Object = Nothing) As Boolean

        ' ========== 6. 状态同步 ==========

        <DispId(11)>
        Function SyncControlValues() As Boolean

        ''' <summary>
        ''' Takes no arguments like SyncControlValues, so both work from state already held by the
        ''' manager after Init.
        ''' </summary>
        <DispId(12)>
        Function SyncStateFromControls() As Boolean

        ''' <summary>
        ''' DictionaryCOM is used as the return type so COM clients get a keyed object instead of a
        ''' serialized string.
        ''' </summary>
        <DispId(13)>
        Function GetState() As DF.DictionaryCOM

        ''' <summary>
        ''' DispId jumps from 13 to 17 because 14 to 16 are given to the storage members below; a
        ''' new member needs a number unused anywhere in this interface.
        ''' </summary>
        <DispId(17)>
        Function GetDebugInfo() As DF.DictionaryCOM

        ''' <summary>使用预设配色方案应用所有主题块颜色.</summary>
        <DispId(18)>
        Function ApplyPresetColors() As Boolean

        ''' <summary>
        ''' Returns a DictionaryCOM like GetState and GetDebugInfo.
        ''' </summary>
        <DispId(19)>
        Function GetThemeInfo() As DF.DictionaryCOM

        ' ========== 7. 卡片级颜色 ==========

        ''' <summary>
        ''' 设置指定标识符对应的卡片颜色.
        ''' </summary>
        <DispId(20)>
        Function SetCardColor(cardName As String,
                              Optional colorType As String = "back",
                              Optional color As Object = Nothing) As Boolean

        ''' <summary>
        ''' 获取指定标识符的当前卡片颜色.
        ''' </summary>
        <DispId(21)>
        Function GetCardColor(cardName As String, Optional colorType As String = "back") As Object

        ' ========== 8. 颜色变体 ==========

        ''' <summary>
        ''' 按级别生成颜色变体.
        ''' </summary>
        <DispId(22)>
        Function AdjustColor(baseColor As Integer, Optional level As Integer = 3) As Integer

        ' ========== 9. 系统着色 ==========

        <DispId(23)>
        Function ApplySystemColors(Optional mode As Integer = 1) As Boolean

        ''' <summary>
        ''' Takes an Integer direction defaulting to 1, like SwitchCard, and returns String rather
        ''' than Boolean.
        ''' </summary>
        <DispId(24)>
        Function SwitchSystemColor(Optional direction As Integer = 1) As String

        ''' <summary>
        ''' Typed Object so a COM Variant can carry either a color name or a numeric value, as the
        ''' parameter name states.
        ''' </summary>
        <DispId(25)>
        Function SetSystemColor(colorNameOrValue As Object) As Boolean

        ''' <summary>
        ''' GetSystemColorName and GetSystemColor read back the two forms SetSystemColor accepts, as
        ''' String and Integer.
        ''' </summary>
        <DispId(26)>
        Function GetSystemColorName() As String

        <DispId(27)>
        Function GetSystemColor() As Integer

        ' ========== 10. 配色比较 ==========

        <DispId(28)>
        Function GetColorArray(Optional backColor As Integer = 16115419,
                               Optional foreColor As Integer = -1) As Object

        ' ========== 11. 存储 ==========

        <DispId(14)>
        Function InitStorage(sheetName As String, keyText As String, Optional initialValue As String = "") As Boolean

        ''' <summary>
        ''' anchorCell is optional and typed Object, like Init's anchorCell, so a sheet cell arrives
        ''' as a late-bound Variant.
        ''' </summary>
        <DispId(15)>
        Function LoadFromSheet(Optional anchorCell As Object = Nothing) As Boolean

        ''' <summary>
        ''' Pairs with LoadFromSheet and takes the same optional anchorCell.
        ''' </summary>
        <DispId(16)>
        Function SaveToSheet(Optional anchorCell As Object = Nothing) As Boolean

        ' ========== 12. 定位和样式 ==========

        ''' <summary>根据存储的缓存值设置主题元素位置.</summary>
        <DispId(29)>
        Function ApplyPosition() As Boolean

        ''' <summary>设置主题元素的字体样式和颜色.</summary>
        <DispId(30)>
        Function ApplyStyle() As Boolean

        ''' <summary>标题布局与显示状态同步。</summary>
        <DispId(31)>
        Function ApplySubHeaderLayout() As Boolean

        ''' <summary>处理鼠标移动横向菜单.</summary>
        <DispId(32)>
        Function ProcessMouseMove(Optional ele As Object = Nothing, Optional mode As Integer = 1, Optional Button As Integer = 0, Optional Shift As Integer = 0, Optional X As Single = 0, Optional Y As Single = 0, Optional ts As Boolean = False) As Boolean

        ''' <summary>
        ''' Read-only String property, so a client can read it after ProcessMouseMove without
        ''' passing arguments.
        ''' </summary>
        <DispId(33)>
        ReadOnly Property HoverDiagnostic As String

        ''' <summary>
        ''' delimiter defaults to a vertical bar, and the result is a DictionaryCOM rather than a
        ''' String.
        ''' </summary>
        <DispId(34)>
        Function BuildVbaGlobals(Optional text As String = "", Optional delimiter As String = "|") As DF.DictionaryCOM

        ''' <summary>
        ''' GetCache and SetCache exchange the cache as an untyped Object, so its shape is fixed by
        ''' the implementing class, not by this contract.
        ''' </summary>
        <DispId(35)> Function GetCache() As Object
        ''' <summary>
        ''' Declared as a Sub, so a COM caller gets no success flag back from it.
        ''' </summary>
        <DispId(36)> Sub SetCache(cache As Object)

        ''' <summary>
        ''' 获取指定分组中当前被选中的控件.
        ''' </summary>
        <DispId(37)> Function GetCheckedControl(groupName As String) As Object

        ' 根据 displayText 获取控件对象（可选 groupName）
        <DispId(38)> Function [GetControl](displayText As String, Optional groupName As String = "") As Object

        ''' <summary>
        ''' A method returning String, whereas HoverDiagnostic is a read-only property.
        ''' </summary>
        <DispId(39)>
        Function HeaderLayoutDiagnostic() As String

    End Interface


End Namespace
