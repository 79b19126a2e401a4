''' <summary>
''' Supplies a request body as a content type plus its raw bytes.
''' </summary>
Public Interface IHttpRequestBody
    Function GetContentType() As String
    Function GetMimeData() As Byte()
End Interface
