''' <summary>
''' Holds the download center tree settings and converts them to and from XML. The root carries an
''' expand-all flag and a list of levels. Each level has a name, a wrapped list of documents and
''' nested levels, so the tree can be any depth. Levels and documents share an abstract element base
''' for naming, context and target data. ToXML and FromXML both get their serializer from
''' GetSerializer, and FromXML returns an empty configuration instead of throwing.
''' </summary>
<Serializable>
<System.Xml.Serialization.XmlType("TreeConfiguration")>
<System.Xml.Serialization.XmlRoot("TreeConfiguration")>
Public Class clDownloadcenterTreeConfiguration

    <System.Xml.Serialization.XmlAttribute("allExpanded")>
    Property AllExpanded As Boolean = False

    <System.Xml.Serialization.XmlArray("levels")>
    <System.Xml.Serialization.XmlArrayItem("level")>
    Property Levels As List(Of clTreeLevel)

    ''' <summary>
    ''' Common base for tree nodes. Name is ignored by the serializer here, so each subclass decides
    ''' whether it appears and under which attribute.
    ''' </summary>
    Public MustInherit Class clTreeElement
        <System.Xml.Serialization.XmlIgnore()>
        Public MustOverride Property Name As String

        Public MustOverride ReadOnly Property Typ As String

        <eAgentur.NoColumn>
        Public MustOverride ReadOnly Property Type As String

<System.Xml.Serialization.XmlAttribute("context")>
Public Overridable Property Context As String = Nothing


        <System.Xml.Serialization.XmlAttribute("targetId")>
        Overridable Property TargetId As String = Nothing

        ''' <summary>
        ''' Has no XML attribute, so the serializer writes it as a child element whenever it is set.
        ''' </summary>
        Property SuperiorLevel As String

        Public Sub New()
            MyBase.New()
        End Sub

    End Class

    <Serializable>
    <System.Xml.Serialization.XmlTypeAttribute("level")>
    Public Class clTreeLevel
        Inherits clTreeElement

        <System.Xml.Serialization.XmlAttribute("name")>
        Public Overrides Property Name As String

        <System.Xml.Serialization.XmlArray("documents")>
        <System.Xml.Serialization.XmlArrayItem("document")>
        Public Property Documents As List(Of clDocument)

        ''' <summary>
        ''' Unlike Documents, nested levels get no wrapper element: each child appears as a level
        ''' element directly inside its parent.
        ''' </summary>
        <System.Xml.Serialization.XmlElement("level")>
        Public Property SubLevel As List(Of clTreeLevel)



        Public Sub New()
            MyBase.New()
        End Sub

        Public Sub New(strName As String)
            Name = strName
        End Sub


        <System.Xml.Serialization.XmlIgnore()>
         <eAgentur.NoColumn>
        Public Overrides ReadOnly Property Type As String = "Level"

        ''' <summary>
        ''' Initializers run in declaration order, so Type is already set when this one reads it.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnore()>
        Public Overrides ReadOnly Property Typ As String = _T(Me.Type)

    End Class

    <System.Serializable>
    <System.Xml.Serialization.XmlType("document")>
    Public Class clDocument
        Inherits clTreeElement

        ''' <summary>
        ''' Name is only an alias for Key, so the value is serialized once, under the key attribute.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnore()>
        Public Overrides Property Name As String
            Get
                Return Key
            End Get
            Set(value As String)
                Key = value
            End Set
        End Property

        <System.Xml.Serialization.XmlAttribute("key")>
        Public Property Key As String

        <System.Xml.Serialization.XmlIgnore()>
        Public ReadOnly Property ContextName() As String
            Get
                Return _T(TableMap.FindTable(Context).FriendlyName)
            End Get
        End Property

            <System.Xml.Serialization.XmlAttribute("targetId")>
            Overrides Property TargetId As String

        <System.Xml.Serialization.XmlAttribute("targetOwner")>
        Property TargetOwner As String


        <System.Xml.Serialization.XmlIgnore()>
        <eAgentur.NoColumn>
        Public Overrides ReadOnly Property Type As String = "Dokument"

        <System.Xml.Serialization.XmlIgnore()>
        Public Overrides ReadOnly Property Typ As String = _T(Me.Type)


        Public Sub New()
            MyBase.New()
        End Sub

        Public Sub New(strKey As String, strContext As String, strTargetId As String, strTargetOwner As String)
            Key = strKey
            Context = strContext
            TargetId = strTargetId
            TargetOwner = strTargetOwner
        End Sub
    End Class

    Public Function ToXML() As String
        Return ToXML(Me)
    End Function

    Public Shared Function ToXML(oConfig As clDownloadcenterTreeConfiguration) As String
        Dim settings As System.Xml.XmlWriterSettings
        settings = New Xml.XmlWriterSettings
        ' Windows-1252 is used both for the written bytes and, at the end, for decoding them back
        ' into the returned string.
        settings.Encoding = System.Text.Encoding.GetEncoding("windows-1252")
        settings.Indent = True

        Using swMemory As New System.IO.MemoryStream
            Using writer As System.Xml.XmlWriter = System.Xml.XmlWriter.Create(swMemory, settings)
                Dim ns As New System.Xml.Serialization.XmlSerializerNamespaces
                ' Registering an empty prefix for the empty namespace keeps the default xsi and
                ' xsd declarations off the root element.
                ns.Add("", "")
                ' The declaration is written by hand so that it states standalone=yes ahead of the
                ' serialized root.
                writer.WriteProcessingInstruction("xml", "version=""1.0"" encoding=""Windows-1252"" standalone=""yes""")
                GetSerializer().Serialize(writer, oConfig, ns)

                Return settings.Encoding.GetString(swMemory.ToArray)
            End Using
        End Using
    End Function

    Public Shared Function FromXML(strXML As String) As clDownloadcenterTreeConfiguration
        Dim oSerializer As System.Xml.Serialization.XmlSerializer
        oSerializer = GetSerializer()

        Try
            ' Empty input yields a default configuration with AllExpanded False and Levels left
            ' Nothing, not an exception.
            If IsEmpty(strXML) Then
                Return New clDownloadcenterTreeConfiguration
            End If
            Return DirectCast(oSerializer.Deserialize(New clXmlStringReader(strXML)), clDownloadcenterTreeConfiguration)
        Catch ex As InvalidOperationException
            LogException($"Set {NameOf(clDownloadcenterTreeConfiguration)}", ex)

            Return New clDownloadcenterTreeConfiguration
        End Try
    End Function

    Private Shared Function GetSerializer() As System.Xml.Serialization.XmlSerializer
        ' Registers the root type and both nested types together with a TreeConfiguration root
        ' that matches the class attribute, so serialization and deserialization share one setup.
        Return GetCachedXmlSerializer(GetType(clDownloadcenterTreeConfiguration),
         Nothing,
         {GetType(clDownloadcenterTreeConfiguration), GetType(clTreeLevel), GetType(clDocument)},
         New System.Xml.Serialization.XmlRootAttribute("TreeConfiguration"),
         Nothing,
         Nothing
         )
    End Function
End Class
