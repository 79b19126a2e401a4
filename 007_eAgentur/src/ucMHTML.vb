''' <summary>
''' Ansicht eines HTML-Berichts: zeigt das MHT-Dokument im Dateibetrachter des DMS.
''' </summary>
Public Class ucMHTML
    Inherits ucFileViewer

    Private moDocument As clMimeDocument

    Public Property MHTMLDocument As clMimeDocument
        Get
            Return moDocument
        End Get
        Set(value As clMimeDocument)
            moDocument = value
            If value Is Nothing Then
                Clear()
            Else
                LoadFile("Bericht.mht", System.Text.Encoding.UTF8.GetBytes(value.MessageText), Drawing2D.SmoothingMode.AntiAlias)
            End If
        End Set
    End Property
End Class
