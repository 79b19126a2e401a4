''' <summary>
''' Exposes a clMimeDocument to callers that need the document.
''' </summary>
Friend Interface IMHTDocumentProvider
    ReadOnly Property Document As clMimeDocument
End Interface
