' Holds one account setting: a PIN kept only in encrypted form, a certificate file kept as bytes,
' and an optional list of per-issuer entries that each carry their own nested account. The object
' round-trips as XML under the root element "config" through a cached serializer. CertFile exposes
' the bytes as hex text for XML and JSON, while DecryptedElsterPin and CertFileBytes give the
' plain values and are left out of both formats. GetConfiguration parses the stored database
' setting and returns the account of the issuer whose key matches, falling back to the top-level
' account.
Imports System.IO
Imports System.Xml.Serialization
Imports Newtonsoft.Json
Imports mimevel.common.Exceptions
Imports mimevel.crypto

<Serializable, XmlType("ElsterAccountConfiguration")>
<JsonObject(Title:="ElsterAccountConfiguration")>
Public Class clElsterAccountConfiguration

    Private marrCertFile As Byte()
    ''' <summary>
    ''' Always holds the AES ciphertext. ElsterPin passes it through unchanged, so serialized output
    ''' never contains the plain PIN.
    ''' </summary>
    Private mstrPin As String

    Public Property ElsterPin As String
        Get
            Return mstrPin
        End Get
        Set
            mstrPin = Value
        End Set
    End Property

    Public Property CertFile As String
        Get
            ' An empty or missing array yields Nothing, so the serializer writes no element for
            ' it.
            If marrCertFile Is Nothing OrElse marrCertFile.Length = 0 Then Return Nothing
            Return clKiStATools.ByteToHex(marrCertFile)
        End Get
        Set
            marrCertFile = clKiStATools.HexToByteArray(Value)
        End Set
    End Property

    <XmlIgnore>
    <JsonIgnore>
    Public Property DecryptedElsterPin As String
        Get
            ' An empty ciphertext short-circuits to an empty string without calling the
            ' decryption.
            If IsEmpty(mstrPin) Then Return String.Empty

            Return clCryptoAPI.DecryptSymmetricAes(mstrPin, GetLicSystemToken)
        End Get
        Set
            ' The key comes from GetLicSystemToken, so a stored PIN only decrypts again with the
            ' same token.
            mstrPin = clCryptoAPI.EncryptSymmetricAes(Value, GetLicSystemToken)
        End Set
    End Property

    <XmlIgnore>
    <JsonIgnore>
    Public Property CertFileBytes As Byte()
        Get
            Return marrCertFile
        End Get
        Set
            marrCertFile = Value
        End Set
    End Property

    Public Property IssuerAccounts As clElsterIssuerAccountConfiguration()

    Public Overloads Function ToXML() As String
        Return ToXML(Me)
    End Function

    Public Overloads Shared Function ToXML(oConfig As clElsterAccountConfiguration) As String
        Dim oSettings As New Xml.XmlWriterSettings()
        oSettings.Encoding = System.Text.Encoding.UTF8
        oSettings.OmitXmlDeclaration = True
        oSettings.Indent = True

        Using oMS As New MemoryStream

            Using xmlw As Xml.XmlWriter = Xml.XmlWriter.Create(oMS, oSettings)
                Dim nss As New XmlSerializerNamespaces()
                ' Registering the empty prefix with the empty namespace keeps the xmlns:xsi and
                ' xmlns:xsd attributes off the root element.
                nss.Add("", "")
                GetSerializer.Serialize(xmlw, oConfig, nss)
                Return oSettings.Encoding.GetString(oMS.ToArray())
            End Using

        End Using
    End Function

    Public Shared Function FromXML(strXML As String) As clElsterAccountConfiguration
        Dim xmls As Xml.Serialization.XmlSerializer = GetSerializer()
        Dim oConfiguration As clElsterAccountConfiguration
        Try
            ' Nothing, empty or whitespace-only input gives a fresh default configuration instead
            ' of an error.
            If IsEmpty(MakeText(strXML).Trim) Then Return New clElsterAccountConfiguration

            ' XmlSerializer accepts only lowercase booleans, so for example "<x>True</x>" is
            ' rewritten to "<x>true</x>" before parsing.
            oConfiguration = DirectCast(xmls.Deserialize(New clXmlStringReader(strXML.Replace(">True<", ">true<").Replace(">False<", ">false<"))), clElsterAccountConfiguration)
        Catch ex1 As InvalidOperationException
            LogException("Set Esterconfiguration", ex1)
            Return New clElsterAccountConfiguration
        End Try

        Return oConfiguration
    End Function

    Private Shared Function GetSerializer() As XmlSerializer
        ' The root name "config" and the extra issuer type must match on both write and read, or
        ' stored settings will not parse.
        Return GetCachedXmlSerializer(GetType(clElsterAccountConfiguration), Nothing, {GetType(clElsterIssuerAccountConfiguration)}, New Xml.Serialization.XmlRootAttribute("config"), Nothing, Nothing)
    End Function

    Public Shared Function GetConfiguration(riIssuer As clRowIdentifier) As clElsterAccountConfiguration
        Dim oConfig As clElsterAccountConfiguration = FromXML(Settings.DBProps.ElsterAccountConfiguration.StringValue)
        If riIssuer Is Nothing Then Return oConfig

        If oConfig.IssuerAccounts IsNot Nothing Then
            For Each oIssuerConfig As clElsterIssuerAccountConfiguration In oConfig.IssuerAccounts
                ' The first matching IssuerId wins. A Nothing issuer, or no match, returns the
                ' top-level account.
                If oIssuerConfig.IssuerId.Equals(riIssuer.Key) Then
                    Return oIssuerConfig.Account
                End If
            Next
        End If

        Return oConfig
    End Function

End Class

Public Class clElsterIssuerAccountConfiguration
    Public Property IssuerId As String

    <XmlIgnore>
    <JsonIgnore>
    Public Property IssuerName As String

    ''' <summary>
    ''' Initialised so that an entry without an Account element still yields an object.
    ''' </summary>
    Public Account As New clElsterAccountConfiguration

End Class
