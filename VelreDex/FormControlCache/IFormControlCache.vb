' Declares the dual COM contract through which VBA and other COM clients query and change the
' controls of a form held in a cache. BuildCache takes an optional form and reports success as a
' Boolean. The GetBy*, GetPropertiesBy* and Find* members return their matches as a ListCOM, the
' GetControlBy* members return a single Object, and the Set* members apply a property or colour to
' matches. A ListCOM from any lookup can be handed to ExtractProperties or to the
' SetPropertyToList and SetBackColorToList families, so a search and a bulk update chain through
' one list. Each DispId from 1 to 60 appears exactly once.
Imports System.Collections.Generic
Imports System.Runtime.InteropServices

Namespace FormControlCache

    ''' <summary>
    ''' ComVisible exposes the interface to COM, and the Guid is its fixed interface identifier.
    ''' InterfaceIsDual lets callers bind late through IDispatch by DispId or early through the
    ''' vtable, whose slots follow declaration order. Reordering members therefore shifts vtable
    ''' slots for early-bound clients, and changing the Guid or any DispId breaks clients built
    ''' against the old type library.
    ''' </summary>
    <ComVisible(True)>
    <Guid("A1B2C3D4-E5F6-7890-ABCD-EF12345678D0")>
    <InterfaceType(ComInterfaceType.InterfaceIsDual)>
    Public Interface IFormControlCache

        ' ==================== 构建与管理 ====================

        <DispId(1)>
        Function BuildCache(Optional ByVal form As Object = Nothing) As Boolean

        ' ==================== 链式查找（层层穿透） ====================

        <DispId(2)>
        Function GetByType(ByVal typeName As String, Optional ByVal matchMode As Integer = 0, Optional ByVal returnFirst As Boolean = False) As VelreDex.ListCOM.ListCOM

        ''' <summary>
        ''' Caption, value, tag and show lookups default matchMode to 5, while type and name lookups
        ''' default it to 0, so an omitted matchMode does not mean the same thing across these
        ''' families. Even with returnFirst set, the declared result is still a ListCOM rather than
        ''' a bare control.
        ''' </summary>
        <DispId(3)>
        Function GetByCaption(ByVal pattern As String, Optional ByVal matchMode As Integer = 5, Optional ByVal returnFirst As Boolean = False) As VelreDex.ListCOM.ListCOM

        <DispId(4)>
        Function GetByValue(ByVal valuePattern As String, Optional ByVal matchMode As Integer = 5, Optional ByVal returnFirst As Boolean = False) As VelreDex.ListCOM.ListCOM

        <DispId(5)>
        Function GetByTag(ByVal tagPattern As String, Optional ByVal matchMode As Integer = 5, Optional ByVal returnFirst As Boolean = False) As VelreDex.ListCOM.ListCOM

        ''' <summary>
        ''' The plural name lookup takes a matchMode and returns a ListCOM. GetControlByName, by
        ''' contrast, takes only the name, has no matchMode, and returns one Object.
        ''' </summary>
        <DispId(6)>
        Function GetByName(ByVal name As String, Optional ByVal matchMode As Integer = 0, Optional ByVal returnFirst As Boolean = False) As VelreDex.ListCOM.ListCOM

        ''' <summary>
        ''' All three criteria are required positional strings here, unlike the Find* members, where
        ''' every criterion is optional. The result is a DictionaryCOM, not the ListCOM that the
        ''' list-based setters accept.
        ''' </summary>
        <DispId(7)>
        Function FilterControls(ByVal typeName As String, ByVal captionPattern As String, ByVal tagPattern As String, Optional ByVal matchMode As Integer = 5) As VelreDex.DictionaryCOM.DictionaryCOM

        ''' <summary>
        ''' colorValue is typed Object, so any Variant a VBA caller holds can be passed. As a Sub it
        ''' reports no count, whereas SetBackColorToList returns an Integer.
        ''' </summary>
        <DispId(8)>
        Sub SetBackColor(ByVal typeName As String, ByVal colorValue As Object)

        ''' <summary>
        ''' propertyName is a plain string, so VBA cannot check the property name at compile time.
        ''' The matchMode default here is the caption family's 5.
        ''' </summary>
        <DispId(9)>
        Sub SetPropertyByCaption(ByVal captionPattern As String, ByVal propertyName As String, ByVal value As Object, Optional ByVal matchMode As Integer = 5)

        <DispId(10)>
        Function GetStats() As VelreDex.DictionaryCOM.DictionaryCOM

        <DispId(11)>
        Sub Clear()

        ''' <summary>
        ''' ExtractProperties accepts a ListCOM returned by the GetBy*, GetByContainer or Find*
        ''' members and yields a ListCOM. The GetPropertiesBy* members below fold a lookup and this
        ''' extraction into one call.
        ''' </summary>
        <DispId(12)>
        Function ExtractProperties(ByVal controls As VelreDex.ListCOM.ListCOM, ByVal propertyName As String) As VelreDex.ListCOM.ListCOM

        ' ==================== 属性提取查询（链式直接返回属性值）====================

        <DispId(13)>
        Function GetPropertiesByType(ByVal typeName As String, ByVal propertyName As String, Optional ByVal matchMode As Integer = 0, Optional ByVal returnFirst As Boolean = False) As VelreDex.ListCOM.ListCOM

        <DispId(14)>
        Function GetPropertiesByCaption(ByVal captionPattern As String, ByVal propertyName As String, Optional ByVal matchMode As Integer = 5, Optional ByVal returnFirst As Boolean = False) As VelreDex.ListCOM.ListCOM

        <DispId(15)>
        Function GetPropertiesByName(ByVal namePattern As String, ByVal propertyName As String, Optional ByVal matchMode As Integer = 0, Optional ByVal returnFirst As Boolean = False) As VelreDex.ListCOM.ListCOM

        <DispId(16)>
        Function GetPropertiesByTag(ByVal tagPattern As String, ByVal propertyName As String, Optional ByVal matchMode As Integer = 5, Optional ByVal returnFirst As Boolean = False) As VelreDex.ListCOM.ListCOM

        ''' <summary>
        ''' DispId 39 sits among 13 to 16 because DispIds need only be unique, not sequential. For
        ''' early binding it is declaration order that fixes vtable slots, so a new member belongs
        ''' at the end with a fresh number such as 61.
        ''' </summary>
        <DispId(39)>
        Function GetPropertiesByValue(ByVal valuePattern As String, ByVal propertyName As String, Optional ByVal matchMode As Integer = 5, Optional ByVal returnFirst As Boolean = False) As VelreDex.ListCOM.ListCOM

        <DispId(40)>
        Function GetByShow(ByVal showPattern As String, Optional ByVal matchMode As Integer = 5, Optional ByVal returnFirst As Boolean = False) As VelreDex.ListCOM.ListCOM

        ''' <summary>
        ''' This is the single-control counterpart of GetByShow: it drops returnFirst and returns
        ''' one Object instead of a ListCOM.
        ''' </summary>
        <DispId(41)>
        Function GetControlByShow(ByVal showPattern As String, Optional ByVal matchMode As Integer = 5) As Object

        <DispId(52)>
        Function GetPropertiesByShow(ByVal showPattern As String, ByVal propertyName As String, Optional ByVal matchMode As Integer = 5, Optional ByVal returnFirst As Boolean = False) As VelreDex.ListCOM.ListCOM

        ' ==================== 链式批量设置 ====================

        <DispId(17)>
        Sub SetPropertyByType(ByVal typeName As String, ByVal propertyName As String, ByVal value As Object, Optional ByVal matchMode As Integer = 0)

        ''' <summary>
        ''' The Set*By* members return nothing. To learn how many controls were affected, look them
        ''' up with GetBy* and then call SetPropertyToList, which returns an Integer.
        ''' </summary>
        <DispId(18)>
        Sub SetPropertyByName(ByVal namePattern As String, ByVal propertyName As String, ByVal value As Object, Optional ByVal matchMode As Integer = 0)

        <DispId(19)>
        Sub SetPropertyByTag(ByVal tagPattern As String, ByVal propertyName As String, ByVal value As Object, Optional ByVal matchMode As Integer = 5)

        <DispId(26)>
        Sub SetPropertyByValue(ByVal valuePattern As String, ByVal propertyName As String, ByVal value As Object, Optional ByVal matchMode As Integer = 5)

        ' ==================== 属性直读方法 ====================

        <DispId(20)>
        Function GetControlByName(ByVal name As String) As Object
        ''' <summary>
        ''' The GetControlBy* members return Object, so VBA must assign the result with Set.
        ''' </summary>
        <DispId(34)>
        Function GetControlByCaption(ByVal pattern As String, Optional ByVal matchMode As Integer = 5) As Object
        <DispId(35)>
        Function GetControlByValue(ByVal valuePattern As String, Optional ByVal matchMode As Integer = 5) As Object
        <DispId(36)>
        Function GetControlByTag(ByVal tagPattern As String, Optional ByVal matchMode As Integer = 5) As Object
        <DispId(37)>
        Function GetControlByType(ByVal typeName As String, Optional ByVal matchMode As Integer = 0) As Object
        ''' <summary>
        ''' Every criterion of GetControlBy is optional, so a VBA caller can pass only the criteria
        ''' it needs as named arguments, for example captionPattern:=, and leave the rest at their
        ''' defaults; matchMode defaults to 5.
        ''' </summary>
        <DispId(38)>
        Function GetControlBy(Optional ByVal typeName As String = "", Optional ByVal captionPattern As String = "", Optional ByVal valuePattern As String = "", Optional ByVal tagPattern As String = "", Optional ByVal namePattern As String = "", Optional ByVal containerName As String = "", Optional ByVal matchMode As Integer = 5) As Object

        ' ==================== 值刷新 ====================

        <DispId(21)>
        Function RefreshValues(Optional ByVal refreshContainers As Boolean = True) As Integer

        ''' <summary>
        ''' RefreshValueByName works on one control by name and reports a Boolean. RefreshValues
        ''' returns an Integer, and its refreshContainers switch defaults to True.
        ''' </summary>
        <DispId(22)>
        Function RefreshValueByName(ByVal name As String) As Boolean

        ' ==================== 查找到ListCOM再批量设置 ====================

        <DispId(23)>
        Function SetBackColorToList(ByVal controls As VelreDex.ListCOM.ListCOM, ByVal colorValue As Object) As Integer

        <DispId(24)>
        Function SetPropertyToList(ByVal controls As VelreDex.ListCOM.ListCOM, ByVal propertyName As String, ByVal value As Object) As Integer

        <DispId(25)>
        Function SetBackColorToListIf(ByVal controls As VelreDex.ListCOM.ListCOM, ByVal colorValue As Object, ByVal valuePattern As String, Optional ByVal matchMode As Integer = 5) As Integer

        <DispId(29)>
        Function SetPropertyToListIf(ByVal controls As VelreDex.ListCOM.ListCOM, ByVal propertyName As String, ByVal value As Object, ByVal valuePattern As String, Optional ByVal matchMode As Integer = 5) As Integer

        ' ==================== 通用属性访问 ====================

        <DispId(27)>
        Function GetAllControls() As VelreDex.ListCOM.ListCOM

        ' ==================== 缓存绑定的 Form 实时操作 ====================

        <DispId(28)>
        Function GetForm() As Object
        ''' <summary>
        ''' GetByContainer finds a container by a name string and defaults matchMode to 0, not 5.
        ''' recursive defaults to False in every container-aware member here, so nested containers
        ''' are searched only when the caller passes True.
        ''' </summary>
        <DispId(30)>
        Function GetByContainer(ByVal containerName As String, Optional ByVal recursive As Boolean = False, Optional ByVal matchMode As Integer = 0) As VelreDex.ListCOM.ListCOM
        ''' <summary>
        ''' FindFromContainer takes the container object itself rather than a name, and it places
        ''' recursive second. FindFromCache puts recursive last and FindFromForm puts it fourth, so
        ''' positional VBA calls must follow each member's own order.
        ''' </summary>
        <DispId(31)>
        Function FindFromContainer(ByVal container As Object,
                                     Optional ByVal recursive As Boolean = False,
                                     Optional ByVal typeName As String = "",
                                     Optional ByVal captionPattern As String = "",
                                     Optional ByVal valuePattern As String = "",
                                     Optional ByVal tagPattern As String = "",
                                     Optional ByVal namePattern As String = "",
                                     Optional ByVal matchMode As Integer = 5,
                                     Optional ByVal returnFirst As Boolean = False) As VelreDex.ListCOM.ListCOM
        <DispId(32)>
        Function FindFromCache(Optional ByVal typeName As String = "",
                                  Optional ByVal captionPattern As String = "",
                                  Optional ByVal valuePattern As String = "",
                                  Optional ByVal tagPattern As String = "",
                                  Optional ByVal namePattern As String = "",
                                  Optional ByVal containerName As String = "",
                                  Optional ByVal matchMode As Integer = 5,
                                  Optional ByVal returnFirst As Boolean = False,
                                  Optional ByVal recursive As Boolean = False) As VelreDex.ListCOM.ListCOM
        ''' <summary>
        ''' FindFromForm accepts an optional form object and can also choose a container by caption
        ''' through containerCaption, which no other member here offers.
        ''' </summary>
        <DispId(33)>
        Function FindFromForm(Optional ByVal form As Object = Nothing,
                                 Optional ByVal containerName As String = "",
                                 Optional ByVal containerCaption As String = "",
                                 Optional ByVal recursive As Boolean = False,
                                 Optional ByVal typeName As String = "",
                                 Optional ByVal captionPattern As String = "",
                                 Optional ByVal valuePattern As String = "",
                                 Optional ByVal tagPattern As String = "",
                                 Optional ByVal namePattern As String = "",
                                 Optional ByVal matchMode As Integer = 5,
                                 Optional ByVal returnFirst As Boolean = False) As VelreDex.ListCOM.ListCOM

        ''' <summary>
        ''' BuildDicEle and BuildDicBasic both default delimiter to the pipe character and return a
        ''' DictionaryCOM. BuildVbaGlobals shares BuildDicBasic's parameter list.
        ''' </summary>
        <DispId(42)>
        Function BuildDicEle(Optional ByVal delimiter As String = "|") As VelreDex.DictionaryCOM.DictionaryCOM
        <DispId(43)>
        Function BuildDicBasic(Optional ByVal text As String = "", Optional ByVal delimiter As String = "|") As VelreDex.DictionaryCOM.DictionaryCOM
        ''' <summary>
        ''' GetControlPropertiesTable takes the same optional criteria as the Find* members, without
        ''' container, recursive or returnFirst. It returns Object rather than a ListCOM, so a VBA
        ''' caller should receive it in a Variant.
        ''' </summary>
        <DispId(44)>
        Function GetControlPropertiesTable(Optional ByVal namePattern As String = "", Optional ByVal typeName As String = "", Optional ByVal captionPattern As String = "", Optional ByVal valuePattern As String = "", Optional ByVal tagPattern As String = "", Optional ByVal matchMode As Integer = 5) As Object
        ' ==================== VBA Globals 构建器 ====================
        <DispId(45)>
        Function BuildVbaGlobals(Optional ByVal text As String = "", Optional ByVal delimiter As String = "|") As VelreDex.DictionaryCOM.DictionaryCOM
        <DispId(46)>
        Function DiagnoseParentName() As VelreDex.DictionaryCOM.DictionaryCOM

        ' ==================== 开关控件切换 ====================
        ' 单控件切换：传入控件对象 → 返回切换后的状态 (True=会话模式)
        <DispId(47)>
        Function ToggleControl(ByVal ctrl As Object, Optional ByVal value As Object = Nothing, Optional ByVal ctrlType As String = "") As Boolean
        ' 单控件查询：传入控件对象 → 返回 True/False（CheckBox=Checked, Label/TextBox=⬆)
        <DispId(48)>
        Function GetToggleState(ByVal ctrl As Object, Optional ByVal ctrlType As String = "") As Boolean
        ' 批量切换：遍历所有开关控件切换
        ' filterType: "CheckBox"=仅复选框 / "Label"=仅状态栏 / ""=全部(默认)
        ' value = "1" 强制全部开启 / "0" 强制全部关闭 / Nothing 或 "切换"=各自取反
        ' 返回成功切换的数量
        <DispId(49)>
        Function ToggleControls(Optional ByVal value As Object = Nothing, Optional ByVal filterType As String = "") As Integer

        ' ==================== 简化操作接口 ====================

        <DispId(50)>
        Function CtrlOp(Optional ByVal container As Object = "form", Optional ByVal op_ As String = "list", Optional ByVal propValue As Object = Nothing, Optional ByVal returnFirst As Boolean = False, Optional ByVal matchMode As Integer = 5, Optional ByVal recursive As Boolean = False, Optional ByVal type_ As String = "", Optional ByVal caption_ As String = "", Optional ByVal value_ As String = "", Optional ByVal tag_ As String = "", Optional ByVal name_ As String = "", Optional ByVal show_ As String = "", Optional ByVal live As Boolean = False) As Object
        ''' <summary>
        ''' FindEx takes its scope as an Object defaulting to Nothing plus a separate container_
        ''' name, and it is the only Find* member with a show_ criterion. CtrlOp above uses the same
        ''' trailing-underscore criterion names.
        ''' </summary>
        <DispId(51)>
        Function FindEx(Optional ByVal scope As Object = Nothing, Optional ByVal container_ As String = "", Optional ByVal recursive As Boolean = False, Optional ByVal type_ As String = "", Optional ByVal caption_ As String = "", Optional ByVal value_ As String = "", Optional ByVal tag_ As String = "", Optional ByVal name_ As String = "", Optional ByVal show_ As String = "", Optional ByVal matchMode As Integer = 5, Optional ByVal returnFirst As Boolean = False) As VelreDex.ListCOM.ListCOM
        ''' <summary>
        ''' containerPattern is required and typed Object. live defaults to True here, unlike
        ''' CtrlOp, where it defaults to False, and the result is a single String rather than a
        ''' list.
        ''' </summary>
        <DispId(60)>
        Function GetCheckedCaptions(ByVal containerPattern As Object,
                                    Optional ByVal tagFilter As String = "下载单据类型",
                                    Optional ByVal mark As String = "√",
                                    Optional ByVal live As Boolean = True) As String

        ' ==================== MPHead 移植方法 ====================
        <DispId(53)>
        Function MPHead_Click(Optional ByVal ctrl As Object = Nothing, Optional ByVal text As String = "") As VelreDex.DictionaryCOM.DictionaryCOM
        ' pvConfig_Sync 移植 (Form_Load → Group1 headerConfig)
        ' 用法: Dim iCount As Integer
        '      iCount = cache.MPHead_Sync(frmHead)
        ' frmHead: 窗体指针(qfmDiaWnd 对象)，默认(None) → GetStance("st_Head5")
        ' 行为: 从 DBconfig 表读取完整配置，逐项创建 qfmDiaCtrl 控件，
        '       创建过程中同步办理对照，完成后全量刷新 gDic 对照字典，
        '       最后渲染到窗体屏幕
        ' 返回: Long，创建的控件数；出错返回 -1
        <DispId(54)>
        Function MPHead_Sync(Optional ByVal fmHead As Object = Nothing, Optional ByVal flatMode As Boolean = False) As Integer
        ' pvHead_Style_Main 移植 (DetectDefault_FlatStyle_btn)
        ' frmHead: 窗体指针，默认(None) → GetStance("st_Head5")
        ' 行为: 将频繁变动的屏幕状态推送到窗体按钮控件，更新窗体标题/样式
        ' 返回: Long，错误码 (0=成功)
        <DispId(55)>
        Function MPHead_Style_Main(Optional ByVal fmHead As Object = Nothing) As Integer
        ' pvHead_Style_Sub 移植
        ' 将低频变动状态推送到窗体按钮控件（字体/尺寸/位置等），新增控件时调用
        ' 返回: Long，错误码 (0=成功)
        <DispId(56)>
        Function MPHead_Style_Sub() As Integer
        ' ctrlFromDic 移植
        ' 供上层从窗体 gDic 字典动态查询按钮控件
        ' 用法:
        '   Set qfmDiaCtrl = MPHead_Ctrls(frmHead, "st_toggleMarkAllBtns")
        ' 或使用缓存层简化调用:
        '   Set qfmHeadObj = cache.MPHead_Ctrls(frmHead, "st_toggleMarkAllBtns")
        ' frmHead: 窗体指针，默认(None) → GetStance("st_Head5")
        ' ctrlDesc: 优先查找的 ctrlDesc（不含 st_ 前缀），默认 "toggleMarkAllBtns"
        ' 返回: DictionaryCOM 字典 key→value; value 按下列优先级取值 |
        '       "frmHead.hWnd"=外部form指针(可能Nothing), "qfmHeadObj"=默认/自建form,
        '       ctrlDesc原样=对应控件(优先), "st_前缀匹配_第N个key"=前缀匹配控件(备选)
        ' 说明: ctrlDesc 优先查找（不加st_前缀="原始名"），找不到再尝试前缀匹配"st_+ctrlDesc_序号"
        <DispId(57)>
        Function MPHead_Ctrls(Optional ByVal fmHead As Object = Nothing, Optional ByVal ctrlDesc As String = "") As VelreDex.DictionaryCOM.DictionaryCOM

        ' ==================== 缓存调试/监控 ====================
        ' 返回 DictionaryCOM，包含：
        '   cacheValid    - 缓存是否有效 (Boolean)
        '   buildTime     - 上次构建时间 (Date ISO 字符串)
        '   totalControls - 缓存控件总数 (Integer)
        '   containerExisted - 绑定容器是否仍有效 (Boolean)
        <DispId(58)>
        Function GetCacheHealth() As VelreDex.DictionaryCOM.DictionaryCOM

        ' ==================== ListBox 辅助接口 ====================
        ' 设置 ListBox 的 ValueMember/DisplayMember 及可选数据源
        ' lb: ListBox 对象（Control）
        ' data: 数据源(String()/ListCOM)，可选；Nothing 则保留现有 Items
        ' 参数名: "List" → DisplayMember （显示文本）
        '         "Value" → ValueMember （底层值）
        ' 返回: Integer 配置的属性数(1或2)，ListBox无效返回0
        <DispId(59)>
        Function SetListBoxList(ByVal lb As Object, Optional ByVal data As Object = Nothing) As Integer

    End Interface

End Namespace
