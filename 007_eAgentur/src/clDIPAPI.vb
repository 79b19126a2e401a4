Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports mimevel.apiclient
Imports mimevel.apiclient.dip
Imports mimevel.interfaces
Imports Newtonsoft.Json
Imports Org.BouncyCastle.Crypto
Imports Org.BouncyCastle.Crypto.Parameters
Imports Org.BouncyCastle.Security

''' <summary>
''' Zugang zur DIP-Massendatenschnittstelle des BZSt für eine Meldung: der Client aus den
''' Web-Einstellungen, die Protokolle zu mehreren Datentransfernummern und das signierte JWT, mit dem
''' sich der Client anmeldet.
''' </summary>
Public Class clDIPAPI
    Inherits DIPClient

    Private ReadOnly mDataBlock As clDataBlock
    Private mLogProvider As IAPIClientLogger

    Public Sub New(oDataBlock As clDataBlock, oSettings As clSettings.clWebSetting)
        MyBase.New(oSettings.GetSettingHashMap(), oSettings.Name)
        mDataBlock = oDataBlock
    End Sub

    Public Overrides ReadOnly Property LogProvider As IAPIClientLogger
        Get
            If mLogProvider Is Nothing Then mLogProvider = New clInterfaceLog(mDataBlock)
            Return mLogProvider
        End Get
    End Property

    ''' <summary> Die Datentransfernummern aus lstTransferIDs, deren Verarbeitung noch offen ist.</summary>
    Public Function GetPendingProtocols(lstTransferIDs As IEnumerable(Of String)) As List(Of String)
        Return GetPendingProtocolList().Intersect(lstTransferIDs).ToList()
    End Function

    ''' <summary> Die abholbereiten Protokolle zu lstTransferIDs, nach Datentransfernummer.</summary>
    Public Function GetProtocols(lstTransferIDs As IEnumerable(Of String)) As Dictionary(Of String, String)
        Return GetProtocolList().Intersect(lstTransferIDs).ToDictionary(Function(strID) strID, Function(strID) GetProtocol(strID))
    End Function

    ''' <summary>
    ''' Ein mit RS256 signiertes JWT (Client-Assertion) von strIssuer für strAudience, gültig für
    ''' nLifetimeSeconds Sekunden ab jetzt; strPrivateKeyPem ist ein privater RSA-Schlüssel als PEM.
    ''' </summary>
    Public Shared Function CreateJwtRS256(strIssuer As String, strSubject As String, strAudience As String, nLifetimeSeconds As Integer, strPrivateKeyPem As String) As String
        Dim nNow = DateTimeOffset.UtcNow.ToUnixTimeSeconds()
        Dim strHeader = JsonConvert.SerializeObject(New Dictionary(Of String, Object) From {{"alg", "RS256"}, {"typ", "JWT"}})
        Dim strPayload = JsonConvert.SerializeObject(New Dictionary(Of String, Object) From {
            {"iss", strIssuer}, {"sub", strSubject}, {"aud", strAudience}, {"jti", Guid.NewGuid.ToString()},
            {"iat", nNow}, {"exp", nNow + nLifetimeSeconds}})
        Dim strSigningInput = Base64Url(Encoding.UTF8.GetBytes(strHeader)) & "." & Base64Url(Encoding.UTF8.GetBytes(strPayload))

        Dim oSigner = SignerUtilities.GetSigner("SHA256withRSA")
        oSigner.Init(True, ReadPrivateKey(strPrivateKeyPem))
        Dim arrInput = Encoding.ASCII.GetBytes(strSigningInput)
        oSigner.BlockUpdate(arrInput, 0, arrInput.Length)
        Return strSigningInput & "." & Base64Url(oSigner.GenerateSignature())
    End Function

    ''' <summary> Der private RSA-Schlüssel aus einem PEM-Text (PKCS#1 oder PKCS#8).</summary>
    Public Shared Function GetRsaPrivateKey(strKeyPem As String) As RSA
        Return DotNetUtilities.ToRSA(DirectCast(ReadPrivateKey(strKeyPem), RsaPrivateCrtKeyParameters))
    End Function

    Private Shared Function ReadPrivateKey(strKeyPem As String) As AsymmetricKeyParameter
        Using oReader As New StringReader(strKeyPem)
            Dim oPem = New Org.BouncyCastle.OpenSsl.PemReader(oReader).ReadObject()
            Dim oPair = TryCast(oPem, AsymmetricCipherKeyPair)
            Return If(oPair IsNot Nothing, oPair.Private, DirectCast(oPem, AsymmetricKeyParameter))
        End Using
    End Function

    Private Shared Function Base64Url(arrData As Byte()) As String
        Return Convert.ToBase64String(arrData).TrimEnd("="c).Replace("+"c, "-"c).Replace("/"c, "_"c)
    End Function

End Class
