' Handles the data explorer form's menu commands. A few commands open a main-data table and carry
' the current selection over; the rest open help pages, support tools, signature, scan, code and
' case dialogs, contract transfer and reassignment, and a command runner. SelectItem is the shared
' path for table switches: it reads the main form's selection, maps it to a row of the target
' table through table-ID rules and lookup queries, then gets a form for that table from GetForm,
' shows it and selects the mapped row. Most dialog commands hand their dialog a new or cloned data
' block taken from this form's DataBlock. Most commands catch exceptions and report them through
' ShowError.
Imports garveLin.mdFieldmap.TableMap
Imports System.Runtime.InteropServices
Imports eAgentur.clContributionCalculator
Imports eAgentur.clGesellschaft.stWechselinfo
Imports vb = Microsoft.VisualBasic
Imports mimevel.tools
Imports mimevel.web
Imports mimevel.rest
Imports System.Text.Json
Imports System.Text.Json.Serialization
Imports System.Net.Http
Imports garveLin.mdFieldmap
''' <summary>
''' class for Dataexplorer Form (central window)
''' </summary>
Partial Public Class frmDataExplorerForm
   Inherits eAgentur.frmManagedForm

#Region "Menu-Füllen"
#Region "Tabs"
#Region "Hauptdaten"
   ''' <summary>
   ''' Each of the three tab handlers passes one fixed table entry to SelectItem and ignores the
   ''' sender.
   ''' </summary>
   Public Sub mnuTabMainProdukte(ByVal sender As Object)
      Me.SelectItem(eAgentur.xtbl.PR.Table)
   End Sub

   Public Sub mnuTabMainTarife(ByVal sender As Object)
      Me.SelectItem(eAgentur.xtbl.TF.Table)
   End Sub

   Public Sub mnuTabMainGesellschaften(ByVal sender As Object)
      Me.SelectItem(eAgentur.xtbl.GS.Table)
   End Sub
#End Region 'Hauptdaten

#Region "Owner wechseln"
   ''' <summary>
   ''' Maps the main form's selected row to the matching row of the target table oEntry, then opens
   ''' that table's form. When a lookup finds nothing, the code either leaves the identifier Nothing
   ''' or swaps oEntry for a fallback table, so the form that opens matches the identifier.
   ''' </summary>
   Public Sub SelectItem(ByVal oEntry As TableMap.Entry)
      ' The selection is read from the running main form's explorer, not from this form, so every
      ' caller maps the same selection.
      Dim iIdentifier = mdForm.GetRunningMainForm.DataExplorer.SelectedItem
      Dim oNewIdentifier As clRowIdentifier = Nothing
      If iIdentifier IsNot Nothing AndAlso oEntry IsNot Nothing Then
         ' Same table as the target: the selection is kept as is.
         If iIdentifier.TableID = oEntry.TableID Then
            oNewIdentifier = iIdentifier
         ElseIf iIdentifier.TableID.IsAnyOf("80", "20") Then
            If oEntry.TableID = "21" Then 'Kunde
               ' The source's Owner is used as both key and owner of the 21 row.
               oNewIdentifier = New clRowIdentifier(iIdentifier.Owner, iIdentifier.Owner, oEntry)
            ElseIf oEntry.TableID = "2A" Then 'Vermittler
               ' The query runs on the target entry for a source of 80, and on the PR table
               ' otherwise. It reads 2162A from the row whose 21000 and 21999 both equal the
               ' source's Owner.
               Dim iSQL As New clSQLQueryNew(If(iIdentifier.TableID = "80", oEntry, xtbl.PR.Table), enSqlFlags.None)
               iSQL.Fields.Add("2162A")
               iSQL.Where.AddSimplePart("21000", iIdentifier.Owner)
               iSQL.Where.AddSimplePart("21999", iIdentifier.Owner)
               Dim sVermNr As String = Me.DataBlock.DataEngine.GetStrFromQuery(iSQL.GetSQL(), False, Nothing)
               ' An empty result leaves oNewIdentifier Nothing, so the 2A form opens without a new
               ' selection.
               If mdTools.IsNotEmpty(sVermNr) Then
                  oNewIdentifier = New clRowIdentifier(sVermNr, oEntry)
               End If
            ElseIf oEntry.TableID = "29" AndAlso iIdentifier.TableID = "20" Then 'Von Vertrag nach Antragsgeber
               ' The 29 key is read from field 20629 of the selected source row.
               Dim sKuNr As String = Me.DataBlock.GetRow(iIdentifier).FieldData("20629").ValueString
               If mdTools.IsNotEmpty(sKuNr) Then
                  ' The 29 row is used only if it exists. Otherwise both this branch and the
                  ' empty-key branch fall back to the PR row keyed by Owner and switch oEntry to
                  ' PR, so the PR form opens instead.
                  If Me.DataBlock.GetDataEngine.CheckIDExists(New clRowIdentifier(sKuNr, iIdentifier.Owner, oEntry)) Then
                     oNewIdentifier = New clRowIdentifier(sKuNr, iIdentifier.Owner, oEntry)
                  Else
                     oEntry = xtbl.PR.Table
                     oNewIdentifier = New clRowIdentifier(iIdentifier.Owner, iIdentifier.Owner, xtbl.PR.Table)
                  End If
               Else
                  oEntry = xtbl.PR.Table
                  oNewIdentifier = New clRowIdentifier(iIdentifier.Owner, iIdentifier.Owner, xtbl.PR.Table)
               End If
            ElseIf oEntry.TableID = "29" AndAlso iIdentifier.TableID = "80" Then 'Von Beteiligung nach Antragsgeber (Kunde der Gesellschaft)
               ' Looks up 29000 of the 29 row whose 29999 equals the source's Owner.
               Dim iSql As New clSQLQueryNew(oEntry, enSqlFlags.None)
               iSql.Fields.Add("29000")
               iSql.Where.AddSimplePart("29999", iIdentifier.Owner)
               Dim sKuNr As String = Me.DataBlock.DataEngine.GetStrFromQuery(iSql, False, Nothing)
               If mdTools.IsNotEmpty(sKuNr) Then
                  oEntry = xtbl.PR.Table
                  oNewIdentifier = New clRowIdentifier(iIdentifier.Owner, iIdentifier.Owner, xtbl.PR.Table)
               Else
                  oNewIdentifier = New clRowIdentifier(sKuNr, iIdentifier.Owner, oEntry)
               End If
            End If
         ElseIf oEntry.TableID = "2A" Then
            If iIdentifier.Table.OwnerType = enOwnerType.enOwnerProdukt Then
               Dim iSql As New clSQLQueryNew(xtbl.PR.Table, enSqlFlags.None)
               iSql.Fields.Add("2162A")
               iSql.Where.AddSimplePart("21000", iIdentifier.Owner)
               iSql.Where.AddSimplePart("21999", iIdentifier.Owner)
               Dim sVermNr As String = Me.DataBlock.DataEngine.GetStrFromQuery(iSql, False, Nothing)
               If mdTools.IsNotEmpty(sVermNr) Then
                  oNewIdentifier = New clRowIdentifier(sVermNr, xtbl.GS.Table)
               End If
            End If
         ElseIf oEntry.TableID = "29" Then 'Antragsgeber
            ' A source whose table owner type is enOwnerProdukt takes 29000 and 29999 from the
            ' first row of TF joined with PR, filtered by the source's Owner.
            If iIdentifier.Table.OwnerType = enOwnerType.enOwnerProdukt Then
               Dim ISQL As New clSQLQueryNew(xtbl.TF.Table, enSqlFlags.None)
               ISQL.From.AddTable(xtbl.PR.Table, mdPublicEnums.JOIN_TYPE.INNER_JOIN)
               ISQL.Fields.AddRange("29000", "29999")
               ISQL.Where.AddSimplePart("21000", iIdentifier.Owner)
               ISQL.Where.AddSimplePart("21999", iIdentifier.Owner)
               ' The null-conditional yields Nothing when the query returns no row, which triggers
               ' the PR fallback below.
               oNewIdentifier = ISQL.GetFirstRowData(Me.DataBlock)?.Identifier
               If oNewIdentifier Is Nothing Then
                  oNewIdentifier = New clRowIdentifier(iIdentifier.Owner, iIdentifier.Owner, xtbl.PR.Table)
                  oEntry = xtbl.PR.Table
               End If
            ElseIf iIdentifier.TableID = "2A" Then 'nicht ideal weil Produkte dann ausgewählt wird
               Dim ISQL As New clSQLQueryNew(xtbl.TF.Table, enSqlFlags.None)
               ISQL.From.AddTable(xtbl.PR.Table, mdPublicEnums.JOIN_TYPE.INNER_JOIN)
               ISQL.From.AddTable(xtbl.GS.Table, mdPublicEnums.JOIN_TYPE.INNER_JOIN)
               ISQL.Fields.AddRange("29000", "29999")
               ISQL.Where.AddSimplePart("2A000", iIdentifier.Key)
               oNewIdentifier = ISQL.GetFirstRowData(Me.DataBlock)?.Identifier
               If oNewIdentifier Is Nothing Then
                  ISQL = New clSQLQueryNew(xtbl.PR.Table, enSqlFlags.None)
                  ISQL.From.AddTable(xtbl.GS.Table, mdPublicEnums.JOIN_TYPE.INNER_JOIN)
                  ISQL.Fields.AddRange("21000", "21999")
                  ISQL.Where.AddSimplePart("2A000", iIdentifier.Key)
                  ' oEntry is switched to PR before the lookup result is known. The Nothing check
                  ' below resets it to the source table when no row was found.
                  oEntry = xtbl.PR.Table
                  oNewIdentifier = ISQL.GetFirstRowData(Me.DataBlock)?.Identifier
                  If oNewIdentifier Is Nothing Then
                     oNewIdentifier = iIdentifier
                     oEntry = oNewIdentifier.Table
                  End If
               End If
            End If
         ElseIf oEntry.TableID = "21" Then
            ' A source with owner type enOwnerProdukt maps to the PR row keyed by its Owner.
            If iIdentifier.Table.OwnerType = enOwnerType.enOwnerProdukt Then
               oNewIdentifier = New clRowIdentifier(iIdentifier.Owner, iIdentifier.Owner, xtbl.PR.Table)
            ElseIf iIdentifier.TableID = "2A" Then
               ' A 2A source maps to the first PR row whose 2162A equals the source key and whose
               ' 21724 equals the source owner. Without such a row the source is kept.
               Dim iSql As New clSQLQueryNew(xtbl.PR.Table, enSqlFlags.None)
               iSql.Fields.AddRange("21000", "21999")
               iSql.Where.AddSimplePart("2162A", iIdentifier.Key)
               iSql.Where.AddSimplePart("21724", iIdentifier.Owner)
               oNewIdentifier = iSql.GetFirstRowData(Me.DataBlock)?.Identifier
               If oNewIdentifier Is Nothing Then
                  oNewIdentifier = iIdentifier
                  oEntry = oNewIdentifier.Table
               End If
            End If
         End If
      End If
      ' oEntry may have been replaced by a fallback table above, so the form is looked up for the
      ' table the identifier belongs to.
      Dim frmD As frmDataExplorerForm = Me.GetForm(Me.DataBlock, oEntry.TableID)
      If frmD IsNot Nothing Then
         frmD.ShowWithPos(oEntry.TableID)
         ' The row is selected only when a mapping was found; otherwise the form shows whatever it
         ' already had selected.
         If oNewIdentifier IsNot Nothing Then frmD.DataExplorer.SelectItem(oNewIdentifier)
      ElseIf oEntry IsNot Nothing Then
         ' Reached when GetForm returns no form for the table.
         ShowHint(_TF("Für die Tabelle von {0} kann kein Dialog geöffnet werden.", oEntry.FriendlyName))
      End If
   End Sub
