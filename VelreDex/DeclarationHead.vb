' Holds the header of a declaration as string properties for COM clients, and keeps the attached
' license and container records in two lists that only code in this assembly can reach.
Imports System.Runtime.InteropServices

''' <summary>
''' AutoDual exposes these properties through both early-bound and IDispatch access; the GUID and
''' ProgId must stay unchanged for registered COM clients to keep finding the class.
''' </summary>
<ComVisible(True)> <Guid("280BFA73-6435-456D-9844-7EEFC0DB98C8")> <ClassInterface(ClassInterfaceType.AutoDual), ProgId("VelreDex.DeclarationHead")>
Public Class DeclarationHead
    Inherits DeclarationSectionBase

    Public Property CustomsCiqNo As String '报关单号
    Public Property EntryId As String
    Public Property PreEntryId As String
    Public Property IEFlag As String '报关单类型
    Public Property DeclareDate As String '申报日期
    Public Property IEDate As String '进口日期
    Public Property TradeName As String '经济贸易单位中文名称
    Public Property TradeCode As String  '经济贸易单位海关编码
    Public Property TradeScc As String '经济贸易单位信用编码
    Public Property AgentName As String '境内申报企业中文名称
    Public Property AgentCode As String '境内申报企业海关编码
    Public Property OverseasName As String
    Public Property OverseasCode As String
    Public Property OwnerName As String   '货主单位
    Public Property TrafModeName As String '运输方式名称
    Public Property TrafModeCode As String
    Public Property TrafName As String '进出境运输工具名称
    Public Property VoyageNo As String '航线号
    Public Property BillNo As String '提运单号
    ''' <summary>
    ''' Weights and counts are stored as text exactly as given; nothing here parses or checks them
    ''' as numbers.
    ''' </summary>
    Public Property GrossWt As String '毛重
    Public Property NetWt As String '净重
    Public Property PackNo As String '件数
    Public Property WrapTypeName As String
    Public Property ContaCount As String '集装箱个数
    Public Property SupvModeName As String '监管方式
    Public Property CutModeName As String   '征免性质
    Public Property TradeCountryName As String '合同协议国(地区)
    Public Property TransModeName As String
    Public Property LicenseNo As String
    Public Property ContrNo As String '合同协议号
    Public Property NoteS As String
    Public Property MarkNo As String '标记唛码
    Public Property GoodsPlace As String

    ''' <summary>
    ''' Both lists are created with the object, so they start empty rather than Nothing.
    ''' </summary>
    Friend LicensesInternal As New List(Of DeclarationLicense)
    Friend ContainersInternal As New List(Of DeclarationContainer)

End Class
