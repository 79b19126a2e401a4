' Builds a SOAP header for WCF calls. Name and Namespace make it the WS-Security Security element.
' OnWriteStartHeader opens that element with the wsse prefix. OnWriteHeaderContents then writes
' one UsernameToken holding the user name and password passed to the constructor.
Imports System.ServiceModel.Channels
Imports System.Xml

''' <summary>
''' WS-Security header with a user name token (user name and plain password) that the BaFin
''' services expect on each call.
''' </summary>
Public Class SecurityHeader
    Inherits MessageHeader

    Private Const cstrWsse As String = "http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-wssecurity-secext-1.0.xsd"
    ''' <summary>
    ''' Type URI written on the Password element to mark the password as plain text under the
    ''' username token profile.
    ''' </summary>
    Private Const cstrPasswordText As String = "http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-username-token-profile-1.0#PasswordText"

    Private ReadOnly mstrUsername As String
    Private ReadOnly mstrPassword As String

    Public Sub New(strUsername As String, strPassword As String)
        mstrUsername = strUsername
        mstrPassword = strPassword
    End Sub

    Public Overrides ReadOnly Property Name As String
        Get
            Return "Security"
        End Get
    End Property

    Public Overrides ReadOnly Property [Namespace] As String
        Get
            Return cstrWsse
        End Get
    End Property

    Protected Overrides Sub OnWriteStartHeader(writer As XmlDictionaryWriter, messageVersion As MessageVersion)
        ' Writing the start element here sets the wsse prefix; the element name and namespace come
        ' from Name and Namespace.
        writer.WriteStartElement("wsse", Name, [Namespace])
    End Sub

    Protected Overrides Sub OnWriteHeaderContents(writer As XmlDictionaryWriter, messageVersion As MessageVersion)
        writer.WriteStartElement("wsse", "UsernameToken", cstrWsse)
        writer.WriteElementString("wsse", "Username", cstrWsse, mstrUsername)
        writer.WriteStartElement("wsse", "Password", cstrWsse)
        writer.WriteAttributeString("Type", cstrPasswordText)
        writer.WriteString(mstrPassword)
        ' These two calls close Password and then UsernameToken; the base class closes the
        ' Security element after OnWriteHeaderContents returns.
        writer.WriteEndElement()
        writer.WriteEndElement()
    End Sub

End Class
