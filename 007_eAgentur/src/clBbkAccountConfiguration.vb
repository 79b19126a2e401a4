' Loads account credentials for one of four transmission types from a stored XML setting,
' optionally narrows them to a per-issuer account, and converts the configuration to and from XML.
' GetConfiguration picks the setting by transmission type, parses it with FromXML, and returns the
' nested account whose IssuerId matches the issuer key, or else the top-level configuration. The
' password lives in one field in encrypted form: Bbk_XMLPasswort exposes that stored text
' unchanged for serialization, while Bbk_Passwort encrypts on set and decrypts on get. ToXML and
' FromXML share one cached serializer whose root element is "config".
Imports System.Xml.Serialization

<Serializable()>
<XmlTypeAttribute(TypeName:="BbkAccountConfiguration")>
<Newtonsoft.Json.JsonObject(Title:="BbkAccountConfiguration")>
Public Class clBbkAccountConfiguration
    ''' <summary>
    ''' Any transmission type outside the four handled cases throws NotImplementedException before
    ''' any issuer lookup happens.
    ''' </summary>
    Public Shared Function GetConfiguration(oType As clFileTransmission.enTransmissionType, riIssuer As clRowIdentifier) As clBbkAccountConfiguration

        Dim oConfigFromXml As clBbkAccountConfiguration

        Select Case oType
            Case clFileTransmission.enTransmissionType.enBbkInvv
                ' FromXML turns blank text or an InvalidOperationException into a new empty
                ' configuration rather than Nothing.
                oConfigFromXml = clBbkAccountConfiguration.FromXML(Settings.DBProps.BbkInvVAccountConfiguration.StringValue)
            Case clFileTransmission.enTransmissionType.enBbKAWS
                oConfigFromXml = clBbkAccountConfiguration.FromXML(Settings.DBProps.BbkAWSAccountConfiguration.StringValue)
            Case clFileTransmission.enTransmissionType.enBbkAWZEL
                oConfigFromXml = clBbkAccountConfiguration.FromXML(Settings.DBProps.BbkAWZELAccountConfiguration.StringValue)
            Case clFileTransmission.enTransmissionType.enBbkAUSWI
                oConfigFromXml = clBbkAccountConfiguration.FromXML(Settings.DBProps.BbkAUSWIAccountConfiguration.StringValue)
            Case Else
                Throw New NotImplementedException
        End Select

        ' With no issuer, no IssuerAccounts, or no matching IssuerId, the caller gets the
        ' top-level account. For example, issuer key "A2" against entries "A1" and "A2" returns
        ' the "A2" entry's Account. With duplicate IssuerIds, only the first match is ever
        ' returned.
        If riIssuer IsNot Nothing Then
            If oConfigFromXml IsNot Nothing Then
                If oConfigFromXml.IssuerAccounts IsNot Nothing Then
                    For Each oIssuer In oConfigFromXml.IssuerAccounts
                        If oIssuer.IssuerId.Equals(riIssuer.Key) = True Then
                            Return oIssuer.Account 'Return nur an dieser Stelle, sonst Return oConfigFromXml am Ende der Funktion
                        End If
                    Next
                End If
            End If
        End If

        Return oConfigFromXml
    End Function

    ''' <summary>
    ''' The check reads the decrypted Bbk_Passwort, so a stored value that fails to decrypt still
    ''' counts as present because that getter falls back to the raw text.
    ''' </summary>
    Public ReadOnly Property IsValid As Boolean
        Get
            If String.IsNullOrEmpty(Bbk_AccountID) OrElse String.IsNullOrEmpty(Bbk_Passwort) Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property

    ''' <summary>
    ''' Holds the encrypted password, or legacy plain text; both password properties read and write
    ''' this one field.
    ''' </summary>
    Private mstrPassword As String

    Public Property Bbk_AccountID As String

    ''' <summary>
    ''' Written under the element name Bbk_Passwort, so the stored XML carries the ciphertext as is
    ''' and a round trip does not encrypt it a second time.
    ''' </summary>
    <Xml.Serialization.XmlElement(ElementName:="Bbk_Passwort")>
    <Newtonsoft.Json.JsonProperty("Bbk_Passwort")>
    Public Property Bbk_XMLPasswort As String
        Get
            Return mstrPassword
        End Get
        Set(value As String)
            mstrPassword = value
        End Set
    End Property

    ''' <summary>
    ''' Ignored by XML and JSON serialization, so only the encrypted Bbk_XMLPasswort is written out.
    ''' </summary>
    <Xml.Serialization.XmlIgnore>
    <Newtonsoft.Json.JsonIgnore()>
    Public Property Bbk_Passwort As String
        Get
            Try
                Return clCryptoAPI.DecryptSavedPasswordAes(mstrPassword)
            Catch ex As Exception
                ' Any exception from decryption leads here, not only format errors.
                Return mstrPassword 'Fallback für vorher gespeicherte Daten
            End Try
        End Get

        Set(value As String)
            ' Encrypts immediately, so reading Bbk_XMLPasswort after this set yields the
            ' ciphertext.
            mstrPassword = clCryptoAPI.EncryptSavedPasswordAes(value)
        End Set
    End Property

    ''' <summary>
    ''' Per-issuer overrides, each holding a complete account configuration of its own;
    ''' GetConfiguration is the only place they are consulted.
    ''' </summary>
    Public Property IssuerAccounts() As clBbkAccountIssuerConfiguration()

    Public Class clBbkAccountIssuerConfiguration
        Inherits mdTools.XmlSerializableObject

        Public Property IssuerId As String
        ''' <summary>
        ''' Not persisted, so after FromXML it comes back as Nothing.
        ''' </summary>
        <Xml.Serialization.XmlIgnore>
        <Newtonsoft.Json.JsonIgnore()>
        Public Property IssuerName As String

        ''' <summary>
        ''' Defaults to a fresh instance, so an entry deserialized without an Account element still
        ''' returns a non-null configuration.
        ''' </summary>
        Public Property Account As clBbkAccountConfiguration = New clBbkAccountConfiguration

    End Class

    ''' <summary>
    ''' Alias für die Methode <see cref="ToXML(clBbkAccountConfiguration)"/>.
    ''' </summary>
    Public Function ToXML() As String
        Return ToXML(Me)
    End Function

    ''' <summary>
    ''' Konvertiert ein <see cref="clBbkAccountConfiguration"/>-Objekt in einen XML-String.
    ''' </summary>
    ''' <param name="oConfig">Das zu konvertierende <see cref="clBbkAccountConfiguration"/>.</param>
    ''' <returns>XML-String.</returns>
    Public Shared Function ToXML(oConfig As clBbkAccountConfiguration) As String
        Dim oSettings As New Xml.XmlWriterSettings
        ' The same encoding is used later to decode the buffered bytes back into a string, so the
        ' writer and the decoder agree.
        oSettings.Encoding = System.Text.Encoding.GetEncoding(1252)
        ' No XML declaration is written, so the result starts directly with the config root
        ' element.
        oSettings.OmitXmlDeclaration = True
        oSettings.Indent = True
        Using oStream As New IO.MemoryStream
            Using oWriter As Xml.XmlWriter = Xml.XmlWriter.Create(oStream, oSettings)
                Dim oNamespaces As New XmlSerializerNamespaces
                ' The empty prefix and namespace pair suppresses the default xsi and xsd namespace
                ' declarations on the root.
                oNamespaces.Add("", "")
                GetSerializer().Serialize(oWriter, oConfig, oNamespaces)
                Return oSettings.Encoding.GetString(oStream.ToArray())
            End Using
        End Using
    End Function

    Public Shared Function FromXML(strXML As String) As clBbkAccountConfiguration
        Dim oSerializer As Xml.Serialization.XmlSerializer = GetSerializer()
        Try
            ' Input that is blank after trimming yields an empty configuration without calling the
            ' serializer.
            If IsEmpty(MakeText(strXML).Trim) Then Return New clBbkAccountConfiguration
            Return DirectCast(oSerializer.Deserialize(New clXmlStringReader(strXML.Trim)), clBbkAccountConfiguration)
        Catch ex As InvalidOperationException
            LogException("Set BBKConfiguration", ex)
            Return New clBbkAccountConfiguration
        End Try
    End Function

    Private Shared Function GetSerializer() As Xml.Serialization.XmlSerializer
        ' Registers the nested issuer type as an extra type. ToXML and FromXML both go through
        ' this method, so the root name "config" matches on writing and reading.
        Return GetCachedXmlSerializer(GetType(clBbkAccountConfiguration), Nothing, {GetType(clBbkAccountIssuerConfiguration)}, New XmlRootAttribute("config"), Nothing, Nothing)
    End Function
End Class
