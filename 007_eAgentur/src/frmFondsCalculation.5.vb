' Adds per-row action buttons to two data grids on the fund calculation form and handles the
' campaign button and a resize of the selector group. In gridReceipt, each row is bound to either
' a clReceipt or a clEventReference, and the open and delete actions branch on that type. Deleting
' asks for confirmation and may hand the document number back to its clReceiptCounter. If the
' number is reused, the matching selected calculation item is updated before the record is deleted
' and its grid row removed. In gridEvents, the linked files are opened, with a choice to open only
' the first five when more than five are linked.
Imports System.IO
Imports System.Windows.Forms.VisualStyles.VisualStyleElement
Imports System.Windows.Forms.VisualStyles.VisualStyleElement.ToolBar
Imports eAgentur.Fonds.Provision
Imports Microsoft.Data.SqlClient

Partial Public Class frmFondsCalculation
    Inherits eAgentur.frmDataPaneForm


    ''' <summary>
    ''' Runs for the AddIndividualColumns event, but only the call with bBefore False adds anything,
    ''' so the open and delete buttons are added in that pass.
    ''' </summary>
    Private Sub gridReceipt_AddIndividualColumns(sender As eAgentur.ucDataGridView, bBefore As Boolean) Handles gridReceipt.AddIndividualColumns
        If Not bBefore Then
            ' Click handler for the open button. A clReceipt is written from its blob to a
            ' temporary file and passed to ShellExecute, while an event reference opens its
            ' event's files.
            Dim oBtnView As ucDataGridView.clButtonColumn = CType(gridReceipt.AddColumn("Beleg öffnen", "ViewData", Nothing,
                    Sub(oRow As DataGridViewRow)
                        If TypeOf oRow.DataBoundItem Is clReceipt Then
                            Dim oReceipt As clReceipt = CType(oRow.DataBoundItem, clReceipt)
                            Using oFile As mdTools.clTemporaryFile = oReceipt.GetTemporaryFileFromBlob(False)
                                ' AutoDelete is cleared before ShellExecute and before the Using
                                ' block disposes oFile, because the external program reads the
                                ' file after this handler returns.
                                oFile.AutoDelete = False
                                mdTools.ShellExecute("OPEN", oFile.Path, Nothing)
                            End Using

                        ElseIf TypeOf oRow.DataBoundItem Is clEventReference Then
                            Dim oEvent As clEventReference = CType(oRow.DataBoundItem, clEventReference)
                            oEvent.Event.OpenFiles(False)

                        Else
                            ShowInfo(_T("Aktion nicht möglich", Nothing),
                                     _T("Der Beleg ist von einem unbekannten Datentyp.", Nothing), Nothing, Nothing, Nothing)
                        End If
                    End Sub, "pdf,16", "", 0, ""),
                                               ucDataGridView.clButtonColumn)
            ' A receipt is enabled when it has blob content or a file name. Any other bound item
            ' is cast to clEventReference and needs FileCount above zero. A missing row disables
            ' the button.
            oBtnView.Enabled = Function(oRow As DataGridViewRow) As Boolean
                                   If oRow Is Nothing Then Return False
                                   If TypeOf oRow.DataBoundItem Is clReceipt Then
                                       Dim oReceipt As clReceipt = CType(oRow.DataBoundItem, clReceipt)
                                       Return Not oReceipt.BLOB.Empty OrElse Not String.IsNullOrEmpty(oReceipt.Datei)
                                   Else
                                       Dim oER As clEventReference = CType(oRow.DataBoundItem, clEventReference)
                                       Return oER.Event.FileCount > 0
                                   End If
                               End Function


            ' Delete handler. It first collects the document number, type, date, transaction id
            ' and deletable row object from either source type into shared locals, so one
            ' confirmation and counter path serves both.
            Dim oBtnDelete As ucDataGridView.clButtonColumn = CType(gridReceipt.AddColumn("Beleg löschen", "DeleteData", Nothing,
                    Sub(oRow As DataGridViewRow)
                        Dim sBelegNo As String = String.Empty
                        ' sTyp and iTransaction stay 0 when the source gives no value, for example
                        ' an event file without DocumentType or an event whose source table is not
                        ' "6A".
                        Dim sTyp As Integer
                        Dim dtBelegDatum As Date
                        Dim iTransaction As Integer
                        Dim oRowObject As clRowObjectsBase = Nothing
                        If TypeOf oRow.DataBoundItem Is clReceipt Then
                            Dim oReceipt As clReceipt = CType(oRow.DataBoundItem, clReceipt)
                            sBelegNo = oReceipt.DocumentNumber
                            sTyp = oReceipt.Typ
                            dtBelegDatum = oReceipt.DocumentDate.GetValueOrDefault
                            oRowObject = oReceipt
                            iTransaction = oReceipt.Transaction

                        ElseIf TypeOf oRow.DataBoundItem Is clEventReference Then
                            Dim oER As clEventReference = CType(oRow.DataBoundItem, clEventReference)
                            If oER.CountFiles > 0 Then
                                ' The document number, and its type if present, come from the
                                ' first of the event's files that carries a DocumentNr.
                                Dim oBelegFile As clFile = oER.Event.Files.Where(Function(oFile) IsNotEmpty(oFile.DocumentNr)).First
                                sBelegNo = oBelegFile.DocumentNr
                                If oBelegFile.DocumentType.HasValue Then
                                    sTyp = oBelegFile.DocumentType.Value
                                End If
                                dtBelegDatum = oER.Event.DateBegin.GetValueOrDefault
                                ' The transaction id is read only for events from source table
                                ' "6A", from field "6A800" of the queried source row. For other
                                ' events iTransaction stays 0, so the later search matches only a
                                ' calculation item whose TransaktionsID is 0.
                                If oER.Event.SourceTable = "6A" Then
                                    Dim oRowData As clRowData = DataBlock.QueryRow(oER.Event.Source, False)
                                    iTransaction = oRowData.FieldData("6A800", Nothing).ValueInteger
                                End If
                            Else
                                ' An event reference without files has no document number to
                                ' return, so after a Yes/No prompt (Yes is coded 1000) it is
                                ' deleted directly and the handler ends without involving the
                                ' receipt counter.
                                If ShowInfo(_T("Invalide Daten", Nothing),
                                            _T("Soll der Belegdatensatz, zu dem keine Datei verknüpft ist gelöscht werden ?", Nothing),
                                            Nothing, Nothing,
                                            {_T("Ja", Nothing) & "|1000", _T("Nein", Nothing) & "|2000"}) = 1000 Then
                                    oER.Delete()
                                    Try
                                        ' The row is removed through Invoke on the grid's thread.
                                        ' Any exception from the removal is caught and ignored, so
                                        ' the deletion above stands either way.
                                        gridReceipt.Invoke(Sub()
                                                               gridReceipt.Rows.Remove(oRow)
                                                           End Sub)
                                    Catch ex As Exception

                                    End Try
                                End If
                                Exit Sub
                            End If
                            oRowObject = oER

                        Else
                            ShowInfo(_T("Aktion nicht möglich", Nothing),
                                     _T("Der Beleg ist von einem unbekannten Datentyp.", Nothing), Nothing, Nothing, Nothing)
                            Exit Sub
                        End If
                        ' The buttons here are given without codes. This handler compares the
                        ' result against 1000, 2000 and 3000 in list order, so "Beleg löschen" is
                        ' 1000.
                        Dim iRet As Integer = ShowInfo(_T("Beleg löschen", Nothing),
                                     _TF("Möchten Sie den Beleg {0} löschen?", sBelegNo),
                                     _T("Die Löschung kann nicht rückgängig gemacht werden.", Nothing),
                                     Nothing,
                                     {_T("Beleg löschen", Nothing),
                                         _T("Abbruch", Nothing)})
                        If iRet = 1000 Then
                            ' The counter is built for the receipt's type and date. The reuse
                            ' prompt appears only when PrepareDecrementCounter accepts sBelegNo.
                            ' Otherwise the record is deleted without asking, and the counter
                            ' stays as it is.
                            Dim oReceiptCounter As New clReceiptCounter(DataBlock, sTyp, dtBelegDatum)
                            If oReceiptCounter.PrepareDecrementCounter(sBelegNo) Then
                                Select Case ShowInfo(_T("Beleg löschen", Nothing), _TF("Möchten Sie die Belegnummer {0} nochmals verwenden?", sBelegNo),
                                                    _T("Die Belegnummer wird für den nächsten Beleg wiederverwendet, zusätzlich wird die Belegnummer aus den betreffenden Buchungen und Werten gelöscht.", Nothing),
                                                    Nothing,
                                                    {_T("Belegnummer nochmals verwenden", Nothing),
                                                    _T("Belegnummer überspringen", Nothing),
                                                    _T("Abbruch", Nothing)})
                                    ' Reuse: Save persists the prepared counter change. Then only
                                    ' the rows currently selected in gridCalcItems are searched
                                    ' for the item whose TransaktionsID equals iTransaction, and
                                    ' SetDocumentNumber is called for it with the number and an
                                    ' empty string.
                                    Case 1000 'Weiterverwenden
                                        oReceiptCounter.Save()
                                        Dim oCalcItem As clFondsCalcItem = gridCalcItems.SelectedRows.Cast(Of Object).
                                                    Where(Function(r) DirectCast(CType(r, DataGridViewRow).DataBoundItem, clFondsCalcItem).TransaktionsID = iTransaction).
                                                    Select(Function(r) CType(CType(r, DataGridViewRow).DataBoundItem, clFondsCalcItem)).
                                                    FirstOrDefault
                                        If oCalcItem IsNot Nothing Then
                                            SetDocumentNumber(oCalcItem, sBelegNo, String.Empty)
                                        End If
                                    ' Skip: the counter is not saved and execution falls through
                                    ' to the deletion below.
                                    Case 2000 'überspringen

                                    ' Abort returns before anything is deleted, so the record and
                                    ' grid row remain.
                                    Case 3000

                                        Exit Sub
                                End Select
                            End If


                            ' Reached after a reuse or skip choice, and also when the counter
                            ' could not be prepared. Delete receives DataBlock here, unlike the
                            ' parameterless call in the no-file branch.
                            oRowObject.Delete(DataBlock)
                            Try
                                gridReceipt.Invoke(Sub()
                                                       gridReceipt.Rows.Remove(oRow)
                                                   End Sub)
                            Catch ex As Exception

                            End Try
                        End If
                    End Sub, "delete,16", "", 1, ""),
                                               ucDataGridView.clButtonColumn)
            ' Always enabled, since the handler itself reports unknown item types.
            oBtnDelete.Enabled = Function(oRow) True

        End If
    End Sub

    ''' <summary>
    ''' Same two-pass pattern for the events grid: one button opens linked files, and a contract
    ''' number column follows it.
    ''' </summary>
    Private Sub gridEvents_AddIndividualColumns(sender As ucDataGridView, bBefore As Boolean) Handles gridEvents.AddIndividualColumns
        If Not bBefore Then
            Dim oBtnView As ucDataGridView.clButtonColumn = CType(gridEvents.AddColumn(_T("Dateien öffnen", Nothing), "ViewData", Nothing,
                                         Sub(oRow As DataGridViewRow)
                                             If TypeOf oRow.DataBoundItem Is clEventReference Then
                                                 Dim oER As clEventReference = CType(oRow.DataBoundItem, clEventReference)
                                                 ' Event references in status enPreparedForAdding, or
                                                 ' without an Event, open nothing.
                                                 If oER.Row.Status <> clRowData.enRowStatus.enPreparedForAdding Then
                                                     If oER.Event IsNot Nothing Then
                                                         ' When more than five files are linked, the user
                                                         ' chooses. For example, with 8 files, "Ja Alle"
                                                         ' opens every file through OpenFiles. The second
                                                         ' option opens the five non-obsolete files with a
                                                         ' non-empty File that have the lowest Key. Abort
                                                         ' opens nothing.
                                                         If (oER.Event.FileCount > 0 AndAlso oER.Event.FileWithFilesCount > 5) Then
                                                             'mehr als 5 dateien
                                                             Select Case ShowInfo(_T("Mehrere Dokumente verknüpft", Nothing), _T("Zu diesem Ereignis sind mehr als 5 Dokumente verknüpft. Sollen alle Dokumente oder nur die ersten 5 geöffnet werden?", Nothing), Nothing, Nothing, {_T("Ja Alle", Nothing), _T("Nur die ersten 5 Dokumente", Nothing), _T("Abbruch", Nothing)})
                                                                 Case 1000
                                                                     oER.Event.OpenFiles(False)
                                                                     Exit Sub
                                                                 Case 2000
                                                                     oER.Event.Files.
                                                                         Where(Function(oFile) IsNotEmpty(oFile.File) AndAlso Not oFile.Obsolete).
                                                                         OrderBy(Function(oFile) oFile.Key).
                                                                         Take(5).ToList.ForEach(Sub(oFIle)
                                                                                                    oFIle.OpenFile()
                                                                                                End Sub)
                                                             End Select

                                                         Else
                                                             ' Five or fewer linked files are opened together
                                                             ' without a prompt.
                                                             If oER.Event.FileCount > 0 Then
                                                                 oER.Event.OpenFiles(False)
                                                             End If

                                                         End If
                                                     End If
                                                 End If
                                             ElseIf TypeOf oRow.DataBoundItem Is clEvent Then
                                                 ' A plain clEvent has a single file name, which is
                                                 ' opened after passing through FixPath.
                                                 Dim oEvent As clEvent = CType(oRow.DataBoundItem, clEvent)
                                                 If IsNotEmpty(oEvent.Filename) Then
                                                     ShowFile(FixPath(oEvent.Filename))
                                                 End If
                                             Else
                                                 ShowInfo(_T("Aktion nicht möglich", Nothing),
                                                          _T("Das Ereignis ist von einem unbekannten Datentyp.", Nothing), Nothing, Nothing, Nothing)
                                             End If
                                         End Sub, "vorwaerts,16", "", 1, ""),
                                                       ucDataGridView.clButtonColumn)
            ' For event references this counts only non-obsolete files with a non-empty File, the
            ' same filter as the "first five" choice, and an event reference without an Event is
            ' disabled. Any other item is treated as a clEvent and needs a file name.
            oBtnView.Enabled = Function(oRow As DataGridViewRow) As Boolean
                                   If TypeOf oRow.DataBoundItem Is clEventReference Then
                                       Dim iCount As Integer
                                       If CType(oRow.DataBoundItem, clEventReference).Event Is Nothing Then
                                           iCount = 0
                                       Else
                                           iCount = CType(oRow.DataBoundItem, clEventReference).Event.Files.Where(Function(oFile) IsNotEmpty(oFile.File) AndAlso Not oFile.Obsolete).Count
                                       End If
                                       Return iCount > 0
                                   Else
                                       Return IsNotEmpty(CType(oRow.DataBoundItem, clEvent).Filename)
                                   End If
                               End Function
            ' Added in the same bBefore False pass as the button, with the contract number taken
            ' from the item's TargetID.
            gridEvents.AddColumn(_T("Vertrags-Nr", Nothing), "VertragsNr", "TargetID", GetType(System.String), "", "", 2, "")
        End If
    End Sub

    ''' <summary>
    ''' Opens the campaign frame for the selected calculation item. The fee settlement mode and a
    ''' missing transaction id are refused with a message before any campaign is looked up or
    ''' created.
    ''' </summary>
    Private Sub btStartCampaign_Click(sender As Object, e As EventArgs) Handles btStartCampaign.Click
        Dim oRow As DataGridViewRow = gridCalcItems.SelectedRow
        If TypeOf oRow.DataBoundItem Is clFondsCalcItem Then
            Dim oItem As clFondsCalcItem = CType(oRow.DataBoundItem, clFondsCalcItem)
            If oItem.Modus = mdFondsCalc.enGewinnMode.enFondsGebuehren Then

                ShowInfo(_T("Falscher Berechnungsmodus", Nothing),
                                     _T("Für den Modus Gebührenabrechnung kann keine Kampagne erstellt/ gestartet werden.", Nothing),
                                     _T("Der Belegdruck ist weiterhin über den Button Belege verfügbar.", Nothing), Nothing, Nothing)
                Exit Sub
            ElseIf Not oItem.TransaktionsID.HasValue Then
                ShowInfo(_T("Keine Transaktionsnummer", Nothing),
                                     _T("Es ist keine Transaktonsnummer gesetzt.", Nothing),
                                     _T("Ohne Transaktionsnummer kann keine Kampagne gestartet werden.", Nothing), Nothing, Nothing)
                Exit Sub
            End If

            ' GetOrCreateCampaign may return Nothing, in which case no frame is shown. Otherwise
            ' the frame is fetched with True, the campaign is selected in its explorer, and tab 1
            ' of the active pane is shown through a second GetInstance call with False.
            Dim oCampaign As clCampaign = oItem.GetOrCreateCampaign(Me)
            If oCampaign IsNot Nothing Then
                With frmFrameCampaign.GetInstance(DataBlock, True)
                    .DataExplorer.SelectItem(oCampaign.Identifier, False)
                    frmFrameCampaign.GetInstance(DataBlock, False).DataExplorer.ActiveTab.ActiveDataPane.ShowTab(1)
                End With
            End If
        End If

    End Sub


    Private Sub groupSelector_Resize(sender As Object, e As EventArgs) Handles groupSelector.Resize
        ' The width change runs through clDeferredAction with a delay value of 100. The grid keeps
        ' its left offset as a margin on both sides; for example, a group 600 wide with the grid
        ' at Left 8 gives a width of 584.
        Dim oDefer As New mdTools.clDeferredAction(Me, 100, Sub() gridCalcItems.Width = groupSelector.Width - gridCalcItems.Left * 2)
    End Sub

End Class
