' Lets the user pick at most one money-laundering screening hit from a checkbox grid and turns the
' choice into a PEP result. The constructor stores the candidate entries, and RunDialog wraps each
' one in a row object in the same order, binds them to GridLabels and shows the dialog modally.
' Clicks on the grid keep at most one row checked, and RefreshOKButton enables the PEP button only
' while exactly one row is checked. After the dialog closes, RunDialog maps the checked row back
' to its source entry by position and fills a clPepResult from it. The link and detail button
' columns are added when the grid raises its column callback.
Imports Newtonsoft.Json.Linq
Imports mimevel.Controls

Public Class frmPepSelection
    ''' <summary>
    ''' Grid row wrapper around one clMLEntry. Properties with ColumnStyleAttribute become grid
    ''' columns (header text and width). NoColumn properties stay off the grid but remain reachable
    ''' through DataBoundItem.
    ''' </summary>
    Class clPossibleMlEntry
        Implements mdColumnStyle.ICheckableRow
        Public Property Checked As Boolean Implements mdColumnStyle.ICheckableRow.Checked

        <mdColumnStyle.ColumnStyleAttribute("ID", "", 75)>
        Public Property ID As String

        <mdColumnStyle.ColumnStyleAttribute("Vorname", "", 75)>
        Public Property Firstname As String

        <mdColumnStyle.ColumnStyleAttribute("Weitere Vornamen", "", 100)>
        Public Property Middlename As String

        <mdColumnStyle.ColumnStyleAttribute("Nachname", "", 75)>
        Public Property Lastname As String

        <mdColumnStyle.ColumnStyleAttribute("Firma", "", 75)>
        Public Property Company As String

        <mdColumnStyle.ColumnStyleAttribute("Land", "", 50)>
        Public Property Country As String

        <mdColumnStyle.ColumnStyleAttribute("Position", "", 250)>
        Public Property Position As String

        <mdColumnStyle.ColumnStyleAttribute("Geburtstag", "", 90)>
        Public Property Birthdate As String

        <mdColumnStyle.ColumnStyleAttribute("Typ", "", 350)>
        Public Property Type As clMoneyLaundering.enMLType

        <mdColumnStyle.NoColumn>
        Public ReadOnly Property Link As String
            Get
                If Links IsNot Nothing AndAlso Links.Count > 0 Then
                    Return Links.First
                End If

                Return ""
            End Get
        End Property

        <mdColumnStyle.NoColumn>
        Public Property Links As List(Of String)

        <mdColumnStyle.NoColumn>
        Public Property MLEntry As clMoneyLaundering.clMLEntry

        ''' <summary>
        ''' Copies the display fields once, so later changes to oMlEntry do not show in the grid.
        ''' Links is the same list instance as on the source entry.
        ''' </summary>
        Public Sub New(ByVal oMlEntry As clMoneyLaundering.clMLEntry, ByVal bChecked As Boolean)
            Checked = bChecked
            ID = oMlEntry.Key
            Firstname = oMlEntry.Firstname
            Middlename = oMlEntry.Middlename
            Lastname = oMlEntry.Lastname
            Company = oMlEntry.Company
            Country = oMlEntry.Country
            Position = oMlEntry.Position
            Birthdate = oMlEntry.BirthDate
            Type = oMlEntry.Type
            Links = oMlEntry.Links
            MLEntry = oMlEntry
        End Sub
    End Class

    ''' <summary>
    ''' Values RunDialog hands back to the caller. PepProgram holds the entry type, or -2 when the
    ''' user chose "no entry".
    ''' </summary>
    Class clPepResult
        Property Pep As String
        Property GwgSorgfalt As Integer

        Property PepChecked As Date
        Property PepProgram As Integer
        Property PepFunktion As String
        Property PepEntityID As String
    End Class

    Private moIdentifier As clRowIdentifier
    Private colMlEntries As List(Of clMoneyLaundering.clMLEntry)
    Private mstrDetailCustomForm As String

    ''' <summary>
    ''' Filled in the same order as colMlEntries. RunDialog depends on this, because it uses the
    ''' index in this list to find the source entry.
    ''' </summary>
    Private oPossibleEntries As New clBindingListView(Of clPossibleMlEntry)

    ''' <summary>
    ''' Hides the Refinitiv logo unless World-Check One is available, and hides picIcon when only
    ''' World-Check results are shown.
    ''' </summary>
    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        MyBase.OnLoad(e)
        TranslateControl(Me)
        SetTitle(_T(""))
        picWorldCheckOne.Visible = clMoneyLaundering.WorldCheckOneAvailable
        picIcon.Visible = Not clMoneyLaundering.OnlyWorldCheckResults

        If clMoneyLaundering.WorldCheckOneAvailable Then
            picWorldCheckOne.Image = mimevel.res.Instances.Image("refinitiv_worldcheck")
        End If
    End Sub

    ''' <summary>
    ''' Returns Nothing when the dialog closes with anything other than OK or No. On OK the checked
    ''' row decides the result. On No a "keine" result is returned with GwgSorgfalt 0 and PepProgram
    ''' -2.
    ''' </summary>
    Public Function RunDialog(ByVal dDate As Date) As clPepResult
        mstrDetailCustomForm = clMoneyLaundering.DetailCustomForm

        For Each oEntry In colMlEntries
            oPossibleEntries.Add(New clPossibleMlEntry(oEntry, False))
        Next

        ' Binding happens after all rows are added, so the grid builds its columns and rows in one
        ' pass.
        GridLabels.DataSource = oPossibleEntries

        ' Sets the initial button state. Every row starts unchecked, so the button opens disabled
        ' with the "Kein Eintrag ausgewählt" text.
        RefreshOKButton()

        Dim oRes As New clPepResult
        oRes.PepChecked = dDate

        Dim oDialogResult As DialogResult = ShowDialogWithPos()
        If oDialogResult = DialogResult.OK Then
            Dim oMLEntry As clMoneyLaundering.clMLEntry = Nothing

            'Label auswerten
            For Each oItem As clPossibleMlEntry In oPossibleEntries
                ' Maps the checked row back to colMlEntries by its index. If several rows were
                ' checked, the last one wins.
                If oItem.Checked Then oMLEntry = colMlEntries(oPossibleEntries.IndexOf(oItem))
            Next

            ' If no row is checked, oMLEntry stays Nothing and the first access throws. The error
            ' is shown, and oRes is still returned with only PepChecked set.
            Try
                oRes.PepProgram = oMLEntry.Type
                oRes.PepChecked = dDate
                oRes.GwgSorgfalt = 2
                oRes.PepFunktion = oMLEntry.Position
                oRes.PepEntityID = oMLEntry.Key
                ' Types 0 to 999 count as sanctions and anything above 999 as PEP. For example,
                ' type 1500 gives "PeP" and type 12 gives "sanktioniert". A negative type leaves
                ' Pep unset.
                If oRes.PepProgram < 1000 AndAlso oRes.PepProgram > -1 Then
                    oRes.Pep = "sanktioniert"
                ElseIf oMLEntry.Type > 999 Then
                    oRes.Pep = "PeP"
                End If
            Catch ex As NullReferenceException
                ShowError(_T("Es ist ein Fehler bei der Auswertung der PeP-Information bei der Auswahl aufgetreten"))
            End Try
        ElseIf oDialogResult = DialogResult.No Then
            oRes.PepChecked = dDate
            oRes.PepProgram = -2
            oRes.Pep = "keine"
            oRes.GwgSorgfalt = 0
            oRes.PepFunktion = Nothing
        Else
            Return Nothing
        End If

        Return oRes
    End Function

    ''' <summary>
    ''' Scrolls the grid so the first checked row is visible. With no checked row it scrolls to row
    ''' 0.
    ''' </summary>
    Private Sub Form_Shown() Handles Me.Shown
        Dim iFirstIndex As Integer = 0

        'ersten selected Eintrag suchen
        For i = 0 To GridLabels.Rows.Count - 1
            If GridLabels.Rows(i).DataBoundItem.Checked Then
                iFirstIndex = i
                Exit For
            End If
        Next

        GridLabels.FirstDisplayedScrollingRowIndex = iFirstIndex
    End Sub

    ''' <summary>
    ''' Only stores the entry list. The grid stays empty until RunDialog fills oPossibleEntries.
    ''' </summary>
    Public Sub New(ByVal colMlEntries As List(Of clMoneyLaundering.clMLEntry), ByVal DataBlock As clDataBlock)
        MyBase.New()
        Me.DataBlock = DataBlock
        Me.colMlEntries = colMlEntries
        InitializeComponent()
        ' Set after InitializeComponent, so anything that checks Initialized can tell that
        ' designer setup is finished.
        Initialized = True
    End Sub

    ''' <summary>
    ''' Runs on every checkbox change as well as after clicks. Enabled requires exactly one checked
    ''' row: 0 checked disables it, and 2 or more also disable it even though the text then reads as
    ''' if adding were possible.
    ''' </summary>
    Private Sub RefreshOKButton() Handles GridLabels.ItemCheckedChanged
        Dim iCount As Integer = GetEntries().Count
        btnPep.Enabled = iCount > 0 AndAlso iCount < 2

        If iCount > 0 Then
            btnPep.Text = _T("PeP-Eintrag hinzufügen")
        Else
            btnPep.Text = _T("Kein Eintrag ausgewählt")
        End If
    End Sub

    ''' <summary>
    ''' Makes the checkboxes behave like radio buttons. A click toggles a checkbox cell outside
    ''' column 0, then clears the check on every other row.
    ''' </summary>
    Private Sub GridLabels_CellClick(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs) Handles GridLabels.CellClick
        ' A RowIndex below zero is a header click, and it has no row to work on.
        If e.RowIndex < 0 Then Exit Sub
        Dim oCell = GridLabels.Rows(e.RowIndex).Cells(e.ColumnIndex)

        If e.ColumnIndex > 0 AndAlso TypeOf oCell Is DataGridViewCheckBoxCell Then
            oCell.Value = Not MakeBool(oCell.Value)
        End If

        'alle anderen Checkboxen deaktivieren
        For Each oRow As DataGridViewRow In GridLabels.Rows
            If oRow.Index <> oCell.RowIndex Then
                Dim odb As clPossibleMlEntry = oRow.DataBoundItem
                odb.Checked = False
            End If
        Next

        ' The Checked values were changed on the bound objects rather than through the cells, so
        ' the grid is redrawn to show them.
        GridLabels.Refresh()

        RefreshOKButton()
    End Sub

    ''' <summary>
    ''' The grid raises this callback before and after its own columns are built. The extra button
    ''' columns are added only in the call after, so they appear to the right of the data columns.
    ''' </summary>
    Private Sub GridLabels_AddIndividualColumns(sender As ucDataGridView, ByVal bBefore As Boolean) Handles GridLabels.AddIndividualColumns
        If bBefore = False Then
            ' The click handler opens each non-empty link with the system's default handler
            ' through ShellExecute.
            Dim oButtonLink As ucDataGridView.clButtonColumn = GridLabels.AddColumn("Link", "Link", Nothing, Sub(oRow As DataGridViewRow)
                                                                                                                 Dim oMlEntry As clPossibleMlEntry = oRow.DataBoundItem

                                                                                                                 If oMlEntry.Links IsNot Nothing AndAlso oMlEntry.Links.Count > 0 Then
                                                                                                                     Dim iMaxCount = Integer.MaxValue

                                                                                                                     ' With more than five links the user is asked first.
                                                                                                                     ' Result 2000 limits the loop to indices 0 to 4, and
                                                                                                                     ' result 3000 opens nothing. For example, 12 links
                                                                                                                     ' with result 2000 give Math.Min(11, 4) = 4, so five
                                                                                                                     ' links open. Any other answer keeps iMaxCount at
                                                                                                                     ' Integer.MaxValue, so the loop runs to Count - 1
                                                                                                                     ' and opens every link.
                                                                                                                     If oMlEntry.Links.Count > 5 Then
                                                                                                                         Dim iRes As Integer = ShowInfo(
                                                                                                                               _T("Es werden viele Links zurückgeliefert! Es können die ersten paar Links geöffnet werden - oder Sie recherchieren diese Information im Web-Portal"),
                                                                                                                               _T("Information"),
                                                                                                                               Nothing,
                                                                                                                               Nothing,
                                                                                                                               _T("Alle Links öffnen"),
                                                                                                                               _T("Erste paar Links öffnen"),
                                                                                                                               _T("Web-Portal öffnen"))

                                                                                                                         If iRes = 2000 Then
                                                                                                                             iMaxCount = 4
                                                                                                                         ElseIf iRes = 3000 Then
                                                                                                                             Exit Sub
                                                                                                                         End If
                                                                                                                     End If

                                                                                                                     For i = 0 To Math.Min(oMlEntry.Links.Count - 1, iMaxCount)
                                                                                                                         Dim strLink = oMlEntry.Links(i)

                                                                                                                         If IsNotEmpty(strLink) Then
                                                                                                                             ShellExecute("OPEN", strLink, Nothing)
                                                                                                                         End If
                                                                                                                     Next
                                                                                                                 End If

                                                                                                             End Sub, "vorwaerts,16", "", 8, "")
            ' The button is active only for rows that actually have links.
            oButtonLink.Enabled = Function(oRow)
                                      Dim oMlEntry As clPossibleMlEntry = oRow.DataBoundItem
                                      Return oMlEntry.Links IsNot Nothing AndAlso oMlEntry.Links.Count > 0
                                  End Function

            'Detail-Button
            If IsNotEmpty(mstrDetailCustomForm) Then
                Dim oDetailButton As ucDataGridView.clButtonColumn = GridLabels.AddColumn("Details", "Details", Nothing, Sub(oRow As DataGridViewRow)
                                                                                                                            Dim oMlEntry As clPossibleMlEntry = oRow.DataBoundItem

                                                                                                                            If IsNotEmpty(oMlEntry.MLEntry.EntryJson) Then
                                                                                                                                Dim oDlg As New frmCustomFormDialog(DataBlock, mstrDetailCustomForm, _T("Detaildaten"), "", False, False, Nothing, False, False)
                                                                                                                                Dim oValues As New Dictionary(Of String, Object)

                                                                                                                                ' If EntryJson parses as a JSON object, it is shown
                                                                                                                                ' re-indented for reading. If parsing fails, the raw
                                                                                                                                ' text is passed under the same key instead, so the
                                                                                                                                ' form still opens.
                                                                                                                                Try
                                                                                                                                    Dim oParsed = Newtonsoft.Json.Linq.JObject.Parse(oMlEntry.MLEntry.EntryJson)

                                                                                                                                    oValues.Add("EntryJson", oParsed.ToString(Newtonsoft.Json.Formatting.Indented))
                                                                                                                                Catch ex As Exception
                                                                                                                                    oValues.Add("EntryJson", oMlEntry.MLEntry.EntryJson)
                                                                                                                                End Try

                                                                                                                                oDlg.ShowAndFill(moIdentifier, True, oValues, Nothing)
                                                                                                                            End If
                                                                                                                        End Sub, "search,16", "", 999, "")
                ' Uses the same EntryJson check as the click handler, so the button is disabled
                ' exactly when clicking it would do nothing.
                oDetailButton.Enabled = Function(oRow) IsNotEmpty(DirectCast(oRow.DataBoundItem, clPossibleMlEntry).MLEntry.EntryJson)
            End If


        End If
    End Sub
    ''' <summary>
    ''' Collects the rows that are currently checked, in grid order. RefreshOKButton uses only the
    ''' count.
    ''' </summary>
    Private Function GetEntries() As List(Of clPossibleMlEntry)
        Dim lstEntries As New List(Of clPossibleMlEntry)

        For Each oItem As clPossibleMlEntry In oPossibleEntries
            If oItem.Checked Then lstEntries.Add(oItem)
        Next

        Return lstEntries
    End Function
End Class
