''' <summary>
''' Seitenansicht eines Ausdrucks; die Seite wird in voller Fenstergröße gezeigt.
''' </summary>
Public Class frmPrintPreviewDialog
    Inherits System.Windows.Forms.PrintPreviewDialog

    Public Sub New()
        Me.WindowState = FormWindowState.Maximized
        Me.UseAntiAlias = True
        Me.Text = _T("Seitenansicht", Nothing)
    End Sub

End Class