#End Region ' Owner wechseln

#Region "Weitere Hauptdaten"
   ''' <summary>
   ''' From a selected 20 row, selects the linked 80 row, whose key is field 20610 and owner field
   ''' 20999 of that row. It then opens the TabBeteiligungWerte tab if the active pane is an 80
   ''' pane.
   ''' </summary>
   Public Sub mnuSelectBeteiligungWerte(ByVal sender As Object)
      If Me.DataExplorer.ActiveTab IsNot Nothing AndAlso Me.DataExplorer.ActiveTab.ActiveDataPane IsNot Nothing Then
         If Me.DataExplorer.ActiveTab.ActiveDataPane.TableId <> "80" AndAlso Me.DataExplorer.ActiveTab.ActiveDataPane.TableId = "20" AndAlso Me.DataExplorer.ActiveTab.SelectedItem IsNot Nothing Then
            Dim iVertrag As clRowData = Me.DataBlock.GetRow(Me.DataExplorer.ActiveTab.SelectedItem)
            Dim iBetID As New clRowIdentifier(iVertrag.FieldData("20610").ValueString, iVertrag.FieldData("20999").ValueString, "80")
            Me.DataExplorer.SelectItem(iBetID)
         End If
         ' The active pane is checked again after the selection, with null-conditionals, so the
         ' tab is opened only on an 80 pane; in every other case ShowError is called.
         If Me.DataExplorer.ActiveTab?.ActiveDataPane?.TableId = "80" Then
            Me.DataExplorer.ActiveTab.ActiveDataPane.TryShowTab("TabBeteiligungWerte")
         Else
            ShowError(_T(""))
         End If
      End If
   End Sub
#End Region 'Weitere Hauptdaten
#End Region 'Tabs

#Region "Extras"
#Region "Menü"

#Region "Hilfe"
   ''' <summary>
   ''' Starts the support executable, first from the support folder under the application directory,
   ''' then from the configured update path. If neither file exists, an error names both paths and
   ''' nothing is started.
   ''' </summary>
   Public Sub mnuHelpStartAnyDesk(sender As Object)
      Dim sFernwartungPath As String = CommandLine.ApplicationDir & "\support\mimevelFernwartung.exe"
      If Not IO.File.Exists(sFernwartungPath) Then
         ' The update path is joined to the file name without adding a separator.
         Dim sServerFernwartungPath As String = Settings.DBProps.UpdatePath.FixedPathValue & "mimevelFernwartung.exe"
         If Not IO.File.Exists(sServerFernwartungPath) Then
            ShowError(_TF("Die Fernwartung wurde nicht gefunden und konnte deshalb nicht gestartet werden. " & vbCrLf & "Es wurde weder lokal unter {0} und am Server unter {1} gefunden.", sFernwartungPath, sServerFernwartungPath))
            Exit Sub
         End If
         sFernwartungPath = sServerFernwartungPath
      End If
      ShellExecute("OPEN", sFernwartungPath)
   End Sub

   ''' <summary>
   ''' Kept as an obsolete alias that forwards to mnuHelpContactInformation.
   ''' </summary>
   <Obsolete("use mnuHelpContactInformation")>
   Public Sub mnuHelpRemoteAccess(sender As Object)
      mnuHelpContactInformation(sender)
   End Sub

   ''' <summary>
   ''' Asks for a user name, starts the running executable again with a /user argument and then
   ''' closes the main form. Cancel or an empty name does nothing.
   ''' </summary>
   Public Shared Sub ChangeUser(sender As Object)
      Dim sUsername As String = String.Empty
      If TextInputBox(_T(""), _T(""), sUsername) = DialogResult.OK AndAlso IsNotEmpty(sUsername) Then
         Dim sCommandLine As String = Environment.CommandLine
         ' The executable path is cut from the raw command line. For a quoted start it is the text
         ' between the first two quotes, e.g. "C:\App\x.exe" /a gives C:\App\x.exe. Otherwise it
         ' is the text before the first space.
         Dim iPos = sCommandLine.IndexOf(" "c)

         If sCommandLine.StartsWith(""""c) Then
            iPos = sCommandLine.IndexOf(""""c, 1)
            sCommandLine = sCommandLine.Substring(1, iPos - 1)
         Else
            sCommandLine = sCommandLine.Left(iPos)
         End If
         ' Quotes are removed so the name cannot end the quoted /user value early.
         sUsername = sUsername.Replace("""", "")
         System.Diagnostics.Process.Start($"{sCommandLine}", $"/user=""{sUsername}""")
         ' The main form is closed only after the new process has been started.
         mdGlobals.GetMainForm.Form.Close()
      End If
   End Sub

   ''' <summary>
   ''' Shows the single instance returned by frmMimevelSupport.GetInstance.
   ''' </summary>
   Public Shared Sub StartRemoteAccess(sender As Object)
      frmMimevelSupport.GetInstance().ShowWithPos(Nothing)
   End Sub

   ''' <summary>
   ''' Holding Shift at click time switches user instead of opening the remote-access window.
   ''' </summary>
   Public Sub mnuHelpContactInformation(sender As Object)
      Dim iKey As Keys = System.Windows.Forms.Keys.ShiftKey
      If KeyIsDown(iKey) Then
         ChangeUser(sender)
      Else
         StartRemoteAccess(sender)
      End If
   End Sub

   ''' <summary>
   ''' Opens a fixed download address for a remote-support program through the shell.
   ''' </summary>
   Public Sub mnuHelpRemoteAccess2(sender As Object)
      ShellExecute("OPEN", "https://www.softwarehaus.example/service/downloads/TeamViewer-Support.exe")
   End Sub
   ''' <summary>
   '''  Zeige die Hilfe im Browser
   ''' </summary>
   ''' <param name="sender"></param>
   ''' <remarks></remarks>
   Public Sub mnuHelpShowManual(sender As Object)
      ' The help address depends on which edition the Software setting names.
      If Software = enSoftware.enDalmeRia Then
         ShellExecute("OPEN", "https://service.softwarehaus.example/help/dalmeria")
      Else
         ShellExecute("OPEN", "https://service.softwarehaus.example/help/pro")
      End If
   End Sub

   Public Sub mnuHelpShowAcademy(sender As Object)
      ShellExecute("OPEN", "https://www.softwarehaus.example/akademie/")
   End Sub

   ''' <summary>
   ''' The version-history page follows the same edition choice as the manual.
   ''' </summary>
   Public Sub mnuHelpChangelog(ByVal sender As Object)
      If Software = enSoftware.enDalmeRia Then
         ShellExecute("OPEN", "https://service.softwarehaus.example/help/dalmeria/Versionen.html")
      Else
         ShellExecute("OPEN", "https://service.softwarehaus.example/help/pro/Versionen.html")
      End If
   End Sub

   Public Sub mnuHelpShowService(sender As Object)
      ShellExecute("OPEN", "https://service.softwarehaus.example")
   End Sub

