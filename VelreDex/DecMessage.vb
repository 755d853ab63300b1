' Defines the classes that XmlSerializer maps to and from customs declaration XML. DecMessage is
' the outgoing root: it holds one head, wrapper objects for the goods-item, container and license
' arrays, a signature block and a free-text block. DecImportResponse, DEC_DATA, DEC_RESULT_ITEM
' and DEC_RESULT have the shapes of replies that are read back. The XML names come from the
' element and attribute names in the attributes, not from the field names. Almost every value is a
' string, so callers must format numbers and dates before assigning them, and null fields or
' arrays produce no element when serialized.
Imports System.Net.Http
Imports System.Windows.Forms
Imports System.Xml
Imports System.Xml.Serialization


''' <summary>
'''报文参照《报关单Ver.4.9.9.7for公服平台3.41》
'''</summary>
<XmlRoot("DecMessage", Namespace:="http://www.chinaport.gov.cn/dec")>
Public Class DecMessage
    ''' <summary>
    ''' Only the XmlRoot above declares a namespace, and no nested class sets its own. The head,
    ''' list and other child elements are therefore written in that same namespace.
    ''' </summary>
    <XmlElement("DecHead")>
    Public DecHead As DecHead
    <XmlElement("DecLists")>
    Public DecLists As DecLists
    <XmlElement("DecContainers")>
    Public DecContainers As DecContainers
    <XmlElement("DecLicenseDocus")>
    Public DecLicenseDocus As DecLicenseDocus
    <XmlElement("DecSign")>
    Public DecSign As DecSign
    <XmlElement("DecFreeTxt")>
    Public DecFreeTxt As DecFreeTxt
    ''' <summary>
    ''' This is written as an attribute on the root element, not as a child element. The initializer
    ''' gives every new DecMessage this value. Deserialization overwrites it only when the incoming
    ''' root carries the attribute.
    ''' </summary>
    <XmlAttribute("Version")>
    Public Version As String = "4.9.9.7"
