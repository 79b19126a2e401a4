' Lists documents that were sent to recipients' web mailboxes, filtered by recipient, date range,
' subject and document name, and lets the user open or delete them. Fill receives a row
' identifier. It then sets the start date and selects the first recipient type, which refills the
' recipient search list. The search button asks mdEService for the list and keeps only the rows
' whose recipient starts with the chosen type prefix. It strips that prefix and records the prefix
' in lastRecipientType. Deleting later rebuilds recipient identifiers from the grid with that
' recorded prefix, so a search must run before delete.
Imports System.IO

Public Class frmWebDocuments

    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        Me.Initialized = True
    End Sub

    ''' <summary>
    ''' Hands the data explorer to the base form, then marks the form initialized once the designer
    ''' components exist.
    ''' </summary>
    Public Sub New(ctrDataExplorer As ucDataExplorer)
        MyBase.New(ctrDataExplorer)

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.

        Me.Initialized = True
    End Sub

    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        MyBase.OnLoad(e)
        mdLocalizer.TranslateControl(Me)
        ' The key "~" sits at index 0, which Fill selects; the second text argument is the
        ' translated label shown in the box.
        cbRecipientType.Items.Add(New clListboxEntry(Of String)("~", _T("Vermittler", Nothing)))
        cbRecipientType.Items.Add(New clListboxEntry(Of String)("#", _T("Kunde", Nothing)))
        Me.SetTitle(_T("frmWebDocuments", Nothing))

    End Sub

    Private Sub frmWebDocuments_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        If Not Me.DesignMode Then
            dgvDocumentList.SearchTextBoxControl = dataGridSearchBox

            ' With a Nothing identifier the Fill override leaves every control untouched.
            Fill(clDataBlock.enFillMode.enFillDescAndLists, Nothing)

            ' Download stays disabled until a search returns at least one row.
            btnDownloadAndShow.Enabled = False


        End If

    End Sub

#Region "FillFunctions"

    ''' <summary>
    ''' Clone of the identifier last passed to Fill; its Owner is compared against the next call's
    ''' identifier.
    ''' </summary>
    Dim moFillBasis As clRowIdentifier = Nothing

    ''' <summary>
    ''' Acts only on a non-null identifier. Selecting index 0 raises SelectedIndexChanged when the
    ''' index actually changes, refilling the recipient list.
    ''' </summary>
    Public Overrides Sub Fill(nMode As clDataBlock.enFillMode, oIdentifier As clRowIdentifier)
        If oIdentifier IsNot Nothing Then
            If moFillBasis Is Nothing OrElse moFillBasis.Owner <> oIdentifier.Owner Then
                Dim fond As New clFonds(Me.DataBlock, oIdentifier.Owner)
            End If
            moFillBasis = oIdentifier.Clone
            DataBlock.FillControls(Me.Controls, nMode, oIdentifier)

            ' The range starts 31 days before now, e.g. a form filled on the 31st starts on the
            ' last day of the previous month.
            dateFrom.Value = Now.Subtract(New TimeSpan(31, 0, 0, 0))
            cbRecipientType.SelectedIndex = 0
        End If

    End Sub


