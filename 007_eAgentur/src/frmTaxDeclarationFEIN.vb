''' <summary>
''' FEIN tax declaration window built on frmTaxDeclaration with its own form keys and license task.
''' GetInstance returns one shared instance per type. The create-file handler checks for unsaved
''' changes and then transmits the generated declaration file. The import handler reads a chosen XML
''' file into the declaration format description for a year taken from the file name or entered by
''' the user.
''' </summary>
Public Class frmTaxDeclarationFEIN
    Inherits frmTaxDeclaration

    Public Sub New(DataBlock As clDataBlock)
        MyBase.New(DataBlock, "Main_TaxDeclarationFEIN", "FO_FEIN", "FEIN")

        Me.SetTitle(_T("FEIN Steuererklärung"))

        Me.CloseOnEscape = False

        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = Windows.Forms.AutoScaleMode.Font

        Me.Initialized = True

        Me.Init()
    End Sub

    Public Shared Function GetInstance(Optional DataBlock As clDataBlock = Nothing) As frmTaxDeclarationFEIN
        ' The DataBlock argument, even when Nothing, is passed on as the constructor argument
        ' array.
        Return CType(mdForm.GetSingletonFormInstance(GetType(frmTaxDeclarationFEIN), New Object() {DataBlock}, False), frmTaxDeclarationFEIN)
    End Function

    Public Overrides Function GetLicenseKey() As mdLicense.enLicenseTask
        Return mdLicense.enLicenseTask.StartDalmeRiaTaxDeclarationFEIN
    End Function

    Public Sub mnuTaxDeclarationCreateFile(sender As Object)
        Dim listForms As List(Of String) = New List(Of String) From {"FO_FEIN"}

        ' Accepted selections are a Q0 item whose recipient is "FO_FEIN", or any Q3 item.
        If (MakeText(DataExplorer.ActiveTab?.SelectedItem?.TableID) = "Q0" AndAlso listForms.Contains(Recipient)) OrElse
            MakeText(DataExplorer.ActiveTab?.SelectedItem?.TableID) = "Q3" Then
            ' Pending changes are handled before the file is built, so the file is generated from
            ' current data.
            frmFrameMeldungen.CheckDirty(New List(Of String) From {"FO_FEIN"}, Recipient, DataExplorer)

            frmFrameMeldungen.TransmitFile(clTaxDeclaration.CreateDatei(DataBlock, DataExplorer.ActiveTab?.SelectedItem, Recipient), DataBlock, DataExplorer, Me)
            ' Reselecting refreshes the explorer after transmission.
            DataExplorer.ReselectItem(True)


        Else
            ShowHint(_T("Bitte eine gedruckte Vormeldung der letzten Meldeperiode bzw. eine neu Meldung anlegen"))
        End If
    End Sub

    Public Overrides Sub mnuReportingAccessDataAPI(sender As Object)
        Dim dialog As New frmElsterKonfigurationDialog
        dialog.ShowDialog(mdForm.GetRunningMainForm)
    End Sub

    Public Sub mnuTaxDeclarationRefreshDataImportDeclaration(sender As Object)
        Dim TaxDeclaration As New clTaxDeclarationFEIN
        Dim dlg As New clCommonDialog()
        Dim filename As String = String.Empty

        If dlg.VBGetOpenFileName(filename, "", True, False, False, False, "XML (*.xml)|*.xml", 1, "", "", Nothing) Then
            Dim year As Integer = 0
            ' The year is taken from the four characters just before the last four, for example
            ' "FEIN2023.xml" (length 12) gives Substring(4, 4) = "2023".
            If filename.Length > 8 Then
                If IsNumeric(filename.Substring(filename.Length - 8, 4)) Then
                    year = MakeInt(filename.Substring(filename.Length - 8, 4))

                End If
            End If

            If year = 0 Then
                ' Falls back to asking the user when the name holds no numeric year.
                year = MakeInt(New clVBA(DataBlock, "frmTaxDeclaration:mnuImportDeclaration").ParamInputBox(2, _T("Bitte Jahr angeben"), ""))
            End If

            ' Years before 2020 are rejected, whether parsed from the name or entered.
            If year < 2020 OrElse filename.Length < 3 Then
                ShowError(_T("Zum Importieren eine gültige ericht-Datei im Generierungs-Ordner auswählen. " &
                          "Achtung, Namen wie BMF_USTVA_2023.xml schlagen bei werden nicht als Datei eines bestimmten Jahres erkannt."))
                Exit Sub
            End If

            ' The format description is processed for 1 January of the chosen year.
            TaxDeclaration.ProcessFormatDescription(DataBlock, New Date(year, 1, 1), filename)
        End If
    End Sub


End Class