End Class
''' <summary>
''' There are no Order attributes, so XmlSerializer emits these elements in the order the fields are
''' declared. Moving a field changes its position in the output. Fields left as Nothing are skipped
''' entirely rather than written as empty tags.
''' </summary>
Public Class DecHead
    <XmlElement("SeqNo")> Public SeqNo As String
    <XmlElement("IEFlag")> Public IEFlag As String
    <XmlElement("Type")> Public Type As String
    <XmlElement("AgentCode")> Public AgentCode As String
    <XmlElement("AgentName")> Public AgentName As String
    <XmlElement("CustomMaster")> Public CustomMaster As String
    <XmlElement("CutMode")> Public CutMode As String
    <XmlElement("DistinatePort")> Public DistinatePort As String
    <XmlElement("FeeCurr")> Public FeeCurr As String
    <XmlElement("FeeMark")> Public FeeMark As String
    <XmlElement("FeeRate")> Public FeeRate As String
    <XmlElement("GrossWet")> Public GrossWet As String
    <XmlElement("IEDate")> Public IEDate As String
    <XmlElement("IEPort")> Public IEPort As String
    <XmlElement("InsurCurr")> Public InsurCurr As String
    <XmlElement("InsurMark")> Public InsurMark As String
    <XmlElement("InsurRate")> Public InsurRate As String
    <XmlElement("LicenseNo")> Public LicenseNo As String
    <XmlElement("ManualNo")> Public ManualNo As String
    <XmlElement("NetWt")> Public NetWt As String
    <XmlElement("NoteS")> Public NoteS As String
    <XmlElement("OtherCurr")> Public OtherCurr As String
    <XmlElement("OtherMark")> Public OtherMark As String
    <XmlElement("OtherRate")> Public OtherRate As String
    <XmlElement("OwnerCode")> Public OwnerCode As String
    <XmlElement("OwnerName")> Public OwnerName As String
    <XmlElement("PackNo")> Public PackNo As String
    <XmlElement("TradeCode")> Public TradeCode As String
    <XmlElement("TradeCountry")> Public TradeCountry As String
    <XmlElement("TradeMode")> Public TradeMode As String
    <XmlElement("TradeName")> Public TradeName As String
    <XmlElement("TrafMode")> Public TrafMode As String
    <XmlElement("TrafName")> Public TrafName As String
    <XmlElement("TransMode")> Public TransMode As String
    <XmlElement("WrapType")> Public WrapType As String

    <XmlElement("EntryId")> Public EntryId As String
    <XmlElement("PreEntryId")> Public PreEntryId As String
    <XmlElement("EdiId")> Public EdiId As String
    <XmlElement("CopName")> Public CopName As String
    <XmlElement("CopCode")> Public CopCode As String
    <XmlElement("EntryType")> Public EntryType As String
    <XmlElement("PDate")> Public PDate As String
    <XmlElement("TypistNo")> Public TypistNo As String
    <XmlElement("InputerName")> Public InputerName As String
    <XmlElement("DeclareName")> Public DeclareName As String
    <XmlElement("NoOtherPack")> Public NoOtherPack As String
    <XmlElement("DespPortCode")> Public DespPortCode As String
    <XmlElement("EntyPortCode")> Public EntyPortCode As String
    <XmlElement("GoodsPlace")> Public GoodsPlace As String
    <XmlElement("BLNo")> Public BLNo As String
    <XmlElement("VoyageNo")> Public VoyageNo As String
    <XmlElement("BillNo")> Public BillNo As String
    <XmlElement("ContrNo")> Public ContrNo As String
    <XmlElement("ApprNo")> Public ApprNo As String
    <XmlElement("DataSource")> Public DataSource As String
    <XmlElement("DeclTrnRel")> Public DeclTrnRel As String
    <XmlElement("ChkSurety")> Public ChkSurety As String
    <XmlElement("BillType")> Public BillType As String
    <XmlElement("CopCodeScc")> Public CopCodeScc As String
    <XmlElement("OwnerCodeScc")> Public OwnerCodeScc As String
    <XmlElement("AgentCodeScc")> Public AgentCodeScc As String
    <XmlElement("TradeCoScc")> Public TradeCoScc As String
    <XmlElement("PromiseItmes")> Public PromiseItmes As String
    <XmlElement("TradeAreaCode")> Public TradeAreaCode As String
    <XmlElement("MarkNo")> Public MarkNo As String
    <XmlElement("DespDate")> Public DespDate As String
    <XmlElement("CmplDschrgDt")> Public CmplDschrgDt As String
    <XmlElement("CorrelationReasonFlag")> Public CorrelationReasonFlag As String
    <XmlElement("CorrelationNo")> Public CorrelationNo As String
    <XmlElement("EdiRemark")> Public EdiRemark As String
    <XmlElement("EdiRemark2")> Public EdiRemark2 As String
    <XmlElement("TradeCiqCode")> Public TradeCiqCode As String
    <XmlElement("OwnerCiqCode")> Public OwnerCiqCode As String
    <XmlElement("DeclCiqCode")> Public DeclCiqCode As String
    <XmlElement("OrgCode")> Public OrgCode As String
    <XmlElement("OverseasConsignorCode")> Public OverseasConsignorCode As String
    <XmlElement("OverseasConsignorCname")> Public OverseasConsignorCname As String
    <XmlElement("OverseasConsignorEname")> Public OverseasConsignorEname As String
    <XmlElement("OverseasConsignorAddr")> Public OverseasConsignorAddr As String
    <XmlElement("OverseasConsigneeCode")> Public OverseasConsigneeCode As String
    <XmlElement("OverseasConsigneeEname")> Public OverseasConsigneeEname As String
    <XmlElement("DomesticConsigneeEname")> Public DomesticConsigneeEname As String
    <XmlElement("DeclPort")> Public DeclPort As String
    ''' <summary>
    ''' TradeCo is the last head element written. The ExtFields dictionary after it must stay
    ''' XmlIgnore, because XmlSerializer cannot handle dictionary types and would fail to build a
    ''' serializer for DecMessage without that mark. As a result, nothing stored in the dictionary
    ''' reaches the XML through serialization.
    ''' </summary>
    <XmlElement("TradeCo")> Public TradeCo As String
    ''' <summary>
    ''' 额外表头字段(Dictionary&lt;字段名, 值&gt;)
    ''' </summary>
    <XmlIgnore>
    Public ExtFields As Dictionary(Of String, String)
