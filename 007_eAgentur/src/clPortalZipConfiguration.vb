' Holds a portal zip configuration, a list of items that each name a report, a CMS entry or both,
' and converts it to and from XML. ToXML writes indented Windows-1252 XML with a
' PortalZipConfiguration root and no namespace declarations. FromXML reads it back through the
' same cached serializer, and the string constructor copies the parsed Items. Empty or unparsable
' input yields a configuration whose Items is Nothing.
Imports System.IO
Imports System.Text
Imports System.Xml
Imports System.Xml.Serialization
Imports eAgentur.Net.Tools

<Serializable>
<XmlTypeAttribute(TypeName:="PortalZipConfiguration")>
Public Class clPortalZipConfiguration


    Public Const ConfigType As String = "ZipConfig"


    ''' <summary>
    ''' XmlSerializer needs this parameterless constructor to create instances while deserializing.
    ''' </summary>
    Sub New()


    End Sub

    Sub New(strXML As String)

        Dim oPortalZipConfiguration As clPortalZipConfiguration = FromXML(strXML)
        Items = oPortalZipConfiguration.Items

    End Sub

    Private _Items As clZipContent()
    Public Property Items As clZipContent()
        Get
            Return _Items
        End Get
        Set(value As clZipContent())
            _Items = value
        End Set
    End Property

    Public Function ToXML() As String

        Return ToXML(Me)

    End Function

    Public Shared Function ToXML(oConfig As clPortalZipConfiguration) As String

        ' serialize my thing
        Dim settings As XmlWriterSettings = New XmlWriterSettings()
        ' Code page 1252 is used for writing and again for turning the bytes back into a string at
        ' the end, so both uses must stay the same.
        settings.Encoding = Encoding.GetEncoding(1252)
        settings.Indent = True

        Using memstream As MemoryStream = New MemoryStream(), xmlWriter = Xml.XmlWriter.Create(memstream, settings)

            Dim n As XmlSerializerNamespaces = New XmlSerializerNamespaces()
            ' An empty prefix and namespace keep the serializer from adding the xsi and xsd
            ' namespace declarations to the root element.
            n.Add("", "")

            ' The declaration is written by hand so that it carries standalone="yes" along with
            ' the Windows-1252 name.
            xmlWriter.WriteProcessingInstruction("xml", "version=""1.0"" encoding=""Windows-1252"" standalone=""yes""")

            GetSerializer().Serialize(xmlWriter, oConfig, n)
            ' Flushing before reading the stream is needed, or buffered output would be missing
            ' from the returned string.
            xmlWriter.Flush()
            Return settings.Encoding.GetString(memstream.ToArray())
        End Using

    End Function

    Public Shared Function FromXML(strXML As String) As clPortalZipConfiguration

        Dim oSerializer As XmlSerializer = GetSerializer()
        Try
            If IsEmpty(strXML) Then Return New clPortalZipConfiguration

            Return CType(oSerializer.Deserialize(New clXmlStringReader(strXML)), clPortalZipConfiguration)
        Catch ex As InvalidOperationException
            LogException("Set PortalZipConfiguration", ex)
            Return New clPortalZipConfiguration
        End Try
    End Function

    Private Shared Function GetSerializer() As XmlSerializer
        ' The extra types and the root name must match what ToXML wrote, since both directions use
        ' this serializer.
        Return GetCachedXmlSerializer(GetType(clPortalZipConfiguration), Nothing,
                               {GetType(clZipContent), GetType(clCMS), GetType(clReport)}, New XmlRootAttribute("PortalZipConfiguration"), Nothing, Nothing)
    End Function


    ''' <summary>
    ''' Either Report or CMS may be Nothing, and each one becomes a child element only when it is
    ''' set.
    ''' </summary>
    <Serializable>
    <XmlTypeAttribute(TypeName:="ZipContent")>
    Public Class clZipContent

        Private _Report As clReport
        <XmlElementAttribute(ElementName:="Report")>
        Public Property Report As clReport
            Get
                Return _Report
            End Get
            Set(value As clReport)
                _Report = value
            End Set
        End Property

        Private _CMS As clCMS
        <XmlElementAttribute(ElementName:="CMS")>
        Public Property CMS As clCMS
            Get
                Return _CMS
            End Get
            Set(value As clCMS)
                _CMS = value
            End Set
        End Property

    End Class

    <Serializable>
    <XmlTypeAttribute(TypeName:="CMS")>
    Public Class clCMS

        Private _Key As String
        <XmlElementAttribute(ElementName:="Key")>
        Public Property Key As String
            Get
                Return _Key
            End Get
            Set(value As String)
                _Key = value
            End Set
        End Property

        Private _Context As String
        <XmlElementAttribute(ElementName:="Context")>
        Public Property Context As String
            Get
                Return _Context
            End Get
            Set(value As String)
                _Context = value
            End Set
        End Property

    End Class

    <Serializable>
    <XmlTypeAttribute(TypeName:="Report")>
    Public Class clReport

        Private _ReportID As String
        <XmlElementAttribute(ElementName:="ReportID")>
        Public Property ReportID As String
            Get
                Return _ReportID
            End Get
            Set(value As String)
                _ReportID = value
            End Set
        End Property

    End Class

End Class
