' Signs customs declaration XML with a USB key or a certificate from the Windows store. A caller
' first runs Initialize or InitializeWithVendor, which picks a backend by trying COM ProgIDs in
' order and otherwise falls back to the CurrentUser personal store. The caller then runs
' VerifyPin, which sets the flag that SignDecXml checks and loads the certificate, and finally
' SignDecXml. Signing joins fixed declaration fields with pipes, adds a timestamp, and signs the
' UTF-8 bytes through the key's COM object or the certificate's RSA key. It then writes the Base64
' result, ICCode, SignDate and OperType into a DecSign element. Public members never throw; they
' return False, an empty string or Nothing and leave a message in LastError.
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.Xml

''' <summary>
''' UKey签名管理类 - 兼容海关报关系统
''' 支持功能：读取海关UKey证书、报文签名（非签收状态）
''' 
''' 海关报文签名规则（非签收）：
'''   1. 签名字段：DecSign/Sign
'''   2. 操作类型：DecSign/OperType = "C"
'''   3. 签名算法：SHA1 with RSA
'''   4. 被签名内容：报关单核心字段以"|"拼接并附加签名时间
'''   5. 签名结果：Base64编码的字符串
''' 
''' 海关UKey主流厂商：
'''   - 海泰方圆（HaiKey）：COM组件 "HaiKeyCOM.HaiKey"
'''   - 飞天诚信（ePass）：COM组件 "ePass1000COM.ePass"
'''   - 恒宝：COM组件 "HBCIE.HBCIECom"
'''   - 通用CSP：Windows自带CSP（证书存储中的私钥）
''' </summary>
<ComVisible(True)>
<Guid("DECA3000-3000-3000-3000-000000000001")>
<ClassInterface(ClassInterfaceType.AutoDual)>
Public Class DecUKeySigner

    ' ========== UKey厂商枚举 ==========
    Private Enum UKeyVendor
        ''' <summary>
        ''' These values are the codes InitializeWithVendor accepts. WatchData has a display name in
        ''' VendorName but no initialization path, so passing 4 reaches the unsupported branch.
        ''' </summary>
        Unknown = 0
        HaiKey = 1       ' 海泰方圆
        EPASS = 2        ' 飞天诚信
        HengBao = 3      ' 恒宝
        WatchData = 4    ' 握奇
        GenericCSP = 99  ' 通用CSP
    End Enum

    ''' <summary>
    ''' The initialize methods set this before their device checks run, so it can name a vendor even
    ''' when initialization returned False. VerifyPin refuses to run only while it is Unknown.
    ''' </summary>
    Private _vendor As UKeyVendor = UKeyVendor.Unknown
    ''' <summary>
    ''' Calls on this late-bound COM object are resolved at run time, so a method the driver lacks
    ''' surfaces as an exception in the calling method's Catch.
    ''' </summary>
    Private _ukeyObj As Object = Nothing
    ''' <summary>
    ''' Filled from the store on the generic path, or from the key's bytes after a PIN check. Close
    ''' clears it.
    ''' </summary>
    Private _cert As X509Certificate2 = Nothing
    Private _lastError As String = ""
    ''' <summary>
    ''' SignDecXml checks this gate; only VerifyPin sets it and Close clears it.
    ''' </summary>
    Private _pinVerified As Boolean = False
    ''' <summary>
    ''' ExtractSignSourceData writes this timestamp into the signed string, and InjectSignatureToXml
    ''' writes the same value to SignDate. Extraction must therefore run first for the two to match.
    ''' </summary>
    Private _signDate As String = ""

    ''' <summary>
    ''' 初始化UKey，自动识别厂商并连接
    ''' </summary>
    ''' <returns>初始化是否成功</returns>
    Public Function Initialize() As Boolean
        ' ProgIDs are tried in a fixed order and the first one that creates an object decides the
        ' vendor. For the first vendor the key-count check's result is returned without trying the
        ' others.
        Try
            ' 优先尝试海泰方圆
            If TryCreateObject("HaiKeyCOM.HaiKey") Then
                _vendor = UKeyVendor.HaiKey
                Return VerifyHaiKey()
            End If

            ' 尝试飞天诚信
            If TryCreateObject("ePass1000COM.ePass") Then
                _vendor = UKeyVendor.EPASS
                ' These two vendors count as ready once the COM object exists; no key presence
                ' check is made.
                Return True
            End If

            ' 尝试恒宝
            If TryCreateObject("HBCIE.HBCIECom") Then
                _vendor = UKeyVendor.HengBao
                Return True
            End If

            ' 回退到通用证书存储查找
            _vendor = UKeyVendor.GenericCSP
            Return FindUKeyCertificate()

        Catch ex As Exception
            _lastError = "初始化UKey失败，请确认已插入UKey并安装驱动: " & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' 指定厂商初始化UKey
    ''' </summary>
    ''' <param name="vendorType">厂商类型：1=海泰, 2=飞天, 3=恒宝, 99=通用CSP</param>
    ''' <returns>初始化是否成功</returns>
    Public Function InitializeWithVendor(vendorType As Integer) As Boolean
        Try
            ' vendorType is compared with the enum values. Unlike Initialize, a CreateObject
            ' failure here throws into the Catch and is reported there.
            Select Case vendorType
                Case UKeyVendor.HaiKey
                    _vendor = UKeyVendor.HaiKey
                    _ukeyObj = CreateObject("HaiKeyCOM.HaiKey")
                    Return VerifyHaiKey()
                Case UKeyVendor.EPASS
                    _vendor = UKeyVendor.EPASS
                    _ukeyObj = CreateObject("ePass1000COM.ePass")
                    Return True
                Case UKeyVendor.HengBao
                    _vendor = UKeyVendor.HengBao
                    _ukeyObj = CreateObject("HBCIE.HBCIECom")
                    Return True
                Case UKeyVendor.GenericCSP
                    _vendor = UKeyVendor.GenericCSP
                    Return FindUKeyCertificate()
                Case Else
                    _lastError = "不支持的UKey类型"
                    Return False
            End Select
        Catch ex As Exception
            _lastError = "初始化指定UKey失败: " & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' 验证PIN码并加载证书
    ''' </summary>
    ''' <param name="pinCode">UKey的PIN码</param>
    ''' <returns>验证是否成功</returns>
    Public Function VerifyPin(pinCode As String) As Boolean
        Try
            ' This checks only that a vendor was chosen, not that initialization succeeded.
            If _vendor = UKeyVendor.Unknown Then
                _lastError = "UKey未初始化"
                Return False
            End If

            Dim result As Boolean = False

            ' Each vendor names its PIN check differently. CBool turns a numeric status of zero
            ' into failure and any other number into success.
            Select Case _vendor
                Case UKeyVendor.HaiKey
                    result = CBool(_ukeyObj.VerifyPin(pinCode))
                Case UKeyVendor.EPASS
                    result = CBool(_ukeyObj.VerifyPassword(pinCode))
                Case UKeyVendor.HengBao
                    result = CBool(_ukeyObj.VerifyPIN(pinCode))
                ' The store path asks for no PIN and returns at once, keeping the certificate
                ' FindUKeyCertificate chose.
                Case UKeyVendor.GenericCSP
                    ' 通用CSP不需要PIN，证书在Windows证书存储中
                    _pinVerified = True
                    Return True
            End Select

            If result Then
                _pinVerified = True
                ' The certificate is read from the key only after the PIN passes. On failure
                ' LoadCertificate leaves _cert Nothing with the reason in _lastError.
                LoadCertificate()
                ' A missing certificate undoes the verified flag for the vendors that load one.
                ' The third vendor has no loading branch, so it passes with _cert as it was.
                If _cert Is Nothing AndAlso _vendor <> UKeyVendor.HengBao Then
                    _pinVerified = False
                    Return False
                End If
                Return True
            Else
                ' The retry text comes from GetPinRetryCount, which gives a fixed unknown marker
                ' for vendors without a retry query.
                _lastError = "PIN码验证失败，剩余重试次数: " & GetPinRetryCount()
                Return False
            End If
        Catch ex As Exception
            _lastError = "PIN验证异常: " & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' 对海关申报XML报文进行UKey签名
    ''' 签名规则（非签收）：
    '''   1. 签名字段位于DecSign/Sign
    '''   2. 操作类型为DecSign/OperType=C
    '''   3. 签名算法为SHA1 with RSA
    '''   4. 被签名内容为报关单核心字段以"|"拼接并附加签名时间
    '''   5. 签名结果为Base64编码的字符串
    ''' </summary>
    ''' <param name="xmlContent">待签名的XML内容</param>
    ''' <param name="signType">签名类型：1=SHA1 with RSA签名, 2=PKCS#7签名（通用CSP）</param>
    ''' <returns>签名后的完整XML字符串</returns>
    Public Function SignDecXml(xmlContent As String, Optional signType As Integer = 1) As String
        Try
            ' VerifyPin must have succeeded since the last Close.
            If Not _pinVerified Then
                _lastError = "UKey未验证PIN码"
                Return ""
            End If

            ' 1. 提取签名源数据
            Dim sourceData As String = ExtractSignSourceData(xmlContent)

            ' 2. 使用UKey安全签名
            Dim signature As String = ""
            ' The store path signs locally only when a certificate exists. Every other case goes
            ' through SignWithUKey, whose fallback branch reaches SignWithCSP again for the store
            ' vendor.
            If _vendor = UKeyVendor.GenericCSP AndAlso _cert IsNot Nothing Then
                ' 通用CSP：使用Windows证书存储的RSA私钥签名
                signature = SignWithCSP(sourceData, signType)
            Else
                ' 硬件UKey：使用UKey内置的签名功能
                signature = SignWithUKey(sourceData, signType)
            End If

            ' An empty signature means the helper already recorded its error, so an empty string
            ' is returned and the XML is not touched.
            If String.IsNullOrEmpty(signature) Then
                Return ""
            End If

            ' 3. 将签名结果注入到XML的DecSign/Sign节点中
            Return InjectSignatureToXml(xmlContent, signature)

        Catch ex As Exception
            _lastError = "签名过程异常: " & ex.Message
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' 获取当前使用的UKey证书信息
    ''' </summary>
    ''' <returns>证书信息字典，包含指纹、主体、有效期等</returns>
    Public Function GetCertificateInfo() As Object
        Try
            ' The store vendor loads its certificate only during initialization, so a reload is
            ' tried just for the others. LoadCertificate does nothing for the third vendor.
            If _cert Is Nothing AndAlso _vendor <> UKeyVendor.GenericCSP Then
                LoadCertificate()
            End If

            If _cert Is Nothing Then
                _lastError = "未读取到证书"
                Return Nothing
            End If

            ' The dictionary is returned as Object for COM callers. Every value is a string, and
            ' HasPrivateKey reads True or False.
            Dim dict As New Dictionary(Of String, String)
            dict("Thumbprint") = _cert.Thumbprint
            dict("Subject") = _cert.Subject
            dict("Issuer") = _cert.Issuer
            ' NotBefore and NotAfter are local times, and only the day is kept.
            dict("ValidFrom") = _cert.NotBefore.ToString("yyyy-MM-dd")
            dict("ValidTo") = _cert.NotAfter.ToString("yyyy-MM-dd")
            dict("HasPrivateKey") = _cert.HasPrivateKey.ToString()

            ' 尝试从证书Subject中提取海关IC卡号
            Dim iccode As String = ExtractICCodeFromCert(_cert.Subject)
            dict("ICCode") = iccode

            Return dict
        Catch ex As Exception
            _lastError = "读取证书信息失败: " & ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' 关闭UKey连接
    ''' </summary>
    Public Sub Close()
        Try
            ' Only the first two vendors get a logout or device-close call; the others just drop
            ' the reference. _vendor is kept, so VendorName still reports the last backend.
            If _ukeyObj IsNot Nothing Then
                Select Case _vendor
                    Case UKeyVendor.HaiKey
                        _ukeyObj.Logout()
                    Case UKeyVendor.EPASS
                        _ukeyObj.CloseDevice()
                End Select
                _ukeyObj = Nothing
            End If
            _cert = Nothing
            _pinVerified = False
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' 获取最后的错误信息
    ''' </summary>
    Public ReadOnly Property LastError As String
        Get
            Return _lastError
        End Get
    End Property

    ''' <summary>
    ''' 获取当前连接的UKey厂商名称
    ''' </summary>
    Public ReadOnly Property VendorName As String
        Get
            ' Unknown and any unlisted value give the unrecognized label.
            Select Case _vendor
                Case UKeyVendor.HaiKey : Return "海泰方圆HaiKey"
                Case UKeyVendor.EPASS : Return "飞天诚信ePass"
                Case UKeyVendor.HengBao : Return "恒宝"
                Case UKeyVendor.WatchData : Return "握奇"
                Case UKeyVendor.GenericCSP : Return "通用CSP"
                Case Else : Return "未识别"
            End Select
        End Get
    End Property

    ' ========== 私有方法 ==========

    Private Function TryCreateObject(progId As String) As Boolean
        ' A creation failure is swallowed as False. On success the object is stored in _ukeyObj
        ' before the caller sets the vendor.
        Try
            _ukeyObj = CreateObject(progId)
            Return True
        Catch
            Return False
        End Try
    End Function

    Private Function VerifyHaiKey() As Boolean
        Try
            ' A key count of zero fails. Otherwise index 0 is selected, so with several keys the
            ' first one the driver lists is used.
            Dim keyCount As Integer = CInt(_ukeyObj.GetKeyCount())
            If keyCount > 0 Then
                _ukeyObj.SelectKey(0)
                Return True
            Else
                _lastError = "未检测到海泰UKey"
                Return False
            End If
        Catch ex As Exception
            _lastError = "海泰UKey初始化失败: " & ex.Message
            Return False
        End Try
    End Function

    Private Function FindUKeyCertificate() As Boolean
        Try
            ' OpenExistingOnly makes the open fail rather than create a missing store.
            Dim store As New X509Store(StoreName.My, StoreLocation.CurrentUser)
            store.Open(OpenFlags.OpenExistingOnly)

            ' 查找海关用户证书
            Dim certs = store.Certificates.Find(X509FindType.FindBySubjectName, "海关", False)

            If certs.Count = 0 Then
                ' 查找常见CA
                certs = store.Certificates.Find(X509FindType.FindBySubjectName, "中国电子口岸", False)
            End If

            If certs.Count = 0 Then
                certs = store.Certificates.Find(X509FindType.FindBySubjectName, "IC卡", False)
            End If

            ' The store is closed before the loop, and the returned collection still holds the
            ' matches.
            store.Close()

            If certs.Count > 0 Then
                ' The first match is the default. The loop prefers the first match with a private
                ' key that is inside its validity period now; if none qualifies, the first match
                ' stays and True is still returned.
                _cert = certs(0)
                For Each c As X509Certificate2 In certs
                    If c.HasPrivateKey AndAlso c.NotBefore <= DateTime.Now AndAlso DateTime.Now <= c.NotAfter Then
                        _cert = c
                        Exit For
                    End If
                Next
                Return True
            Else
                _lastError = "未在系统证书存储中找到海关UKey证书，请确认UKey已插入且驱动正常"
                Return False
            End If
        Catch ex As Exception
            _lastError = "查找证书失败: " & ex.Message
            Return False
        End Try
    End Function

    Private Sub LoadCertificate()
        Try
            Select Case _vendor
                Case UKeyVendor.HaiKey
                    ' Both vendors return the certificate as a byte array, which is parsed into
                    ' X509Certificate2. Other vendors leave _cert untouched.
                    Dim certData As Byte() = CType(_ukeyObj.GetCertificate(0), Byte())
                    _cert = New X509Certificate2(certData)
                Case UKeyVendor.EPASS
                    Dim certData As Byte() = CType(_ukeyObj.ExportCertificate(), Byte())
                    _cert = New X509Certificate2(certData)
            End Select
        Catch ex As Exception
            ' Failure is recorded in _lastError and _cert is cleared, so VerifyPin returns False.
            _cert = Nothing
            _lastError = "加载证书失败: " & ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' 签名源数据：报关单核心字段以"|"拼接，末尾附加当前时间（yyyyMMddHHmmss）
    ''' </summary>
    Private Function ExtractSignSourceData(xmlContent As String) As String
        Try
            ' A parse failure or any other exception returns the original XML text, which then
            ' becomes the data to sign. The later injection parses the same text and fails too.
            Dim doc As New XmlDocument()
            doc.LoadXml(xmlContent)

            Dim nsMgr As New XmlNamespaceManager(doc.NameTable)
            ' GetXmlNodeValue looks up each field in this namespace first and without a namespace
            ' second.
            nsMgr.AddNamespace("dec", "http://www.chinaport.gov.cn/dec")

            ' 使用主要申报数据字段拼接签名源
            Dim sb As New StringBuilder()

            ' 按顺序拼接报关单核心字段
            sb.Append(GetXmlNodeValue(doc, nsMgr, "SeqNo"))
            sb.Append("|")
            sb.Append(GetXmlNodeValue(doc, nsMgr, "EntryId"))
            sb.Append("|")
            sb.Append(GetXmlNodeValue(doc, nsMgr, "IEFlag"))
            sb.Append("|")
            sb.Append(GetXmlNodeValue(doc, nsMgr, "AgentCode"))
            sb.Append("|")
            sb.Append(GetXmlNodeValue(doc, nsMgr, "TradeCo"))
            sb.Append("|")
            sb.Append(GetXmlNodeValue(doc, nsMgr, "TradeMode"))
            sb.Append("|")
            sb.Append(GetXmlNodeValue(doc, nsMgr, "GrossWet"))
            sb.Append("|")
            ' Local time to the second is taken here and kept, so the injected SignDate equals the
            ' signed suffix.
            _signDate = DateTime.Now.ToString("yyyyMMddHHmmss")
            sb.Append(_signDate)

            ' 返回拼接的源数据
            Return sb.ToString()
        Catch ex As Exception
            Return xmlContent
        End Try
    End Function

    Private Function GetXmlNodeValue(doc As XmlDocument, ns As XmlNamespaceManager, nodeName As String) As String
        ' The // axis searches the whole document, so the first element with this name anywhere is
        ' used, whatever its parent. A missing element yields an empty string.
        Dim node = doc.SelectSingleNode("//dec:" & nodeName, ns)
        If node Is Nothing Then
            node = doc.SelectSingleNode("//" & nodeName)
        End If
        Return If(node IsNot Nothing, node.InnerText, "")
    End Function

    ''' <summary>
    ''' 使用UKey硬件进行签名
    ''' </summary>
    Private Function SignWithUKey(sourceData As String, signType As Integer) As String
        Try
            ' signType is not passed to the hardware calls, so it affects only the store path.
            Dim rawData() As Byte = Encoding.UTF8.GetBytes(sourceData)
            Dim sigBytes As Byte() = Nothing

            Select Case _vendor
                Case UKeyVendor.HaiKey
                    ' 海泰方圆签名
                    sigBytes = CType(_ukeyObj.SignData(rawData), Byte())

                Case UKeyVendor.EPASS
                    ' 飞天诚信：RSA签名
                    sigBytes = CType(_ukeyObj.Sign(rawData, 0, rawData.Length), Byte())

                Case UKeyVendor.HengBao
                    ' 恒宝签名
                    sigBytes = CType(_ukeyObj.Sign(rawData), Byte())

                ' Reached for the store vendor when _cert is Nothing, and SignWithCSP then fails
                ' its private-key check.
                Case Else
                    ' 未知UKey，回退到CSP签名
                    Return SignWithCSP(sourceData, signType)
            End Select

            ' A Nothing result from the device gives an empty string without setting _lastError.
            If sigBytes IsNot Nothing Then
                ' 海关签名要求：Base64编码的字符串
                Return Convert.ToBase64String(sigBytes)
            End If

            Return ""
        Catch ex As Exception
            _lastError = "UKey签名失败: " & ex.Message
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' 使用Windows证书存储的RSA私钥进行签名（通用CSP方式）
    ''' 签名格式：SHA1 with RSA；signType=2时为PKCS#7签名
    ''' </summary>
    Private Function SignWithCSP(sourceData As String, signType As Integer) As String
        Try
            ' Both formats need the certificate's private key.
            If _cert Is Nothing OrElse Not _cert.HasPrivateKey Then
                _lastError = "证书不包含私钥，无法签名"
                Return ""
            End If

            Dim rawData() As Byte = Encoding.UTF8.GetBytes(sourceData)

            ' A signType of 2 builds a CMS SignedData with the content embedded, because detached
            ' is False, and returns its encoding as Base64. Any other value signs with RSA over
            ' SHA-1 with PKCS#1 v1.5 padding.
            If signType = 2 Then
                Dim contentInfo As New System.Security.Cryptography.Pkcs.ContentInfo(rawData)
                Dim signedCms As New System.Security.Cryptography.Pkcs.SignedCms(contentInfo, False)
                Dim signer As New System.Security.Cryptography.Pkcs.CmsSigner(_cert)
                signedCms.ComputeSignature(signer)
                Return Convert.ToBase64String(signedCms.Encode())
            Else
                ' GetRSAPrivateKey returns Nothing for a non-RSA key, and that case is reported
                ' before signing is tried.
                Dim rsa As RSA = _cert.GetRSAPrivateKey()
                If rsa Is Nothing Then
                    _lastError = "无法获取RSA私钥"
                    Return ""
                End If
                ' 海关非签收签名算法：SHA1 with RSA
                Dim signature() As Byte = rsa.SignData(rawData, HashAlgorithmName.SHA1, RSASignaturePadding.Pkcs1)
                Return Convert.ToBase64String(signature)
            End If
        Catch ex As Exception
            _lastError = "CSP签名失败: " & ex.Message
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' 将签名结果注入到XML的 DecSign/Sign 节点中
    ''' 海关要求：
    '''   - DecSign/Sign = Base64签名字符串
    '''   - DecSign/OperType = "C"（非签收模式）
    '''   - DecSign/ICCode = 海关分配的IC卡号
    '''   - DecSign/SignDate = 签名日期时间（yyyyMMddHHmmss）
    ''' </summary>
    Private Function InjectSignatureToXml(xmlContent As String, signature As String) As String
        Try
            Dim doc As New XmlDocument()
            doc.LoadXml(xmlContent)

            Dim nsMgr As New XmlNamespaceManager(doc.NameTable)
            nsMgr.AddNamespace("dec", "http://www.chinaport.gov.cn/dec")

            ' 查找或创建 DecSign 节点
            Dim signNode As XmlNode = doc.SelectSingleNode("//dec:DecSign", nsMgr)
            If signNode Is Nothing Then
                signNode = doc.SelectSingleNode("//DecSign")
            End If

            If signNode Is Nothing Then
                ' 在根节点下创建DecSign
                Dim decHead = doc.DocumentElement

                signNode = doc.CreateElement("DecSign", "http://www.chinaport.gov.cn/dec")
                decHead.AppendChild(signNode)
            End If

            ' 查找或创建 Sign 节点
            Dim signValueNode As XmlNode = signNode.SelectSingleNode("dec:Sign", nsMgr)
            If signValueNode Is Nothing Then
                signValueNode = signNode.SelectSingleNode("Sign")
            End If
            If signValueNode Is Nothing Then
                signValueNode = doc.CreateElement("Sign", "http://www.chinaport.gov.cn/dec")
                signNode.AppendChild(signValueNode)
            End If

            ' 写入签名值（Base64编码字符串）
            signValueNode.InnerText = signature

            ' 写入ICCode（IC卡号，从证书中获取）
            UpdateOrCreateNode(doc, signNode, nsMgr, "ICCode", GetICCodeFromCert())

            ' 写入SignDate（非签收模式使用当前时间）
            UpdateOrCreateNode(doc, signNode, nsMgr, "SignDate", If(String.IsNullOrEmpty(_signDate), DateTime.Now.ToString("yyyyMMddHHmmss"), _signDate))

            ' 写入OperType（非签收模式 = "C"）
            UpdateOrCreateNode(doc, signNode, nsMgr, "OperType", "C")

            ' PreserveWhitespace keeps its default, so insignificant whitespace from the input is
            ' dropped. SignDate falls back to the current time only while no extraction has stored
            ' a timestamp.
            Return doc.OuterXml
        Catch ex As Exception
            _lastError = "注入签名失败: " & ex.Message
            Return ""
        End Try
    End Function

    Private Sub UpdateOrCreateNode(doc As XmlDocument, parent As XmlNode, ns As XmlNamespaceManager, nodeName As String, value As String)
        ' The prefixed child is tried first, then the unprefixed one, and a new element is created
        ' only when neither exists. Repeated calls therefore update one node instead of adding
        ' duplicates.
        Dim node As XmlNode = parent.SelectSingleNode("dec:" & nodeName, ns)
        If node Is Nothing Then
            node = parent.SelectSingleNode(nodeName)
        End If
        If node Is Nothing Then
            node = doc.CreateElement(nodeName, "http://www.chinaport.gov.cn/dec")
            parent.AppendChild(node)
        End If
        node.InnerText = value
    End Sub

    Private Function GetICCodeFromCert() As String
        ' With no certificate, ICCode is written empty.
        If _cert Is Nothing Then Return ""
        Return ExtractICCodeFromCert(_cert.Subject)
    End Function

    ''' <summary>
    ''' 从证书Subject中提取海关IC卡号
    ''' Subject格式通常：C=CN, O=XXX, CN=NNNNNNN XXXX
    ''' "NNNNNNN"为海关分配的IC卡号
    ''' </summary>
    Private Function ExtractICCodeFromCert(subject As String) As String
        Try
            ' 从Subject中提取CN字段
            Dim parts() As String = subject.Split(","c)
            For Each part As String In parts
                Dim kv() As String = part.Trim().Split("="c)
                ' The first CN part wins, and the key comparison ignores case.
                If kv.Length = 2 AndAlso kv(0).Trim().ToUpper() = "CN" Then
                    ' CN格式通常为 "IC卡号 姓名"，取第一部分为IC卡号
                    Dim cnValue As String = kv(1).Trim()
                    ' The text before the first space is taken; a value without a space is
                    ' returned whole.
                    If cnValue.Contains(" ") Then
                        Return cnValue.Substring(0, cnValue.IndexOf(" ")).Trim()
                    End If
                    Return cnValue
                End If
            Next
            Return ""
        Catch
            Return ""
        End Try
    End Function

    Private Function GetPinRetryCount() As String
        Try
            ' Only two vendors have a retry query. A missing object, another vendor or any
            ' exception gives the fixed unknown marker.
            If _ukeyObj IsNot Nothing Then
                Select Case _vendor
                    Case UKeyVendor.HaiKey
                        Return CInt(_ukeyObj.GetRetryCount()).ToString()
                    Case UKeyVendor.EPASS
                        Return CInt(_ukeyObj.GetRetryNum()).ToString()
                    Case Else
                        Return "未知"
                End Select
            End If
            Return "未知"
        Catch
            Return "未知"
        End Try
    End Function

End Class