End Class
''' <summary>
''' This wrapper exists so that the goods items sit inside a single DecLists element.
''' </summary>
Public Class DecLists
    ''' <summary>
    ''' XmlElement on an array writes each item as a sibling DecList element directly under
    ''' DecLists, with no extra array wrapper. If the array is Nothing, DecLists is written empty.
    ''' If the DecLists object itself is Nothing, the element is omitted.
    ''' </summary>
    <XmlElement("DecList")>
    Public DecList() As DecList
End Class
''' <summary>
''' This class is one goods item. Like the head, its element order follows field declaration order,
''' and its ExtFields dictionary is kept out of the XML for the same reason.
''' </summary>
Public Class DecList
    <XmlElement("ClassMark")> Public ClassMark As String
    <XmlElement("CodeTS")> Public CodeTS As String
    <XmlElement("ContrItem")> Public ContrItem As String
    <XmlElement("DeclPrice")> Public DeclPrice As String
    <XmlElement("DutyMode")> Public DutyMode As String
    <XmlElement("Factor")> Public Factor As String
    <XmlElement("GModel")> Public GModel As String
    <XmlElement("GName")> Public GName As String
    <XmlElement("GNo")> Public GNo As String
    <XmlElement("OriginCountry")> Public OriginCountry As String
    <XmlElement("TradeCurr")> Public TradeCurr As String
    <XmlElement("DeclTotal")> Public DeclTotal As String
    ''' <summary>
    ''' Quantities, prices and totals are strings, so the XML contains exactly the text the caller
    ''' stored. These classes do no arithmetic linking GQty, DeclPrice and DeclTotal.
    ''' </summary>
    <XmlElement("GQty")> Public GQty As String
    '第一、第二法定数量
    <XmlElement("FirstQty")> Public FirstQty As String
    <XmlElement("FirstUnit")> Public FirstUnit As String
    <XmlElement("SecondQty")> Public SecondQty As String
    <XmlElement("SecondUnit")> Public SecondUnit As String
    '申报计量单位
    <XmlElement("GUnit")> Public GUnit As String
    <XmlElement("UseTo")> Public UseTo As String
    <XmlElement("WorkUsd")> Public WorkUsd As String
    <XmlElement("ExgNo")> Public ExgNo As String
    <XmlElement("ExgVersion")> Public ExgVersion As String
    <XmlElement("DestinationCountry")> Public DestinationCountry As String
    <XmlElement("CiqCode")> Public CiqCode As String
    <XmlElement("DeclGoodsEname")> Public DeclGoodsEname As String
    <XmlElement("OrigPlaceCode")> Public OrigPlaceCode As String
    <XmlElement("Purpose")> Public Purpose As String
    <XmlElement("ProdValidDt")> Public ProdValidDt As String
    <XmlElement("ProdQgp")> Public ProdQgp As String
    <XmlElement("GoodsAttr")> Public GoodsAttr As String
    <XmlElement("Stuff")> Public Stuff As String
    <XmlElement("Uncode")> Public Uncode As String
    <XmlElement("DangName")> Public DangName As String
    <XmlElement("DangPackType")> Public DangPackType As String
    <XmlElement("DangPackSpec")> Public DangPackSpec As String

    <XmlElement("EngManEntCnm")> Public EngManEntCnm As String
    <XmlElement("NoDangFlag")> Public NoDangFlag As String
    <XmlElement("DestCode")> Public DestCode As String
    <XmlElement("GoodsSpec")> Public GoodsSpec As String
    <XmlElement("GoodsModel")> Public GoodsModel As String
    <XmlElement("GoodsBrand")> Public GoodsBrand As String
    <XmlElement("ProduceDate")> Public ProduceDate As String
    <XmlElement("ProdBatchNo")> Public ProdBatchNo As String
    <XmlElement("DistrictCode")> Public DistrictCode As String
    <XmlElement("CiqName")> Public CiqName As String
    <XmlElement("MnufctrRegNo")> Public MnufctrRegNo As String
    <XmlElement("MnufctrRegName")> Public MnufctrRegName As String
    <XmlElement("RcepOrigPlaceCode")> Public RcepOrigPlaceCode As String
    ''' <summary>
    ''' This is the last serialized item element. The dictionary below it is ignored by the
    ''' serializer, just as the head's is.
    ''' </summary>
    <XmlElement("ControlExplainCode")> Public ControlExplainCode As String
    ''' <summary>
    ''' 额外表体字段(Dictionary&lt;字段名, 值&gt;)
    ''' </summary>
    <XmlIgnore>
    Public ExtFields As Dictionary(Of String, String)
End Class
Public Class DecContainers
    ''' <summary>
    ''' Each entry is written as a repeated Container element. The name comes from this attribute,
    ''' not from the DecContainer class name.
    ''' </summary>
    <XmlElement("Container")>
    Public Container() As DecContainer
End Class
''' <summary>
''' This class has no XmlType or XmlRoot, so its name never appears in the XML. Only the Container
''' element name chosen in DecContainers does.
''' </summary>
Public Class DecContainer
    <XmlElement("ContainerId")>
    Public ContainerId As String
    <XmlElement("ContainerMd")>
    Public ContainerMd As String
    <XmlElement("GoodsNo")>
    Public GoodsNo As String
    <XmlElement("LclFlag")>
    Public LclFlag As String
    <XmlElement("GoodsContaWt")>
    Public GoodsContaWt As String
    <XmlElement("ContainerWt")>
    Public ContainerWt As String
End Class
Public Class DecLicenseDocus
    ''' <summary>
    ''' This follows the same pattern: each license entry becomes a LicenseDocu element directly
    ''' under DecLicenseDocus.
    ''' </summary>
    <XmlElement("LicenseDocu")>
    Public LicenseDocu() As DecLicenseDocu
End Class
Public Class DecLicenseDocu
    <XmlElement("DocuCode")>
    Public DocuCode As String
    <XmlElement("CertCode")>
    Public CertCode As String
End Class
''' <summary>
''' This block carries Sign, Certificate and SignDate only as text. Any signing or encoding must
''' already have happened before the strings are assigned.
''' </summary>
Public Class DecSign
    <XmlElement("OperType")>
    Public OperType As String
    <XmlElement("ICCode")>
    Public ICCode As String
    <XmlElement("CopCode")>
    Public CopCode As String
    <XmlElement("OperName")>
    Public OperName As String
    <XmlElement("ClientSeqNo")>
    Public ClientSeqNo As String
    <XmlElement("Sign")>
    Public Sign As String
    <XmlElement("SignDate")>
    Public SignDate As String
    <XmlElement("Certificate")>
    Public Certificate As String
    <XmlElement("HostId")>
    Public HostId As String
    <XmlElement("BillSeqNo")>
    Public BillSeqNo As String
    <XmlElement("DomainId")>
    Public DomainId As String
    <XmlElement("Note")>
    Public Note As String
End Class
''' <summary>
''' DecFreeTxt is the last field declared in DecMessage, so this block is written as the root's
''' final child element.
''' </summary>
Public Class DecFreeTxt
    <XmlElement("RelId")> Public RelId As String
    <XmlElement("RelManNo")> Public RelManNo As String
    <XmlElement("BonNo")> Public BonNo As String
    <XmlElement("VoyNo")> Public VoyNo As String
    <XmlElement("DecBpNo")> Public DecBpNo As String
    <XmlElement("CusFie")> Public CusFie As String
    <XmlElement("DecNo")> Public DecNo As String
End Class
''' <summary>
'''报文参照《报关单Ver.4.9.9.7for公服平台3.41》
''' <remarks>
'''字段名	字段说明	类型	长度	必填	二进制
'''SeqNo	预录入编号	String	18	是	N
'''ResponseCode	查询结果状态编码	Int		是	N
'''ErrorMessage	查询结果信息说明	String	1024	是	N
'''ClientSeqNo	客户端报文编号	String	18	是	N
'''    </remarks>
''' </summary>
<XmlRoot("DecImportResponse")>
Public Class DecImportResponse
    ''' <summary>
    '''查询结果状态编码	Int		是	N
    '''</summary>
    <XmlElement("ResponseCode")> Public ResponseCode As Integer
    ''' <summary>
    '''查询结果信息说明	String	1024	是	N
    '''</summary>
    <XmlElement("ErrorMessage")> Public ErrorMessage As String
    ''' <summary>
    '''客户端报文编号	String	18	是	N
    '''</summary>
    <XmlElement("ClientSeqNo")> Public ClientSeqNo As String
    ''' <summary>
    '''预录入编号	String	18	是	N
    '''</summary>
    <XmlElement("SeqNo")> Public SeqNo As String

    ''' <summary>
    ''' TrnPreId is read whenever the reply contains it and stays Nothing otherwise. ResponseCode is
    ''' an Integer, so it cannot be Nothing. A missing code stays 0, which reads the same as a
    ''' returned 0. Non-numeric text in that element makes deserialization throw.
    ''' </summary>
    <XmlElement("TrnPreId")> Public TrnPreId As String
