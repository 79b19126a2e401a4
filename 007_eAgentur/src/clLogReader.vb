' Builds a history menu on a ToolStrip from change-log rows that the base class's background query
' delivers in batches. The constructor adds a progress entry and two hidden collecting submenus,
' then starts the thread. The OnAddResults and OnFinished callbacks move onto the owner form's UI
' thread through Invoke before they call AddResults and Finished. Report rows list their XML
' fields, and other rows list field changes, with a revert button where the event has the Update
' flag. Clicking revert checks the row again, asks for confirmation, saves the old values and
' refreshes the data explorer; hiding the menu sets the stop flag.
Imports System.Xml
Imports garveLin.mdFieldmap.FieldMap
Imports eAgentur.xtbl

Public Class clLogReader
    Inherits clDbLogReader
    Implements IDisposable


    ''' <summary>
    ''' Declared WithEvents so that HistoryMenu_VisibleChanged can handle this menu's VisibleChanged
    ''' event.
    ''' </summary>
    Private WithEvents moMenu As ToolStrip
    Private moOwnerForm As Form
    ''' <summary>
    ''' Collects entries that have no detail items; they are not counted in mnResultsCount.
    ''' </summary>
    Private moSystemEntry As ToolStripMenuItem
    ''' <summary>
    ''' Collects every report row, including rows whose XML failed to parse.
    ''' </summary>
    Private moReportsEntry As ToolStripMenuItem
    ''' <summary>
    ''' Shows the query progress; AddResults appends the percentage and Finished overwrites the
    ''' text.
    ''' </summary>
    Private moProgressEntry As ToolStripItem
    Private Const cstrProgressText As String = "Abfrage läuft"

    ''' <summary>
    ''' Adds the progress entry, the system submenu and the reports submenu in that order, so log
    ''' entries appended later appear below them. StartThread runs last, so every item the callbacks
    ''' use already exists.
    ''' </summary>
    Public Sub New(ByVal oIdentifier As clRowIdentifier, ByVal oAdditional As List(Of clRowIdentifier), ByVal oForm As Form, ByVal oMenu As ToolStrip, Optional ByVal strOnlyChangesForField As String = Nothing)
        MyBase.New(oIdentifier, oAdditional, strOnlyChangesForField)
        moMenu = oMenu
        moOwnerForm = oForm

        moProgressEntry = moMenu.Items.Add("-- " & _T(cstrProgressText, Nothing))
        moProgressEntry.TextAlign = ContentAlignment.MiddleLeft

        ' SystemEinträge gesondert zusammenfassen
        moSystemEntry = New ToolStripMenuItem(_T("", Nothing))
        moSystemEntry.TextAlign = ContentAlignment.MiddleLeft
        moSystemEntry.Visible = False
        moMenu.Items.Add(moSystemEntry)

        ' Reports gesondert zusammenfassen
        moReportsEntry = New ToolStripMenuItem(_T("", Nothing))
        moReportsEntry.TextAlign = ContentAlignment.MiddleLeft
        moReportsEntry.Visible = False
        moMenu.Items.Add(moReportsEntry)

        StartThread()
    End Sub


    Protected Overrides Sub OnFinished()

        ' Once the owner form is disposed, Invoke cannot be used, so the result is dropped.
        If moOwnerForm.IsDisposed Then Exit Sub

        ' ReleaseDataBlocks sets DataBlock to Nothing, so a disposed reader skips Finished.
        If DataBlock IsNot Nothing Then

            moOwnerForm.Invoke(Sub()
                                   Me.Finished()
                               End Sub)

        End If

    End Sub

    Protected Overrides Sub OnAddResults(oResults As DataTable, nPercent As Double)

        ' Invoke blocks the worker until this batch has been added to the menu on the UI thread.
        moOwnerForm.Invoke(Sub()
                               Me.AddResults(oResults, nPercent)
                           End Sub)

    End Sub


    ''' <summary>
    ''' (In GUI-Context) Neue Datensatzreihen hinzufügen
    ''' </summary>
    ''' <param name="oResults">Die Ergebnisse des aktuellen Abfrageschritts</param>
    ''' <param name="nPercent">Die "Position" in diesem Schritt (0-1.0)</param>
    Public Sub AddResults(ByVal oResults As DataTable, ByVal nPercent As Double)

        ' The "0 %" format multiplies by 100, so nPercent 0.35 shows as "35 %".
        moProgressEntry.Text = "-- " & _T(cstrProgressText, Nothing) & " " & nPercent.ToString("0 %")

        ' Kontextmenüeinträge hinzufügen
        For Each oLogRow As DataRow In oResults.Rows
            ' Wraps each log row as row data of table "9C", whose field IDs are read in
            ' AddContextMenuEntry.
            Dim oRow As New clRowData("9C", oLogRow)
            AddContextMenuEntry(oRow)
        Next

        ' Sammel-Submenüs nur anzeigen, wenn sie Einträge enthalten
        If String.IsNullOrEmpty(mstrFilterFieldID) Then
            ' With a single-field filter, both collecting submenus stay hidden.
            moReportsEntry.Visible = moReportsEntry.DropDownItems.Count > 0
            moSystemEntry.Visible = moSystemEntry.DropDownItems.Count > 0
        End If

    End Sub


    Private Sub Finished()

        ' Without an identifier there is no row to check for a created entry, so only the progress
        ' text is reset.
        If moIdentifier Is Nothing Then
            moProgressEntry.Text = _T("", Nothing)
            Exit Sub
        End If

        ' Wenn "keine" Inserts geloggt wurden, hinzufügen, dass durch die eA-Benutzung erstellt
        If moIdentifier.Table.LogType = enLogType.enNoInserts AndAlso DataBlock IsNot Nothing Then
            AddContextMenuEntryForCreated(DataBlock.GetRow(moIdentifier, False, False))
        End If


        ' mnResultsCount counts only entries added directly to the top menu.
        moProgressEntry.Text = IIf(mnResultsCount > 30, _T("", Nothing), "")

    End Sub


    Public Overloads Sub AddContextMenuEntry(ByVal oRow As clRowData)

        Dim oMenuItem As New ToolStripMenuItem

        ' The event type is compared for equality with Report and Delete, and tested as a flag for
        ' Update.
        Dim enChangeEvent As clDataChangeEventMgr.enChangeEventMessageType = CType(oRow.FieldData("9C005", Nothing).ValueInteger, clDataChangeEventMgr.enChangeEventMessageType)

        ' The text is the action, then the user's full name, then the timestamp in 24-hour form.
        oMenuItem.Text = Aktion(enChangeEvent) & " " & mdGlobals.UserInformation.GetFullUserName(oRow.FieldData("9C904", Nothing).ValueStringNullable) & " " & oRow.FieldData("9C903", Nothing).ValueDate.ToString("dd.MM.yyyy HH:mm:ss")
        oMenuItem.TextAlign = ContentAlignment.MiddleLeft

        If enChangeEvent = clDataChangeEventMgr.enChangeEventMessageType.Report Then

            Dim strNewData As String = oRow.FieldData("9C004", Nothing).Text
            Dim oParent As New XmlDocument()
            ' With no resolver, the XML document does not load external resources while parsing.
            oParent.XmlResolver = Nothing

            Try
                oParent.LoadXml(strNewData)

                ' Each child element of the document's first node with non-empty text becomes a
                ' "name: text" item.
                For Each oFieldNode As XmlElement In oParent.FirstChild.ChildNodes
                    If Not String.IsNullOrEmpty(oFieldNode.InnerText) Then

                        Dim oNewItem = oMenuItem.DropDownItems.Add(oFieldNode.Name & ": " & oFieldNode.InnerText)
                        oNewItem.TextAlign = ContentAlignment.MiddleLeft

                    End If
                Next


                moReportsEntry.DropDownItems.Add(oMenuItem)

            Catch ex As Exception
                ' On a parse failure the item is still added with an error text that names the
                ' entry's ID field, so the row is not lost.
                oMenuItem.Text = _TF("Fehler beim laden des LO.DataNew für Eintrag {0}", oRow.FieldData("9C000", Nothing).ValueString)
                moReportsEntry.DropDownItems.Add(oMenuItem)
            End Try

            ' Report rows never reach change parsing, the revert button or the system submenu.
            Exit Sub
        End If

        ' Bei allen anderen: Änderungen auswerten
        Dim oChanges As clChangeSet = ParseLogRow(oRow, mstrFilterFieldID)
        ' The current target row is needed to compare its values with the logged new values.
        Dim oTargetRow As clRowData = DataBlockForRows.GetRow(oChanges.GetChangedRowIdentifier, True, False)

        ' Einträge für einzelne Feld-Änderungen hinzufügen
        For Each oOldNew As KeyValuePair(Of mdFieldmap.FieldMap.Entry, clDbLogReader.clOldNew) In oChanges

            ' ToolStrip treats "&" as a mnemonic prefix, so "A & B" is written as "A && B" to show
            ' the ampersand.
            Dim strText As String = oOldNew.Value.ToString().Replace("&", "&&")

            If String.IsNullOrEmpty(oOldNew.Value.AlterWert) AndAlso String.IsNullOrEmpty(oOldNew.Value.NeuerWert) Then
                ' Geändert auf "nichts" -- in manchen Fällen sinnvoll, diese aber unterdrücken

                If oRow.FieldData("9C005", Nothing).ValueInteger = 8 AndAlso IsNotEmpty(mstrFilterFieldID) Then
                    ' Ausnahme: Wir filtern nur nach einem Feld
                    ' Wir fügen einen Eintrag, auf dem gar nichts steht als Indikator daher
                    oMenuItem.DropDownItems.Add(strText).TextAlign = ContentAlignment.MiddleLeft
                End If

            ElseIf strText.Contains(vbCrLf) OrElse strText.Length > 200 Then

                ' Multi-line or long text gets a preview: CRLF becomes " / ", the text is cut with
                ' Left(100) and " ..." is added. The full text sits one submenu deeper.
                Dim strDisplayText As String = strText.Replace(vbCrLf, " / ").Left(100) & " ..."

                Dim oSubMenu As New ToolStripMenuItem(strDisplayText)
                oSubMenu.TextAlign = ContentAlignment.MiddleLeft

                ' Section
                oMenuItem.DropDownItems.Add(oSubMenu)

                ' Einträge
                oSubMenu.DropDownItems.Add(strText).TextAlign = ContentAlignment.MiddleLeft

            Else

                ' Short single-line changes are listed directly under the entry.
                oMenuItem.DropDownItems.Add(strText).TextAlign = ContentAlignment.MiddleLeft

            End If

        Next


        ' Prüfen, ob alle neuen Werte noch dem aktuellen Stand entsprechen
        Dim bAnyNonManagedChanges As Boolean = mdGlobals.RightsManager.CheckRightSaveAllow(oTargetRow.TableID)

        ' The flag starts as the save right for the target table. The first change that is a BLOB,
        ' or whose current value differs from its logged new value, clears the flag and ends the
        ' loop.
        For Each oChange As clDbLogReader.clOldNew In oChanges.Values

            If mdGlobals.FieldMap(oChange.FieldID).FieldType <> enFieldType.enBLOB AndAlso oTargetRow.FieldData(oChange.FieldID, Nothing).ValueStringNullable = oChange.NeuerWert Then
                ' Wert unverändert: OK
            Else
                ' Anderer Wert oder BLOB: kein Zurücksetzen möglich
                bAnyNonManagedChanges = False
                Exit For
            End If
        Next

        ' The revert button needs at least one detail item and the Update flag in the event type.
        If oMenuItem.DropDownItems.Count > 0 AndAlso (enChangeEvent And clDataChangeEventMgr.enChangeEventMessageType.Update) = clDataChangeEventMgr.enChangeEventMessageType.Update Then

            ' Der Knopf zum Rückgängig machen
            Dim oRevert As New ToolStripMenuItem()
            ' MenuItem_Click reads the change set back from Tag.
            oRevert.Tag = oChanges
            oRevert.Text = _T("", Nothing)
            oRevert.TextAlign = ContentAlignment.MiddleLeft
            oRevert.Image = mimevel.res.Instances.Image("btnFileSave_16")
            oMenuItem.DropDownItems.Add(oRevert)

            If bAnyNonManagedChanges Then
                ' Alle neuen Werte sind noch aktuell
                oRevert.Enabled = True
                ' Finde eine CaseID...
                Dim strChangedViewCaseID As String = oRow.FieldData("9C678", Nothing).ValueStringNullable
                Dim strCaseID As String = Nothing

                ' A case ID is looked up through GetDom only when the log row has a value in field
                ' 9C678.
                If Not String.IsNullOrEmpty(strChangedViewCaseID) Then
                    ' ... aber nur wenn wir eine View finden
                    strCaseID = MakeText(DataBlock.GetDom("78810", enDOMFunction.DOMFirst, New String()() {New String() {"78000", strChangedViewCaseID}}))
                End If

                ' The lambda captures the button, the form and the case ID for the shared handler.
                AddHandler oRevert.Click, Sub() MenuItem_Click(oRevert, moOwnerForm, strCaseID)
            Else
                ' Werte wurden inzwischen geändert: Da kann man nichts mehr ändern
                oRevert.Enabled = False
                oRevert.ToolTipText = _T("", Nothing)
            End If

        End If


        ' For a delete event, a "--" item goes into the top menu before this entry, which is added
        ' further down.
        If enChangeEvent = clDataChangeEventMgr.enChangeEventMessageType.Delete Then

            ' Trenner hinzufügen
            moMenu.Items.Add("--").TextAlign = ContentAlignment.MiddleLeft

        End If

        Dim strTableID As String = oRow.FieldData("9C001", Nothing).ValueString
        ' Rows from a table other than the identifier's table get that table's token as a prefix
        ' in parentheses.
        If strTableID <> moIdentifier.Table.TableID Then
            ' Tabellen ID hinzufügen
            oMenuItem.Text = "(" & DataBlock.TableMap(strTableID).Token & ") " & oMenuItem.Text
        End If

        ' Only items with detail entries are counted and shown directly.
        If oMenuItem.DropDownItems.Count > 0 Then
            ' Einträge mit Details direkt anzeigen
            moMenu.Items.Add(oMenuItem)
            mnResultsCount += 1
        Else
            ' Sonst bei den Systemeinträgen sammeln
            moSystemEntry.DropDownItems.Add(oMenuItem)
        End If

    End Sub

    Public Shared Function LogRowToChangedSet(ByVal oRow As clRowData) As clChangeSet
        ' Passes no field filter, so changes to every field are parsed.
        Return ParseLogRow(oRow, Nothing)
    End Function

    Public Sub AddContextMenuEntryForCreated(ByVal oRow As clRowData)

        Dim oMenuItem As New ToolStripMenuItem()

        Dim enChangeEvent As clDataChangeEventMgr.enChangeEventMessageType = clDataChangeEventMgr.enChangeEventMessageType.AddNew

        ' Uses the row's own creation data because no log row exists; the entry is always added
        ' directly and counted.
        oMenuItem.Text = Aktion(enChangeEvent) & " (Zeile) " & mdGlobals.UserInformation.GetFullUserName(oRow.CreatedBy) & " " & MakeDate(oRow.Created, Nothing).ToString("dd.MM.yyyy HH:mm:ss")
        oMenuItem.TextAlign = ContentAlignment.MiddleLeft

        moMenu.Items.Add(oMenuItem)
        mnResultsCount += 1

    End Sub

    ''' <summary>
    ''' Works on a read-write data block from the pool, so the check runs against freshly read
    ''' values rather than those shown in the menu.
    ''' </summary>
    Private Overloads Shared Sub MenuItem_Click(ByVal oMenuItem As ToolStripMenuItem, ByVal oParentForm As Form, ByVal strChangedCaseId As String)
        Dim strConfirm As String = _T("", Nothing)
        Dim oChanges As clChangeSet = DirectCast(oMenuItem.Tag, clChangeSet)

        Using oReadWriteDataBlock = clDataBlockPool.Acquire("clLogReader_MenuItem_Click")

            Dim oRevertRow As clRowData = oReadWriteDataBlock.DataBlock.GetRow(oChanges.GetChangedRowIdentifier, True, False)
            Dim bFullyApplicable As Boolean = True

            ' The same loop builds the confirmation text and sets old values on the row in memory.
            ' A mismatch ends it before anything is saved.
            For Each oChangedEntry In oChanges.Values
                strConfirm &= vbCrLf & vbTab & oChangedEntry.ToString()
                If oRevertRow.FieldData(oChangedEntry.FieldID, Nothing).ValueStringNullable <> oChangedEntry.NeuerWert Then
                    ' Nicht änderbar...
                    bFullyApplicable = False
                    Exit For
                End If

                oRevertRow.SetFieldData(oChangedEntry.FieldID, oChangedEntry.AlterWert, False)
            Next

            If Not bFullyApplicable Then
                MsgBox(_T("", Nothing), MsgBoxStyle.Information, _T("", Nothing))
                Exit Sub
            End If


            ' Answering No leaves the changes unsaved.
            If MsgBox(strConfirm, MsgBoxStyle.YesNo, _T("", Nothing)) = MsgBoxResult.No Then
                Exit Sub
            End If


            Try

                Dim oCaseFilter As clCase = Nothing

                ' Without a case ID the save session gets no case filter.
                If Not IsEmpty(strChangedCaseId) Then
                    oCaseFilter = New clCase(oReadWriteDataBlock.DataBlock, oReadWriteDataBlock.DataBlock.QueryRow(New clRowIdentifier(strChangedCaseId, xtbl.CA.Table), False))
                End If

                ' The save is tagged with the user ID followed by ";revertchange".
                clDataEngine.UpdateData(oReadWriteDataBlock.DataBlock, oRevertRow, mdGlobals.User.UserID & ";revertchange", New clDataBlock.clSaveSession(oRevertRow.Identifier, oCaseFilter))

            Catch ex As Exception

                ' Only a NoCaseSelectedException at the base of the exception chain shows a
                ' message; other errors are rethrown after Using releases the block.
                If TypeOf ex.GetBaseException() Is NoCaseSelectedException Then
                    ' Kein Fall ausgewählt: Hinweis anzeigen
                    ShowError(_T("", Nothing))
                Else
                    Throw
                End If
            End Try

        End Using

        Try
            ' Liste aktualisieren
            If TypeOf oParentForm Is frmCustomForm Then oParentForm = oParentForm.ParentForm
            If TypeOf oParentForm Is frmDataPaneForm Then oParentForm = oParentForm.ParentForm

            If TypeOf oParentForm Is frmDataExplorerForm Then
                DirectCast(oParentForm, frmDataExplorerForm).DataExplorer.ReselectItem(True)
            End If

        Catch ex As Exception
            ' The revert is already saved, so a failed refresh is ignored.
            mdLogger.SilentlyIgnoreException(ex)
        End Try

    End Sub


    Private Sub HistoryMenu_VisibleChanged(sender As Object, e As EventArgs) Handles moMenu.VisibleChanged
        ' Hiding the menu sets mbStop, the flag meant to make the base class's worker stop
        ' querying.
        If Not moMenu.Visible Then
            mbStop = True
        End If
    End Sub

    Private Sub ReleaseDataBlocks()
        ' Each block is set to Nothing after disposal, so a second call releases nothing twice.
        If DataBlock IsNot Nothing Then
            DataBlock.Dispose()
            DataBlock = Nothing
        End If

        If DataBlockForRows IsNot Nothing Then
            DataBlockForRows.Dispose()
            DataBlockForRows = Nothing
        End If
    End Sub

    Private disposedValue As Boolean
    ''' <summary>
    ''' Data blocks are released only when called with disposing True. The flag is set either way,
    ''' so later calls do nothing.
    ''' </summary>
    Protected Overridable Overloads Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                ReleaseDataBlocks()
            End If
        End If
        Me.disposedValue = True
    End Sub

    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        ' GC.SuppressFinalize tells the runtime that no finalizer needs to run for this object.
        GC.SuppressFinalize(Me)
    End Sub


End Class
