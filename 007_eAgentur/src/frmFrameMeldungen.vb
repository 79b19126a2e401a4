' Provides the reporting main form, which works on report headers ("Q3"), report rows ("Q0"),
' their detail and sub-detail rows, and report definitions, plans and items. Menu handlers check
' which record and tab are selected. They then either run a named action on the embedded custom
' form or call a shared helper that other forms can reuse by passing their own DataExplorer and
' DataBlock. The recipient and token given to the constructor are the only per-form state, and
' they steer default values, accepted recipient lists, tab names, report templates and import
' templates. Long operations report through clProgressCallback and refresh the view through
' Invoke, so UI calls stay on the form's thread.
Imports System.Data.Common
Imports System.Net.Mail
Imports eAgentur.Net.Tools
Imports mimevel
Imports mimevel.common.Exceptions

Public Class frmFrameMeldungen
    Inherits frmStyledDataExplorerForm

    ''' <summary>
    ''' Recipient code, assigned only in the constructor. It becomes the default recipient of new
    ''' headers and decides which recipient lists, import templates and import key fields apply.
    ''' </summary>
    Private strRecipient As String
    ''' <summary>
    ''' Module token, assigned only in the constructor. It builds tab names ("TabMeldung" &amp;
    ''' token &amp; "Kopfdaten"), report template names (token &amp; "_Meldung…") and the type
    ''' prefix used when creating reminders.
    ''' </summary>
    Private strToken As String

    ' Answers of ShowInfo: the first, second and third choice.
    Protected Const IDOK As Integer = mdTools.enButtons.Button1
    Protected Const IDYES As Integer = mdTools.enButtons.Button2
    Protected Const IDCANCEL As Integer = mdTools.enButtons.Button3

    Public ReadOnly Property Recipient As String
        Get
            Return strRecipient
        End Get
    End Property

    Public ReadOnly Property Token As String
        Get
            Return strToken
        End Get
    End Property

    ''' <summary>
    ''' Standardkonstruktor
    ''' </summary>
    ''' <param name="DataBlock"></param>
    ''' <param name="strMainName">Name des Hauptmoduls (für Hauptfenstertext, Tabulatoren, etc.)</param>
    Public Sub New(ByVal DataBlock As clDataBlock, ByVal strMainName As String, ByVal strReportingRecipient As String, ByVal strReportingToken As String)
        MyBase.New(DataBlock, strMainName, True, True)

        ' Nothing else assigns strRecipient or strToken, so Recipient and Token keep these values
        ' for the lifetime of the form.
        Icon = SoftwareIcon
        strRecipient = strReportingRecipient
        strToken = strReportingToken
        ' Font-based scaling with a 6 by 13 base is set after the base constructor has run, so it
        ' applies to the finished control tree.
        AutoScaleDimensions = New SizeF(6.0!, 13.0!)
        AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font

    End Sub

    ''' <summary>
    ''' Only forwards to the base toolbar setup; the override exists so derived forms have a place
    ''' to extend it.
    ''' </summary>
    Protected Overrides Sub InitToolbar()
        MyBase.InitToolbar()
    End Sub


    ''' <summary>
    ''' Opens a report for the selected file transmission. It prefers the archived copy stored when
    ''' the file was created, and otherwise opens the current report template for this token.
    ''' </summary>
    Public Overridable Sub mnuMeldungBerichtAnzeigen(sender As Object)

        Dim ri As clRowIdentifier = Nothing
        Dim oGrid As ucCustomDataGridView
        Try
            ' Any failure in this cast chain (no active tab, a child form of another type, no
            ' "GridFiles" control, or a selected row that is not a clFileTransmission) is logged
            ' and leaves ri as Nothing, so the code goes straight to the current report.
            oGrid = DirectCast(DirectCast(DataExplorer.ActiveTab.ActiveDataPane.ActiveTab.ChildForm, frmCustomForm).CustomForm.TryGetControl("GridFiles"), ucCustomDataGridView)
            If oGrid.SelectedRow IsNot Nothing Then
                ri = DirectCast(oGrid.SelectedRow.DataBoundItem, clFileTransmission).Identifier
            End If
        Catch ex As Exception
            Call Trace(Microsoft.Extensions.Logging.LogLevel.Error, ex.Message)
        End Try

        ' Looks up the archived report file name by joining the three tables and filtering on the
        ' key, owner and table ID of the selected transmission. An empty key skips the lookup.
        If ri IsNot Nothing AndAlso IsNotEmpty(ri.Key) Then
            Dim sql = New clSQLQueryNew(xtbl.ER.Table)
            sql.From.AddTable(xtbl.EE.Table)
            sql.From.AddTable(xtbl.FI.Table)
            sql.Fields.AddRange(xtbl.FI.Table.NormalFields)
            sql.Where.AddSimplePart("7L801", ri.Key)
            sql.Where.AddSimplePart("7L802", ri.Owner)
            sql.Where.AddSimplePart("7L800", ri.TableID)

            Dim rowData = sql.GetFirstRowData(DataBlock)

            If rowData IsNot Nothing Then
                Dim filename = rowData.FieldData("7Q801").ValueString
                If IsNotEmpty(filename) Then
                    ' The three texts map to IDOK (open the archived report), IDYES (open the
                    ' current report) and IDCANCEL, in button order.
                    Dim result = ShowInfo(_T("Bericht anzeigen"), _T("Es wurde ein Bericht zum Zeitpunkt der Dateierzeugung archiviert"), Nothing, Nothing, _T("Bericht zum Zeitpunkt der Dateierzeugung öffnen"), _T("Aktuellen Bericht öffnen"), _T("Abbrechen"))
                    Select Case result
                        Case IDOK
                            Call ShowFile(filename)
                    End Select
                    ' IDOK and 3000 end the method here. IDYES and any other result fall through,
                    ' so the current report is opened as well.
                    If result.IsAnyOf(IDOK, 3000) Then
                        Exit Sub
                    End If
                End If
            End If
        End If


        ' For the token "AIFMD" the combined report is printed for the selected row. Any other
        ' token opens the template named token & "_Meldung", e.g. "InvV_Meldung".
        If Token IsNot "AIFMD" Then
            Call MeldungBerichtAnzeigen(Token & "_Meldung")
        Else
            Dim vba As New clVBA(DataBlock, "AIFMD Gesamtbericht")
            Call clReportingAIFMD.PrintAIFMDReport(DataBlock, vba, New clRowData(DataExplorer.ActiveTab?.SelectedItem).GetRow(DataBlock), Nothing, True)
        End If
    End Sub

    Public Overridable Sub mnuReportingDocumentationYearlyReport(sender As Object)
        ' For the token "InvV" this opens the template "InvV_Meldung_Jahresbericht"; the check
        ' handlers below build their template names the same way.
        Call MeldungBerichtAnzeigen(Token & "_Meldung_Jahresbericht")
    End Sub

    Public Overridable Sub mnuMeldungCheckAnzeigen(sender As Object)
        Call MeldungBerichtAnzeigen(Token & "_Meldung_Check_Werte")
    End Sub

    Public Overridable Sub mnuMeldungCheckStammdatenAnzeigen(sender As Object)
        Call MeldungBerichtAnzeigen(Token & "_Meldung_Check_Stammdaten")
    End Sub

    Public Overridable Sub mnuMeldungDateiAnzeigen(sender As Object)
        ' These handlers all go through ExecuteReportingAction, which passes an action name to the
        ' header tab's custom form. The second argument is the hint shown when the wrong record or
        ' tab is active, or when the action throws.
        ExecuteReportingAction(Token, DataExplorer, "OpenFile", _T("Die Meldungen können nur im Reiter ""Allgemein"" im Meldungskopf geöffnet werden."))
    End Sub

    Public Overridable Sub mnuMeldungDateiHochladen(sender As Object)
        ExecuteReportingAction(Token, DataExplorer, "SubmitFile", _T("Die Meldungen können nur im Reiter ""Allgemein"" im Meldungskopf hochgeladen werden."))
    End Sub

    Public Sub mnuMeldungDateiChange(sender As Object)
        ExecuteReportingAction(Token, DataExplorer, "PatchFile", _T("Eine Änderungsmeldung kann nur im Reiter ""Allgemein"" im Meldungskopf erstellt werden."))
    End Sub

    Public Sub mnuMeldungDateiCorrect(sender As Object)
        ExecuteReportingAction(Token, DataExplorer, "CorrectFile", _T("Eine Korrekturmeldung kann nur im Reiter ""Allgemein"" im Meldungskopf erstellt werden."))
    End Sub

    Public Overridable Sub mnuMeldungDateiStorno(sender As Object)
        ExecuteReportingAction(Token, DataExplorer, "RevokeFile", _T("Die Meldungen können nur im Reiter ""Allgemein"" im Meldungskopf storniert werden."))
    End Sub

    Public Sub mnuMeldungDateiDelete(sender As Object)
        ExecuteReportingAction(Token, DataExplorer, "DeleteFile", _T("Eine Löschmeldung kann nur im Reiter ""Allgemein"" im Meldungskopf erstellt werden."))
    End Sub

    Public Overridable Sub mnuMeldungDateiFreigeben(sender As Object)
        ExecuteReportingAction(Token, DataExplorer, "ApproveFile", _T("Die Meldungen können nur im Reiter ""Allgemein"" im Meldungskopf freigegeben werden."))
    End Sub

    Public Overridable Sub mnuMeldungRueckmeldungAblegen(sender As Object)
        ExecuteReportingAction(Token, DataExplorer, "StoreFiles", _T("Die Nachrichten können nur im Reiter ""Meldungen, Allgemein"" heruntergeladen werden."))
    End Sub

    Public Overridable Sub mnuOrdnerAnzeigen(ByVal sender As System.Object)
        ExecuteReportingAction(Token, DataExplorer, "OpenDir", _T("Die Datei kann nur im Reiter ""Meldungen, Allgemein"" geöffnet werden."))
    End Sub

    Public Overridable Sub mnuMeldungRueckmeldungOeffnen(sender As Object)
        ExecuteReportingAction(Token, DataExplorer, "OpenResponseFile", _T("Die Nachrichten können nur im Reiter ""Allgemein"" im Meldungskopf geöffnet werden."))
    End Sub

    Public Overridable Sub mnuMeldungOpenMassResponseReport(sender As Object)
        ExecuteReportingAction(Token, DataExplorer, "OpenMassResponseReport", _T("Die Nachrichten können nur im Reiter ""Allgemein"" im Meldungskopf geöffnet werden."))
    End Sub

    Overridable Sub mnuMeldungDateiAnnullieren(ByVal sender As System.Object)
        ExecuteReportingAction(Token, DataExplorer, "InvalidateFile", _T("Die Meldungen können nur im Reiter ""Allgemein"" im Meldungskopf annulliert werden."))
    End Sub

    Public Overridable Sub mnuMeldungErrorAnzeigen(sender As Object)
        ExecuteReportingAction(Token, DataExplorer, "OpenErrorFile", _T("Die Fehlerdatei kann nur im Reiter ""Meldungen, Allgemein"" geöffnet werden."))
    End Sub

    ''' <summary>
    ''' The obsolete handlers keep old menu names working by forwarding to the current handler.
    ''' </summary>
    <Obsolete("Veralteter Methodenname für mnuMeldungDateiAnzeigen")>
    Sub mnuMeldungAnzeigen(ByVal sender As System.Object)
        Call mnuMeldungDateiAnzeigen(sender)
    End Sub

    <Obsolete("Veralteter Methodenname für mnuMeldungDateiHochladen")>
    Sub mnuMeldungHochladen(ByVal sender As System.Object)
        Call mnuMeldungDateiHochladen(sender)
    End Sub

    ''' <summary>
    ''' The old "Loeschen" name forwards to invalidation (InvalidateFile), not to the DeleteFile
    ''' action.
    ''' </summary>
    <Obsolete("Veralteter Methodenname für mnuMeldungDateiAnnulieren")>
    Sub mnuMeldungDateiLoeschen(ByVal sender As System.Object)
        Call mnuMeldungDateiAnnullieren(sender)
    End Sub

    Public Overridable Sub mnuReportingConfigAccessDataAPI(ByVal sender As System.Object)
        ' Always throws. It is Overridable, so a derived form can supply its own access
        ' configuration.
        Throw New NotImplementedException(_TF("Für das Meldewesen-Modul besteht kein gesonderter Zugang"))
    End Sub

    ''' <summary>
    ''' Runs strAction on the custom form of the header tab. It does so only if the selected item is
    ''' a report ("Q0") or header ("Q3") row and the active sub-tab is that token's header tab. In
    ''' every other case, and when the action fails, the user sees the same strMessage hint.
    ''' </summary>
    Public Shared Sub ExecuteReportingAction(strToken As String, DataExplorer As ucDataExplorer, strAction As String, strMessage As String)
        ' The null-conditional chain gives Nothing when no tab or item is selected. That case
        ' fails both comparisons and ends at the hint.
        If MakeText(DataExplorer.ActiveTab?.SelectedItem?.TableID) = "Q0" OrElse
        MakeText(DataExplorer.ActiveTab?.SelectedItem?.TableID) = "Q3" Then

            ' Tab names are compared case-insensitively. With the token "InvV" only
            ' "TabMeldungInvVKopfdaten" or "TabTaxDeclarationInvVKopfdaten" pass.
            If DataExplorer.ActiveTab?.ActiveDataPane?.ActiveTab?.Name.EqualsCI("TabMeldung" & strToken & "Kopfdaten") OrElse
           DataExplorer.ActiveTab?.ActiveDataPane?.ActiveTab?.Name.EqualsCI("TabTaxDeclaration" & strToken & "Kopfdaten") Then
                Try
                    ' Exceptions from the action are not rethrown or logged. The user only sees
                    ' strMessage, so a failed action looks the same as running it in the wrong
                    ' place.
                    DirectCast(DataExplorer.ActiveTab.ActiveDataPane.ActiveTab.ChildForm, frmCustomForm).CustomForm.ExecuteAction(strAction)
                Catch
                    ShowHint(strMessage)
                End Try
                ' Returns early so the hint at the end is not shown after a successful action.
                Exit Sub
            End If
        End If
        ShowHint(strMessage)
    End Sub


    ''' <summary>
    ''' When a header ("Q3") is added without defaults, a new row is prepared with its recipient
    ''' field set to this form's Recipient. Other tables, and calls that pass defaults, go to the
    ''' base unchanged.
    ''' </summary>
    Public Overrides Sub AddNewRecord(ByVal strTableID As String, Optional ByVal oDefaultValues As clRowData = Nothing)
        If oDefaultValues Is Nothing Then
            If strTableID = "Q3" Then
                ' Meldungskopf
                oDefaultValues = New clRowData(xtbl.MK.Table)
                ' The status must be "prepared for adding" so the base treats these values as
                ' defaults for a new record and not as an existing row.
                oDefaultValues.Status = clRowData.enRowStatus.enPreparedForAdding
                oDefaultValues.SetFieldData("Q3815", Recipient)
            End If
        End If
        Call MyBase.AddNewRecord(strTableID, oDefaultValues)
    End Sub

    ''' <summary>
    ''' Creates the export file for the selected header or report and records it on the header
    ''' through TransmitFile.
    ''' </summary>
    Public Sub mnuMeldungDateiErzeugen(ByVal sender As System.Object)
        ' Only these recipients may create a file from a single report row; any recipient may
        ' create one from a header row.
        Dim recipients As New List(Of String) From {"BZSt_CRS", "BBk_AWS", "BZSt_FATCA", "BBk_AUSWI", "BZSt_DAC6"}
        ' AndAlso binds tighter than OrElse, so the test reads (report row and recipient listed)
        ' or header row.
        If MakeText(DataExplorer.ActiveTab?.SelectedItem?.TableID) = "Q0" AndAlso recipients.Contains(Recipient) OrElse
           MakeText(DataExplorer.ActiveTab?.SelectedItem?.TableID) = "Q3" Then
            ' The unsaved-changes check is skipped for the four recipients in this list.
            CheckDirty(New List(Of String) From {"AIFMD", "BZSt_CRS", "BZSt_FATCA", "BZSt_DAC6"}, Recipient, DataExplorer)
            ' An empty path means no file was created. TransmitFile is then skipped, but the view
            ' is still reselected so it shows the current state.
            Dim strDatei = clReporting.CreateDatei(DataBlock, DataExplorer.ActiveTab?.SelectedItem, Recipient)
            If IsNotEmpty(strDatei) Then
                TransmitFile(strDatei, DataBlock, DataExplorer, Me)
            End If
            DataExplorer.ReselectItem()
        Else
            ShowHint(_T("Die Meldungen können nur im Reiter ""Meldungen, Allgemein"" erzeugt werden."))
        End If
    End Sub

    ''' <summary>
    ''' Stores strPath on the header of the selected item, reports whether the newest export row
    ''' carries an error text, and for the InvV form also raises the header's version number. An
    ''' empty path does nothing at all.
    ''' </summary>
    Public Shared Sub TransmitFile(strPath As String, DataBlock As clDataBlock, DataExplorer As ucDataExplorer, frmMain As frmDataExplorerForm)
        If IsNotEmpty(strPath) Then
            ' Meldungskopf aktualisieren
            Dim rdKopf As clRowData = clReporting.GetKopf(DataBlock, DataExplorer.ActiveTab?.SelectedItem)
            ' The path is only set in memory here; it is written, together with any version
            ' change, by the single Save at the end.
            rdKopf.SetFieldData("Q3804", strPath)
            Dim oSQL As New clSQLQueryNew

            oSQL.From.Table = xtbl.DU.Table
            oSQL.Fields.AddRange(xtbl.DU.Table.Fields)

            ' The three named form types link export rows directly to the header table. All other
            ' forms link them through the report table. In both cases the filter is the header's
            ' key and owner.
            If TypeOf frmMain Is frmFrameMeldungBbkAWZEL OrElse TypeOf frmMain Is frmFrameMeldungBbkAUSWI OrElse TypeOf frmMain Is frmFrameMeldungBbkInvV Then
                oSQL.From.AddTable(xtbl.MK.Table, JOIN_TYPE.INNER_JOIN)
                oSQL.Where.AddSimplePart("Q3000", rdKopf.Key)
                oSQL.Where.AddSimplePart("Q3999", rdKopf.Owner)
            Else
                oSQL.From.AddTable(xtbl.ML.Table, JOIN_TYPE.INNER_JOIN)
                oSQL.Where.AddSimplePart("Q06Q3", rdKopf.Key)
                oSQL.Where.AddSimplePart("Q0999", rdKopf.Owner)
            End If

            oSQL.Sort.Add("C6903", False)

            ' Only the first row of the C6903 ordering (second argument False) is read, so the
            ' warning depends on that one export row alone.
            oSQL.MaxRecords = 1
            Dim rdDateiExport As clRowData = oSQL.GetFirstRowData(DataBlock)
            Dim oDatei As clFileTransmission = Nothing

            If rdDateiExport IsNot Nothing Then
                oDatei = New clFileTransmission(DataBlock, rdDateiExport)
            End If

            ' A row with a non-empty error text produces the warning. No row, or an empty error
            ' text, produces the success message.
            If oDatei IsNot Nothing AndAlso IsNotEmpty(oDatei.Errortext) Then
                mdTools.ShowInfo(GetRunningMainForm(), _T("Datei erzeugen"), _T("Die Datei/en wurde/n mit Fehler/n erzeugt."), Nothing, Nothing, Nothing, garveLin.Net.Tools.TaskDialog.TaskDialogIcon.Warning)
            Else
                mdTools.ShowInfo(_T("Datei erzeugen"), _T("Die Datei/en wurde/n erfolgreich erzeugt."))
            End If

            If TypeOf frmMain Is frmFrameMeldungBbkInvV Then
                Dim intAngepassteVersion As Integer
                ' The three characters before "_korrektur.xml" are read as the version. For
                ' example, "name_004_korrektur.xml" gives 4 + 1 = 5.
                If strPath.EndsWith("_korrektur.xml") Then
                    intAngepassteVersion = IIf(strPath.Length > 17, MakeInt(strPath.Substring(strPath.Length - 17, 3)) + 1, intAngepassteVersion)
                ElseIf clArchiveStorage.DefaultStorage.IsRealFilesystem Then
                    ' On a real file system the three characters before the last four (".xml") are
                    ' read. For example, "name_012.xml" gives 12 + 1 = 13.
                    intAngepassteVersion = IIf(strPath.Length > 7, MakeInt(strPath.Substring(strPath.Length - 7, 3)) + 1, intAngepassteVersion)
                Else
                    ' When neither rule applies, the version already stored on the header is
                    ' raised by one.
                    intAngepassteVersion = rdKopf.FieldData("Q3803").ValueInteger + 1
                End If
                rdKopf.SetFieldData("Q3803", intAngepassteVersion)
                ' Switches the data pane to its first tab after the version changes.
                DataExplorer.ActiveTab.ActiveDataPane.ShowTab(0)
            End If
            rdKopf.Save(DataBlock)
        End If
    End Sub

    ''' <summary>
    ''' For recipients not in lstAffected, warns about unsaved changes and offers to save them. It
    ''' returns nothing, so callers cannot tell whether the user declined.
    ''' </summary>
    Public Shared Sub CheckDirty(lstAffected As List(Of String), strRecipient As String, DataExplorer As ucDataExplorer)
        If lstAffected.Contains(strRecipient) = False Then
            If DataExplorer.Dirty Then
                ' The first button ("Ja") returns IDOK and saves the explorer. Any other answer
                ' only shows a "not created" notice.
                If mdTools.ShowInfo(GetRunningMainForm(), _T("Ungespeicherte Änderungen"), _T("Die Meldung kann nicht erzeugt werden, solange die Daten nicht vollständig gespeichert sind." & vbCrLf &
                              "Soll jetzt gespeichert werden?"), Nothing, Nothing, {_T("Ja"), _T("Nein")}) = IDOK Then
                    DataExplorer.Save()
                Else
                    mdTools.ShowInfo(_T("Datei nicht erzeugt"), _T("Die Datei konnte nicht erzeugt werden."))
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Copies the current header and its reports into a following period the user picks, then
    ''' selects the new header.
    ''' </summary>
    Public Sub mnuMeldungDatenKopieren(ByVal sender As System.Object)


        ' The source is the header row currently loaded in the data block, not necessarily the
        ' item selected in the explorer.
        Dim oKopfAlt As clRowData = DataBlock.Rows(xtbl.MK.Table)
        Dim newItem As clRowIdentifier = DataExplorer.SelectedItem

        Dim strOldTerm As String = oKopfAlt.FieldData("Q3800").ValueString
        ' Nothing or an empty term means the period dialog was cancelled, and nothing is copied.
        Dim strTerm = AskPeriodToCopy(strOldTerm)
        If Not IsEmpty(strTerm) Then
            Dim sqlMLAlt As New clSQLQueryNew(xtbl.ML.Table, enSqlFlags.None)
            sqlMLAlt.Fields.AddRange(xtbl.ML.Table.NormalFields())
            sqlMLAlt.Where.AddSimplePart("Q06Q3", oKopfAlt.Key)
            sqlMLAlt.Where.AddSimplePart("Q0999", oKopfAlt.Owner)

            ' A header without reports is not copied at all, and the user gets no message.
            Dim aMeldungenAlt As clRowData() = sqlMLAlt.GetRowDataList(DataBlock).ToArray()
            If aMeldungenAlt.Length = 0 Then
                Exit Sub
            End If


            ' For CRS or FATCA headers the user confirms first. "Auswahl" is offered only when
            ' there is more than one report to choose from.
            If oKopfAlt.FieldData("Q3815").ValueString.ContainsAnyOf("CRS", "FATCA") Then
                Dim result = 0
                If aMeldungenAlt.Length = 1 Then
                    result = ShowInfo(_T("Daten kopieren"), _T("Wollen Sie die Daten in den nächsten Zeitraum kopieren?"), Nothing, Nothing, _Option("Ja", IDOK), _Option("Abbruch", IDCANCEL))
                Else
                    result = ShowInfo(_T("Daten kopieren"), _T("Wollen Sie die Daten in den nächsten Zeitraum kopieren?"), Nothing, Nothing, _Option("Ja", IDOK), _Option("Auswahl", IDYES), _Option("Abbruch", IDCANCEL))
                End If

                If result = IDCANCEL Then
                    Exit Sub
                End If

                If result = IDYES Then
                    ' The user's selection replaces the queried list. An empty or Nothing
                    ' selection cancels the copy before any header is created.
                    aMeldungenAlt = clReporting.GetMultiValueBoxForReports(DataBlock, oKopfAlt)

                    If aMeldungenAlt Is Nothing OrElse aMeldungenAlt.Length = 0 Then
                        Exit Sub
                    End If
                End If
            End If


            ' Four progress steps: header, reports, display refresh and finish.
            Using oProgress = New clProgressCallback(4)
                oProgress.Message = _T("Kopiere Meldungskopf")
                oProgress.ShowDialog(Me)

                ' The new header for strTerm is created before any report is copied, so every copy
                ' can point at its key.
                Dim oKopfNeu As clRowData = clReporting.CopyMeldungsKopf(DataBlock, oKopfAlt, strTerm)

                oProgress.Increment(1, _T("Kopiere Meldungsdatensatz"))

                ' When a report row is selected and the new header's recipient contains one of
                ' these codes, only that row is copied. Exit Sub leaves the Using block, so the
                ' refresh and the success message below are skipped.
                If oKopfNeu.FieldData("Q3815").ValueString.ContainsAnyOf("BBk_AWS", "CRS", "FATCA", "BZSt_DAC6", "BZSt_FSAK") Then
                    If DataExplorer.SelectedItem()?.TableID = "Q0" Then
                        newItem = CopyMeldungsDaten(DataBlock.GetRow(DataExplorer.SelectedItem()), oKopfNeu, Nothing, True)
                        Exit Sub
                    End If
                End If

                ' For other recipients the report query is rebuilt so that each plan yields a
                ' single row.
                If Not oKopfAlt.FieldData("Q3815").ValueString.ContainsAnyOf("CRS", "FATCA") Then
                    ' Single quotes are doubled so that key and owner can sit inside the SQL
                    ' string literals of the subqueries below.
                    Dim strKeySql As String = If(oKopfAlt.Key, "").Replace("'", "''")
                    Dim strOwnerSql As String = If(oKopfAlt.Owner, "").Replace("'", "''")
                    sqlMLAlt.Fields.Remove(DataBlock.FieldMap("Q0000"))
                    sqlMLAlt.Fields.Remove(DataBlock.FieldMap("Q0817"))
                    ' The two removed fields are replaced by computed columns named ML_ID and
                    ' ML_FinalReport. The ID is the smallest report ID under the old header for
                    ' the same plan.
                    sqlMLAlt.Fields.Add(New clSQLQueryNew.clConstantField($"(SELECT MIN(ML_ID) FROM AIFM_ML_Meldungen ML WHERE ML.ML_MeldungsKopfID = '{strKeySql}' AND ML.ML_Owner = '{strOwnerSql}' AND ML.ML_PlanID = AIFM_ML_Meldungen.ML_PlanID)", "ML_ID"))
                    ' The final-report value is the largest integer value of ML_FinalReport among
                    ' the old header's reports whose plan has the same product.
                    sqlMLAlt.Fields.Add(New clSQLQueryNew.clConstantField($"(SELECT MAX(TRY_CAST(ML_FinalReport AS INTEGER)) FROM AIFM_ML_Meldungen ML INNER JOIN AIFM_PL_Planungen PL ON ML.ML_PlanID = PL.PL_ID AND PL.PL_Produkt = (SELECT IsNull((AIFM_PL_Planungen.PL_Produkt), '') FROM AIFM_PL_Planungen WHERE AIFM_ML_Meldungen.ML_PlanID = AIFM_PL_Planungen.PL_ID AND AIFM_ML_Meldungen.ML_Owner = AIFM_PL_Planungen.PL_Owner) WHERE ML.ML_MeldungsKopfID = '{strKeySql}' AND ML.ML_Owner = '{strOwnerSql}')", "ML_FinalReport"))
                    ' Grouping by all remaining normal fields collapses reports that differ only
                    ' in ID and final-report flag. For example, two reports for one plan become a
                    ' single row that carries the smaller ID.
                    sqlMLAlt.GroupBy.AddRange(xtbl.ML.Table.NormalFields())
                    sqlMLAlt.GroupBy.Remove(DataBlock.FieldMap("Q0000"))
                    sqlMLAlt.GroupBy.Remove(DataBlock.FieldMap("Q0817"))
                    aMeldungenAlt = sqlMLAlt.GetRowDataList(DataBlock).ToArray

                    For Each rdMeldungAlt As clRowData In aMeldungenAlt
                        CopyMeldungsDaten(rdMeldungAlt, oKopfNeu)
                    Next
                Else
                    ' For CRS and FATCA each report is copied individually, and the question about
                    ' copying accounts is asked at most once.
                    Dim blnShowMessage = False
                    Dim blnCopyAccounts = False
                    For Each rdMeldungAlt As clRowData In aMeldungenAlt
                        Dim rdOldPlan = DataBlock.QueryRow(New clRowIdentifier(rdMeldungAlt.FieldData("Q06P0").ValueString, rdMeldungAlt.FieldData("Q0999").ValueString, xtbl.PL.Table), False)
                        ' The question comes at the first plan whose P0801 value is empty, and its
                        ' answer is reused for all later reports. If no plan has an empty value,
                        ' blnCopyAccounts stays False.
                        If Not blnShowMessage AndAlso IsEmpty(rdOldPlan.FieldData("P0801").ValueString) Then
                            blnCopyAccounts = (ShowInfo(_T("Daten kopieren"), _T("Sollen die Konten mitkopiert werden?"), Nothing, Nothing, _Option("Ja", IDOK), _Option("Nein", IDCANCEL)) = IDOK)
                            blnShowMessage = True
                        End If
                        CopyMeldungsDaten(rdMeldungAlt, oKopfNeu, oProgress, blnCopyAccounts)
                    Next
                End If

                ' The new header becomes the item to select, replacing the identifier taken at the
                ' start.
                newItem = oKopfNeu.Identifier

                oProgress.Increment(1, _T("Aktualisiere Anzeige"))
                If newItem IsNot Nothing Then
                    ' Refreshing and selecting run through Invoke on the form's thread. Any
                    ' exception there is logged and ignored, so the copy still counts as done.
                    Me.Invoke(Sub()
                                  Try
                                      Me.Refresh()
                                      Me.DataExplorer.SelectItem(newItem.Clone)
                                  Catch ex As Exception
                                      mdLogger.SilentlyIgnoreException(ex)
                                  End Try
                              End Sub)
                End If
                oProgress.Increment(1)
            End Using

            ' The success message is shown once the copy has run to this point.
            If newItem IsNot Nothing Then
                ShowInfo(_T("Daten kopieren"), _T("Die Daten wurden erfolgreich in den nächsten Zeitraum kopiert."))
            End If
        End If

    End Sub


    ''' <summary>
    ''' Suggests the period after strOldTerm in a term input dialog and returns the term the user
    ''' confirms, or Nothing if the dialog does not end with Ok.
    ''' </summary>
    Protected Function AskPeriodToCopy(strOldTerm As String) As String
        Dim calcTActOldTerm = New clCalcTerms(strOldTerm)
        Dim frmCalcTermForm = New frmCalcTermInput()
        frmCalcTermForm.Text = _T("Periode auswählen")

        ' A three-quarterly term ending in "X1" is replaced by the quarterly term that contains
        ' ShiftDate applied to its last date with 1. Every other term is moved forward by one of
        ' its own periods.
        If calcTActOldTerm.TermType = clCalcTerms.enCalcTermTypes.enThreeQuarterly AndAlso calcTActOldTerm.Term.EndsWith("X1") Then
            calcTActOldTerm = New clCalcTerms(clCalcTerms.enCalcTermTypes.enQuarterly, ShiftDate(calcTActOldTerm.LastDate, 1))
        Else
            calcTActOldTerm.ShiftTerm(1)
        End If

        frmCalcTermForm.UpdateCalcTerm(calcTActOldTerm, False)
        frmCalcTermForm.ShowDialogWithPos(Me)

        If frmCalcTermForm.Result = MsgBoxResult.Ok Then
            Return frmCalcTermForm.Navigator.CurrentTerm
        Else
            Return Nothing
        End If
    End Function


    ''' <summary>
    ''' Offers to anonymise either the selected record or, through the mass-anonymisation dialog,
    ''' all reporting data starting from the current header.
    ''' </summary>
    Public Overrides Sub AnonymisePerson()
        Select Case ShowInfo(_T("Anonymisierung"), _T("Wollen Sie die Meldewesen-Daten anonymisieren?"), Nothing, Nothing, _T("Ausgewählten Datensatz anonymisieren"), _T("Massen-Anonymisierung"), _T("Abbrechen"))
            Case IDOK
                Call AnonymisePerson(DataExplorer.ActiveTab.SelectedItem, True)
            Case IDYES
                Dim frmDialog = New frmCustomFormDialog(DataBlock, "Reporting_MassAnonymize", _T("Meldewesen-Daten anonymisieren"), "", False, False, SoftwareIconName)
                Call frmDialog.ShowAndFill(DataBlock.GetRowIdentifier(xtbl.MK.Table), False, Nothing, Me)
        End Select
    End Sub

    ''' <summary>
    ''' Anonymises the rows related to ri. Person tables use the base implementation. Reporting
    ''' tables overwrite the configured fields and set their anonymised flag, and any other table
    ''' only gets a notice.
    ''' </summary>
    Public Overloads Sub AnonymisePerson(ri As clRowIdentifier, bAskSave As Boolean)
        Select Case ri.TableID
            Case "B0", "10", "50"
                Call MyBase.AnonymisePerson()
            Case "Q0", "Q4", "Q6", "Q3"

                Dim oRowObjects = New clRowObjectsBulk()

                Dim params As Dictionary(Of String, String) = New Dictionary(Of String, String)
                ' A report ("Q0") query covers only its detail and sub-detail rows, a detail
                ' ("Q4") covers itself and its sub-details, and a sub-detail ("Q6") or header
                ' ("Q3") covers only itself.
                If ri.TableID = "Q0" Then
                    params.Add("Q4", $"SELECT * FROM AIFM_MD_MeldungsDetails WHERE MD_MeldungID = @ID AND MD_Owner = @Owner")
                    params.Add("Q6", $"SELECT AIFM_MS_MeldungsSubDetails.* FROM AIFM_MS_MeldungsSubDetails INNER JOIN AIFM_MD_MeldungsDetails ON MD_ID = MS_MeldungsDetailID AND MD_Owner = MS_Owner WHERE MD_MeldungID = @ID AND MD_Owner = @Owner")
                ElseIf ri.TableID = "Q4" Then
                    params.Add("Q4", $"SELECT * FROM AIFM_MD_MeldungsDetails WHERE MD_ID = @ID AND MD_Owner = @Owner")
                    params.Add("Q6", $"SELECT AIFM_MS_MeldungsSubDetails.* FROM AIFM_MS_MeldungsSubDetails INNER JOIN AIFM_MD_MeldungsDetails ON MD_ID = MS_MeldungsDetailID AND MD_Owner = MS_Owner WHERE MD_ID = @ID AND MD_Owner = @Owner")
                ElseIf ri.TableID = "Q6" Then
                    params.Add("Q6", $"SELECT * FROM AIFM_MS_MeldungsSubDetails WHERE MS_ID = @ID AND MS_Owner = @Owner")
                ElseIf ri.TableID = "Q3" Then
                    params.Add("Q3", $"SELECT * FROM AIFM_MK_MeldungsKopf WHERE MK_ID = @ID AND MK_Owner = @Owner")
                End If
                For Each kvp As KeyValuePair(Of String, String) In params
                    ' Every query uses the same @ID and @Owner parameters, taken from ri's key and
                    ' owner.
                    For Each rd In DataBlock.GetDataEngine().GetRowDataList(kvp.Value, {DBLayer.NewParameter("ID", ri.Key), DBLayer.NewParameter("Owner", ri.Owner)})
                        Dim blnProcessed As Boolean = False
                        ' The configured list is split on commas and each entry is trimmed, so
                        ' spaces after commas do not matter.
                        For Each strField As String In Settings.DBProps.FieldsToAnonymise.Value.Split(","c)
                            strField = strField.Trim
                            ' A field applies only to the rows of the query whose key begins its
                            ' code. For example, an entry starting with "Q6" changes only
                            ' sub-detail rows.
                            If strField.StartsWith(kvp.Key) Then
                                blnProcessed = True
                                ' Non-empty text and memo fields get a fixed mask. Empty text
                                ' fields and every other field type are set to Nothing.
                                If FieldMap(strField).FieldType.IsOneOf(enFieldType.enMemo, enFieldType.enString) Then
                                    If IsNotEmpty(rd.FieldData(strField).ValueString) Then
                                        rd.SetFieldData(strField, "xxxxxxxxxx")
                                    Else
                                        rd.SetFieldData(strField, Nothing)
                                    End If
                                Else
                                    rd.SetFieldData(strField, Nothing)
                                End If
                            End If
                        Next
                        ' Only rows that had at least one configured field get the flag field (for
                        ' example "Q4913" for detail rows) and are queued for saving. Untouched
                        ' rows are not written.
                        If blnProcessed Then
                            rd.SetFieldData($"{kvp.Key}913", True)
                            rd.SaveBulk(oRowObjects)
                        End If
                    Next
                Next
                ' All queued rows are written in one bulk save after every query has been
                ' processed.
                oRowObjects.SaveAnonymise(DataBlock)
                DataExplorer.ReselectItem()
            Case Else
                ' Any other table ID is refused with a message that contains the record's
                ' serialized identifier.
                Call ShowInfo(_T("Aktion nicht ausgeführt"), _TF("Der Datensatz {0} kann nicht anonymisiert werden.", ri.SerializeWithUnderscores()))
        End Select
    End Sub

    ''' <summary>
    ''' Kopiert die Meldedaten in den neuen Zeitraum
    ''' </summary>
    Protected Overridable Function CopyMeldungsDaten(rdOldMeldungsdaten As clRowData, oKopfNeu As clRowData, Optional oProgress As clProgressCallback = Nothing, Optional bCopyAccounts As Boolean = True) As clRowIdentifier
        ' The clone gets the table's next counter value as its new key, so the old report stays
        ' unchanged.
        Dim rdMeldungNeu As clRowData = rdOldMeldungsdaten.CloneForAddNew(rdOldMeldungsdaten.Table.GetCounterValue(DataBlock))

        'Hauptschlüssel wird übergeben
        rdMeldungNeu.SetFieldData("Q06Q3", oKopfNeu.Key)
        'Rücksetzen Meldestatus
        rdMeldungNeu.SetFieldData("Q0199", False)
        rdMeldungNeu.SetFieldData("Q0191", False)
        'Fehlertext zurücksetzen
        rdMeldungNeu.SetFieldData("Q0213", Nothing)

        ' The period field exists only in some field maps. Without it, the new report keeps the
        ' old report's period value.
        If FieldMap.ContainsKey("Q0800") Then
            rdMeldungNeu.SetFieldData("Q0800", oKopfNeu.FieldData("Q3800").ValueString)
        End If

        ' For recipients starting with "ESMA" the required period fields are filled in from the
        ' new header's term.
        If oKopfNeu.FieldData("Q3815").ValueString.StartsWith("ESMA") Then
            'Pflichtdaten bei der Meldung setzen
            'Periode melden
            Dim ctUeb = New clCalcTerms(oKopfNeu.FieldData("Q3800").ValueString)

            Dim strPeriode As String
            ' A six-character term contributes its last two characters as the period code. Any
            ' other length counts as a yearly period "Y1".
            If ctUeb.Term.Length = 6 Then
                strPeriode = ctUeb.Term.ToString().Right(2)
            Else
                'Jahresperiode
                strPeriode = "Y1"
            End If
            rdMeldungNeu.SetFieldData("Q0002", ctUeb.FirstDate)
            rdMeldungNeu.SetFieldData("Q0003", ctUeb.LastDate)
            rdMeldungNeu.SetFieldData("Q0004", strPeriode)
            rdMeldungNeu.SetFieldData("Q0005", ctUeb.FirstDate.Year)
        End If

        ' Resets Q0813 on the copy as well.
        rdMeldungNeu.SetFieldData("Q0813", False)

        ' The report is saved before its details so that its key exists when they point at it.
        rdMeldungNeu.Save(DataBlock)


        Dim sqlOldMeldDetail = New clSQLQueryNew()
        sqlOldMeldDetail.Fields.AddRange(xtbl.MD.Table.NormalFields())
        ' Details are read from the old report by its key and owner.
        sqlOldMeldDetail.Where.AddSimplePart("Q46Q0", rdOldMeldungsdaten.Key)
        sqlOldMeldDetail.Where.AddSimplePart("Q4999", rdOldMeldungsdaten.Owner)


        For Each rdOldMeldungsdetails In sqlOldMeldDetail.GetRowDataList(DataBlock)
            Dim rdMeldungsdetails = rdOldMeldungsdetails.CloneForAddNew(rdOldMeldungsdetails.Table.GetCounterValue(DataBlock))

            'Hauptschlüssel wird übergeben
            rdMeldungsdetails.SetFieldData("Q46Q0", rdMeldungNeu.Key)

            ' Each detail is saved before its sub-details so that their link value can be read
            ' from it.
            rdMeldungsdetails.Save(DataBlock)


            Dim sqlOldMeldSubDetail = New clSQLQueryNew()
            sqlOldMeldSubDetail.Fields.AddRange(xtbl.MS.Table.Fields)
            ' Sub-details are selected by the old detail key only, without an owner condition.
            sqlOldMeldSubDetail.Where.AddSimplePart("Q66Q4", rdOldMeldungsdetails.Key)

            For Each rdOldSubDetails In sqlOldMeldSubDetail.GetRowDataList(DataBlock)
                Dim rdSubDetail = rdOldSubDetails.CloneForAddNew(rdOldSubDetails.Table.GetCounterValue(DataBlock))
                'Hauptschlüssel wird übergeben
                rdSubDetail.SetFieldData("Q66Q4", rdMeldungsdetails.FieldData("Q4000").Value)

                rdSubDetail.Save(DataBlock)
            Next
        Next

        Return rdMeldungNeu.Identifier
    End Function

    ''' <summary>
    ''' Empty hook that a derived form can override.
    ''' </summary>
    Protected Overridable Sub UpdateMeldungsDatesKopf()
    End Sub


    Public Overridable Sub mnuReportingConfigReportsUpdateReports(sender As Object)
        ' The default reports that automatic creation is not available; a derived form can
        ' override it.
        ShowError(_T("Das automatische Anlegen der Meldungen wurde für dieses Modul noch nicht implementiert."))
    End Sub

    ''' <summary>
    ''' Asks whether to create reports. Only "Ja (Auswahl)" (IDYES) opens a plan picker limited by
    ''' strFilter and returns the chosen identifiers. Every other answer returns Nothing, so a
    ''' caller cannot tell "Ja (Alle)" from cancel.
    ''' </summary>
    Public Function GetPossibleReports(strFilter As String) As List(Of clRowIdentifier)
        If mdTools.ShowInfo(GetRunningMainForm(), _T("Meldungen anlegen"), _T("Sollen die Meldungen jetzt angelegt werden?"), Nothing, Nothing, {"Ja (Alle)", "Ja (Auswahl)", "Abbrechen"}) = IDYES Then

            Dim colRowIdentifiers As New List(Of clRowIdentifier)
            Dim strWin = New frmComboBoxBox(DataBlock)
            Dim tlPlaene As New ucDataExplorer.TabLevel()
            tlPlaene.Table = "P0"
            tlPlaene.Fields = Settings.DBProps.DefaultListFields(tlPlaene.Table, True)
            tlPlaene.Icon = TableMap(tlPlaene.Table).Icon
            tlPlaene.StaticFilter = strFilter
            tlPlaene.SortFields = {"P06Q2", "P0621"}

            ' The picker adds the chosen identifiers to colRowIdentifiers, which is returned even
            ' when it stays empty.
            strWin.AskMultiIdentifiers(DataBlock, _T("Pläne wählen"), New ucDataExplorer.TabLevel() {tlPlaene}, Nothing, Nothing, colRowIdentifiers, GetRunningMainForm())
            Return colRowIdentifiers
        End If
        Return Nothing
    End Function

    <Obsolete("mnuReportingConfigReportsUpdateReports verwenden")>
    Public Overridable Sub mnuMeldungUpdateMeldungen(sender As Object)
        ' The obsolete entry checks the right under the new menu name before forwarding.
        If RightsManager.CheckRight("mnuReportingConfigReportsUpdateReports") Then
            Call mnuReportingConfigReportsUpdateReports(sender)
        End If
    End Sub

    Public Sub mnuReportingConfigReportsUpdatePlans(sender As Object)
        Call UpdatePlanungenInternal(DataExplorer, DataBlock, Me)
    End Sub

    <Obsolete("mnuReportingConfigReportsUpdatePlans verwenden")>
    Public Sub mnuMeldungUpdatePlanungen(sender As Object)
        If RightsManager.CheckRight("mnuReportingConfigReportsUpdateReports") Then
            Call mnuReportingConfigReportsUpdatePlans(sender)
        End If
    End Sub

    ''' <summary>
    ''' Creates missing report definitions for products while a report type ("Q2") is selected.
    ''' Products that already have a definition for that type are skipped.
    ''' </summary>
    Public Shared Sub UpdatePlanungenInternal(DataExplorer As ucDataExplorer, Datablock As clDataBlock, frm As frmDataExplorerForm)
        If MakeText(DataExplorer.ActiveTab?.SelectedItem?.TableID) <> "Q2" Then
            ShowError(_T("Die Definitionen können nur nach Auswahl eines Meldungstyps aktualisiert werden."))
            Exit Sub
        End If

        Dim oSQL = New clSQLQueryNew(xtbl.PR.Table)
        ' Collects product IDs from the 21000 field.
        oSQL.Fields.Add("21000")

        Dim strApp As String = String.Empty

        ' The token comes from the running main form. If that form is not a frmFrameMeldungen, it
        ' stays empty.
        If TypeOf GetRunningMainForm() Is frmFrameMeldungen Then
            strApp = DirectCast(GetRunningMainForm(), frmFrameMeldungen).Token
        End If

        Dim strMeldungsArt = Datablock("Q2000").ValueString
        Dim oSQLPL = New clSQLQueryNew()
        oSQLPL.Fields.Add("P0621")
        ' For InvV, definitions from every type starting with "InvV" count as existing. Otherwise
        ' only the selected type is considered.
        If strApp = "InvV" Then
            oSQLPL.Where.AddSimplePart("P06Q2", "InvV%", enClause_Operator.Clause_Like)
        Else
            oSQLPL.Where.AddSimplePart("P06Q2", strMeldungsArt)
        End If

        Dim colRIProduct As New List(Of clRowIdentifier)
        ' "Ja (Alle)" keeps every product, "Ja (Auswahl)" limits them to the picked ones, and 3000
        ' ends without changes.
        Select Case mdTools.ShowInfo(GetRunningMainForm(), _T("Definitionen anlegen"), _T("Sollen die Definitionen jetzt angelegt werden?"), Nothing, Nothing, {"Ja (Alle)", "Ja (Auswahl)", "Abbrechen"})
            Case IDYES
                Dim strWin = New frmComboBoxBox(Datablock)
                Dim tlPlaene As New ucDataExplorer.TabLevel()
                tlPlaene.Table = "21"
                tlPlaene.Fields = Settings.DBProps.DefaultListFields(tlPlaene.Table, True)
                tlPlaene.Icon = TableMap(tlPlaene.Table).Icon
                strWin.AskMultiIdentifiers(Datablock, _T("Produkt/e wählen"), New ucDataExplorer.TabLevel() {tlPlaene}, Nothing, Nothing, colRIProduct, frm)
                oSQL.Where.Parts.Add(New clSQLQueryNew.clConditionIn("21000", Datablock.QueryRows(colRIProduct.ToArray()).Select(Function(oRD) oRD.FieldData("21000").ValueString)))
            Case 3000
                Exit Sub
        End Select


        ' Each existing definition value is recorded once, so the NOT IN list has no duplicates.
        Dim colExits As New List(Of String)
        For Each rdDefinition In oSQLPL.GetRowDataList(Datablock)
            If Not colExits.Contains(rdDefinition.FieldData("P0621").ValueString) Then
                colExits.Add(rdDefinition.FieldData("P0621").ValueString)
            End If
        Next
        oSQL.Where.Parts.Add(New clSQLQueryNew.clConditionNotIn("21000", colExits))

        Dim lPlaene = oSQL.GetRowDataList(Datablock)
        Dim intCount As Integer = 0
        ' The progress bar is sized to the number of products. AddMissingReportingDefinitions
        ' reports back through intCount how many definitions it created.
        Using oProgress = New clProgressCallback(lPlaene.Count)
            oProgress.Message = _T("Definitionen werden angelegt")
            oProgress.ShowDialog(frm)
            Call clPlan.AddMissingReportingDefinitions(Datablock, lPlaene, strApp, strMeldungsArt, oProgress, intCount)
        End Using

        mdTools.ShowInfo(_T("Definitionen anlegen"), _TF("Es wurden {0} Definitionen angelegt.", intCount))

        ' Requery makes the new definitions visible.
        frm.DataExplorer.Requery()
    End Sub

    Public Sub mnuMeldungPostenAktualisieren(ByVal sender As System.Object)
        MeldungPostenAktualisieren(DataBlock, Me, False, Recipient, Nothing)
    End Sub

    Public Sub mnuMeldungWerteImportieren(ByVal sender As System.Object)
        MeldungWerteImportieren(True)
    End Sub

    ''' <summary>
    ''' Imports values from an Excel file for the current header, or opens the matching import
    ''' template. The bImportFile argument is not read.
    ''' </summary>
    Public Sub MeldungWerteImportieren(bImportFile As Boolean)
        Dim rdKopf As clRowData = DataBlock.GetRow(xtbl.MK.Table)

        Dim result = 0
        result = ShowInfo(_T("Werte importieren"), _T("Sollen die Werte importiert werden?"), Nothing, Nothing, "Werte importieren", "Importvorlage öffnen", "Abbrechen")

        Select Case result
            Case IDOK
                Dim oFC As New clCommonDialog
                Dim strFilename = ""
                ' The import runs only if a .xlsx file was chosen and it exists.
                If oFC.VBGetOpenFileName(strFilename, , True, , , ,
                                         "Excel (*.xlsx)|*.xlsx",
                                          1) AndAlso
                   IO.File.Exists(strFilename) Then

                    Using strm = clArchiveStorage.OpenArchiveFileStreamForReading(strFilename, True)
                        ' The key field for matching rows depends on the recipient. Any other
                        ' recipient opens the stream but imports nothing.
                        Select Case Recipient
                            Case "BBk_AUSWI", "BBk_InvV"
                                ImportValues(Recipient, strm, strFilename, "P0621", DataBlock)
                            Case "BBk_AWZEL"
                                ImportValues(Recipient, strm, strFilename, "P1999", DataBlock)
                        End Select
                    End Using
                End If
            Case IDYES
                OpenValueTemplateFile(Recipient)
        End Select
    End Sub

    Public Sub mnuReportingConfigDataImportTemplatesValues(sender As Object)
        OpenValueTemplateFile(Recipient)
    End Sub

    <Obsolete("mnuReportingConfigDataImportTemplatesValues verwenden")>
    Public Sub mnuMeldungImportTemplatesValues(sender As Object)
        If RightsManager.CheckRight("mnuReportingConfigDataImportTemplatesValues") Then
            Call mnuReportingConfigDataImportTemplatesValues(sender)
        End If
    End Sub

    Public Sub mnuMeldungPostenImportieren(ByVal sender As System.Object)
        MeldungPostenAktualisieren(DataBlock, Me, True, Recipient, Nothing)
    End Sub

    ''' <summary>
    ''' Updates or imports items, accounts or details for the selected header, or for one selected
    ''' report. With lstFeedback present, result messages go into that list instead of dialogs. With
    ''' oProgress present, this run becomes step one of the caller's progress.
    ''' </summary>
    Public Shared Sub MeldungPostenAktualisieren(DataBlock As clDataBlock, oForm As frmDataExplorerForm, bImportFile As Boolean, strRecipient As String, Optional ByRef lstFeedback As List(Of String) = Nothing, Optional oProgress As clProgressCallback = Nothing)
        ' Report rows are accepted only for the listed recipients; header rows are accepted for
        ' any recipient.
        If MakeText(oForm.DataExplorer.ActiveTab?.SelectedItem?.TableID) = "Q0" AndAlso {"BZSt_CRS", "BBk_AWS", "BZSt_FATCA", "BZSt_FSAK", "BZSt_DAC6", "BBk_AUSWI", "FO_FEIN"}.Contains(strRecipient) OrElse
           MakeText(oForm.DataExplorer.ActiveTab?.SelectedItem?.TableID) = "Q3" Then
            ' Nullable count passed ByRef down to the helpers, which add to it the rows they
            ' delete.
            Dim nDeleteCount As Integer? = 0
            Dim rdKopf As clRowData = DataBlock.Rows(xtbl.MK.Table)
            Dim strMeldung As String = ""
            Try
                ' The rights per table decide which tables the import may touch, and they also
                ' collect the add and update counts shown at the end.
                Dim oRights As New Dictionary(Of TableMap.Entry, clImport.clImportRights)
                If {"BZSt_CRS", "BZSt_FATCA", "BZSt_FSAK", "BZSt_DAC6"}.Contains(strRecipient) Then
                    Dim lstOptions As New List(Of String) From {_Option("Ja", IDOK)}
                    ' Only CRS and FATCA offer the template button. 2000 means cancel and 3000
                    ' opens the template instead of importing.
                    If strRecipient.IsAnyOf("BZSt_CRS", "BZSt_FATCA") Then
                        lstOptions.Add(_Option("Importvorlage öffnen", 3000))
                    End If
                    lstOptions.Add(_Option("Abbrechen", 2000))
                    Dim intResult As Integer = mdTools.ShowInfo(oForm, _T("Konten aktualisieren/importieren"), _T("Sollen die Konten aktualisiert/importiert werden?"), Nothing, Nothing, lstOptions.ToArray())
                    If intResult = 2000 Then
                        Exit Sub
                    End If
                    If intResult = 3000 Then
                        OpenValueTemplateFile(strRecipient)
                        Exit Sub
                    End If
                    oRights.Add(xtbl.MD.Table, New clImport.clImportRights(True, True))
                    oRights.Add(xtbl.MS.Table, New clImport.clImportRights(True, True))
                ElseIf TypeOf oForm Is frmFrameMeldungBbkAWS Then
                    If mdTools.ShowInfo(oForm, _T("Details aktualisieren/importieren"), _T("Sollen die Details aktualisiert/importiert werden?"), Nothing, Nothing, {_T("Ja"), _T("Nein")}) <> IDOK Then
                        Exit Sub
                    End If
                    oRights.Add(xtbl.MD.Table, New clImport.clImportRights(True, True))
                Else
                    ' Other recipients ask whether to update the structure, but only when no
                    ' feedback list is given, so a caller collecting feedback runs without this
                    ' question.
                    If lstFeedback Is Nothing AndAlso mdTools.ShowInfo(oForm, _T("Aufbau aktualisieren"), _T("Soll der Aufbau aktualisiert werden?"), Nothing, Nothing, {_T("Ja"), _T("Nein")}) <> IDOK Then
                        Exit Sub
                    End If
                    oRights.Add(xtbl.PP.Table, New clImport.clImportRights(True, False))
                    oRights.Add(xtbl.PN.Table, New clImport.clImportRights(True, False))
                    oRights.Add(xtbl.BT.Table, New clImport.clImportRights(True, False))
                    oRights.Add(xtbl.MO.Table, New clImport.clImportRights(True, False))
                End If

                Dim oSQL As New clSQLQueryNew()
                oSQL.Fields.AddRange(xtbl.ML.Table.Fields)
                oSQL.Where.AddSimplePart("Q06Q3", rdKopf.Key)
                oSQL.Where.AddSimplePart("Q0999", rdKopf.Owner)
                ' With a report row selected, only that report is processed; with a header
                ' selected, all of its reports are.
                If MakeText(oForm.DataExplorer.ActiveTab?.SelectedItem?.TableID) = "Q0" Then
                    oSQL.Where.AddSimplePart(oForm.DataExplorer.ActiveTab?.SelectedItem)
                End If

                Dim lstMeldungen = oSQL.GetRowDataList(DataBlock)
                Dim lstNoSource As New List(Of clRowData)
                Dim oSubProgress As clProgressCallback
                ' Without a caller's progress a new dialog is sized to the report count. Otherwise
                ' a cancelled caller ends at once, and this run becomes a sub-step of the caller.
                If oProgress Is Nothing Then
                    oSubProgress = New clProgressCallback(lstMeldungen.Count, oForm)
                Else
                    If oProgress.UserTerminated Then
                        Exit Sub
                    End If
                    oSubProgress = oProgress.SubProgress(1, _T("Schritt 1/4 Aufbau aktualisieren"))
                End If

                Using oSubProgress
                    Dim lstErrors As New List(Of String)
                    For Each rdML In lstMeldungen
                        strMeldung = rdML.FieldData("Q0500").ValueString
                        oSubProgress.Message = strMeldung & " - Aktualisierung/Import"
                        Dim rdPlan = DataBlock.QueryRow(New clRowIdentifier(rdML.FieldData("Q06P0").ValueString, rdML.FieldData("Q0999").ValueString, xtbl.PL.Table), False)
                        ' Cancelling in the sub-progress also ends the caller's progress, so the
                        ' caller can see UserTerminated and stop.
                        If oSubProgress.UserTerminated Then
                            If oProgress IsNot Nothing Then
                                oProgress.Terminate()
                            End If
                            Exit Sub
                        End If
                        ' Plans with an empty P0801 are collected for the notice below but are
                        ' still passed to the update.
                        If IsEmpty(rdPlan.FieldData("P0801").ValueString.Trim()) Then
                            lstNoSource.Add(rdPlan)
                        End If
                        ' When feedback is collected, per-report error messages are not shown but
                        ' gathered in lstErrors, which is shown once after the loop.
                        If lstFeedback Is Nothing Then
                            PostenAktualisieren(DataBlock, oForm, bImportFile, rdML, rdPlan, oRights, oSubProgress, strRecipient, nDeleteCount, lstErrors, False)
                        Else
                            PostenAktualisieren(DataBlock, oForm, bImportFile, rdML, rdPlan, oRights, oSubProgress, strRecipient, nDeleteCount, lstErrors, True)
                        End If
                    Next
                    If lstErrors.Count > 0 Then
                        ShowError(String.Join(vbCrLf, lstErrors))
                    End If
                End Using

                Dim strMessage As String = String.Empty
                ' The notice appears only when some but not all plans lack a source. It lists them
                ' ordered by P06Q2 and then P0621.
                If lstNoSource.Any() AndAlso lstNoSource.Count <> lstMeldungen.Count Then
                    strMessage = _T("Die folgenden Definitionen enthalten keine Datenquelle und wurden nicht aktualisiert. Bitte Posten sowie Werte prüfen:")
                    For Each rdDefinition In lstNoSource.OrderBy(Function(rdPL) rdPL.FieldData("P06Q2").ValueString).ThenBy(Function(rdPL) rdPL.FieldData("P0621").ValueString)
                        strMessage = strMessage & vbCrLf & _TF("{0} - {1}", rdDefinition.FieldData("P06Q2").ValueString, rdDefinition.FieldData("P0621").ValueString)
                    Next
                    mdTools.ShowInfo(oForm, _T("Konten aktualisieren/importieren"), strMessage)
                End If

                ' The summary adds detail and sub-detail counts for CRS and FATCA, uses detail
                ' counts only for the three detail recipients, and uses the item count for
                ' everyone else.
                If {"BZSt_CRS", "BZSt_FATCA"}.Contains(strRecipient) Then
                    If lstFeedback Is Nothing Then
                        mdTools.ShowInfo(oForm, _T("Konten aktualisieren/importieren"), _TF("Es wurden alle Konten aktualisiert. Dabei wurden {0} Datensätze erstellt, {1} Datensätze aktualisiert und {2} Datensätze gelöscht.", oRights(xtbl.MD.Table).CountAdd + oRights(xtbl.MS.Table).CountAdd, oRights(xtbl.MD.Table).CountUpdate + oRights(xtbl.MS.Table).CountUpdate, nDeleteCount))
                    Else
                        lstFeedback.Add(_TF("Es wurden alle Konten aktualisiert. Dabei wurden {0} Datensätze erstellt, {1} Datensätze aktualisiert und {2} Datensätze gelöscht.", oRights(xtbl.MD.Table).CountAdd + oRights(xtbl.MS.Table).CountAdd, oRights(xtbl.MD.Table).CountUpdate + oRights(xtbl.MS.Table).CountUpdate, nDeleteCount))
                    End If
                ElseIf {"BZSt_FSAK", "BBk_AWS", "BZSt_DAC6"}.Contains(strRecipient) Then
                    If lstFeedback Is Nothing Then
                        mdTools.ShowInfo(oForm, _T("Details aktualisieren/importieren"), _TF("Es wurden alle Details aktualisiert. Dabei wurden {0} Datensätze erstellt, {1} Datensätze aktualisiert und {2} Datensätze gelöscht.", oRights(xtbl.MD.Table).CountAdd, oRights(xtbl.MD.Table).CountUpdate, nDeleteCount))
                    Else
                        lstFeedback.Add(_TF("Es wurden alle Details aktualisiert. Dabei wurden {0} Datensätze erstellt, {1} Datensätze aktualisiert und {2} Datensätze gelöscht.", oRights(xtbl.MD.Table).CountAdd, oRights(xtbl.MD.Table).CountUpdate, nDeleteCount))
                    End If
                ElseIf lstFeedback Is Nothing Then
                    mdTools.ShowInfo(oForm, _T("Posten / Aufbau aktualisieren"), _TF("Es wurden alle Posten aktualisiert. Dabei wurden {0} Posten erstellt.", oRights(xtbl.PP.Table).CountAdd))
                Else
                    lstFeedback.Add(_TF("Es wurden alle Posten aktualisiert. Dabei wurden {0} Posten erstellt.", oRights(xtbl.PP.Table).CountAdd))
                End If

                ' The view is refreshed through Invoke; errors there are logged and ignored.
                oForm.Invoke(Sub()
                                 Try
                                     oForm.Refresh()
                                     oForm.DataExplorer.ReselectItem()
                                 Catch ex As Exception
                                     mdLogger.SilentlyIgnoreException(ex)
                                 End Try
                             End Sub)
            Catch ex As Exception
                ' Any failure aborts the loop, and the error dialog names the report that was
                ' being processed.
                ShowError(Nothing, _T("Posten / Aufbau aktualisieren"), ex.Message, _T("Bei der Aktualisierung ist ein Fehler aufgetreten.") & vbCrLf & strMeldung, Nothing)
            End Try
        Else
            ShowHint(_T("Die Kunden/Konten können nur im Reiter ""Meldungen"" aktualisiert werden."))
        End If
        ' Brings the form to the front after every path that reaches here, including refusal and
        ' errors.
        oForm.BringToFront()
    End Sub

    ''' <summary>
    ''' Opens the value or investor import template for a recipient. Both the "BZSt_" codes and the
    ''' country variants of CRS and FATCA share one template, and unknown recipients get a notice.
    ''' </summary>
    Public Shared Sub OpenValueTemplateFile(strRecipient As String)
        Select Case strRecipient
            Case "BBk_AUSWI"
                OpenTemplateFile("Import_AUSWI_Werte")
            Case "BBk_AWZEL"
                OpenTemplateFile("Import_AWZEL_Werte")
            Case "BBk_InvV"
                OpenTemplateFile("Import_InvV_Werte")
            Case "BZSt_CRS", "CRS_DE", "CRS_LU"
                OpenTemplateFile("Import_CRS_Anleger")
            Case "BZSt_FATCA", "FATCA_DE", "FATCA_LU"
                OpenTemplateFile("Import_FATCA_Anleger")
            Case Else
                mdTools.ShowInfo(GetRunningMainForm(), "Aktion nicht möglich", _TF("Für den Meldungstyp {0} ist keine Importvorlage definiert", strRecipient))
        End Select
    End Sub

    Public Sub MeldungBerichtAnzeigen(strName As String)
        BerichtAnzeigen(strName, Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Switches the form icon when importing from a file, then passes everything on to
    ''' clReporting.PostenAktualisieren without its extra argument.
    ''' </summary>
    Private Shared Sub PostenAktualisieren(Datablock As clDataBlock, oForm As frmDataExplorerForm, bImportFile As Boolean, rdML As clRowData, rdPlan As clRowData, oRights As Dictionary(Of TableMap.Entry, clImport.clImportRights), oProgress As clProgressCallback, strRecipient As String, Optional ByRef nDeleteCount As Integer? = Nothing, Optional ByRef lstErrors As List(Of String) = Nothing, Optional bDontShowErrorMessage As Boolean = False)
        If bImportFile Then
            oForm.Icon = Global.mimevel.res.Instances.Icon("dalmeRia")
        End If
        clReporting.PostenAktualisieren(Datablock, bImportFile, rdML, rdPlan, oRights, oProgress, strRecipient, nDeleteCount, Nothing, lstErrors, bDontShowErrorMessage)
    End Sub


    ''' <summary>
    ''' Overridable hook that by default uses the generic table import.
    ''' </summary>
    Public Overridable Sub ImportTable(DataBlock As clDataBlock, oProgress As clProgressCallback, oData As System.Data.DataTable, oRights As Dictionary(Of TableMap.Entry, clImport.clImportRights), Optional rdML As clRowData = Nothing, Optional ByRef nDeleteCount As Integer? = Nothing)
        clReporting.ImportTableGeneric(DataBlock, oProgress, oData, oRights, rdML, nDeleteCount)
    End Sub


    Public Sub mnuMeldungWerteKopieren(ByVal sender As System.Object)
        ' Copying values is allowed only on one of the three value tabs, and it is done by the
        ' custom form's "WerteUebernehmen" action.
        If DataExplorer.ActiveTab?.ActiveDataPane?.ActiveTab?.Name <> "TabMeldungInvVWerte" AndAlso
           DataExplorer.ActiveTab?.ActiveDataPane?.ActiveTab?.Name <> "TabMeldungAWZELWerte" AndAlso
           DataExplorer.ActiveTab?.ActiveDataPane?.ActiveTab?.Name <> "TabMeldungAUSWIWerte" Then
            ShowHint(_T("Die Werte können nur im Reiter ""Werte"" kopiert werden."))
            Exit Sub
        End If
        DirectCast(DataExplorer.ActiveTab.ActiveDataPane.ActiveTab.ChildForm, frmCustomForm).CustomForm.ExecuteAction("WerteUebernehmen")
    End Sub

    Public Sub mnuMeldungWerteBerechnen(ByVal sender As System.Object)
        ' Calculation is offered only on the InvV value tab.
        If DataExplorer.ActiveTab?.ActiveDataPane?.ActiveTab?.Name <> "TabMeldungInvVWerte" Then
            ShowHint(_T("Die Werte können nur im Reiter ""Werte"" berechnet werden."))
            Exit Sub
        End If
        DirectCast(DataExplorer.ActiveTab.ActiveDataPane.ActiveTab.ChildForm, frmCustomForm).CustomForm.ExecuteAction("GetFondsValue")
    End Sub

    ''' <summary>
    ''' Refreshes all values of the current report in order: items, recalculated values, InvV fund
    ''' figures and exchange rates. The accumulated feedback is shown in one message at the end.
    ''' </summary>
    Public Sub mnuMeldungWerteAbfragen(sender As Object)
        If Not MakeText(DataExplorer.ActiveTab?.ActiveDataPane?.ActiveTab?.Name).IsAnyOf("TabMeldungInvVWerte", "TabMeldungAWZELWerte", "TabMeldungAUSWIWerte") Then
            ShowHint(_T("Die Werte können nur im Reiter ""Werte"" abgefragt werden."))
            Exit Sub
        End If

        Dim colFeedback As New List(Of String)

        Using oProgress = New clProgressCallback(4)
            oProgress.ShowDialog(Me)
            oProgress.Start()

            ' Passing colFeedback and oProgress makes the item update run silently as the first
            ' sub-step of this progress.
            MeldungPostenAktualisieren(DataBlock, Me, False, Recipient, colFeedback, oProgress)

            If oProgress.UserTerminated Then
                Exit Sub
            End If

            ' A False result, or a user cancel checked after each step, ends the method without
            ' the summary message.
            If Not clReporting.RecalculateReportingValues(DataBlock, Token, colFeedback, oProgress) Then
                Exit Sub
            End If

            If oProgress.UserTerminated Then
                Exit Sub
            End If

            ' For InvV the gross sales and fund values are set for the header term, unless the
            ' debug flag for manual values is set.
            If Token = "InvV" AndAlso Not IsDebugFlagTrue("BBK_INVV_NAV_MANUAL") Then
                clReportingInvV1039x.SetBruttoabsatz(DataBlock, New clCalcTerms(DataBlock("Q3800").ValueString), colFeedback)
                clReportingInvV1039x.GetFondsValue(DataBlock, New clCalcTerms(DataBlock("Q3800").ValueString), Nothing, oProgress, colFeedback)
            End If

            If oProgress.UserTerminated Then
                Exit Sub
            End If


            ' Exchange rates are recalculated by the value tab's "CalcExRate" action, with the
            ' same progress passed along.
            DirectCast(DataExplorer.ActiveTab.ActiveDataPane.ActiveTab.ChildForm, frmCustomForm).CustomForm.ExecuteAction("CalcExRate", oProgress)
            colFeedback.Add(_T("Die Kurse wurden aktualisiert."))

        End Using

        ShowInfo(_T("Werte abfragen"), String.Join(vbCrLf, colFeedback))
    End Sub

    Public Sub mnuMeldungRueckmeldungAbholung(ByVal sender As System.Object)

        MeldungRueckmeldungAbholung()

    End Sub

    ''' <summary>
    ''' Starts a reminder process for approving the header's file, assigns it to a user the user
    ''' picks, and mails that user a request for approval.
    ''' </summary>
    Public Sub StartWiedervorlageForApproveFile(oMeldungsKopfIdentifier As clRowIdentifier, Optional strMessage As String = Nothing)
        ' The clone with unique IDs is used only to read the header for the mail text.
        Dim usedBlock = DataBlock.Clone("frmFrameMeldung: StartWiedervorlageForApproveFile", clDataBlock.enCloneFlags.UniqueIDs)
        Dim strRecipient = frmComboBoxBox.AskUser(DataBlock, Me, User.LogonUserID)

        ' Nothing from AskUser means no user was chosen, so no process is started.
        If strRecipient IsNot Nothing Then

            Dim current = clProcess.StartProcess(DataBlock, "Wiedervorlage", oMeldungsKopfIdentifier)
            current.CurrentStep.State.Recipient = strRecipient

            If strMessage Is Nothing Then
                current.CurrentStep.State.Description = _T("Bitte Datei überprüfen und freigeben.")
            Else
                current.CurrentStep.State.Description = strMessage
            End If

            ' The step state is saved before the mail is sent, so the reminder exists even if
            ' mailing fails.
            current.CurrentStep.State.Save()

            Dim strMail As String
            Dim oSQL = New clSQLQueryNew(xtbl.US.Table)

            oSQL.Fields.Add("98805")

            oSQL.Where.AddSimplePart("98000", strRecipient)
            ' The user's mail address is read by user ID. An empty result means no mail is sent,
            ' and an error names the user.
            strMail = MakeText(DataBlock.DataEngine.GetValueFromQuery(oSQL))

            If Not String.IsNullOrEmpty(strMail) Then
                Dim strDescription As String = ""

                ' For a header identifier the export description C6621 is added to the subject.
                If oMeldungsKopfIdentifier.TableID = "Q3" Then
                    Dim oSQL2 = New clSQLQueryNew(xtbl.DU.Table, enSqlFlags.None)
                    oSQL2.Fields.Add("C6621")

                    oSQL2.Where.AddSimplePart("C66Q3", oMeldungsKopfIdentifier.Key)
                    strDescription = MakeText(DataBlock.DataEngine.GetValueFromQuery(oSQL2))
                End If


                Dim rd = usedBlock.GetRow(oMeldungsKopfIdentifier, True)

                SendMail(CreateMail(strMail, Nothing, _TF("dalmeRia - {0} Bitte um Freigabe der Meldung {1} - {2} - {3} ", rd.FieldData("Q3815").ValueString, strDescription, rd.FieldData("Q3800").ValueString, rd.Key)))
                ShowInfo(_T("E-Mail versendet"), _T("Es wurde eine E-Mail mit der Bitte um die Freigabe der Meldung versendet."))
            Else
                ShowError(_TF("Für den ausgewählten Benutzer {0} ist keine E-Mail-Adresse hinterlegt", strRecipient))
            End If

        Else
            ShowInfo(_T("Keine Wiedervorlage erstellt."), _T("Es konnte keine Wiedervorlage erstellt werden, da kein Nutzer ausgewählt wurde."), Nothing, Nothing, Nothing)
        End If

    End Sub

    Public Sub mnuCreateMeldungsArtWVs(sender As Object)
        CreateMeldungsArtWVs(DataBlock, Me, Token)
    End Sub

    ''' <summary>
    ''' Creates scheduled reminders for every report type whose key starts with strToken, for each
    ''' term up to a date the user enters, and assigns them to the chosen user.
    ''' </summary>
    Public Shared Sub CreateMeldungsArtWVs(DataBlock As clDataBlock, oForm As frmDataExplorerForm, strToken As String)
        Dim vba = New clVBA(DataBlock, "Create Meldungsart Wiedervorlagen")
        Dim oFrm As New frmParameter(DataBlock, vba, _T("Erinnerungen anlegen"))
        Dim intCreationCount As Integer = 0
        Dim intIgnoredByExsitingCount As Integer = 0

        ' The parameter spec asks for a date and a user. After the dialog, strAU holds both
        ' answers separated by "#,#".
        Dim strAU As String = "@@vb.ParamInputBox(5, _T(""Bis zu welchem Datum sollen die Erinnerungen angelegt werden?""))@@#,#" &
                              "@@vb.ParamSearchBox(_T(""Benutzer wählen""), _T(""Wem sollen die Erinnerungen zugewiesen werden?"")," &
                              """list,98"",""" & MakeText(User.LogonUserID) & "|listfilter,98800,!mimevelOnlineAPI+98800,!API-Backoffice+98800,!API-Frontdesk+98800,!API-Backoffice"")@@"
        If oFrm.ShowAndProcessSQL(strAU, False) = DialogResult.OK Then
            Dim lstSplits = strAU.Split({"#,#"}, StringSplitOptions.None)
            Dim dtUpToDate As Date = MakeDate(lstSplits(0).Trim())
            Dim usedUserId As String = lstSplits(1)
            Dim oSQL = New clSQLQueryNew(xtbl.MT.Table)
            ' For example, the token "InvV" selects every type whose key begins with "InvV".
            oSQL.Where.AddSimplePart("Q2000", strToken & "%", enClause_Operator.Clause_Like)

            Dim colMTs = oSQL.GetRows(DataBlock)

            Dim intCount As Integer = 0

            ' The pre-count covers the terms from today up to the cutoff for each type, and only
            ' sizes the progress bar.
            For Each rd In colMTs
                Dim usedOT = New clCalcTerms(rd.FieldData("Q2801").ValueInteger, Date.Today)
                While usedOT.FirstDate < dtUpToDate
                    intCount += 1
                    usedOT.ShiftTerm(1)
                End While
            Next

            Using oProgress = New clProgressCallback(intCount)
                oProgress.ShowDialog()
                oProgress.Start()
                oProgress.SubMessage = _T("Erzeuge Wiedervorlagen")

                For Each rd In colMTs

                    ' Despite its name, this counts the processed types. Zero afterwards means no
                    ' types were found.
                    intIgnoredByExsitingCount = intIgnoredByExsitingCount + 1

                    Dim oSQLWV = New clSQLQueryNew(xtbl.WV.Table, enSqlFlags.None)
                    ' Latest 78806 value among the type's existing reminders whose 78811 field is
                    ' empty.
                    oSQLWV.Fields.Add(New clSQLQueryNew.clGroupFunctionField("78806", clSQLQuery.GROUPFUNC.GROUPFUNC_DOMMax))
                    oSQLWV.Where.AddSimplePart("78800", "Q2")
                    oSQLWV.Where.AddSimplePart("78801", rd.Key)
                    oSQLWV.Where.AddSimplePart("78811", Nothing)
                    Dim dtLastAlarmDate = MakeDate(vba.GetValueFromQuery(oSQLWV.GetSQL))

                    ' Types whose reminders already reach the cutoff are skipped.
                    If dtLastAlarmDate < dtUpToDate Then
                        ' Counting starts at the later of today and the last reminder date, so no
                        ' reminders are created for past terms.
                        Dim usedOT = New clCalcTerms(rd.FieldData("Q2801").ValueInteger, Max({Date.Today, dtLastAlarmDate}))

                        ' If the first term's schedule date is already past, counting starts at
                        ' the next term.
                        If ScheduleDate(usedOT.FirstDate, rd.Key, rd.FieldData("Q2801").ValueInteger) < Date.Now Then
                            usedOT.ShiftTerm(1)
                        End If


                        While usedOT.FirstDate <= dtUpToDate

                            ' Only terms starting after the last reminder date get a new reminder,
                            ' so running this twice creates no duplicates.
                            If usedOT.FirstDate > dtLastAlarmDate Then
                                Dim current = clProcess.StartProcess(DataBlock, "Wiedervorlage", rd.Identifier)
                                current.CurrentStep.State.ScheduleDate = ScheduleDate(usedOT.FirstDate, rd.Key, rd.FieldData("Q2801").ValueInteger)
                                current.CurrentStep.State.AlarmDate = current.CurrentStep.State.ScheduleDate
                                current.CurrentStep.State.Recipient = usedUserId

                                If rd.FieldData("Q2802").ValueIntegerNullable.HasValue Then
                                    ' A lead-day count in Q2802 moves the alarm before the
                                    ' schedule date. For example, 10 puts the alarm 10 days
                                    ' earlier.
                                    current.CurrentStep.State.AlarmDate = current.CurrentStep.State.AlarmDate.Value.AddDays(-rd.FieldData("Q2802").ValueInteger)
                                End If
                                current.CurrentStep.State.Save()
                                intCreationCount += 1
                            End If
                            usedOT.ShiftTerm(1)

                            oProgress.Increment(1)
                            If oProgress.UserTerminated Then
                                ' Exit For ends the outer For Each over types, so a cancel stops
                                ' the whole run.
                                Exit For
                            End If
                        End While
                    End If

                    oProgress.Increment(1)
                    If oProgress.UserTerminated Then
                        Exit For
                    End If
                Next
            End Using

            oForm.WiedervorlageRequery()

            ' One of three messages: no types found, nothing new because reminders already exist,
            ' or the number created.
            If intIgnoredByExsitingCount < 1 Then
                ShowError(_T("Es wurden keine Meldungen gefunden. Deshalb wurden keine Wiedervorlagen angelegt."))
            ElseIf intCreationCount < 1 Then
                mdTools.ShowInfo(_T("Keine Wiedervorlagen angelegt."), _T("Es wurden keine neuen Wiedervorlagen angelegt. Für die Meldungen gibt es bis zum ausgewählten Zeitpunkt schon wiedervorlagen."))
            Else
                mdTools.ShowInfo(_T("Wiedervorlagen angelegt."), _TF("{0} Wiedervorlagen wurden erfolgreich angelegt.", intCreationCount))
            End If

        End If

    End Sub

    ''' <summary>
    ''' Maps a term's first date to the due date for a type prefix. It throws when the interval does
    ''' not suit that type. For example, "AWS" yearly gives 30 June and "CRS" yearly gives 31 July
    ''' of the same year, while "InvV" monthly gives the 5th of the same month.
    ''' </summary>
    Private Shared Function ScheduleDate(dCalcedDate As Date, strMTType As String, oCalcTermType As clCalcTerms.enCalcTermTypes) As Date
        If strMTType.StartsWithCI("InvV") Then
            If Not oCalcTermType = clCalcTerms.enCalcTermTypes.enMonthly Then
                Throw New MimevelException(_TF("Das Intervall {0} ist bei InvV-Meldungen nicht erlaubt.", GetDescription(oCalcTermType)))
            End If
            Return New Date(dCalcedDate.Year, dCalcedDate.Month, 5)
        ElseIf strMTType.StartsWithCI("AWS") Then
            If Not oCalcTermType = clCalcTerms.enCalcTermTypes.enYearly Then
                Throw New MimevelException(_TF("Das Intervall {0} ist bei AWS-Meldungen nicht erlaubt.", GetDescription(oCalcTermType)))
            End If
            Return New Date(dCalcedDate.Year, 6, 30)
        ElseIf strMTType.StartsWithCI("AWZEL") Then
            If Not oCalcTermType = clCalcTerms.enCalcTermTypes.enMonthly Then
                Throw New MimevelException(_TF("Das Intervall {0} ist bei ZBS-AWZEL-Meldungen nicht erlaubt.", GetDescription(oCalcTermType)))
            End If
            ' "AWZEL" monthly keeps the term's own date.
            Return dCalcedDate
        ElseIf strMTType.StartsWithCI("AUSWI") Then
            If Not oCalcTermType = clCalcTerms.enCalcTermTypes.enMonthly Then
                Throw New MimevelException(_TF("Das Intervall {0} ist bei ZBS-AUSWI-Meldungen nicht erlaubt.", GetDescription(oCalcTermType)))
            End If
            Return New Date(dCalcedDate.Year, dCalcedDate.Month, 5)
        ElseIf strMTType.StartsWithCI("CRS") Then
            If Not oCalcTermType = clCalcTerms.enCalcTermTypes.enYearly Then
                Throw New MimevelException(_TF("Das Intervall {0} ist bei CRS-Meldungen nicht erlaubt.", GetDescription(oCalcTermType)))
            End If
            Return New Date(dCalcedDate.Year, 7, 31)
        ElseIf strMTType.StartsWithCI("FATCA") Then
            If Not oCalcTermType = clCalcTerms.enCalcTermTypes.enYearly Then
                Throw New MimevelException(_TF("Das Intervall {0} ist bei FATCA-Meldungen nicht erlaubt.", GetDescription(oCalcTermType)))
            End If
            Return New Date(dCalcedDate.Year, 7, 31)
        ElseIf strMTType.StartsWithCI("FSAK") Then
            If Not oCalcTermType = clCalcTerms.enCalcTermTypes.enYearly Then
                Throw New MimevelException(_TF("Das Intervall {0} ist bei FSAK-Meldungen nicht erlaubt.", GetDescription(oCalcTermType)))
            End If
            Return New Date(dCalcedDate.Year, 7, 31)
        ElseIf strMTType.StartsWithCI("DAC6") Then
            If Not oCalcTermType = clCalcTerms.enCalcTermTypes.enYearly Then
                Throw New MimevelException(_TF("Das Intervall {0} ist bei FSAK-Meldungen nicht erlaubt.", GetDescription(oCalcTermType)))
            End If
            Return New Date(dCalcedDate.Year, 7, 31)
        ElseIf strMTType.StartsWithCI("AIFMD") Then
            ' For "AIFMD" the due date is the start of the month, quarter, half-year or year that
            ' contains dCalcedDate.
            If oCalcTermType = clCalcTerms.enCalcTermTypes.enMonthly Then
                Return New Date(dCalcedDate.Year, dCalcedDate.Month, 1)
            ElseIf oCalcTermType = clCalcTerms.enCalcTermTypes.enQuarterly Then
                Return New clCalcTerms(clCalcTerms.enCalcTermTypes.enQuarterly, dCalcedDate).FirstDate
            ElseIf oCalcTermType = clCalcTerms.enCalcTermTypes.enHalfYearly Then
                Return New clCalcTerms(clCalcTerms.enCalcTermTypes.enHalfYearly, dCalcedDate).FirstDate
            ElseIf oCalcTermType = clCalcTerms.enCalcTermTypes.enYearly Then
                Return New Date(dCalcedDate.Year, 1, 1)
            Else
                Throw New MimevelException(_TF("Das Intervall {0} ist bei AIFMD-Meldungen nicht erlaubt.", GetDescription(oCalcTermType)))
            End If
        End If
        ' Types with no matching prefix keep the given date.
        Return dCalcedDate
    End Function


    Public Overridable Sub MeldungRueckmeldungAbholung()
        ' The default has no automatic transfer; a derived form can override it.
        ShowError(_T("Für diesen Dateityp ist bisher keine automatische Übertragung möglich."))
    End Sub

    Public Sub mnuReportingConfigReportsCopyItems(sender As Object)
        CopyReportingItems(DataExplorer, DataBlock, Me)
    End Sub

    <Obsolete("mnuReportingConfigReportsCopyItems verwenden")>
    Public Sub mnuCopyReportingItems(sender As Object)
        If RightsManager.CheckRight("mnuReportingConfigReportsCopyItems") Then
            Call mnuReportingConfigReportsCopyItems(sender)
        End If
    End Sub

    ''' <summary>
    ''' Opens the item copy dialog for the selected plan. Any other selection only gets a notice.
    ''' </summary>
    Public Shared Sub CopyReportingItems(DataExplorer As ucDataExplorer, DataBlock As clDataBlock, oForm As frmDataExplorerForm)
        If MakeText(DataExplorer.ActiveTab?.SelectedItem?.TableID) <> "P0" Then
            mdTools.ShowInfo(_T("Aktion nicht möglich"), _T("Posten können nur kopiert werden, wenn ein Plan ausgewählt ist."))
            Exit Sub
        End If
        Dim dlg = New frmCustomFormDialog(DataBlock, "Reporting_ItemCopy", _T("Posten kopieren"), "", False, False, SoftwareIconName)
        Call dlg.ShowAndFill(DataBlock.GetRowIdentifier(xtbl.PL.Table), False, Nothing, oForm)
    End Sub

    Public Sub mnuReportingConfigReportsCreateItems(sender As Object)
        CreateReportingItems(DataExplorer, DataBlock, Me)
    End Sub

    <Obsolete("mnuReportingConfigReportsCreateItems verwenden")>
    Public Sub mnuCreateReportingItems(sender As Object)
        If RightsManager.CheckRight("mnuReportingConfigReportsCreateItems") Then
            Call mnuReportingConfigReportsCreateItems(sender)
        End If
    End Sub

    ''' <summary>
    ''' Opens the item dialog for a selected report definition ("Q2"). When a plan ("P0") is
    ''' selected, its type's definition is used instead.
    ''' </summary>
    Public Shared Sub CreateReportingItems(DataExplorer As ucDataExplorer, DataBlock As clDataBlock, oForm As frmDataExplorerForm)
        If MakeText(DataExplorer.ActiveTab?.SelectedItem?.TableID) <> "P0" AndAlso MakeText(DataExplorer.ActiveTab?.SelectedItem?.TableID) <> "Q2" Then
            mdTools.ShowInfo(_T("Aktion nicht möglich"), _T("Posten können nur angelegt werden, wenn ein Plan oder eine Meldungsdefinition ausgewählt ist."))
            Exit Sub
        End If
        Dim ri = DataExplorer.ActiveTab?.SelectedItem

        If MakeText(DataExplorer.ActiveTab?.SelectedItem?.TableID) = "P0" Then
            ' The plan's P06Q2 value identifies the definition the dialog is opened for.
            ri = New clRowIdentifier(DataBlock.GetRow(ri).FieldData("P06Q2").ValueString, xtbl.MT.Table)
        End If
        ' The identifier is registered in the data block before the dialog fills from it.
        DataBlock.SetUniqueID(ri)
        Dim dlg = New frmCustomFormDialog(DataBlock, "Reporting_ItemCopy", _T("Posten anlegen"), "", False, False, SoftwareIconName)
        Call dlg.ShowAndFill(ri, False, Nothing, oForm)
    End Sub


    Public Sub mnuMeldungEinzelBericht(sender As Object)
        ' Prints and shows the per-report reports for this form's token.
        Dim oRexport = New clReportingExport(DataBlock, strToken)
        Call oRexport.PrintAndDisplayReports()
    End Sub

End Class
