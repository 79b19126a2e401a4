' Applies configuration elements from a Git repository to the database inside one transaction,
' then settles the follow-up questions with the user. ApplyChangesAndEvaluateResultAsync opens the
' transaction and calls ApplyChangesAsync, which runs ApplyPackage for each element on a worker
' thread and gathers all outcomes into one shared clConfigurationManagementApplyResult. From that
' result it asks, for each new product, whether to create it on the web server. It then offers a
' second apply pass for file sequences that were saved without their file, and turns every
' remaining problem into an ApplyErrors entry. Any entry makes the method throw into its rollback
' branch.
Imports eAgentur.Net.Tools
Imports System.Threading.Tasks
Imports mimevel.common.Exceptions

Partial Public Module mdConfigurationManagement

    ''' <summary>
    ''' Applies the elements strictly in list order, all writing into the same result object.
    ''' colApplyFileSequences is passed unchanged to every package. oProgress is accepted but not
    ''' used here.
    ''' </summary>
    Friend Async Function ApplyChangesAsync(oDataBlock As clDataBlock, colConfigurationElements As List(Of clConfigurationElement), oGit As clGitlabApi, oProgress As clProgressCallback, Optional UpdateChangeUiElement As Action(Of clConfigurationElement) = Nothing, Optional colApplyFileSequences As List(Of String) = Nothing) As Task(Of clConfigurationManagementApplyResult)
        Dim oResult As clConfigurationManagementApplyResult

        ' The loop runs on a thread-pool thread, so UpdateChangeUiElement is invoked from that
        ' thread, once after each package.
        oResult = Await Task.Run(Function()

                                     Dim oApplyResult As New clConfigurationManagementApplyResult

                                     For Each oPackage In colConfigurationElements
                                         ApplyPackage(oDataBlock, oPackage, oGit, oApplyResult, colApplyFileSequences)
                                         If UpdateChangeUiElement IsNot Nothing Then
                                             UpdateChangeUiElement(oPackage)
                                         End If
                                     Next

                                     Return oApplyResult
                                 End Function)

        Return oResult
    End Function

    ''' <summary>
    ''' Spielt ein Konfigurationselement aus dem Repository ein: lädt seinen Stand (HashGit) aus dem
    ''' Repository, übernimmt ihn in die Datenbank und hält die Ergebnisse in oApplyResult fest.
    ''' Ein Element ohne Stand im Repository wird mit leerem XML übergeben (lokal löschen).
    ''' </summary>
    Private Sub ApplyPackage(oDataBlock As clDataBlock, oPackage As clConfigurationElement, oGit As clGitlabApi, oApplyResult As clConfigurationManagementApplyResult, colApplyFileSequences As List(Of String))
        Dim strConfigXML As String = ""
        ' File elements and elements without a Git hash keep the empty XML. Only other elements
        ' with a hash read their content from the repository.
        If mdTools.IsNotEmpty(oPackage.HashGit) AndAlso Not oPackage.IsFile Then
            ' The repository bytes are decoded as UTF-8, and line feeds are widened to CRLF before
            ' the XML is stored.
            strConfigXML = System.Text.Encoding.UTF8.GetString(oGit.GetFile(oPackage.HashGit)).Replace(ControlChars.Lf, ControlChars.CrLf)
        End If
        ' Each package gets its own bulk collector. Rows gathered during the save are written only
        ' by SaveApplyConfig, after the save has finished.
        Dim oBulkSave As New clRowObjectsBulk()
        ' The async save is blocked on with Wait, because this method runs synchronously inside
        ' the Task.Run loop. A Nothing file-sequence list is replaced by an empty one.
        SaveConfigXMLToDataBaseAsync(oDataBlock, oGit, strConfigXML, oBulkSave, oPackage, New mimevel.common.clTristateBoolean, oApplyResult,
                                     New List(Of String), New Dictionary(Of String, List(Of String)), If(colApplyFileSequences, New List(Of String)), Nothing).Wait()
        oBulkSave.SaveApplyConfig(oDataBlock)
    End Sub

    ''' <summary>
    ''' Every database change here, including the second file pass and the product flag updates,
    ''' runs between TryBeginTrans and the rollback or commit below.
    ''' </summary>
    Public Async Function ApplyChangesAndEvaluateResultAsync(oDataBlock As clDataBlock, listElements As List(Of clConfigurationElement), listCMSElements As List(Of clConfigurationElement), oGit As clGitlabApi, oProgress As clProgressCallback, bAddOnWebserver As Boolean, Optional UpdateChangeUiElement As Action(Of clConfigurationElement) = Nothing, Optional oForm As clFormWrapper = Nothing) As Task(Of clConfigurationManagementApplyResult)

        Dim oResult As New clConfigurationManagementApplyResult

        oDataBlock.ExecLayer.TryBeginTrans()

        Try
            oResult = Await ApplyChangesAsync(oDataBlock, listElements, oGit, oProgress, UpdateChangeUiElement)

            ' Failures in this product loop are reported and end the loop, but the apply itself
            ' continues with the file checks.
            Try
                ' 21848
                For Each oPR As clRowIdentifier In oResult.NewProductsForWebServer
                    ' "-1" matches none of the branches below, so a product whose dialog is not
                    ' confirmed with OK is left untouched.
                    Dim sAddOnWebserver As String = "-1"
                    ' With bAddOnWebserver set, no dialog is shown and every new product takes the
                    ' "1000" path.
                    If bAddOnWebserver Then
                        sAddOnWebserver = "1000"
                    Else
                        Dim colOptions As New List(Of KeyValuePair(Of String, String)) From
                            {
                                New KeyValuePair(Of String, String)("1000", _T("Ja, auch am Webserver anlegen", Nothing)),
                                New KeyValuePair(Of String, String)("2000", _T("Ja, auch am Webserver anlegen (Entscheidung für alle neuen Produkte merken)", Nothing)),
                                New KeyValuePair(Of String, String)("3000", _T("Nein, nur lokal anlegen - trotzdem synchronisieren (Bei zweitem Standort)", Nothing)),
                                New KeyValuePair(Of String, String)("4000", _T("Nein, nur lokal anlegen - es ist keine Synchronisierung des Produkts nötig", Nothing)),
                                New KeyValuePair(Of String, String)("5000", _T("Nein, nur lokal anlegen und Synchronisierungsstand wie im Git lassen", Nothing))
                                }

                        Dim oPart As New clUserInteraction.clPart("config_save_product_on_server") With {
                            .PartType = clUserInteraction.clPart.enInteractionPartType.SelectOptionWithOutCancel,
                            .Title = _T("Produkt auch am Webserver anlegen?", Nothing),
                            .Message = _TF("Soll das Produkt {0} auch am Webserver angelegt werden", oPR.Owner),
                            .Options = colOptions
                            }

                        Dim dlgResult = Await oProgress.ShowUserActionAsync(New clUserInteraction With {
                                                                                .Parts = {oPart}
                                                                                })

                        ' Only OK takes the chosen option. Any other dialog result keeps "-1".
                        If dlgResult = System.Windows.Forms.DialogResult.OK Then
                            sAddOnWebserver = oPart.Result
                        End If
                    End If

                    ' "1000" and "2000" are handled the same way for this product. A web-server
                    ' failure is shown, and the loop moves on to the next product.
                    If sAddOnWebserver = "1000" OrElse sAddOnWebserver = "2000" Then
                        Try
                            clProductCreateService.AddOnWebserver(oDataBlock, oForm, oPR.Owner, True)
                        Catch ex As System.Exception
                            ShowError(ex, _TF("Anlage des Produkts {0} am Webserver ist fehlgeschlagen.", oPR.Owner), True)
                        End Try
                    ElseIf sAddOnWebserver = "3000" Then
                        ' "3000" and "4000" differ only in the value written to field "21848" of
                        ' the product row before it is saved.
                        Dim oRow = oDataBlock.QueryRow(New clRowIdentifier(oPR.Owner, oPR.Owner, eAgentur.xtbl.PR.Table), False)
                        oRow.SetFieldData("21848", False, False)
                        oRow.Save(oDataBlock, Nothing, Nothing)
                    ElseIf sAddOnWebserver = "4000" Then
                        Dim oRow = oDataBlock.QueryRow(New clRowIdentifier(oPR.Owner, oPR.Owner, eAgentur.xtbl.PR.Table), False)
                        oRow.SetFieldData("21848", True, False)
                        oRow.Save(oDataBlock, Nothing, Nothing)
                    ElseIf sAddOnWebserver = "5000" Then
                        ' "5000" leaves the whole loop. For example, with three new products and
                        ' "5000" chosen for the first, the other two are neither asked about nor
                        ' changed.
                        Exit For
                    End If
                Next
            Catch ex As System.Exception
                ShowError(ex, _T("Fehler bei der Abfrage ob das Produkt auch am Webserver angelegt werden soll.", Nothing), True)
            End Try


            Try
                ' These sequences were applied as file records without their actual file. They are
                ' collected in the result by the save step.
                If oResult.UnfoundFileSequences.Count > 0 Then
                    Dim oPart As New clUserInteraction.clPart("config_unfound_file_sequences") With {
                        .PartType = clUserInteraction.clPart.enInteractionPartType.YesNoQuestion,
                        .Title = _T("Dateidatensätze ohne Dateispeicherung angewendet", Nothing),
                        .Message = _T("Es wurden Dateireferenzen gespeichert, ohne die reale Datei zu speichern. Soll versucht werden, diese in der CMS Liste zu finden und zu speichern ?", Nothing) & vbNewLine &
                                    _TF("Betroffene Filesequenzen: " & vbNewLine & "{0}", String.Join(", ", oResult.UnfoundFileSequences.ToArray()))
                        }

                    Dim dlgResult = Await oProgress.ShowUserActionAsync(New clUserInteraction With {
                                                                        .Parts = {oPart},
                                                                        .Style = New clUserInteraction.clStyle() With {.Icon = "info"}
                                                                        })

                    ' Only Yes starts the second pass. Otherwise every sequence stays in the list
                    ' and becomes an error below.
                    If dlgResult = System.Windows.Forms.DialogResult.Yes Then
                        Dim colDateien As New List(Of clConfigurationElement)
                        Dim listSequences As New List(Of String)


                        For Each sSequence In oResult.UnfoundFileSequences
                            ' The first element with table "CMS" whose DataIdent equals the
                            ' sequence is taken. Sequences without a match are still added to
                            ' listSequences.
                            Dim oDate As clConfigurationElement = listCMSElements.ToList.Find(Function(item As clConfigurationElement)
                                                                                                  Return item.TableName = "CMS" AndAlso item.DataIdent = sSequence
                                                                                              End Function)

                            If oDate IsNot Nothing Then
                                colDateien.Add(oDate)
                            End If
                            listSequences.Add(sSequence)
                        Next

                        ' The second pass passes listSequences as the file sequences to apply. It
                        ' reuses the same repository, progress callback and UI callback.
                        Dim subResult As clConfigurationManagementApplyResult = Await ApplyChangesAsync(oDataBlock, colDateien, oGit, oProgress, UpdateChangeUiElement, listSequences)

                        ' Every sequence handed to the second pass, whether a CMS element was
                        ' found for it or not, is removed. None of them reaches the error loop
                        ' below.
                        oResult.UnfoundFileSequences.RemoveAll(Function(item As String) listSequences.Contains(item))
                    End If
                End If
            Catch ex As System.Exception
                ShowError(ex, _T("Fehler beim Speichern der echten Dateien zu File Datensätzen.", Nothing), True)
            End Try

            For Each sSequence In oResult.UnfoundFileSequences
                ' Each sequence still listed becomes one apply error.
                oResult.ApplyErrors.Add(New clErrorInformation("Dateidatensatz ohne Speicherung der echten Datei angewendet.", 0, 0, 0, sSequence, ""))
            Next

            For Each oUnknownCMSTarget In oResult.UnknownCMSTargets
                For Each sRowID As String In oUnknownCMSTarget.Value
                    ' Each UnknownCMSTargets key is looked up in TableMap for a display name. One
                    ' error is added per row ID in its list.
                    oResult.ApplyErrors.Add(New clErrorInformation("CMS Eintrag/Einträge mit dem Ziel konnten nicht angewendet werden.", 0, 0, 0, String.Format("Tabelle: {0} (ID: {1})", TableMap(oUnknownCMSTarget.Key).FriendlyName, sRowID), ""))
                Next
            Next

            If oResult.UnfoundFileDataRecords.Count > 0 Then
                For Each sDateiSequence As String In oResult.UnfoundFileDataRecords
                    oResult.ApplyErrors.Add(New clErrorInformation("Dateidatensatz nicht gefunden.", 0, 0, 0, String.Format("Sequenz der Datei im Git: {0})", sDateiSequence), ""))
                Next
            End If

            If oResult.InvalidRowIds.Count > 0 Then

                ' One error is added per entry of each inner collection. The message carries the
                ' entry's key and the outer key.
                For Each oKnownRowIds In oResult.InvalidRowIds
                    For Each oRowId In oKnownRowIds.Value
                        oResult.ApplyErrors.Add(New clErrorInformation("Datensatz mit ungültiger ID.", 0, 0, 0, String.Format("Die ID ({0}) des Elements im Git {1} ist aktuell ungültig.", oRowId.Key, oKnownRowIds.Key), ""))
                    Next
                Next
            End If

            ' A single collected error is enough to throw. For example, one leftover file sequence
            ' gives one ApplyErrors entry, and the clScriptException then lands in the catch
            ' below.
            If oResult.ApplyErrors.Count > 0 Then
                Throw New clScriptException(oResult.ApplyErrors.ToArray, "Konfigurationsmanagement - Import von Daten")
            End If
        Catch ex As System.Exception
            ' Every exception in the block, including the clScriptException above, is turned into
            ' a rollback and rethrown wrapped in a MimevelException.
            oDataBlock.ExecLayer.RollbackTrans()
            Throw New MimevelException("Die Übertragung ist fehlgeschlagen.", ex)
        Finally
            oDataBlock.ExecLayer.CommitTrans()
        End Try

        Return oResult
    End Function

End Module
