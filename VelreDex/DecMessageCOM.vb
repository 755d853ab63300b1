' Collects an import customs declaration through a COM-visible, field-by-field interface, turns it
' into XML, and reads three kinds of reply XML back into dictionaries. Callers set header and sign
' fields by name, add goods items, containers and attached documents, then call GenerateImportXml,
' SaveToFile or GenerateAndSign. All of these share the private header, item, container, document,
' sign and free-text state until Clear replaces it. Names that match no known field are kept in
' the ExtFields dictionary of the header or item instead of being rejected. Methods with a Try
' block report failure through a False, 0, empty or Nothing return and put the reason in
' LastError.
Imports System.IO
Imports System.Xml.Serialization
Imports System.Text

''' <summary>
''' 海关进口报文 COM 样式包装类
''' 提供 SetHeadField(fieldName, value) "一问一答"风格接口
''' 支持动态字段，完全模拟 COM 配置报文的使用方式
''' </summary>
<System.Runtime.InteropServices.ComVisible(True)>
<System.Runtime.InteropServices.Guid("DECA1000-1000-1000-1000-000000000001")>
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)>
Public Class DecMessageCOM

    ''' <summary>
    ''' The header, sign and free-text objects have no initializer. The constructor's call to Clear
    ''' creates them, and every setter dereferences them, so Clear must have run before any field is
    ''' set.
    ''' </summary>
    Private _decHead As DecHead
    ''' <summary>
    ''' Items, containers and documents keep insertion order, which is also the order
    ''' GenerateImportXml writes them in.
    ''' </summary>
    Private _decLists As New List(Of DecList)
    Private _decContainers As New List(Of DecContainer)
    Private _decLicenseDocus As New List(Of DecLicenseDocu)
    Private _decSign As DecSign
    Private _decFreeTxt As DecFreeTxt

    ''' <summary>
    ''' Holds the message of the latest failure. A later successful call does not blank it; only
    ''' Clear does. Callers should read it right after a failed return.
    ''' </summary>
    Private _lastError As String = ""

    Public ReadOnly Property LastError As String
        Get
            Return _lastError
        End Get
    End Property

    Public Sub New()
        Clear()
    End Sub

    ''' <summary>
    ''' 清空所有数据
    ''' </summary>
    Public Sub Clear()
        ' New objects are created rather than old ones reset, so header and item ExtFields and any
        ' SignDate set earlier are dropped as well.
        _decHead = New DecHead()
        _decLists.Clear()
        _decContainers.Clear()
        _decLicenseDocus.Clear()
        _decSign = New DecSign()
        _decFreeTxt = New DecFreeTxt()
        _lastError = ""
    End Sub

    ''' <summary>
    ''' 批量设置表头字段（VBA数组方式）
    ''' 数组格式：(0,0)字段名，(0,1)值，(1,0)字段名，(1,1)值...
    ''' </summary>
    Public Function SetHeadFromArray(headData As Object) As Boolean
        Try
            If headData Is Nothing Then
                _lastError = "表头数据不能为空"
                Return False
            End If

            ' Walks the first dimension and reads only the first two columns of each row, whatever
            ' the lower bounds. For a 2x2 array {("SEQ_NO","1"),("sign","x")}, the second name
            ' becomes SIGN and goes to the sign block. A one-dimensional array fails at
            ' GetLength(1), and the catch returns False.
            Dim arr As Array = CType(headData, Array)
            For i As Integer = arr.GetLowerBound(0) To arr.GetUpperBound(0)
                ' With fewer than two columns, no row is applied, yet the function still returns
                ' True.
                If arr.GetLength(1) >= 2 Then
                    Dim fieldName As String = arr.GetValue(i, arr.GetLowerBound(1)).ToString().ToUpper()
                    Dim value As String = arr.GetValue(i, arr.GetLowerBound(1) + 1).ToString()
                    ' Rows applied before a failing one, for example a row with a Nothing cell
                    ' whose ToString throws, stay applied.
                    SetHeadField(fieldName, value)
                End If
            Next

            Return True
        Catch ex As Exception
            _lastError = "设置表头失败: " & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' 通用设置表头字段（一问一答方式）
    ''' </summary>
    Public Sub SetHeadField(fieldName As String, value As String)
        ' Matching ignores case, and one name space routes either to the header or to the sign
        ' block. A Nothing fieldName throws here, and this Sub has no catch of its own.
        Select Case fieldName.ToUpper()
            ' ========== 表头字段 ==========
            Case "SEQ_NO" : _decHead.SeqNo = value
            Case "ENTRY_ID" : _decHead.EntryId = value
            Case "I_E_FLAG" : _decHead.IEFlag = value
            Case "AGENT_CODE" : _decHead.AgentCode = value
            Case "AGENT_NAME" : _decHead.AgentName = value
            Case "CUSTOM_MASTER" : _decHead.CustomMaster = value
            Case "TRADE_CO" : _decHead.TradeCo = value
            Case "TRADE_NAME" : _decHead.TradeName = value
            Case "OWNER_CODE" : _decHead.OwnerCode = value
            Case "OWNER_NAME" : _decHead.OwnerName = value
            Case "TRADE_MODE" : _decHead.TradeMode = value
            Case "TRAF_MODE" : _decHead.TrafMode = value
            Case "TRAF_NAME" : _decHead.TrafName = value
            Case "VOYAGE_NO" : _decHead.VoyageNo = value
            Case "BILL_NO" : _decHead.BillNo = value
            Case "TRADE_COUNTRY" : _decHead.TradeCountry = value
            Case "DISTINATE_PORT" : _decHead.DistinatePort = value
            Case "GROSS_WET" : _decHead.GrossWet = value
            Case "NET_WT" : _decHead.NetWt = value
            Case "PACK_NO" : _decHead.PackNo = value
            Case "WRAP_TYPE" : _decHead.WrapType = value
            Case "NOTE_S" : _decHead.NoteS = value
            Case "DECL_PORT" : _decHead.DeclPort = value
            Case "IEDATE" : _decHead.IEDate = value
            Case "ENTRY_TYPE" : _decHead.EntryType = value
            Case "EDI_ID" : _decHead.EdiId = value
            Case "COP_NAME" : _decHead.CopName = value
            ' ========== 签名字段 ==========
            Case "OPER_TYPE" : _decSign.OperType = value
            Case "CLIENT_SEQ_NO" : _decSign.ClientSeqNo = value
            Case "SIGN" : _decSign.Sign = value
            Case "SIGN_DATE" : _decSign.SignDate = value
            Case Else
                ' 未知字段，存入扩展字段
                If _decHead.ExtFields Is Nothing Then _decHead.ExtFields = New Dictionary(Of String, String)()
                ' Any other name is stored under the caller's own spelling, not upper-cased.
                ' Setting the same name twice keeps the last value.
                _decHead.ExtFields(fieldName) = value
        End Select
    End Sub

    ''' <summary>
    ''' 批量设置表体数据（VBA数组方式）
    ''' 支持两种格式：
    ''' 1. 单行数组：字段名依次为 COL1、COL2...
    ''' 2. 多行数组：第一行是字段名，后续行是数据
    ''' </summary>
    Public Function AddListsFromArray(listData As Object) As Integer
        Try
            ' A value that is not an array makes CType throw, which the catch turns into 0 with
            ' LastError set.
            Dim arr As Array = CType(listData, Array)
            Dim addedCount As Integer = 0

            ' 格式1：单行数组
            If arr.Rank = 1 OrElse arr.GetLength(0) = 1 Then
                Dim item As New DecList()
                ' d is the dimension holding the values: 0 for a one-dimensional array, 1 for a
                ' one-row table.
                Dim d As Integer = arr.Rank - 1
                For j As Integer = arr.GetLowerBound(d) To arr.GetUpperBound(d)
                    ' The positional names COL1, COL2 and so on match none of SetListField's
                    ' cases, so every value ends up in the item's ExtFields. A three-value array
                    ' yields the keys COL1 to COL3.
                    Dim fieldName As String = "COL" & (j - arr.GetLowerBound(d) + 1)
                    Dim value As String = If(arr.Rank = 1, arr.GetValue(j), arr.GetValue(arr.GetLowerBound(0), j)).ToString()
                    SetListField(item, fieldName, value)
                Next
                _decLists.Add(item)
                addedCount = 1
            Else
                ' 格式2：多行数组，第一行是字段名
                Dim colCount As Integer = arr.GetLength(1)
                Dim rowCount As Integer = arr.GetLength(0)

                ' Indexes are counted from the array's lower bounds. The first row holds the
                ' field names and every later row is one goods item, so a 3x4 array adds 2 items
                ' of 4 fields each.
                Dim r0 As Integer = arr.GetLowerBound(0)
                Dim c0 As Integer = arr.GetLowerBound(1)
                Dim fieldNames(colCount - 1) As String
                For j As Integer = 0 To colCount - 1
                    ' Names are upper-cased once here, so extension keys added through this path
                    ' are upper case.
                    fieldNames(j) = arr.GetValue(r0, c0 + j).ToString().ToUpper()
                Next

                ' Starting at 1 skips the name row. If a later row throws, the rows already added
                ' stay in the list, while the function returns 0.
                For i As Integer = 1 To rowCount - 1
                    Dim item As New DecList()
                    For j As Integer = 0 To colCount - 1
                        SetListField(item, fieldNames(j), arr.GetValue(r0 + i, c0 + j).ToString())
                    Next
                    _decLists.Add(item)
                    addedCount += 1
                Next
            End If

            Return addedCount
        Catch ex As Exception
            _lastError = "添加表体失败: " & ex.Message
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' 通过字段名数组+值数组添加一条商品（SetHeadField风格）
    ''' </summary>
    Public Function AddListItem(fieldNames As Object, values As Object) As Boolean
        Try
            ' Both arrays are indexed with the field array's bounds, so they need the same lower
            ' bound as well as the same total length.
            Dim fArr As Array = CType(fieldNames, Array)
            Dim vArr As Array = CType(values, Array)

            If fArr.Length <> vArr.Length Then
                _lastError = "字段名数组与值数组长度不匹配"
                Return False
            End If

            Dim item As New DecList()
            For i As Integer = fArr.GetLowerBound(0) To fArr.GetUpperBound(0)
                SetListField(item, fArr.GetValue(i).ToString(), vArr.GetValue(i).ToString())
            Next
            ' The item is added only after every field is set, so a failure part-way adds nothing.
            _decLists.Add(item)
            Return True
        Catch ex As Exception
            _lastError = "添加商品项失败: " & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' 通用设置商品字段
    ''' </summary>
    Private Sub SetListField(ByRef list As DecList, fieldName As String, value As String)
        ' Several fields accept both a joined and an underscore spelling; for example, GNO and
        ' G_NO both set GNo.
        Select Case fieldName.ToUpper()
            Case "GNO", "G_NO" : list.GNo = value
            Case "CODETS", "CODE_TS" : list.CodeTS = value
            Case "GNAME", "G_NAME" : list.GName = value
            Case "GMODEL", "G_MODEL" : list.GModel = value
            Case "ORIGIN_COUNTRY" : list.OriginCountry = value
            Case "DESTINATION_COUNTRY" : list.DestinationCountry = value
            Case "TRADE_CURR" : list.TradeCurr = value
            Case "DECL_PRICE" : list.DeclPrice = value
            Case "DECL_TOTAL" : list.DeclTotal = value
            Case "GQTY", "G_QTY" : list.GQty = value
            Case "GUNIT", "G_UNIT" : list.GUnit = value
            Case "FIRST_QTY" : list.FirstQty = value
            Case "FIRST_UNIT" : list.FirstUnit = value
            Case "SECOND_QTY" : list.SecondQty = value
            Case "SECOND_UNIT" : list.SecondUnit = value
            Case "EXG_NO" : list.ExgNo = value
            Case "EXG_VERSION" : list.ExgVersion = value
            Case "DUTY_MODE" : list.DutyMode = value
            Case "USE_TO" : list.UseTo = value
            Case "WORK_USD" : list.WorkUsd = value
            Case "CIQCODE", "CIQ_CODE" : list.CiqCode = value
            Case "ORIG_PLACE_CODE" : list.OrigPlaceCode = value
            Case "DEST_CODE" : list.DestCode = value
            Case "DISTRICT_CODE" : list.DistrictCode = value
            Case "STUFF" : list.Stuff = value
            Case "PROD_VALID_DT" : list.ProdValidDt = value
            Case "PROD_QGP" : list.ProdQgp = value
            Case "GOODS_ATTR" : list.GoodsAttr = value
            Case "UNCODE" : list.Uncode = value
            Case "DANG_NAME" : list.DangName = value
            Case "ENG_MAN_ENT_CNM" : list.EngManEntCnm = value
            Case Else
                If list.ExtFields Is Nothing Then list.ExtFields = New Dictionary(Of String, String)()
                ' The key keeps the spelling passed in. AddListItem passes names unchanged, while
                ' AddListsFromArray passes upper-cased ones, so the same field can appear under
                ' two keys.
                list.ExtFields(fieldName) = value
        End Select
    End Sub

    ''' <summary>
    ''' 获取商品条数
    ''' </summary>
    Public ReadOnly Property ListCount As Integer
        Get
            ' Counts items from every add path, including items left behind by a partly failed
            ' array import.
            Return _decLists.Count
        End Get
    End Property

    ''' <summary>
    ''' 添加集装箱
    ''' </summary>
    Public Sub AddContainer(containerId As String, containerMd As String, Optional goodsNo As String = "", Optional lclFlag As String = "")
        ' The optional goods number and flag default to empty strings rather than Nothing.
        Dim container As New DecContainer()
        container.ContainerId = containerId
        container.ContainerMd = containerMd
        container.GoodsNo = goodsNo
        container.LclFlag = lclFlag
        _decContainers.Add(container)
    End Sub

    ''' <summary>
    ''' 批量添加集装箱
    ''' </summary>
    Public Function AddContainersFromArray(containerData As Object) As Integer
        Try
            Dim arr As Array = CType(containerData, Array)
            Dim addedCount As Integer = 0

            ' Each row needs at least two columns, the ID and the model. A third and fourth column
            ' fill goodsNo and lclFlag, and any further columns are ignored. A 2x3 array adds two
            ' containers with an empty lclFlag; a one-dimensional array throws at GetLength(1) and
            ' returns 0.
            For i As Integer = arr.GetLowerBound(0) To arr.GetUpperBound(0)
                If arr.GetLength(1) >= 2 Then
                    Dim c0 As Integer = arr.GetLowerBound(1)
                    Dim containerId As String = arr.GetValue(i, c0).ToString()
                    Dim containerMd As String = arr.GetValue(i, c0 + 1).ToString()
                    Dim goodsNo As String = If(arr.GetLength(1) > 2, arr.GetValue(i, c0 + 2).ToString(), "")
                    Dim lclFlag As String = If(arr.GetLength(1) > 3, arr.GetValue(i, c0 + 3).ToString(), "")
                    AddContainer(containerId, containerMd, goodsNo, lclFlag)
                    addedCount += 1
                End If
            Next

            Return addedCount
        Catch ex As Exception
            _lastError = "添加集装箱失败: " & ex.Message
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' 添加随附单证
    ''' </summary>
    Public Sub AddLicenseDocu(docuCode As String, certCode As String)
        ' No check is made, so duplicate or empty codes are stored as given.
        Dim docu As New DecLicenseDocu()
        docu.DocuCode = docuCode
        docu.CertCode = certCode
        _decLicenseDocus.Add(docu)
    End Sub

    ''' <summary>
    ''' 生成进口报文 XML
    ''' </summary>
    Public Function GenerateImportXml(Optional preSign As Boolean = False) As String
        Try
            If preSign Then
                ' The local clock is written as 14 digits, year to second, overwriting any value
                ' set through SIGN_DATE.
                _decSign.SignDate = DateTime.Now.ToString("yyyyMMddHHmmss")
            End If

            Dim decMsg As New DecMessage()
            ' The header, sign and free-text objects go in by reference, while ToArray copies the
            ' three lists into fresh arrays.
            decMsg.DecHead = _decHead

            ' A collection left as Nothing because its list is empty is not written by
            ' XmlSerializer, so no empty wrapper element appears.
            If _decLists.Count > 0 Then
                decMsg.DecLists = New DecLists()
                decMsg.DecLists.DecList = _decLists.ToArray()
            End If

            If _decContainers.Count > 0 Then
                decMsg.DecContainers = New DecContainers()
                decMsg.DecContainers.Container = _decContainers.ToArray()
            End If

            If _decLicenseDocus.Count > 0 Then
                decMsg.DecLicenseDocus = New DecLicenseDocus()
                decMsg.DecLicenseDocus.LicenseDocu = _decLicenseDocus.ToArray()
            End If

            decMsg.DecSign = _decSign
            decMsg.DecFreeTxt = _decFreeTxt

            Dim serializer As New XmlSerializer(GetType(DecMessage))
            Dim settings As New System.Xml.XmlWriterSettings()
            settings.Encoding = Encoding.UTF8
            settings.Indent = True
            settings.OmitXmlDeclaration = False

            ' Utf8StringWriter reports UTF-8, which XmlWriter uses for the declaration when
            ' writing to a TextWriter. A plain StringWriter would declare UTF-16 despite
            ' settings.Encoding.
            Using writer As New Utf8StringWriter()
                Using xmlWriter As System.Xml.XmlWriter = System.Xml.XmlWriter.Create(writer, settings)
                    ' Fixes the output prefixes to dec and xsi instead of letting the serializer
                    ' generate its own.
                    Dim ns As New XmlSerializerNamespaces()
                    ns.Add("dec", "http://www.chinaport.gov.cn/dec")
                    ns.Add("xsi", "http://www.w3.org/2001/XMLSchema-instance")
                    serializer.Serialize(xmlWriter, decMsg, ns)
                    Return writer.ToString()
                End Using
            End Using
        Catch ex As Exception
            _lastError = "生成XML失败: " & ex.Message
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' 保存 XML 报文到文件
    ''' </summary>
    Public Function SaveToFile(filePath As String) As Boolean
        Try
            Dim xmlContent As String = GenerateImportXml()
            ' An empty result means GenerateImportXml already failed and set LastError, so nothing
            ' is written.
            If String.IsNullOrEmpty(xmlContent) Then Return False
            ' Replaces any existing file. With Encoding.UTF8, a byte-order mark is written ahead
            ' of the XML.
            System.IO.File.WriteAllText(filePath, xmlContent, Encoding.UTF8)
            Return True
        Catch ex As Exception
            _lastError = "保存文件失败: " & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' 解析进口申报回执 XML
    ''' </summary>
    Public Function ParseImportResponse(xmlContent As String) As Object
        Try
            ' Each parser returns a Dictionary(Of String, String) typed as Object for COM callers,
            ' or Nothing after any deserialization or mapping error.
            Dim serializer As New XmlSerializer(GetType(DecImportResponse))
            Using reader As New StringReader(xmlContent)
                Dim response As DecImportResponse = CType(serializer.Deserialize(reader), DecImportResponse)
                Dim result As New Dictionary(Of String, String)()
                ' ResponseCode is converted with ToString because it is not itself a string; the
                ' other values are copied directly.
                result("ResponseCode") = response.ResponseCode.ToString()
                result("ErrorMessage") = response.ErrorMessage
                result("ClientSeqNo") = response.ClientSeqNo
                result("SeqNo") = response.SeqNo
                result("TrnPreId") = response.TrnPreId
                Return result
            End Using
        Catch ex As Exception
            _lastError = "解析回执失败: " & ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' 解析审单通知（DEC_DATA）XML
    ''' </summary>
    Public Function ParseDecData(xmlContent As String) As Object
        Try
            Dim serializer As New XmlSerializer(GetType(DEC_DATA))
            Using reader As New StringReader(xmlContent)
                Dim decData As DEC_DATA = CType(serializer.Deserialize(reader), DEC_DATA)
                Dim result As New Dictionary(Of String, String)()
                ' Every value is read from the nested DEC_RESULT element. If the reply has none,
                ' the first access throws, and the catch returns Nothing.
                result("SEQ_NO") = decData.DEC_RESULT.SEQ_NO
                result("ENTRY_ID") = decData.DEC_RESULT.ENTRY_ID
                result("NOTICE_DATE") = decData.DEC_RESULT.NOTICE_DATE
                result("CHANNEL") = decData.DEC_RESULT.CHANNEL
                result("NOTE") = decData.DEC_RESULT.NOTE
                result("DECL_PORT") = decData.DEC_RESULT.DECL_PORT
                result("AGENT_NAME") = decData.DEC_RESULT.AGENT_NAME
                result("DECLARE_NO") = decData.DEC_RESULT.DECLARE_NO
                result("TRADE_CO") = decData.DEC_RESULT.TRADE_CO
                result("I_E_DATE") = decData.DEC_RESULT.I_E_DATE
                result("D_DATE") = decData.DEC_RESULT.D_DATE
                result("PACK_NO") = decData.DEC_RESULT.PACK_NO
                result("BILL_NO") = decData.DEC_RESULT.BILL_NO
                result("TRAF_MODE") = decData.DEC_RESULT.TRAF_MODE
                result("VOYAGE_NO") = decData.DEC_RESULT.VOYAGE_NO
                result("NET_WT") = decData.DEC_RESULT.NET_WT
                result("GROSS_WT") = decData.DEC_RESULT.GROSS_WT
                Return result
            End Using
        Catch ex As Exception
            _lastError = "解析DEC_DATA失败: " & ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' 解析审单结果（DEC_RESULT）XML
    ''' </summary>
    Public Function ParseDecResult(xmlContent As String) As Object
        Try
            Dim serializer As New XmlSerializer(GetType(DEC_RESULT))
            Using reader As New StringReader(xmlContent)
                Dim decResult As DEC_RESULT = CType(serializer.Deserialize(reader), DEC_RESULT)
                Dim result As New Dictionary(Of String, String)()
                result("CUS_CIQ_NO") = decResult.CUS_CIQ_NO
                result("ENTRY_ID") = decResult.ENTRY_ID
                ' The date values are reformatted: NOTICE_DATE and D_DATE become date and time
                ' joined by a literal T, and I_E_DATE becomes date only.
                result("NOTICE_DATE") = decResult.NOTICE_DATE.ToString("yyyy-MM-ddTHH:mm:ss")
                result("CHANNEL") = decResult.CHANNEL
                result("NOTE") = decResult.NOTE
                result("CUSTOM_MASTER") = decResult.CUSTOM_MASTER
                result("I_E_DATE") = decResult.I_E_DATE.ToString("yyyy-MM-dd")
                result("D_DATE") = decResult.D_DATE.ToString("yyyy-MM-ddTHH:mm:ss")
                Return result
            End Using
        Catch ex As Exception
            _lastError = "解析DEC_RESULT失败: " & ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' 生成 XML 并使用 UKey 进行数字签名
    ''' </summary>
    ''' <param name="ukeySigner">UKey 签名对象</param>
    ''' <param name="pinCode">PIN码</param>
    ''' <returns>已签名的 XML 字符串</returns>
    Public Function GenerateAndSign(ukeySigner As Object, pinCode As String) As String
        Try
            ' Validation runs before the XML is built, so a missing field stops the call before
            ' SignDate is stamped. Its message is left in LastError.
            If Not ValidateBeforeSign() Then
                Return ""
            End If

            ' preSign stamps SignDate just before serialization, so the text handed to the signer
            ' carries the signing time.
            Dim xmlContent As String = GenerateImportXml(preSign:=True)
            If String.IsNullOrEmpty(xmlContent) Then Return ""
            ' The signer is late-bound: VerifyPin, SignDecXml and LastError are resolved at run
            ' time, and a member the object lacks throws into the catch.
            If Not CBool(ukeySigner.VerifyPin(pinCode)) Then
                _lastError = "UKey验证失败: " & CStr(ukeySigner.LastError)
                Return ""
            End If

            Dim signedXml As String = CStr(ukeySigner.SignDecXml(xmlContent, 1))
            ' An empty signature is still returned as is, with LastError taken from the signer so
            ' the caller can tell why.
            If String.IsNullOrEmpty(signedXml) Then
                _lastError = "签名失败: " & CStr(ukeySigner.LastError)
            End If
            Return signedXml
        Catch ex As Exception
            _lastError = "生成并签名失败: " & ex.Message
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' 验证必要字段
    ''' </summary>
    Public Function ValidateBeforeSign() As Boolean
        Try
            ' All problems are gathered before returning, so one call reports every missing field,
            ' joined by "; ".
            Dim errors As New List(Of String)()

            If String.IsNullOrEmpty(_decHead.IEFlag) Then errors.Add("缺少进出口标志[IEFlag]")
            If String.IsNullOrEmpty(_decHead.AgentCode) Then errors.Add("缺少申报单位代码[AgentCode]")
            If String.IsNullOrEmpty(_decHead.TradeMode) Then errors.Add("缺少监管方式[TradeMode]")
            If String.IsNullOrEmpty(_decHead.TradeCo) Then errors.Add("缺少经营单位代码[TradeCo]")

            If _decLists.Count = 0 Then
                errors.Add("表体商品不能为空")
            Else
                For Each lst As DecList In _decLists
                    ' Items are identified by GNo, which shows as empty brackets when the item has
                    ' no number set.
                    If String.IsNullOrEmpty(lst.CodeTS) Then errors.Add("商品[" & lst.GNo & "]缺少商品编号[CodeTS]")
                    If String.IsNullOrEmpty(lst.GName) Then errors.Add("商品[" & lst.GNo & "]缺少商品名称[GName]")
                Next
            End If

            If errors.Count > 0 Then
                _lastError = String.Join("; ", errors)
                Return False
            End If

            Return True
        Catch ex As Exception
            _lastError = "校验失败: " & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Differs from StringWriter only in the Encoding it reports; the text is still collected as a
    ''' .NET string.
    ''' </summary>
    Private Class Utf8StringWriter
        Inherits StringWriter
        Public Overrides ReadOnly Property Encoding As System.Text.Encoding
            Get
                Return System.Text.Encoding.UTF8
            End Get
        End Property
    End Class

End Class
