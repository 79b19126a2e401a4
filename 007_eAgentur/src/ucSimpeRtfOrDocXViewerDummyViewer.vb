Imports System.Drawing.Printing

''' <summary>
''' Platzhalter der Druckvorschau für RTF- und DOCX-Ergebnisse (externe Word-Vorlage, A2A): es gibt
''' keine eingebettete Vorschau, das Dokument wird mit dem zugeordneten Programm geöffnet.
''' </summary>
Public Class ucSimpeRtfOrDocXViewerDummyViewer
    Inherits UserControl

    Private lblInfo As New Label With {.Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleCenter,
        .Text = _T("Für dieses Dokument gibt es keine Vorschau. Mit ""Öffnen"" wird es im zugeordneten Programm angezeigt.")}
    Private WithEvents btnOpen As New Button With {.Dock = DockStyle.Bottom, .Text = _T("Öffnen"), .Enabled = False}

    Private marrData As Byte()

    Public Sub New()
        Controls.Add(lblInfo)
        Controls.Add(btnOpen)
    End Sub

    Public Property Data As Byte()
        Get
            Return marrData
        End Get
        Set(value As Byte())
            marrData = value
            btnOpen.Enabled = value IsNot Nothing AndAlso value.Length > 0
        End Set
    End Property

    Private Sub btnOpen_Click(sender As Object, e As EventArgs) Handles btnOpen.Click
        ' A DOCX is a zip archive and starts with "PK"; everything else is shown as RTF.
        Dim strFile As String = mdTemporaryFiles.GetTemporaryFileName(If(marrData.Length > 1 AndAlso marrData(0) = AscW("P"c) AndAlso marrData(1) = AscW("K"c), "docx", "rtf")).BuildUp()
        IO.File.WriteAllBytes(strFile, marrData)
        Process.Start(strFile)
    End Sub

    ''' <summary>
    ''' Druckt die RTF- oder DOCX-Datei über das eingebettete Word auf dem Drucker "Drucker: Name";
    ''' lFirstPages begrenzt die Seiten wie beim Word-Druck (-1 = alle).
    ''' </summary>
    Public Shared Sub Print(strFileName As String, strPrinter As String, lFirstPages As Integer)
        Using oWordHost As New WordHostingAppFrame
            oWordHost.CreateControl()
            oWordHost.LoadDocument(strFileName, True)
            Dim prtd As New PrintDocument()
            clActiveReport.SetPrinter(prtd, strPrinter)
            oWordHost.Print(prtd.PrinterSettings.PrinterName, prtd.PrinterSettings.Duplex <> Duplex.Default, prtd.DefaultPageSettings.Color, lFirstPages)
        End Using
    End Sub
End Class
