Imports System.Runtime.InteropServices

Namespace Forms.Customs
''' <summary>
''' CustomsFilterForm COM 接口定义（供外部 VBA / ClassModule 封装调用）
''' </summary>
<ComVisible(True)>
<Guid("EB01D9DA-30FC-4CC8-8773-ACEEE1890712")>
Public Interface ICustomsFilterForm
    ' --- 数据源 ---
    ' 注: LoadFromArray / LoadFromCell 仅适用于 Float 直接驱动的窗体。
    '      对于 .exe 宿主（vbaHost.exe/excelHost.exe），vbaHost 的 AxHost/Axi 已经内嵌了底层
    '      TreeDataGridView，通过 Dispatch 调用 LoadFromArray/LoadFromCell 会穿透到 Form
    '      但 Form 内的 binding 操作不会影响底层控件。
    '      正确做法：统一使用 LoadFromListCOM（传入核心层对象）。
    Sub LoadFromArray(ByVal data As Object)
    ''' <summary>
    ''' This interface has no DispId attributes, so dispatch IDs and vtable slots follow declaration
    ''' order. Add members only at the end.
    ''' </summary>
    Sub LoadFromListCOM(ByVal data As Object)
    Sub LoadFromJson(ByVal json As String)
    Sub LoadFromCell(ByVal cell As Object)
    Sub ShowModeless()
    Sub CloseForm()

    ' --- 列选择 ---
    Sub SetDefaultColumns(ByVal indices As String)
    Sub ResetColumns()

    ' --- 筛选 ---
    Sub SetMatchMode(ByVal mode As String)
    Sub SetFilterCriteria(ByVal fieldIndex As Integer, ByVal criteria As String)
    Sub ApplyFilter()
    Sub KeepRegex(ByVal fieldIndex As Integer, ByVal pattern As String, ByVal separator As String)

    ' --- 统计 ---
    Sub ApplyStatistics(ByVal groupFields As String, _
                        ByVal sumFields As String, _
                        ByVal separator As String, _
                        ByVal byMonth As Boolean, _
                        ByVal byYear As Boolean)
    Sub ToggleDetail()

    ' --- 排序 ---
    Sub Sort(ByVal columnIndex As Integer, ByVal ascending As Boolean, ByVal numeric As Boolean)

    ' --- 导出 ---
    Function ExportToArray(ByVal includeHeaders As Boolean) As Object
    ''' <summary>
    ''' Both export members return Object, so VBA receives the result in a Variant.
    ''' </summary>
    Function ExportToListCOM(ByVal includeHeaders As Boolean) As Object

    ' --- 行数据 ---
    Function GetSelectedRowDictionary() As Object
    Function GetSelectedRawRow() As Object
End Interface


End Namespace