#End Region 'Hilfe

   Public Sub mnuExtrasScanManager(sender As Object)
      Try
         ' The scan manager works on a new data block from the data engine, and any exception is
         ' shown as an error.
         Dim frmScanManager As New frmScanManager(Me.DataBlock.GetDataEngine.GetNewDataBlock("frmMain:mnuExtrasScanManager"))
         frmScanManager.ShowWithPos()
      Catch ex As Exception
         ShowError(ex, _T(""), True)
      End Try
   End Sub
   
   ''' <summary>
   ''' Opens the custom form Zusatzfunktionen_CreateSignatureTask on a new data block and fills it
   ''' with that block's MN row.
   ''' </summary>
   Public Sub mnuSignDocument(ByVal sender As Object)
      Try
         Dim iBlock As clDataBlock = Me.DataBlock.GetDataEngine.GetNewDataBlock("frmMain:mnuEsign")
         Dim frmCF AS New frmCustomFormDialog(iBlock, "Zusatzfunktionen_CreateSignatureTask", "Elektronische Signatur", "", False, False, "document")
         frmCF.ShowAndFill(iBlock.GetRow(xtbl.MN.Table, False))
      Catch ex As Exception
         ShowError(ex, _T(""), True)
      End Try
   End Sub

   ''' <summary>
   ''' Same pattern as mnuSignDocument, with the Zusatzfunktionen_CreateSignatureConfig form.
   ''' </summary>
   Public Sub mnuSignConfig(ByVal sender As Object)
      Try
         Dim iBlock As clDataBlock = Me.DataBlock.GetDataEngine.GetNewDataBlock("frmMain:mnuEsignConfig")
         Dim frmCF AS New frmCustomFormDialog(iBlock, "Zusatzfunktionen_CreateSignatureConfig", "Signatur Konfiguration", "", False, False, "planaufbau")
         frmCF.ShowAndFill(iBlock.GetRow(xtbl.MN.Table, False))
      Catch ex As Exception
         ShowError(ex, _T(""), True)
      End Try
   End Sub

   ''' <summary>
   ''' Prints a DMS label only when GetRecipientForArchive returns a recipient.
   ''' </summary>
   Public Sub mnuPrintDMSLabel(ByVal sender As Object)
      Dim oKD As clRowIdentifier = GetRecipientForArchive()
      If oKD IsNot Nothing Then clDMSTools.PrintLabel(Me.DataBlock, oKD)
   End Sub

   ''' <summary>
   ''' Opens the transfer dialog for a selected 20 or 10 row. For 20 rows, two checks can block it
   ''' first: an open case that already holds the contract, and an existing transfer.
   ''' </summary>
   Public Sub mnuEditTransferContract(sender As Object)
      If Me.DataExplorer.ActiveTab.SelectedItem IsNot Nothing Then
         Try
            Dim iContractID As clRowIdentifier = Me.DataExplorer.ActiveTab.SelectedItem
            If iContractID IsNot Nothing AndAlso Not iContractID.IsEmpty AndAlso iContractID.TableID.IsAnyOf("20", "10") Then
               If iContractID.TableID = "20" Then
                  ' Finds an unfinished case linked to this contract: CA joined with UV and UT,
                  ' where 6T620 and 6T999 match the contract key and owner, 7R801 is not
                  ' completed, and 6T66S is set.
                  Dim iSQL As New clSQLQueryNew(xtbl.CA.Table, enSqlFlags.None)
                  iSQL.Fields.AddRange(xtbl.CA.Table.Fields)
                  iSQL.From.AddTable(xtbl.UV.Table, mdPublicEnums.JOIN_TYPE.INNER_JOIN)
                  iSQL.From.AddTable(xtbl.UT.Table, mdPublicEnums.JOIN_TYPE.INNER_JOIN)
                  iSQL.Where.AddSimplePart("6T620", iContractID.Key)
                  iSQL.Where.AddSimplePart("6T999", iContractID.Owner)
                  iSQL.Where.AddSimplePart("7R801", clCase.enCaseStatus.enCompleted, mdPublicEnums.enClause_Operator.Clause_NotEqual)
                  iSQL.Where.Parts.Add(New clSQLQueryNew.clConditionNotEmpty("6T66S"))
                  Dim iUV As clRowData = iSQL.GetFirstRowData(Me.DataBlock)
                  If iUV IsNot Nothing Then
                     Dim iCase As New clCase(Me.DataBlock, iUV)
                     Dim iAntwort As Integer = ShowInfo(_T(""), _TF("Der Vertrag ist aktuell im Vorgang {0} {1} zur Übertragung hinterlegt. Eine manuelle Übertragung sollte nicht durchgeführt werden" & vbCrLf & "Soll der Vorgang geöffnet werden ?", iCase.Key, iCase.Subject), _T(""), Nothing, {_T("") & "|1000", _T("") & "|2000", _T("")})
                     ' Answer 1000 opens the case and answer 2000 continues to the transfer. Every
                     ' answer other than 2000, including 1000 after the case dialog, ends the
                     ' command.
                     If iAntwort = 1000 Then iCase.ShowEditDialog(Me, False, Nothing) 'Vorterung Zur Bearbeitung
                     If iAntwort <> 2000 Then Exit Sub 'Trotzdem anzeigen
                  End If
                                          
                  ' A contract that already has a transfer record with a transfer date is refused.
                  If clUebertragung.CheckContractIsAlreadyTransfered(Me.DataBlock, iContractID) Then
                     ShowHint(_TF("Der Vertrag ""{0}"" vom Produkt ""{1}"" wurde bereits übertragen." & vbCrLf &
                                  "Es ist ein Übertragungsdatensatz mit Übertragungsdatum vorhanden, deshalb kann der Vertrag nicht übertragen werden.", iContractID.Key, iContractID.Owner))
                     Exit Sub
                  End If
                              
               End If
               ' The transfer dialog works on a clone of the data block and is filled from the
               ' contract identifier.
               Dim iDB As clDataBlock = Me.DataBlock.Clone("frmDataExplorerForm: EditTransferContract")
               Dim frmCF As New frmCustomFormDialog(iDB, "Uebertragung_Allgemein", _TF("Übertragung - Vertrag {0} / {1}", iContractID.Key, iContractID.Owner))
               frmCF.ShowAndFill(iContractID, True)
            Else
               ShowInfo(_TF("{0} Vertrag umhängen", SoftwareName), _T(""))
            End If
         Catch ex As Exception
            ShowError(ex)
         End Try
      End If
   End Sub

   ''' <summary>
   ''' Moves a selected 20 or 80 row to another customer after asking for the customer and for
   ''' confirmation. The explorer then replaces the old row with the identifier returned by the
   ''' move.
   ''' </summary>
   Public Sub mnuEditReAssignContract(sender As Object)
      Try
         ' The Static value keeps the last chosen customer between calls on this form and is
         ' passed back as the preset for the next prompt.
         Static sLastForm As String = ""
         Dim iContractID As clRowIdentifier = Me.DataExplorer.ActiveTab.SelectedItem
         If iContractID IsNot Nothing AndAlso Not iContractID.IsEmpty AndAlso iContractID.TableID.IsAnyOf("20", "80") Then
            Dim iKundenIdent = frmComboBoxBox.AskCustomer(Me.DataBlock, Me, sLastForm)
            sLastForm = iKundenIdent

            Dim iCustomer As New clCustomer(Me.DataBlock, iKundenIdent)
            ' A customer row still prepared for adding means no existing customer was chosen, so
            ' the command stops.
            If iCustomer.Row.Status = clRowData.enRowStatus.enPreparedForAdding Then Exit Sub
            ' The confirmation text shows the customer number followed by field 10930 of the
            ' customer row.
            Dim sNewKunde As String = iCustomer.KundenNr & " (" & iCustomer.Row.FieldData("10930", Me.DataBlock).ValueString & ")"
            If iContractID.TableID = "20" Then
               ' A result of 1000 aborts the move; any other result goes ahead.
               If ShowInfo(_TF("{0} Vertrag umhängen", SoftwareName),
                           _TF("Möchten Sie den Vertrag {0}/{1} auf einen neuen Kunden umhängen?", iContractID.Key, iContractID.Owner),
                           _TF("Die Umhängung ist nur für sehr einfache Verträge möglich und berücksichtigt KEINERLEI steuerliche Aspekte. Bitte nutzen Sie im Regelfall das ""Übertragungsmodul""."),
                           Nothing, {_T(""), _TF("Vertrag {0} wirklich auf den neuen Kunden {1} umhängen", iContractID.Key, sNewKunde)}) = 1000 Then Exit Sub
               Dim iContract As New clContract(Me.DataBlock, iContractID)
               ' ChangeKundenNr returns the contract's new identifier. Nothing leaves the explorer
               ' unchanged.
               Dim iNewContractID = iContract.ChangeKundenNr(iCustomer.Row.Identifier)
               If iNewContractID IsNot Nothing Then
                  Me.DataExplorer.RemoveItem(iContractID)
                  Me.DataExplorer.SelectItem(iNewContractID)
                  ShowInfo(_TF("{0} Vertrag umhängen", SoftwareName), _T(""))
               End If
            Else
               If ShowInfo(_TF("{0} Beteiligung umhängen", SoftwareName),
                           _TF("Möchten Sie die Beteiligung {0}/{1} auf einen neuen Kunden umhängen?", iContractID.Key, iContractID.Owner),
                           _TF("Die Umhängung ist nur für sehr einfache Verträge möglich und berücksichtigt KEINERLEI steuerliche Aspekte. Bitte nutzen Sie im Regelfall das ""Übertragungsmodul""."),
                           Nothing, {_T(""), _TF("Beteiligung {0} wirklich auf den neuen Kunden {1} umhängen", iContractID.Key, sNewKunde)}) = 1000 Then Exit Sub
               ' For an 80 row, clHolding.ChangeBetNr takes the raw customer identity string
               ' rather than the customer row identifier.
               Dim iHolding As New clHolding(Me.DataBlock, iContractID)
               Dim iNewContractID = iHolding.ChangeBetNr(iKundenIdent)
               If iNewContractID IsNot Nothing Then
                  Me.DataExplorer.RemoveItem(iContractID)
                  Me.DataExplorer.SelectItem(iNewContractID)
                  ShowInfo(_TF("{0} Beteiligung umhängen", SoftwareName), _T(""))
               End If
            End If
         Else
            ShowInfo(_TF("{0} Vertrag umhängen", SoftwareName), _T(""))
         End If
      Catch ex As Exception
         ShowError(ex)
      End Try
   End Sub

   Public Sub mnuTransferCases(sender As Object)
      If Me.DataExplorer.ActiveTab.SelectedItem IsNot Nothing Then
         Try
            ' Counts 7S000 entries through GetDom with the SPVG_UV criterion. A count of zero
            ' shows a message and stops before any dialog opens.
            Dim iAnzahlUebertragungen As Integer = [MakeInt](Me.DataBlock.GetDom("7S000", enDOMFunction.DOMCount, "7S000,SPVG_UV"))
            If iAnzahlUebertragungen = 0 Then
               ShowInfo(_T(""), _T(""))
               Exit Sub
            End If
            Dim frm As frmCustomFormDialog = Nothing
            ' Reuses an open Case_Manager dialog and brings it to the front if it is visible. An
            ' error while reading a form is ignored, and the last match wins.
            For Each oForm As frmCustomFormDialog In mdForm.FindForms(Of frmCustomFormDialog)?.ToList
               Try
                  If oForm.CustomForm = "Case_Manager" Then
                     frm = oForm
                     If frm.Visible Then frm.BringToFront()
                  End If
               Catch ex As Exception
                  mdLogger.SilentlyIgnoreException(ex)
               End Try
            Next
            If frm Is Nothing Then
               ' With no open dialog, a new one is created on a cloned data block and filled with
               ' the main explorer's selection.
               frm = mdTools.Use(New frmCustomFormDialog(Me.DataBlock.Clone("mnuTransferCases"), "Case_Manager", _T("Kanban Ansicht - Alle"), "", False, False, "kanban"))
               frm.ShowAndFill(Me.DataExplorer.SelectedItem)
            End If
            ' In both cases the list combo is switched to SPVG_UV.
            Dim iCombo As ucSftCombo = frm.moCF.GetControl(Of ucSftCombo)("ComboListArt")
            iCombo.SelectedKey = "SPVG_UV"
         Catch ex As Exception
            ShowError(ex)
         End Try
      End If
   End Sub


   ''' <summary>
   ''' Opens the code center on its own new data block.
   ''' </summary>
   Public Sub mnuExtrasCodeCenter(ByVal sender As Object)
      Dim frmCodeCenter As New frmCodeCenter(Me.DataBlock.GetDataEngine.GetNewDataBlock("frmMain:mnuExtrasCodeCenter"))
      frmCodeCenter.ShowWithPos()
   End Sub

   ''' <summary>
   ''' The Static value remembers the last command, starting with Explorer.exe, and offers it as the
   ''' default. Blank input after trimming cancels. Otherwise the command is stored and run through
   ''' ShellExecute with the RunAs verb.
   ''' </summary>
   Public Sub mnuExtrasExecute(ByVal sender As Object)
      Static sCommand As String = "Explorer.exe"
      Dim s As String = Trim(InputBox(_T(""), _T(""), sCommand))
      If s <> "" Then
         sCommand = s
         ShellExecute("RunAs", s)
      End If
   End Sub
#End Region 'Menu
#End Region 'Extras
#End Region 'Menüfüllen
End Class
