Imports System.Drawing.Drawing2D

''' <summary>
''' PDF-Ansicht der Druckvorschau: der Dateibetrachter des DMS, gefüllt mit den Bytes des PDFs.
''' </summary>
Public Class ucPdfViewer
    Inherits ucFileViewer

    Private marrData As Byte()

    ''' <summary>Kantenglättung beim Rendern der Seiten, als Wert von SmoothingMode.</summary>
    Public Property AntialiasingMode As Integer = SmoothingMode.AntiAlias

    Public Property Data As Byte()
        Get
            Return marrData
        End Get
        Set(value As Byte())
            marrData = value
            If value Is Nothing OrElse value.Length = 0 Then
                Clear()
            Else
                LoadFile("Vorschau.pdf", value, CType(AntialiasingMode, SmoothingMode))
            End If
        End Set
    End Property
End Class