#End Region

    ''' <summary>
    ''' Prefix of the last completed search, not of the current combo selection; the grid's stripped
    ''' recipient keys can only be rebuilt with this value.
    ''' </summary>
    Private lastRecipientType As String = "~"

    ''' <summary>
    ''' Picks the list tag per recipient type, reloads the recipient choices and clears the old
    ''' selection, whose key belonged to the other type.
    ''' </summary>
    Public Sub cbRecipientType_Changed(sender As Object, e As EventArgs) Handles cbRecipientType.SelectedIndexChanged
        If Me.GetRecipientTypeKey() = "~" Then
            ucSearchRecipient.Extension.TagHandler("list") = "50"
        Else
            ucSearchRecipient.Extension.TagHandler("list") = "10"
        End If
        DataBlock.FillControlList(ucSearchRecipient, Me.FillBase)
        ucSearchRecipient.Data = Nothing
    End Sub

    Public Function GetRecipientTypeKey() As String
        Return CType(cbRecipientType.SelectedItem, clListboxEntry(Of String)).Value
    End Function

    Private Sub btnGetList_Click(sender As Object, e As EventArgs) Handles btnGetList.Click
        Dim recip As clRowIdentifier = Nothing
        Dim subj As String = MakeSimpleRegExp(txtSubject.Text)
        Dim docName As String = MakeSimpleRegExp(txtDocumentName.Text)

        Try
            ' Without a chosen recipient, recip stays Nothing and is passed as such to the
            ' service.
            If ucSearchRecipient.SelectedKey IsNot Nothing Then
                recip = MakeRowIdentifier(ucSearchRecipient.SelectedKey, Me.GetRecipientTypeKey)
            End If
            Using UIBusyWaitHelper.Start(Me)

                Dim tmp = mdEService.GetSentDocumentList(DataBlock, recip, dateFrom.Value, dateTo.Value, subj, docName)
                ' Recorded only after the service call succeeded, so a failed search keeps the
                ' previous prefix.
                lastRecipientType = GetRecipientTypeKey()
                ' Wir casten den Empfänger (Client kann nichts mit den komischen #F07 oder ~109 was anfangen)
                Dim myResultList = New List(Of telviRio.Archiv.ArchiveDocumentInfo)
                For Each documentLine As telviRio.Archiv.ArchiveDocumentInfo In tmp
                    ' With type "~", "~109" becomes "109" and is kept, "#F07" is dropped, and a
                    ' one-character recipient such as "~" is dropped too.
                    If documentLine.recipient.Length > 1 AndAlso documentLine.recipient.StartsWith(lastRecipientType) Then
                        documentLine.recipient = documentLine.recipient.Substring(1)
                        myResultList.Add(documentLine)
                    End If
                Next
                dgvDocumentList.DataSource = New clBindingListView(Of telviRio.Archiv.ArchiveDocumentInfo)(myResultList)
                dgvDocumentList.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
                ' An empty result leaves the download button in whatever state it had before.
                If myResultList.Count > 0 Then btnDownloadAndShow.Enabled = True

            End Using

        Catch ex As Exception
            ShowError(ex, _T("Fehler in frmWebDocuments", Nothing), True)
            ' On any error the grid is cleared so no stale rows remain.
            dgvDocumentList.DataSource = Nothing
        End Try


    End Sub

    ''' <summary>
    ''' Turns user input into a pattern: "abc" gives "abc.*", "a*b" gives "a.*b", "a.*b" is returned
    ''' unchanged, and empty or Nothing gives Nothing.
    ''' </summary>
    Private Shared Function MakeSimpleRegExp(str As String) As String
        If str Is Nothing OrElse str.Length = 0 Then Return Nothing

        If str.Contains("*") Then
            If str.Contains(".*") Then Return str ' Hier kann sich der User was gespielt haben.
            Return str.Replace("*", ".*")
        End If

        Return $"{str}.*"

    End Function

    Private Sub btnDeleteFromWeb_Click(sender As Object, e As EventArgs) Handles btnDeleteFromWeb.Click
        Try
            ' Proceeds only when the user picks the Yes option; Abort leaves the grid unchanged.
            If ShowInfo(_T("Löschen bestätigen", Nothing), _T("Sind Sie sicher, dass die ausgewählten Dokumente aus den Postfächern der entsprechenden Empfänger entfernt werden sollen?", Nothing), Nothing, Nothing, New String() {CStr(mdGlobals._Option("Ja", mdGlobals.enuMsgBoxResult._MSGBOX_SPEC_IDA_YES)), CStr(mdGlobals._Option("Abbrechen", mdGlobals.enuMsgBoxResult._MSGBOX_SPEC_IDA_ABORT))}) = mdGlobals.enuMsgBoxResult._MSGBOX_SPEC_IDA_YES Then
                Using UIBusyWaitHelper.Start(Me)

                    For Each el As DataGridViewRow In dgvDocumentList.SelectedRows
                        Dim ID As Long = CLng(el.Cells("ID").Value)
                        Dim recipientKey = el.Cells("Empfaenger").Value.ToString()
                        ' The grid holds recipients without their prefix, so the identifier is
                        ' built with the prefix from the last search.
                        mdEService.DeleteDocument(DataBlock, MakeResultRowIdentifier(recipientKey), ID)
                        dgvDocumentList.Rows.Remove(el)
                    Next
                End Using
            End If

        Catch ex As Exception
            ShowError(ex, Nothing, True)
        End Try

    End Sub

    Private Function MakeResultRowIdentifier(key As String) As clRowIdentifier
        Return MakeRowIdentifier(key, lastRecipientType)
    End Function

    ''' <summary>
    ''' "~" maps to the BE table and "#" to the KU table, both under the current UID; any other
    ''' prefix throws a localized exception.
    ''' </summary>
    Private Function MakeRowIdentifier(key As String, recipientType As String) As clRowIdentifier
        If recipientType = "~" Then
            Return New clRowIdentifier(key, Settings.DBProps.UID.Value, xtbl.BE.Table)
        ElseIf recipientType = "#" Then
            Return New clRowIdentifier(key, Settings.DBProps.UID.Value, xtbl.KU.Table)
        Else
            Throw New clLocalizedException("Invalid Recipient Type ""{0}""", New String() {recipientType})
        End If
    End Function

    Private Sub btnDownloadAndShow_Click(sender As Object, e As EventArgs) Handles btnDownloadAndShow.Click
        ShowSelectedDocuments()
    End Sub

    Private Sub dgvDocumentList_MouseDoubleClick(sender As Object, e As MouseEventArgs) Handles dgvDocumentList.MouseDoubleClick
        ShowSelectedDocuments()
    End Sub

    Public Sub ShowSelectedDocuments()
        Try
            For Each el As DataGridViewRow In dgvDocumentList.SelectedRows
                Dim ID As Long = CLng(el.Cells("ID").Value)
                Dim recipientKey = el.Cells("Empfaenger").Value.ToString()
                ' Only the extension of the stored name is used, e.g. "brief.pdf" gives ".pdf" and
                ' then "pdf", so the temporary file opens with the associated program.
                Dim docName = IO.Path.GetExtension(el.Cells("Documentname").Value.ToString())
                If IsNotEmpty(docName) Then docName = docName.TrimStart("."c)
                Dim fname = mdTemporaryFiles.GetTemporaryFileName(docName, False, "", "").BuildUp()
                ' A failed download shows an error and moves on to the next selected row; an
                ' exception ends the loop.
                If mdEService.DownloadWebDocument(DataBlock, CStr(ID), Settings.DBProps.UID.Value, "archive", fname, Nothing) Then
                    ShellExecute("OPEN", fname, Nothing)
                Else
                    ShowError(_T("Das Dokument konnte nicht heruntergeladen werden", Nothing))
                End If
            Next
        Catch ex As Exception
            ShowError(ex, Nothing, True)
        End Try
    End Sub

End Class
