' Runs the configuration-management form's command buttons, a checkbox, a deletion of two
' field-map fields and the asynchronous apply of checked configuration elements. The progress-bar
' handlers share one pattern: disable the run button, start progress, delegate to a helper, and
' reset the progress controls in Finally unless bClosed is set. ApplyChangesAsync confirms when
' database elements are not OK, applies the checked elements, asks per new product how to handle
' the web server, retries unfound file sequences through the CMS list, and collects the remaining
' problems into ApplyErrors. Those errors are raised as one script exception, so showing them and
' rolling back share the Catch path.
Imports System.IO
Imports eAgentur.Net.Tools
Imports eAgentur.Scripting
Imports mimevel.Git
Imports mimevel.ScriptEngine

Partial Public Class frmConfigurationManagement
    Inherits frmManagedForm

#Region " Commandbuttons"

    ''' <summary>
    ''' Pulls Git hashes into DataBlock with live progress. Any exception goes to
    ''' SilentlyIgnoreException, so a failed pull produces no error dialog from this handler.
    ''' </summary>
    Private Sub btnPullRepo_Click(sender As Object, e As EventArgs) Handles btnPullRepo.Click

        Try
            ' Control changes go through Invoke so they run on the UI thread.
            ProgressBar.Invoke(Sub()
                                   ProgressBar.cmdRun.Enabled = False
                               End Sub)
            ProgressBar.Progress.Start()

            ImportGitHashes(DataBlock, ProgressBar.Progress, True)

        Catch ex As Exception
            SilentlyIgnoreException(ex)
        Finally
            ' Once the form is closed, the progress controls are no longer touched. Otherwise
            ' progress resets to 1 and the status text clears, while the run button stays
            ' disabled.
            If (Not bClosed) Then
                ProgressBar.Invoke(Sub()
                                       ProgressBar.Progress.Reset(1)
                                       ProgressBar.cmdRun.Enabled = False
                                       ProgressBar.lblStatus.Text = ""
                                   End Sub)
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Same progress pattern as the pull button, but it recomputes the configuration element
    ''' records through UpdateConfigElementRecords.
    ''' </summary>
    Private Sub btnRecalcHashes_Click(sender As Object, e As EventArgs) Handles btnRecalcHashes.Click

        Try
            ProgressBar.Invoke(Sub()
                                   ProgressBar.cmdRun.Enabled = False
                               End Sub)
            ProgressBar.Progress.Start()

            UpdateConfigElementRecords(DataBlock, ProgressBar.Progress)

        Catch ex As Exception
            SilentlyIgnoreException(ex)
        Finally
            If (Not bClosed) Then
                ProgressBar.Invoke(Sub()
                                       ProgressBar.Progress.Reset(1)
                                       ProgressBar.cmdRun.Enabled = False
                                       ProgressBar.lblStatus.Text = ""
                                   End Sub)
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Runs the config-management patches, then compares the version shown in the text box with the
    ''' stored PatchVersionConfigManagement. If they are equal, no patch ran, so the button is
    ''' disabled. If they differ, the new version is shown and the log handler is re-run.
    ''' </summary>
    Private Sub btnUpdateConfigManagement_Click(sender As Object, e As EventArgs) Handles btnUpdateConfigManagement.Click

        Dim patchFactory As New clDBPatches(DataBlock.GetDataEngine())
        patchFactory.RunConfigManagementPatches(False)
        If txtConfigManagementVersion.Text.Equals(mdGlobals.Settings.DBProps.PatchVersionConfigManagement.Value) Then
            ShowInfo(_T("Keine Datenänderungen"), _T("Es sind keine Updates durchgeführt worden, das Konfigurationsmanagement ist auf dem neuesten Stand."))
            btnUpdateConfigManagement.Enabled = False
        Else
            txtConfigManagementVersion.Text = mdGlobals.Settings.DBProps.PatchVersionConfigManagement.Value
            btLog_Click(sender, e)
        End If
    End Sub

#End Region

#Region "Checkboxes"

    ''' <summary>
    ''' Rebuilds the change list whenever the checkbox flips, so the list reflects the new state at
    ''' once.
    ''' </summary>
    Private Sub chkShowRenames_CheckedChanged(sender As Object, e As EventArgs) Handles chkShowRenames.CheckedChanged
        btGetChanges_Click(sender, e)
    End Sub

#End Region

    Private Sub btnDeleteBE_PaymentAccountLockFields_Click(sender As Object, e As EventArgs) Handles btnDeleteBE_PaymentAccountLockFields.Click
        Dim fieldMessage As String = String.Empty
        Dim lockPerson = "50812"
        Dim lockAddress = "50804"
        ' The message names whichever of the two keys exist in FieldMap. With neither key,
        ' fieldMessage stays empty and the method does nothing.
        If FieldMap.ContainsKey(lockPerson) AndAlso FieldMap.ContainsKey(lockAddress) Then
            fieldMessage = _TF("Sollen die Felder {0} und {1} wirklich gelöscht werden?", FieldMap.Item(lockPerson).RealFieldName, FieldMap.Item(lockAddress).RealFieldName)
        ElseIf FieldMap.ContainsKey(lockPerson) Then
            fieldMessage = _TF("Soll das Feld {0} wirklich gelöscht werden?", FieldMap.Item(lockPerson).RealFieldName)
        ElseIf FieldMap.ContainsKey(lockAddress) Then
            fieldMessage = _TF("Soll das Feld {0} wirklich gelöscht werden?", FieldMap.Item(lockAddress).RealFieldName)
        End If
        If IsNotEmpty(fieldMessage) Then
            Dim result = ShowInfo(_T("Deprecated BE Felder Löschen"), fieldMessage, Nothing, Nothing, _T("Ja"), _T("Abbrechen"))
            ' 1000 is treated as the Ja answer. Each existing field is deleted in its own
            ' BeginAlterTables scope, which Using disposes.
            If result = 1000 Then
                If FieldMap.ContainsKey(lockPerson) Then
                    Using transaction = DataBlock.GetDataEngine().BeginAlterTables()
                        transaction.DeleteFieldMapField(lockPerson)
                    End Using
                End If
                If FieldMap.ContainsKey(lockAddress) Then
                    Using transaction = DataBlock.GetDataEngine().BeginAlterTables()
                        transaction.DeleteFieldMapField(lockAddress)
                    End Using
                End If
            End If
        End If
    End Sub

#Region "Form events"

    Protected Overrides Sub ScaleCore(ByVal x As Single, ByVal y As Single)
        MyBase.ScaleCore(x, y)
    End Sub

    Protected Overrides Sub SetBoundsCore(x As Integer, y As Integer, width As Integer, height As Integer, specified As BoundsSpecified)
        MyBase.SetBoundsCore(x, y, width, height, specified)
    End Sub

    Protected Overrides Sub OnResize(e As EventArgs)
        MyBase.OnResize(e)

    End Sub

#End Region

    Public Async Function ApplyChangesAsync() As Task
        ' Counts grid elements whose Status is not "OK", reading them on the UI thread. If any
        ' exist, every answer except 1000 (Ja) leaves before anything is applied.
        If MakeInt(Invoke(Function() listDataBaseElements.Where(Function(oElement) oElement.Status <> "OK").Count())) > 0 Then
            If ShowInfo(_T("Veränderte Datenbankkonfiguration"), _T("Es sind geänderte Felder in der Datenbank, sind Sie sicher, das Sie die Änderungen anwenden wollen?"), Nothing, Nothing, _T("Ja") & "|1000", _T("Nein") & "|2000") <> 1000 Then
                Exit Function
            End If
        End If

        ' Created up front so Finally can read Changes and RefreshLocalHash even when the apply
        ' throws.
        Dim oResult As New clConfigurationManagementApplyResult

        Try
            ' The checked elements are read on the UI thread. The callback updates one grid row
            ' per reported change through Invoke. The last argument is Nothing here, while the
            ' retry below passes its list of file sequences.
            oResult = Await mdConfigurationManagement.ApplyChangesAsync(DataBlock, Invoke(Function() CheckedElements()), oGit, ProgressBar.Progress, Sub(change) Invoke(Sub() UpdateConfigElementGridRow(CurrentGrid(), change)), Nothing)

            txtLastCommit.Text = Settings.DBProps.ConfigurationHead.Value

            Try
                For Each oNewProductIdentifier In oResult.NewProductsForWebServer

                    Dim title As String = _T("Produkt auch am Webserver anlegen?")
                    Dim body As String = _TF("Soll das Produkt {0} auch am Webserver angelegt werden", oNewProductIdentifier.Owner)
                    Dim expanded As String = Nothing

                    ' The five options answer 1000 through 5000 in order, matching the branches
                    ' below.
                    Dim options As String() = New String() {_T("Ja, auch am Webserver anlegen"), _T("Ja, auch am Webserver anlegen (Entscheidung für alle neuen Produkte merken)"), _T("Nein, nur lokal anlegen - trotzdem synchronisieren (Bei zweitem Standort)"), _T("Nein, nur lokal anlegen - es ist keine Synchronisierung des Produkts nötig"), _T("Nein, nur lokal anlegen und Synchronisierungsstand wie im Git lassen")}
                    Dim result = -1
                    ' A checked AddOnWebserver acts as a remembered answer. The dialog is skipped
                    ' and the answer is treated as 1000.
                    If (AddOnWebserver.Checked) Then
                        result = 1000
                    Else
                        result = mdTools.ShowInfo(Me, title, body, expanded, Nothing, options, TaskDialog.TaskDialogIcon.Information, False, -1, -1)
                    End If

                    ' Answer 2000 checks the box, so every later product in this loop takes the
                    ' 1000 path without a prompt.
                    If result = 2000 Then
                        Invoke(Sub()
                                   AddOnWebserver.Checked = True
                               End Sub)
                    End If

                    If result = 1000 OrElse result = 2000 Then
                        Try
                            Invoke(Sub()
                                       CreateProductOnWebServer(DataBlock, oNewProductIdentifier.Owner)
                                   End Sub)
                        Catch ex As Exception
                            ShowError(ex, _TF("Anlage des Produkts {0} am Webserver ist fehlgeschlagen.", oNewProductIdentifier.Owner), True)
                        End Try
                    ElseIf result = 3000 Then
                        'Feld "21848" in PR "Nur Lokal"
                        Dim oRow = DataBlock.QueryRow(New clRowIdentifier(oNewProductIdentifier.Owner, oNewProductIdentifier.Owner, xtbl.PR.Table), False)
                        ' Answer 3000 writes False into field "21848" of the product's PR row, and
                        ' answer 4000 writes True. Both save the row right away.
                        oRow.SetFieldData("21848", False)
                        oRow.Save(DataBlock)
                    ElseIf result = 4000 Then
                        'kein Sync am zweiten Standort
                        Dim oRow = DataBlock.QueryRow(New clRowIdentifier(oNewProductIdentifier.Owner, oNewProductIdentifier.Owner, xtbl.PR.Table), False)
                        oRow.SetFieldData("21848", True)
                        oRow.Save(DataBlock)
                    ElseIf result = 5000 Then
                        ' Answer 5000 leaves the loop, so this product and all remaining ones get
                        ' no further prompt or change.
                        Exit For
                    End If
                Next
            Catch ex As Exception
                ShowError(ex, _T("Fehler bei der Abfrage ob das Produkt auch am Webserver angelegt werden soll."), True)
            Finally
                ' Unchecked in Finally, so the remembered decision lasts only for this apply run.
                Invoke(Sub()
                           AddOnWebserver.Checked = False
                       End Sub)
            End Try

            Try
                If oResult.UnfoundFileSequences.Count > 0 Then
                    ' The detail text lists all affected sequences. Only answer 1000 starts the
                    ' CMS lookup.
                    If ShowInfo(_T("Dateidatensätze ohne Dateispeicherung angewendet"), _T("Es wurden Dateireferenzen gespeichert, ohne die reale Datei zu speichern. Soll versucht werden, diese in der CMS Liste zu finden und zu speichern ?"), _TF("Betroffene Filesequenzen: " & vbCrLf & "{0}", String.Join(", ", oResult.UnfoundFileSequences.ToArray)),
                    Nothing, _T("Ja"), _T("Nein")) = 1000 Then
                        Dim findCMS As New List(Of clConfigurationElement)
                        Dim unfoundFiles As New List(Of String)
                        For Each unfoundSequence In oResult.UnfoundFileSequences
                            ' Elements are matched by DataIdent equal to the sequence. Sequences
                            ' with no match are still passed on in unfoundFiles.
                            Dim found = listCMSElements.ToList.Find(Function(oElmnt) oElmnt.DataIdent = unfoundSequence)
                            If found IsNot Nothing Then
                                findCMS.Add(found)
                            End If
                            unfoundFiles.Add(unfoundSequence)

                        Next

                        ' Runs a second apply with the matched CMS elements and the full list of
                        ' sequences, reporting to the same grid callback.
                        Dim oHiddenResult = Await mdConfigurationManagement.ApplyChangesAsync(DataBlock, findCMS, oGit, ProgressBar.Progress, Sub(change) Invoke(Sub() UpdateConfigElementGridRow(CurrentGrid(), change)), unfoundFiles)
                        ' Removes every sequence passed to the retry, whether or not a CMS element
                        ' was found, so none of them is reported as an error below.
                        oResult.UnfoundFileSequences.RemoveAll(Function(seq) unfoundFiles.Contains(seq))
                    End If
                End If
            Catch ex As Exception
                ShowError(ex, _T("Fehler beim Speichern der echten Dateien zu File Datensätzen."), True)
            End Try

            ' Sequences still left, from a declined or failed retry, become apply errors.
            For Each sUnfoundSeq In oResult.UnfoundFileSequences
                oResult.ApplyErrors.Add(New mdScriptEngine.clErrorInformation("Dateidatensatz ohne Speicherung der echten Datei angewendet.", 0, 0, 0, sUnfoundSeq, ""))
            Next

            ' UnknownCMSTargets maps a table key to IDs. TableMap turns the key into a readable
            ' table name for each error.
            For Each oTargetCurrent In oResult.UnknownCMSTargets
                For Each sId In oTargetCurrent.Value
                    oResult.ApplyErrors.Add(New mdScriptEngine.clErrorInformation("CMS Eintrag/Einträge mit dem Ziel konnten nicht angewendet werden.", 0, 0, 0, String.Format("Tabelle: {0} (ID: {1})", TableMap(oTargetCurrent.Key).FriendlyName, sId), ""))
                Next
            Next

            If oResult.UnfoundFileDataRecords.Count > 0 Then
                For Each sFileElement In oResult.UnfoundFileDataRecords
                    oResult.ApplyErrors.Add(New mdScriptEngine.clErrorInformation("Dateidatensatz nicht gefunden.", 0, 0, 0, String.Format("Sequenz der Datei im Git: {0})", sFileElement), ""))
                Next
            End If

            If oResult.InvalidRowIds.Count > 0 Then
                ' Each entry's key names the Git element, and each inner pair's key is the invalid
                ' ID.
                For Each oInvalidRowId In oResult.InvalidRowIds
                    For Each sInvalidId In oInvalidRowId.Value
                        oResult.ApplyErrors.Add(New mdScriptEngine.clErrorInformation("Datensatz mit ungültiger ID.", 0, 0, 0, String.Format("Die ID ({0}) des Elements im Git {1} ist aktuell ungültig.", sInvalidId.Key, oInvalidRowId.Key), ""))
                    Next
                Next
            End If

            ' Throwing sends every collected error into Catch as one exception, where it is shown.
            ' The grid refresh below is then skipped.
            If oResult.ApplyErrors.Count > 0 Then
                Throw New mdScriptEngine.clScriptException(oResult.ApplyErrors.ToArray(), "Konfigurationsmanagement - Import von Daten")
            End If

            Invoke(Sub()
                       CurrentGrid().Refresh()
                       CurrentGrid().Filter = ""
                   End Sub)

        Catch ex As Exception
            ' Shows the inner exception when one exists, so a wrapped failure shows its cause
            ' rather than the wrapper.
            If ex.InnerException IsNot Nothing Then
                ShowError(ex.InnerException, Nothing, True)
            Else
                ShowError(ex, Nothing, True)
            End If
            ' Rolls back the execution layer's transaction after any failure in the apply or the
            ' error collection.
            DataBlock.ExecLayer.RollbackTrans()

        Finally
            ' Runs on success and on failure. A reload of changes starts when anything changed or
            ' the local hash must be refreshed.
            If (oResult.Changes > 0 OrElse oResult.RefreshLocalHash) Then
                btGetChanges.StartAsyncClick()
            End If
            ProgressBar.cmdRun.Enabled = False

            ' CommitTrans is called on every path through the method, including after the rollback
            ' in Catch.
            DataBlock.ExecLayer.CommitTrans()

            ' The grid filter is cleared here as well, so it is also empty after a failed apply.
            Invoke(Sub()
                       CurrentGrid().Filter = ""
                   End Sub)

        End Try
    End Function
End Class