End Class


''' <summary>
'''字段名	字段说明	类型	长度	必填	二进制
'''INTERFACE_VERSION	报文版本	STRING		是	N
'''DEC_RESULT	审批结果	DEC_RESULT_ITEM	0.1-*	是	N
'''    </summary>
<XmlRoot("DEC_DATA")>
Public Class DEC_DATA
    ''' <summary>
    ''' The root of DEC_DATA has no namespace. It only matches replies whose DEC_DATA element is
    ''' unqualified; a root in a namespace makes Deserialize throw because it is not the expected
    ''' element.
    ''' </summary>
    <XmlElement("INTERFACE_VERSION")>
    Public INTERFACE_VERSION As String
    ''' <summary>
    ''' This field is a single DEC_RESULT_ITEM rather than an array, so only one result object is
    ''' held. Its element name is DEC_RESULT, but its type is DEC_RESULT_ITEM, not the separate
    ''' DEC_RESULT class.
    ''' </summary>
    <XmlElement("DEC_RESULT")>
    Public DEC_RESULT As DEC_RESULT_ITEM
    <XmlElement("RESULT_INFO")>
    Public RESULT_INFO As String

End Class

''' <summary>
''' This class uses the same element name as the DEC_RESULT class below but has a different field
''' set. Dates and weights are kept as plain strings here, so reading them can never fail on format.
''' </summary>
Public Class DEC_RESULT_ITEM
    ''' <summary>
    '''字段名	字段说明	类型	长度	必填	二进制
    '''SEQ_NO	序号	STRING	30	是	N
    '''ENTRY_ID	海关编号	STRING	18	是	N
    '''NOTICE_DATE	预录入退单时间	STRING	10	是	N
    '''CHANNEL	通道标记	STRING	1	是	N
    '''NOTE	退单原因	STRING	255	是	N
    '''DECL_PORT	申报口岸	STRING	5	是	N
    '''AGENT_NAME	申报单位名称	STRING	120	是	N
    '''DECLARE_NO	海关审核回执编号	STRING	160	是	N
    '''TRADE_CO	经营单位编码	STRING	30	是	N
    '''CUSTOMS_FIELD	贸易方式	STRING	4	是	N
    '''BONDED_NO	备案编号	STRING	30	是	N
    '''I_E_DATE	进出口日期	STRING	10	是	N
    '''PACK_NO	件数	STRING	4	是	N
    '''BILL_NO	提运单号	STRING	60	是	N
    '''TRAF_MODE	运输工具类别	STRING	1	是	N
    '''VOYAGE_NO	运输工具名称及航次号	STRING	120	是	N
    '''NET_WT	净重	STRING	12,3	是	N
    '''GROSS_WT	毛重	STRING	12,3	是	N
    '''D_DATE	申报时间	STRING	10	是	N
    ''' </summary>
    <XmlElement("SEQ_NO")>
    Public SEQ_NO As String

    <XmlElement("ENTRY_ID")>
    Public ENTRY_ID As String
    <XmlElement("NOTICE_DATE")>
    Public NOTICE_DATE As String
    <XmlElement("CHANNEL")>
    Public CHANNEL As String
    <XmlElement("NOTE")>
    Public NOTE As String
    <XmlElement("DECL_PORT")>
    Public DECL_PORT As String
    <XmlElement("AGENT_NAME")>
    Public AGENT_NAME As String
    <XmlElement("DECLARE_NO")>
    Public DECLARE_NO As String
    <XmlElement("TRADE_CO")>
    Public TRADE_CO As String
    <XmlElement("CUSTOMS_FIELD")>
    Public CUSTOMS_FIELD As String
    <XmlElement("BONDED_NO")>
    Public BONDED_NO As String
    <XmlElement("I_E_DATE")>
    Public I_E_DATE As String
    <XmlElement("PACK_NO")>
    Public PACK_NO As String
    <XmlElement("BILL_NO")>
    Public BILL_NO As String
    <XmlElement("TRAF_MODE")>
    Public TRAF_MODE As String
    <XmlElement("VOYAGE_NO")>
    Public VOYAGE_NO As String
    ''' <summary>
    ''' Weights arrive as decimal text and are not converted here. Callers must parse them with a
    ''' culture that matches the decimal separator in the reply.
    ''' </summary>
    <XmlElement("NET_WT")>
    Public NET_WT As String
    <XmlElement("GROSS_WT")>
    Public GROSS_WT As String
    <XmlElement("D_DATE")>
    Public D_DATE As String
End Class

''' <summary>
'''字段名	字段说明	类型	长度	必填	二进制
'''CUS_CIQ_NO	海关统一编号	STRING	18	是	N
'''ENTRY_ID	海关编号	STRING	18	是	N
'''NOTICE_DATE	通知时间	DATETIME		是	N
'''CHANNEL	通道标记	STRING	1	是	N
'''NOTE	退单原因	STRING	255	是	N
'''CUSTOM_MASTER	申报海关	STRING	30	是	N
'''I_E_DATE	进出口日期	DATETIME		是	N
'''D_DATE	申报时间	DATETIME		是	N
'''    </summary>
<XmlRoot("DEC_RESULT")>
Public Class DEC_RESULT
    ''' <summary>
    ''' This class is used when a DEC_RESULT element is itself the document root. DEC_RESULT_ITEM,
    ''' by contrast, is only read nested inside DEC_DATA.
    ''' </summary>
    <XmlElement("CUS_CIQ_NO")>
    Public CUS_CIQ_NO As String
    <XmlElement("ENTRY_ID")>
    Public ENTRY_ID As String
    ''' <summary>
    ''' The Date type makes XmlSerializer parse this text as an xs:dateTime value, so text in
    ''' another form makes deserialization throw. A missing element leaves the default Date value
    ''' rather than Nothing; the same holds for I_E_DATE and D_DATE.
    ''' </summary>
    <XmlElement("NOTICE_DATE")>
    Public NOTICE_DATE As Date
    <XmlElement("CHANNEL")>
    Public CHANNEL As String
    <XmlElement("NOTE")>
    Public NOTE As String
    <XmlElement("CUSTOM_MASTER")>
    Public CUSTOM_MASTER As String
    <XmlElement("I_E_DATE")>
    Public I_E_DATE As Date
    <XmlElement("D_DATE")>
    Public D_DATE As Date

End Class
