Imports System.Runtime.InteropServices

Namespace CDPWebSocket

    ''' <summary>
    ''' 表格部分枚举（头部/主体/两者）
    ''' </summary>
    ''' <remarks>
    ''' HeaderOnly = 0 — 仅表头
    ''' BodyOnly = 1 — 仅表体
    ''' All = 2 — 整个表格（默认）
    ''' </remarks>
    <ComVisible(True)>
    <Guid("F5397E04-28D4-4D69-BF90-53CB2B31D0A9")>
    Public Enum BootstrapTablePart
        ''' <summary>仅表头</summary>
        HeaderOnly = 0
        ''' <summary>仅表体</summary>
        BodyOnly = 1
        ''' <summary>整个表格</summary>
        All = 2
    End Enum

End Namespace
