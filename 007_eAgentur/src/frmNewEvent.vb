''' <summary>
''' Neue Veranstaltung (Tabelle 7C): entweder über den üblichen Nummerndialog, oder mit dem
''' Assistenten als Kopie einer vorhandenen Veranstaltung unter neuer Nummer und neuem Datum.
''' </summary>
Public Class frmNewEvent

    Public Sub New(oDataBlock As clDataBlock)
        MyBase.New(oDataBlock, False)

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        Me.Initialized = True
    End Sub

    ''' <summary>True, wenn der Assistent gewählt wurde.</summary>
    Public ReadOnly Property Wizard As Boolean
        Get
            Return optWizard.Checked
        End Get
    End Property

    ''' <summary>True, wenn der Assistent die neue Veranstaltung gespeichert hat.</summary>
    Public Property WizardFlowOk As Boolean = False

    ''' <summary>Die vom Assistenten angelegte Veranstaltung.</summary>
    Public Property RowIdentifier As clRowIdentifier = Nothing

    Public Function ShowInputBox() As DialogResult
        SetTitle(_T("Neue Veranstaltung"))
        DataBlock.FillControlList(cboTemplate, New clTagHandler("list,7C"), Nothing)
        UpdateControls()
        Return ShowDialog(GetRunningMainForm())
    End Function

    Private Sub UpdateControls()
        cboTemplate.Enabled = optWizard.Checked
        dtpDate.Enabled = optWizard.Checked
    End Sub

    Private Sub opt_CheckedChanged(sender As Object, e As EventArgs) Handles optDefault.CheckedChanged, optWizard.CheckedChanged
        UpdateControls()
    End Sub

    ''' <summary>Der Assistent kopiert die Vorlage unter der nächsten Nummer, mit dem gewählten Datum.</summary>
    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        If optWizard.Checked Then
            If cboTemplate.SelectedId Is Nothing Then
                ShowInfo(_T("Neue Veranstaltung"), _T("Bitte wählen Sie eine Vorlage."))
                Return
            End If
            Try
                Dim oNewRow As clRowData = DataBlock.QueryRow(cboTemplate.SelectedId, False).CloneRowForAddNew(DataBlock)
                oNewRow.SetFieldData("7C801", dtpDate.Value.Date)
                oNewRow.Save(DataBlock)
                RowIdentifier = oNewRow.Identifier
                WizardFlowOk = True
            Catch ex As Exception
                ShowError(ex)
                Return
            End Try
        End If
        DialogResult = DialogResult.OK
    End Sub

End Class
