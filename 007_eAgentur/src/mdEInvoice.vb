' E-invoice helpers. They validate an XML stream against its schema, deserialize an XML file into
' any class, and build an Invoice either from an XML stream or from the single XML attachment of a
' PDF. Zero PDF attachments yield Nothing, while several are an error.
Imports System.IO
Imports System.Reflection
Imports System.Runtime.ConstrainedExecution
Imports System.Text
Imports System.Xml.Serialization
Imports mimevel.common.Exceptions
Imports mimevel.einvoice
Imports mimevel.einvoice.EInvoiceXSDChecker

Public Module mdEInvoice

    ''' <summary>
    ''' Only validates the stream through the checker's CheckZugferdTypeAndValidateXML; nothing is
    ''' written.
    ''' </summary>
    Public Sub SerializeToXML(ByVal StreamPath As IO.Stream)

        mimevel.einvoice.EInvoiceXSDChecker.CheckZugferdTypeAndValidateXML(StreamPath)

    End Sub




    Public Sub TestXSDPath()

        Dim Streamvariable As Stream = Assembly.GetExecutingAssembly().GetManifestResourceStream("mimevel.einvoiceFACTUR-X_BASIC-WL.xsd")

    End Sub

    Function XmlHelper(Of T As Class)(ByVal xmlFilename As String) As T

        Return DeserializeXMLFileToObject(Of T)(xmlFilename)

    End Function

    ''' <summary>
    ''' Argument checks run outside the Try, so an empty name raises ArgumentException and a missing
    ''' file raises FileNotFoundException unwrapped. Only deserialization errors are wrapped in
    ''' InvalidOperationException with the cause as inner exception.
    ''' </summary>
    Function DeserializeXMLFileToObject(Of T As Class)(ByVal xmlFilename As String) As T

        If String.IsNullOrEmpty(xmlFilename) Then
            Throw New ArgumentException("The XML filename cannot be null or empty.", NameOf(xmlFilename))
        End If

        If Not File.Exists(xmlFilename) Then
            Throw New FileNotFoundException("The XML file does not exist.", xmlFilename)
        End If
        Dim result As T = Nothing

        Try
            Using reader As New StreamReader(xmlFilename)
                Dim xmlSerializer As New XmlSerializer(GetType(T))
                result = CType(xmlSerializer.Deserialize(reader), T)
            End Using
        Catch ex As Exception
            Throw New InvalidOperationException("An error occurred while deserializing the XML file.", ex)
        End Try

        Return result
    End Function

    Function GetInvoiceFromXMLStream(ByVal oXMLStream As MemoryStream) As Invoice

        ' A missing stream throws here, whereas the PDF variant returns Nothing.
        If oXMLStream Is Nothing Then
            Throw New MimevelException(_T(""))

        End If

        Return mimevel.einvoice.Invoice.Create(oXMLStream)

    End Function

    Function GetInvoiceFromPDFStream(ByVal oPDFStream As Stream) As Invoice

        If oPDFStream Is Nothing Then

            Return Nothing

        End If

        ' Collects the PDF's embedded attachments filtered by "xml" as raw byte arrays.
        Dim Attachments As List(Of Byte()) = garveLin.Net.Tools.PdfFormFiller.GetAttachments(oPDFStream, -1, False, "xml")

        ' Exactly one attachment is parsed, more than one throws, and none falls through to return
        ' Nothing.
        If Attachments.Count = 1 Then

            Dim ImportXMLStream As New MemoryStream(Attachments(0))

            Dim Invoice As Invoice = mimevel.einvoice.Invoice.Create(ImportXMLStream)

            ' A failed parse is logged with the raw attachment decoded as UTF-8, and Nothing is
            ' still returned to the caller.
            If Invoice Is Nothing Then
                ImportXMLStream.Seek(0, SeekOrigin.Begin)
                LogError("EInvoice: XML konnte nicht geparst werden", Encoding.UTF8.GetString(ImportXMLStream.ToArray()), Nothing)
            End If

            Return Invoice

        ElseIf Attachments.Count > 1 Then
            Throw New MimevelException(_T(""))

        End If

        Return Nothing

    End Function

End Module
