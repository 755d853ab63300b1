' Stand-in for the customs UKey vendor COM objects (HaiKeyCOM.HaiKey, ePass1000COM.ePass, HBCIE.HBCIECom): one plugged-in key holding an RSA key pair and its certificate, with PIN login and SHA1withRSA signing.
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Text
Imports Org.BouncyCastle.Crypto
Imports Org.BouncyCastle.Crypto.Generators
Imports Org.BouncyCastle.Crypto.Operators
Imports Org.BouncyCastle.Asn1.X509
Imports Org.BouncyCastle.Security
Imports Org.BouncyCastle.X509

Namespace HostStubs.UKey

    ''' <summary>
    ''' The key in the USB port, shared by every vendor object in the process. Its PIN is UKEY_PIN (default
    ''' 12345678); UKEY_PRESENT=0 means no key is plugged in. After 10 wrong PINs in a row the key locks.
    ''' </summary>
    Friend NotInheritable Class UKeyDevice
        Private Shared ReadOnly Lock As New Object()
        Private Shared _keyPair As AsymmetricCipherKeyPair
        Private Shared _certDer As Byte()
        Private Shared _retries As Integer = MaxRetries
        Private Shared _loggedIn As Boolean
        Friend Const MaxRetries As Integer = 10

        Friend Shared ReadOnly Property Present As Boolean
            Get
                Return Environment.GetEnvironmentVariable("UKEY_PRESENT") <> "0"
            End Get
        End Property

        Private Shared ReadOnly Property Pin As String
            Get
                Dim p As String = Environment.GetEnvironmentVariable("UKEY_PIN")
                Return If(String.IsNullOrEmpty(p), "12345678", p)
            End Get
        End Property

        Friend Shared Sub EnsurePresent()
            If Not Present Then Throw New COMException("未检测到UKey设备", &H80100069)
        End Sub

        ''' <summary>The key pair and certificate are made on first use, as a key personalised for its holder.</summary>
        Private Shared Sub EnsureKey()
            If _keyPair IsNot Nothing Then Return
            Dim gen As New RsaKeyPairGenerator()
            gen.Init(New KeyGenerationParameters(New SecureRandom(), 2048))
            _keyPair = gen.GenerateKeyPair()
            ' The IC card number is taken from the key's own public modulus, so it stays with the key.
            Dim pub = DirectCast(_keyPair.Public, Org.BouncyCastle.Crypto.Parameters.RsaKeyParameters)
            Dim digest As Byte()
            Using sha As SHA1 = SHA1.Create()
                digest = sha.ComputeHash(pub.Modulus.ToByteArrayUnsigned())
            End Using
            Dim ic As New StringBuilder()
            For i As Integer = 0 To 12
                ic.Append((digest(i) Mod 10).ToString())
            Next
            Dim name As New X509Name("C=CN,O=UKey Holder,CN=" & ic.ToString() & " UKeyHolder")
            Dim certGen As New X509V3CertificateGenerator()
            certGen.SetSerialNumber(Org.BouncyCastle.Math.BigInteger.ValueOf(DateTime.UtcNow.Ticks))
            certGen.SetIssuerDN(name)
            certGen.SetSubjectDN(name)
            certGen.SetNotBefore(DateTime.UtcNow.AddDays(-1))
            certGen.SetNotAfter(DateTime.UtcNow.AddYears(2))
            certGen.SetPublicKey(_keyPair.Public)
            _certDer = certGen.Generate(New Asn1SignatureFactory("SHA256WITHRSA", _keyPair.Private)).GetEncoded()
        End Sub

        Friend Shared Function Login(pinCode As String) As Boolean
            SyncLock Lock
                EnsurePresent()
                If _retries <= 0 Then Throw New COMException("UKey已锁定", &H80100083)
                If pinCode = Pin Then
                    _retries = MaxRetries
                    _loggedIn = True
                    Return True
                End If
                _retries -= 1
                _loggedIn = False
                Return False
            End SyncLock
        End Function

        Friend Shared Sub Logout()
            SyncLock Lock
                _loggedIn = False
            End SyncLock
        End Sub

        Friend Shared ReadOnly Property RetriesLeft As Integer
            Get
                SyncLock Lock
                    Return _retries
                End SyncLock
            End Get
        End Property

        Friend Shared Function Certificate() As Byte()
            SyncLock Lock
                EnsurePresent()
                EnsureKey()
                Return CType(_certDer.Clone(), Byte())
            End SyncLock
        End Function

        ''' <summary>SHA1withRSA (PKCS#1 v1.5) signature of data with the key's private key; needs a PIN login.</summary>
        Friend Shared Function Sign(data As Byte(), offset As Integer, count As Integer) As Byte()
            SyncLock Lock
                EnsurePresent()
                If Not _loggedIn Then Throw New COMException("UKey未登录（请先校验PIN码）", &H80100082)
                EnsureKey()
                Dim signer As ISigner = SignerUtilities.GetSigner("SHA1withRSA")
                signer.Init(True, _keyPair.Private)
                signer.BlockUpdate(data, offset, count)
                Return signer.GenerateSignature()
            End SyncLock
        End Function
    End Class

    ''' <summary>海泰方圆 HaiKey.</summary>
    <ComVisible(True)>
    <ProgId("HaiKeyCOM.HaiKey")>
    Public Class HaiKey
        Private _selected As Integer = -1

        Public Function GetKeyCount() As Integer
            Return If(UKeyDevice.Present, 1, 0)
        End Function

        Public Sub SelectKey(index As Integer)
            If index < 0 OrElse index >= GetKeyCount() Then Throw New COMException("UKey序号无效: " & index, &H80070057)
            _selected = index
        End Sub

        Private Sub EnsureSelected()
            If _selected < 0 Then Throw New COMException("未选择UKey", &H8010001D)
        End Sub

        Public Function VerifyPin(pin As String) As Boolean
            EnsureSelected()
            Return UKeyDevice.Login(pin)
        End Function

        Public Function GetCertificate(index As Integer) As Byte()
            EnsureSelected()
            If index <> 0 Then Throw New COMException("证书序号无效: " & index, &H80070057)
            Return UKeyDevice.Certificate()
        End Function

        Public Function SignData(data As Byte()) As Byte()
            EnsureSelected()
            Return UKeyDevice.Sign(data, 0, data.Length)
        End Function

        Public Function GetRetryCount() As Integer
            Return UKeyDevice.RetriesLeft
        End Function

        Public Sub Logout()
            UKeyDevice.Logout()
        End Sub
    End Class

    ''' <summary>飞天诚信 ePass1000.</summary>
    <ComVisible(True)>
    <ProgId("ePass1000COM.ePass")>
    Public Class EPass
        Public Function VerifyPassword(pin As String) As Boolean
            Return UKeyDevice.Login(pin)
        End Function

        Public Function ExportCertificate() As Byte()
            Return UKeyDevice.Certificate()
        End Function

        Public Function Sign(data As Byte(), offset As Integer, length As Integer) As Byte()
            Return UKeyDevice.Sign(data, offset, length)
        End Function

        Public Function GetRetryNum() As Integer
            Return UKeyDevice.RetriesLeft
        End Function

        Public Sub CloseDevice()
            UKeyDevice.Logout()
        End Sub
    End Class

    ''' <summary>恒宝 HBCIE.</summary>
    <ComVisible(True)>
    <ProgId("HBCIE.HBCIECom")>
    Public Class HBCIECom
        Public Function VerifyPIN(pin As String) As Boolean
            Return UKeyDevice.Login(pin)
        End Function

        Public Function Sign(data As Byte()) As Byte()
            Return UKeyDevice.Sign(data, 0, data.Length)
        End Function
    End Class

End Namespace
