Imports System.Runtime.InteropServices

Namespace CDPWebSocket

    ''' <summary>
    ''' HS编码自动补全列表控制器 — COM 接口定义
    ''' </summary>
    ''' <remarks>
    ''' HS编码自动补全列表控制器 - 开发日志:
    ''' 1. 实现从输入框定位到关联自动补全列表的流程
    ''' 2. 三层Shadow DOM穿透（外层→firstElementChild→shadowRoot→innerText列表）
    ''' </remarks>
    <ComVisible(True)>
    <Guid("BD1E60CF-331F-4249-8AD2-0430A6A8F86D")>
    <InterfaceType(ComInterfaceType.InterfaceIsDual)>
    Public Interface IAutocompleter
        ''' <summary>
        ''' 触发指定选择器对应输入框的自动补全列表展开
        ''' </summary>
        ''' <param name="selector">输入框选择器，如"当前"或"#txtHsCode"</param>
        Function Open(Optional ByVal selector As String = "当前") As Boolean

        ''' <summary>
        ''' 仅隐藏已打开的自动补全列表，不清空输入框的值
        ''' </summary>
        ''' <remarks>
        ''' 通过 Esc 键关闭显示框。
        ''' 可用于需要保留输入值、仅关闭列表显示的场景。
        ''' </remarks>
        ''' <param name="selector">输入框选择器，如"当前"或"#txtHsCode"</param>
        Function Close(Optional ByVal selector As String = "当前") As Boolean

        ''' <summary>
        ''' 根据selector选择器获取输入框所关联的ul列表的ID
        ''' </summary>
        ''' <param name="selector">输入框选择器，如"当前"或"#txtHsCode"</param>
        ''' <returns>ul列表的ID，失败返回空字符串</returns>
        Function GetListId(Optional ByVal selector As String = "当前") As String

        ''' <summary>
        ''' 获取自动补全列表当前聚焦项的文本
        ''' </summary>
        ''' <param name="selector">输入框或列表选择器，如"当前"</param>
        ''' <returns>列表当前聚焦项的文本内容，失败返回空字符串</returns>
        ''' <remarks>
        ''' 用法：
        ''' - 选择器:（如 "当前"）用于关联未聚焦则设置输入值关联的，然后通过 getListId 获取关联列表项，然后获取列表项聚焦项
        ''' - 选择器@（如 "当前@"）用于未聚焦直接通过 shadow document.activeElement 获取列表项聚焦项
        ''' 聚焦项必须在列表项目内 `#listId li.sel[role="option"]` 存在，父输入框存在，然后才返回列表项聚焦项文本。
        ''' 
        ''' 使用 EnsureActivated 确保关联 → Click 展开 → Shift+Down 聚焦到第一项（显示了就是聚焦了）
        ''' → 通过 @ 选择器获取 shadow document.activeElement.innerText
        ''' 聚焦项必须在列表项目内 `#listId li.sel[role="option"]` 存在，父输入框存在，然后才返回列表项聚焦项文本。
        ''' </remarks>
        Function GetSelectedText(Optional ByVal selector As String = "") As String

        ''' <summary>
        ''' 获取已关联的自动补全列表的可见性
        ''' </summary>
        ''' <param name="selector">输入框或列表选择器（如 "当前"）</param>
        ''' <returns>列表是否可见</returns>
        ''' <remarks>
        ''' 用法：
        ''' - 选择器:（如 "当前"）用于关联未聚焦则设置输入值关联的，然后通过 getListId 获取关联列表项，并返回可见度
        ''' </remarks>
        Function IsVisible(Optional ByVal selector As String = "当前") As Boolean

        ''' <summary>
        ''' 获取所有列表的所有项的文本（竖线分隔）
        ''' </summary>
        ''' <param name="selector">输入框或列表选择器，如"当前"</param>
        ''' <param name="delimiter">集合间分隔符，默认|竖线</param>
        ''' <returns>用分隔符分割的所有项的文本内容，失败返回空字符串</returns>
        ''' <remarks>
        ''' 用法：
        ''' - 选择器:（如 "当前"）用于关联未聚焦则设置输入值关联的，然后通过 getListId 获取关联列表项，然后获取列表项聚焦项
        ''' - 选择器@（如 "当前@"）用于未聚焦直接通过 shadow document.activeElement 获取列表项聚焦项
        ''' 聚焦项必须在列表项目内 `#listId li.sel[role="option"]` 存在，父输入框存在，然后才返回列表项聚焦项文本。
        ''' 
        ''' 使用 EnsureActivated 确保关联 → Click 展开 → Shift+Down 聚焦到第一项（显示了就是聚焦了）
        ''' → 通过 @ 选择器获取 shadow document.activeElement.innerText
        ''' 聚焦项必须在列表项目内 `#listId li.sel[role="option"]` 存在，父输入框存在，然后才返回列表项聚焦项文本。
        ''' </remarks>
        Function GetAllItemsText(Optional ByVal selector As String = "当前", Optional ByVal delimiter As String = "|") As String

        ''' <summary>
        ''' 获取所有列表的所有项的文本集合
        ''' </summary>
        ''' <param name="selector">输入框或列表选择器，如"当前"</param>
        ''' <returns>所有项的文本集合，失败返回空Array</returns>
        ''' <remarks>
        ''' 用法：
        ''' - 选择器:（如 "当前"）用于关联未聚焦则设置输入值关联的，然后通过 getListId 获取关联列表项，然后获取列表项聚焦项
        ''' - 选择器@（如 "当前@"）用于未聚焦直接通过 shadow document.activeElement 获取列表项聚焦项
        ''' 聚焦项必须在列表项目内 `#listId li.sel[role="option"]` 存在，父输入框存在，然后才返回列表项聚焦项文本。
        ''' 
        ''' 使用 EnsureActivated 确保关联 → Click 展开 → Shift+Down 聚焦到第一项（显示了就是聚焦了）
        ''' → 通过 @ 选择器获取 shadow document.activeElement.innerText
        ''' 聚焦项必须在列表项目内 `#listId li.sel[role="option"]` 存在，父输入框存在，然后才返回列表项聚焦项文本。
        ''' </remarks>
        Function GetAllItemsArray(Optional ByVal selector As String = "当前") As Object

        ''' <summary>
        ''' 获取已关联的自动补全列表的所有列表项的数量
        ''' </summary>
        ''' <param name="selector">输入框或列表选择器，如"当前"</param>
        ''' <returns>列表项数量</returns>
        Function GetItemCount(Optional ByVal selector As String = "当前") As Integer

        ''' <summary>
        ''' 根据文本在已关联的自动补全列表中查找匹配项并选中
        ''' </summary>
        ''' <param name="text">要选择的文本</param>
        ''' <param name="selector">输入框选择器，如"当前"或"#txtHsCode"</param>
        ''' <param name="partialMatch">true=模糊匹配(前缀匹配)，false=精确匹配，默认true</param>
        ''' <returns>是否成功选中</returns>
        Function SelectByText(ByVal text As String, Optional ByVal selector As String = "当前", Optional ByVal partialMatch As Boolean = True) As Boolean

        ''' <summary>
        ''' 根据索引位置选择已关联的自动补全列表的某项（保持下拉不关闭）
        ''' 使用Up/Down方向键在已打开的列表中移动到指定索引所在的项，使其获得焦点。
        ''' </summary>
        ''' <param name="index">索引位置，从0开始</param>
        ''' <param name="selector">输入框或列表选择器，如"当前"</param>
        ''' <returns>是否成功选中</returns>
        Function SelectByIndex(Optional ByVal index As Integer = 1, Optional ByVal selector As String = "当前") As Boolean

        ''' <summary>
        ''' 获取当前选中项索引
        ''' </summary>
        ''' <param name="selector">输入框或列表选择器，如"当前"</param>
        ''' <returns>当前聚焦项在列表项集合中的所在位置，失败返回-1</returns>
        Function GetSelectedIndex(Optional ByVal selector As String = "当前") As Integer

        ''' <summary>
        ''' 确保自动补全列表已打开并关联
        ''' </summary>
        ''' <param name="selector">输入框或列表选择器，如"当前"</param>
        ''' <param name="waitMs">关联的自动补全列表查找等待时长，默认200ms</param>
        ''' <returns>是否确保成功</returns>
        Function EnsureActivated(Optional ByVal selector As String = "当前", Optional ByVal waitMs As Integer = 200) As Boolean

        ''' <summary>
        ''' 清空当前选中项（模拟按Delete并清空输入框跳转到第一项）
        ''' 流程：确保打开 → 按 Delete 移除目标项 → 清空输入框值（EnsureActivated 自动再次 Click 展开）
        ''' </summary>
        ''' <param name="selector">输入框或列表选择器，如"当前"</param>
        ''' <returns>是否清空成功</returns>
        Function ClearSelection(Optional ByVal selector As String = "当前") As Boolean

    End Interface

End Namespace
