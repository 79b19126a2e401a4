''' <summary>
''' Vorschau eines Word-2007-Berichts: zeigt das daraus erzeugte XPS-Dokument im Dateibetrachter des DMS.
''' </summary>
Public Class ucWinWord2007Preview
    Inherits ucFileViewer

    Private moPreviewDocument As TemporaryFile

    Public Property PreviewDocument As TemporaryFile
        Get
            Return moPreviewDocument
        End Get
        Set(value As TemporaryFile)
            moPreviewDocument = value
            If value Is Nothing Then
                Clear()
            Else
                LoadFile(value.FileName)
            End If
        End Set
    End Property
End Class
