Imports System.Runtime.InteropServices

Namespace CDPWebSocket
    ''' <summary>
    ''' Scripts pass these as plain numbers. Keep each value's number, which the name's suffix
    ''' repeats.
    ''' </summary>
    <Guid("AD0B3C24-1755-4F41-874F-9A57A016BED6")>
    <ComVisible(True)>
    Public Enum ws
        '常用等待条件
        '   例：SkeletonHide_0()
        SkeletonHide_0 = 0 '等待skeleton隐藏
        DataTablesProcessingHide_1 = 1 '等待Processing隐藏
        DomReady_2 = 2 '等待DOM加载完成
        ListRowGe_3 = 3 '等待Datatable表格至少add出2行
        ElementVisible_4 = 4 '等待元素可见,参:selector
        TextContains_5 = 5 '等待元素文本包含,参:selector | 文本值
        ListColGe_6 = 6 '等待Datatable至少add出第21列
        '屎山代码
        HandWriteJs_99 = 99
    End Enum
End Namespace
