''' <summary>
''' Zeigt eine Datei aus einem Datenfeld (clBLOB: Bytes, Dateiendung als MimeType) an. Die Datenmaske füllt BLOB
''' aus den Feldern "get"/"blob" des Tags oder, mit TableID und DMSTyp, aus der zugehörigen Archivdatei, und
''' liest MimeType und Bytes beim Speichern zurück. Über das Kontextmenü lädt, speichert oder entfernt der
''' Benutzer die Datei.
''' </summary>
Public Class ucBlobControl

    Private WithEvents moBLOB As New clBLOB

    ''' <summary>Tabelle, deren aktuelle Zeile die Archivdatei bestimmt.</summary>
    Public Property TableID As String

    ''' <summary>DMS-Typ der Archivdatei, die angezeigt wird.</summary>
    Public Property DMSTyp As String

    <System.ComponentModel.Browsable(False)>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property BLOB As clBLOB
        Get
            Return moBLOB
        End Get
    End Property

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub moBLOB_DataChanged() Handles moBLOB.DataChanged
        Me.InvokeIfRequired(Sub()
                                If moBLOB.Empty Then
                                    FileViewer.Clear()
                                Else
                                    FileViewer.LoadFile("blob." & moBLOB.MimeType, moBLOB.BinaryData, Drawing2D.SmoothingMode.AntiAlias)
                                End If
                                mnuSave.Enabled = Not moBLOB.Empty
                                mnuClear.Enabled = Not moBLOB.Empty
                            End Sub)
    End Sub

    Private Sub mnuLoad_Click(sender As Object, e As EventArgs) Handles mnuLoad.Click
        Using dlg As New OpenFileDialog
            If dlg.ShowDialog(Me) = DialogResult.OK Then moBLOB.LoadFile(dlg.FileName)
        End Using
    End Sub

    Private Sub mnuSave_Click(sender As Object, e As EventArgs) Handles mnuSave.Click
        Using dlg As New SaveFileDialog
            dlg.DefaultExt = moBLOB.MimeType
            dlg.Filter = If(String.IsNullOrEmpty(moBLOB.MimeType), "*.*|*.*", "*." & moBLOB.MimeType & "|*." & moBLOB.MimeType)
            If dlg.ShowDialog(Me) = DialogResult.OK Then moBLOB.SaveFile(dlg.FileName)
        End Using
    End Sub

    Private Sub mnuClear_Click(sender As Object, e As EventArgs) Handles mnuClear.Click
        moBLOB.Clear()
    End Sub

End Class
