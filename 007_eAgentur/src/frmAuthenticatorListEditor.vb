''' <summary>
''' Edits the list of allowed FIDO2 passkey authenticators kept in the database settings. On load
''' the list is fetched and its items are wrapped in a bindable view that feeds the grid. Selecting
''' a row copies that item's name, AAGUID and secret flag into the detail controls, and each edit in
''' those controls writes straight back to the selected item. Add and delete change only the view.
''' OK calls Save, which copies the view back into the list and stores the list's XML in the
''' setting.
''' </summary>
Public Class frmAuthenticatorListEditor
    Inherits frmManagedForm

    Private moAuthenticatorList As clSettings.clAuthenticatorList
    ''' <summary>
    ''' Holds adds and removals made in the grid; the list itself sees them only when Save copies
    ''' this view back.
    ''' </summary>
    Private mcolAuthenticators As clBindingListView(Of clSettings.clAuthenticator)
    ''' <summary>
    ''' Nothing when no row is selected; the change handlers check it so detail edits then go
    ''' nowhere.
    ''' </summary>
    Private moSelectedAuthenticator As clSettings.clAuthenticator = Nothing

    ''' <summary>
    ''' Items reflects the grid's adds and removals only after Save has run.
    ''' </summary>
    Public ReadOnly Property AuthenticatorListResult As clSettings.clAuthenticatorList
        Get
            Return moAuthenticatorList
        End Get
    End Property

    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        mdLocalizer.TranslateControl(Me)
        Me.Text = _T("Zugelassene FIDO2 Authentifikator", Nothing)
        Me.Icon = IconStore.GetImageAsIcon("change", 16)
        btnAdd.Image = IconStore.GetImage("add", 16, clIconStore.enIconState.NormalIcon)
        btnDelete.Image = IconStore.GetImage("delete", 16, clIconStore.enIconState.NormalIcon)
        LoadAuthenticators()
    End Sub

    Public Sub New(DataBlock As clDataBlock)
        MyBase.New(DataBlock, False)
        InitializeComponent()
        Me.Initialized = True
    End Sub

    ''' <summary>
    ''' Each call re-reads the stored setting, so any unsaved edits are dropped.
    ''' </summary>
    Private Sub LoadAuthenticators()
        moAuthenticatorList = Settings.DBProps.GetAllowedPasskeyAuthenticators
        mcolAuthenticators = New clBindingListView(Of clSettings.clAuthenticator)(moAuthenticatorList.Items)
        Me.gridAuthenticators.DataSource = mcolAuthenticators
    End Sub

    Public Sub SelectFirstElement()
        gridAuthenticators.SelectFirstRow(False)
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        Save()
        Me.DialogResult = DialogResult.OK
    End Sub

    Public Overrides Sub Save(Optional oSaveSession As clDataBlock.clSaveSession = Nothing)
        moAuthenticatorList.Items = mcolAuthenticators.ToList()
        With Settings.DBProps.AllowedPasskeyAuthenticators
            .Value = moAuthenticatorList.ToXML
        End With
    End Sub

    ''' <summary>
    ''' Selecting the new item raises SelectionChanged, which fills and enables the detail controls
    ''' for it.
    ''' </summary>
    Private Sub btnAdd_Click(sender As Object, e As EventArgs) Handles btnAdd.Click
        Dim oNewAuthenticator = New clSettings.clAuthenticator
        mcolAuthenticators.Add(
                oNewAuthenticator
            )
        gridAuthenticators.SelectedItem = oNewAuthenticator
    End Sub

    Private Sub btnDelete_Click(sender As Object, e As EventArgs) Handles btnDelete.Click
        If gridAuthenticators.SelectedRow IsNot Nothing Then
            ' The index is taken before removal, so the row that moves into that slot gets
            ' selected. Deleting row 1 of 4 selects the former row 2. Deleting row 2 of 3 leaves a
            ' count of 2, which is not greater than 2, so the last row is selected.
            Dim selectedIndex As Integer = gridAuthenticators.SelectedRow.Index
            If moSelectedAuthenticator IsNot Nothing Then
                mcolAuthenticators.Remove(moSelectedAuthenticator)
            End If
            If gridAuthenticators.Rows.Count > selectedIndex Then
                gridAuthenticators.SelectedRow = gridAuthenticators.Rows(selectedIndex)
            Else
                gridAuthenticators.SelectLastRow(False)
            End If

        End If
    End Sub

    Private Sub gridAuthenticators_SelectionChanged(sender As Object, e As EventArgs) Handles gridAuthenticators.SelectionChanged
        If gridAuthenticators.SelectedItem IsNot Nothing Then
            ' The field is set before the controls are filled, so their change events write the
            ' same values back to this item.
            moSelectedAuthenticator = gridAuthenticators.SelectedItem
            txtName.Text = moSelectedAuthenticator.Name
            txtAAGUID.Text = moSelectedAuthenticator.AAGUID
            chkSecretAllowed.Checked = moSelectedAuthenticator.SecretAllowed
            grpDetails.Enabled = True
        Else
            ' Cleared first so that emptying the controls does not blank the previously selected
            ' item.
            moSelectedAuthenticator = Nothing
            txtName.Text = String.Empty
            txtAAGUID.Text = String.Empty
            chkSecretAllowed.Checked = False
            grpDetails.Enabled = False
        End If
        
    End Sub

    Private Sub txtName_TextChanged(sender As Object, e As EventArgs) Handles txtName.TextChanged
        If moSelectedAuthenticator IsNot Nothing Then
            moSelectedAuthenticator.Name = txtName.Text
            ' Refresh makes the grid show the edited value at once.
            gridAuthenticators.Refresh()
        End If
    End Sub

    Private Sub txtAAGUID_TextChanged(sender As Object, e As EventArgs) Handles txtAAGUID.TextChanged
        If moSelectedAuthenticator IsNot Nothing Then
            moSelectedAuthenticator.AAGUID = txtAAGUID.Text
            gridAuthenticators.Refresh()
        End If
    End Sub

    Private Sub chkSecretAllowed_CheckedChanged(sender As Object, e As EventArgs) Handles chkSecretAllowed.CheckedChanged
        If moSelectedAuthenticator IsNot Nothing Then
            moSelectedAuthenticator.SecretAllowed = chkSecretAllowed.Checked
            gridAuthenticators.Refresh()
        End If
    End Sub
End Class
