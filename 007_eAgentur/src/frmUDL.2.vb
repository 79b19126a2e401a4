' Builds a database connection from the active tab (SQL Server, PostgreSQL, web PostgreSQL or the
' remote DB with URL and API key), lists and searches databases for the combo boxes, and offers
' test and drop-and-recreate actions. Every path goes through GetLocalUDL, which turns the tab's
' controls into a connection string builder, then GetNewExeclayer, which wraps it in a
' clExecLayer, then GetNewManager, which returns its database functions or Nothing. The search
' popup AutoCompleteList is created lazily and shared by all tabs. Changing a database selection
' disables btnOK, and only a successful btnTestWeb check turns it back on here.
Imports System.Data.Common
Imports Veldevik.Syntax
Imports eAgentur.Db.MimevelLiveRemoteDb
Imports eAgentur.Fo.mdConstants
Imports Microsoft.Data.SqlClient
Imports Microsoft.Identity.Client
Imports Npgsql
Imports mimevel.common

Partial Public Class frmUDL
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Tests the chosen web database: the Finally block re-enables the test button on every exit,
    ''' including the early returns, and btnOK is enabled only when both checks pass.
    ''' </summary>
    Private Sub btnTestWeb_Click(sender As Object, e As EventArgs) Handles btnTestWeb.Click

        Dim strDB As String = GetDBName()

        btnTestWeb.Enabled = False

        Try
            ' The first manager connects without a database in the string, so an unreachable
            ' server is reported by GetNewManager before any database check runs.
            Dim DBManager As clExecLayer.clDBFunctions = GetNewManager(False, False)

            If DBManager Is Nothing Then Return

            ' A second manager with the database name in the connection string asks whether that
            ' database exists; if it does not, the method returns and btnOK stays as it was.
            If Not GetNewManager(False, True).ExistsDatabase(strDB, True) Then
                Return
            End If

            btnOK.Enabled = True
            btnOK.Focus()
        Catch ex As Exception
            ShowError(Me, ex, _TF("Die Verbindung mit der Datenbank {0} konnte nicht hergestellt werden.", strDB), True)
        Finally
            btnTestWeb.Enabled = True
        End Try
    End Sub

    ''' <summary>
    ''' Drops and recreates the selected SQL Server database after a Yes/No confirmation; the
    ''' manager is connected without a default database, so the target itself is not the open
    ''' connection.
    ''' </summary>
    Private Sub btnKillSQLServer_Click(sender As Object, e As EventArgs) Handles btnKillSQLServer.Click

        Dim strDB As String = GetDBName()

        btnKillSQLServer.Enabled = False

        Try
            Dim DBManager As clExecLayer.clDBFunctions = GetNewManager(False)

            If DBManager Is Nothing Then Return

            Dim iAnswer = MsgBox(_TF("Möchten Sie die Datenbank {0} löschen und neu erstellen?", strDB), MsgBoxStyle.YesNo)

            If iAnswer = MsgBoxResult.Yes Then
                ' Deletion runs before creation, so a database of the same name never blocks the
                ' create step; if DeleteDatabase throws, CreateDatabase is skipped and the error
                ' is shown.
                DBManager.DeleteDatabase(strDB)
                DBManager.CreateDatabase(strDB)
                MsgBox(_T("Die Datenbank wurde neu erstellt.", Nothing))
            End If
        Catch ex As Exception
            ShowError(Me, ex, _TF("Die Verbindung mit der Datenbank {0} konnte nicht hergestellt werden.", strDB), True)
        End Try
        btnKillSQLServer.Enabled = True
    End Sub

    ''' <summary>
    ''' Drops and recreates a PostgreSQL database after confirmation, first removing the pljava
    ''' extension and sqlj schema from inside the target database.
    ''' </summary>
    Private Sub btnKillPostgres_Click(sender As Object, e As EventArgs) Handles btnKillPostgres.Click

        Dim strDB As String = GetDBName()

        btnKillPostgres.Enabled = False

        Try
            ' Passing True as bInitial makes GetNewManager return Nothing without showing an
            ' error, so a failed connection ends the method silently.
            Dim DBManager As clExecLayer.clDBFunctions = GetNewManager(True)

            If DBManager Is Nothing Then Return

            Dim iAnswer = MsgBox(_TF("Möchten Sie die Datenbank {0} löschen und neu erstellen?", strDB), MsgBoxStyle.YesNo)

            If iAnswer = MsgBoxResult.Yes Then
                ' GetLocalUDL(True) puts the target database into the string; the cast needs an
                ' Npgsql builder, so on the SQL Server tab it throws and the catch shows the
                ' connection error.
                Dim oPostgresBuilder = CType(GetLocalUDL(True), NpgsqlConnectionStringBuilder)

                ' Empty credentials fall back to the postgres user and a default password before
                ' connecting.
                If IsEmpty(oPostgresBuilder.Username) Then
                    oPostgresBuilder.Username = "postgres"
                End If
                If IsEmpty(oPostgresBuilder.Password) Then
                    ' Default password
                    oPostgresBuilder.Password = "test"
                End If

                ' IIf(False, ...) always selects its last branch, so the third argument here is
                ' 10.
                Dim oExecLayer As New clExecLayer(oPostgresBuilder.ConnectionString, "frmUDL", IIf(False, If(DebugMode(True), 5, 2), 10), False)

                ' Both statements run inside the target database because extensions and schemas
                ' are per database; IF EXISTS and CASCADE let them succeed when nothing is
                ' installed and remove dependent objects too.
                oExecLayer.ExecuteScalarThrowingErrorsNoReplace("DROP EXTENSION IF EXISTS pljava CASCADE;", Nothing, -1)
                oExecLayer.ExecuteScalarThrowingErrorsNoReplace("DROP SCHEMA IF EXISTS sqlj CASCADE;", Nothing, -1)

                ' The session to the target database is closed and disposed before DeleteDatabase,
                ' because PostgreSQL refuses to drop a database that still has open connections.
                oExecLayer.Connection.Close()
                oExecLayer.Connection.Dispose()

                DBManager.DeleteDatabase(strDB)
                DBManager.CreateDatabase(strDB)
                MsgBox(_T("Die Datenbank wurde neu erstellt.", Nothing))
            End If
        Catch ex As Exception
            ShowError(Me, ex, _TF("Die Verbindung mit der Datenbank {0} konnte nicht hergestellt werden.", strDB), True)
        End Try
        btnKillPostgres.Enabled = True
    End Sub

    ''' <summary>
    ''' Reloads the database list of the active tab's combo box; the remote DB tab matches no
    ''' branch, so nothing happens there, and every exception is swallowed.
    ''' </summary>
    Private Sub Fill(bInitial As Boolean)

        Try
            ' The Using block ends the hourglass when the list is loaded or an exception leaves
            ' the block.
            Using hg = SetHourglass(Nothing)
                If TabControlConnections.SelectedTab.Name = TabSQLServer.Name Then
                    cboSQLServerDatabase.Items.Clear()
                    ' The null-conditional call yields Nothing when GetNewManager failed, which
                    ' leaves the freshly cleared combo box empty instead of throwing.
                    Dim strDBs As String() = GetNewManager(bInitial)?.EnumerateDatabases()
                    If strDBs IsNot Nothing Then
                        cboSQLServerDatabase.Items.AddRange(strDBs)
                    End If
                ElseIf TabControlConnections.SelectedTab.Name = TabPostgresql.Name Then
                    cboPostgresDatabase.Items.Clear()
                    Dim strDBs As String() = GetNewManager(bInitial)?.EnumerateDatabases()
                    If strDBs IsNot Nothing Then
                        cboPostgresDatabase.Items.AddRange(strDBs)
                    End If
                ElseIf TabControlConnections.SelectedTab.Name = TabWebPostgresql.Name Then
                    cboWebDatabase.Items.Clear()
                    Dim strDBs As String() = GetNewManager(bInitial)?.EnumerateDatabases()
                    If strDBs IsNot Nothing Then
                        cboWebDatabase.Items.AddRange(strDBs)
                    End If
                End If
            End Using
        Catch ex As Exception
            SilentlyIgnoreException(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Returns the database functions for the current tab or Nothing on any failure; with bInitial
    ''' set, the error dialog is suppressed so the first fill never pops up messages.
    ''' </summary>
    Private Function GetNewManager(bInitial As Boolean, Optional bSelectDatabase As Boolean = False) As clExecLayer.clDBFunctions

        Try
            Return GetNewExeclayer(bInitial, bSelectDatabase).GetDBFunctions()
        Catch ex As Exception
            If Not bInitial Then  ' Fill during initialization
                ShowError(Me, ex, _T("", Nothing), True)
            End If
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Builds a clExecLayer from the current tab's connection string; the third argument is 5 or 2
    ''' during the initial fill (depending on DebugMode(True)) and 10 otherwise.
    ''' </summary>
    Private Function GetNewExeclayer(bInitial As Boolean, Optional bSelectDatabase As Boolean = False) As clExecLayer

        Return New clExecLayer(GetLocalUDL(bSelectDatabase).ToString(), "frmUDL", IIf(bInitial, If(DebugMode(True), 5, 2), 10), False)

    End Function


    ''' <summary>
    ''' Maps the active tab's controls to a connection string builder; bIncludeDefaultDatabase adds
    ''' the selected database name, otherwise SQL Server has no catalog and PostgreSQL connects to
    ''' the postgres database. A missing server name or URL throws a MimevelException.
    ''' </summary>
    Private Function GetLocalUDL(bIncludeDefaultDatabase As Boolean) As DbConnectionStringBuilder
        If TabControlConnections.SelectedTab.Name = TabSQLServer.Name Then
            If String.IsNullOrEmpty(txtSQLServer.Text) Then
                Throw New Exceptions.MimevelException("Die Verbindung kann ohne Servernamen nicht hergestellt werden.")
            End If
            Dim oConnectionBuilder As New SqlConnectionStringBuilder
            oConnectionBuilder.DataSource = txtSQLServer.Text
            If radIntegratedSecSQLServer.Checked _
            Then
                oConnectionBuilder.IntegratedSecurity = True
            Else
                ' User name and password go into the string only when the chosen method is
                ' NotSpecified or SqlPassword and both fields are filled; in every other case
                ' PersistSecurityInfo is turned off and no password is stored.
                If cboSqlAuthMethod.SelectedIndex > -1 _
                    AndAlso (dictIndexToAuthMethod(cboSqlAuthMethod.SelectedIndex) = SqlAuthenticationMethod.NotSpecified OrElse dictIndexToAuthMethod(cboSqlAuthMethod.SelectedIndex) = SqlAuthenticationMethod.SqlPassword) _
                    AndAlso IsNotEmpty(txtSQLUserName.Text) AndAlso IsNotEmpty(txtSQLPWD.Text) Then
                    oConnectionBuilder.UserID = txtSQLUserName.Text
                    oConnectionBuilder.Password = txtSQLPWD.Text
                    oConnectionBuilder.PersistSecurityInfo = True
                Else
                    oConnectionBuilder.PersistSecurityInfo = False
                End If
                ' The authentication method is set whenever one is selected, including the
                ' token-based methods that carry no password.
                If cboSqlAuthMethod.SelectedIndex > -1 Then
                    oConnectionBuilder.Authentication = dictIndexToAuthMethod(cboSqlAuthMethod.SelectedIndex)
                End If
            End If
            If bIncludeDefaultDatabase Then
                oConnectionBuilder.InitialCatalog = GetDBName()
            End If
            ' A numeric entry is used as it stands and anything else gives 15, for example "30"
            ' gives 30 while "" or "abc" give 15; the PostgreSQL branches below use the same rule.
            If IsNotEmpty(txtSQLServerConnectTimeout.Text) _
            AndAlso IsNumeric(txtSQLServerConnectTimeout.Text) Then
                oConnectionBuilder.ConnectTimeout = MakeInt(txtSQLServerConnectTimeout.Text)
            Else
                oConnectionBuilder.ConnectTimeout = 15
            End If

            ' The tenant text is passed only when the fixed-tenant box is checked, otherwise
            ' Nothing is passed.
            SetEntraIdTenant(If(chkAzureFixedTenant.Checked, txtAzureTenantID.Text, Nothing))
            oConnectionBuilder.TrustServerCertificate = chkTrustServerCertificate.Checked
            oConnectionBuilder.Encrypt = chkTransportEncryption.Checked
            Return oConnectionBuilder
        ElseIf TabControlConnections.SelectedTab.Name = TabPostgresql.Name Then
            If String.IsNullOrEmpty(txtPostgresServer.Text) Then
                Throw New Exceptions.MimevelException("Die Verbindung kann ohne Servernamen nicht hergestellt werden.")
            End If
            Dim oConnectionBuilder As New NpgsqlConnectionStringBuilder
            oConnectionBuilder.Host = txtPostgresServer.Text
            oConnectionBuilder.Username = txtPostgresUserName.Text
            oConnectionBuilder.Password = txtPostgresPWD.Text
            oConnectionBuilder.PersistSecurityInfo = True
            ' The maintenance database postgres is used when no target is wanted, so listing and
            ' dropping databases works without one selected.
            If bIncludeDefaultDatabase Then
                oConnectionBuilder.Database = GetDBName()
            Else
                oConnectionBuilder.Database = "postgres"
            End If
            If IsNotEmpty(txtPostgresServerConnectTimeout.Text) _
            AndAlso IsNumeric(txtPostgresServerConnectTimeout.Text) Then
                oConnectionBuilder.Timeout = MakeInt(txtPostgresServerConnectTimeout.Text)
            Else
                oConnectionBuilder.Timeout = 15
            End If
            Return oConnectionBuilder

        ElseIf TabControlConnections.SelectedTab.Name = TabWebPostgresql.Name Then
            If String.IsNullOrEmpty(txtWebServer.Text) Then
                Throw New Exceptions.MimevelException("Die Verbindung kann ohne Servernamen nicht hergestellt werden.")
            End If
            Dim oConnectionBuilder As New NpgsqlConnectionStringBuilder()
            oConnectionBuilder.Host = txtWebServer.Text
            oConnectionBuilder.Username = txtWebUserName.Text
            oConnectionBuilder.Password = txtWebPWD.Text
            oConnectionBuilder.PersistSecurityInfo = True
            If bIncludeDefaultDatabase Then
                oConnectionBuilder.Database = GetDBName()
            Else
                oConnectionBuilder.Database = "postgres"
            End If
            If IsNotEmpty(txtWebPostgresConnectTimeout.Text) _
            AndAlso IsNumeric(txtWebPostgresConnectTimeout.Text) Then
                oConnectionBuilder.Timeout = MakeInt(txtWebPostgresConnectTimeout.Text)
            Else
                oConnectionBuilder.Timeout = 15
            End If
            Return oConnectionBuilder
        ElseIf TabControlConnections.SelectedTab Is TabWebMimevelLiveRemoteDb Then
            If String.IsNullOrEmpty(txtMimevelLiveRemoteDbUrl.Text) OrElse String.IsNullOrEmpty(txtMimevelLiveApiKey.Text) Then
                Throw New Exceptions.MimevelException("Die Verbindung kann ohne Server-URL und Username/Passwort nicht hergestellt werden.")
            End If
            Return New clMimevelLiveRemoteDbDSNStringBuilder(txtMimevelLiveRemoteDbUrl.Text, txtMimevelLiveApiKey.Text)
        Else
            ' Any other tab yields Nothing.
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Refilling clears the items and with them the selection, so the current item is saved first
    ''' and set again afterwards.
    ''' </summary>
    Private Sub cboSQLServerDatabase_DropDown(sender As Object, e As EventArgs) Handles cboSQLServerDatabase.DropDown
        Dim oTemp = cboSQLServerDatabase.SelectedItem

        Fill(False)

        cboSQLServerDatabase.SelectedItem = oTemp
    End Sub

    ''' <summary>
    ''' A new selection is untested, so the test button is enabled and OK is disabled until a test
    ''' succeeds.
    ''' </summary>
    Private Sub cboSQLServerDatabase_SelectedValueChanged(sender As Object, e As EventArgs) Handles cboSQLServerDatabase.SelectedValueChanged
        btnTestSQLServer.Enabled = True
        btnOK.Enabled = False
    End Sub

    Private Sub txtSearchSQLServerDatabase_GotFocus(sender As Object, e As EventArgs) Handles txtSearchSQLServerDatabase.GotFocus
        ' InitAutoCompleteList fail if no Ip was entered
        If Not String.IsNullOrEmpty(txtSQLServer.Text) Then
            InitAutoCompleteList()
        End If
    End Sub

    Private Sub cboPostgresDatabase_DropDown(sender As Object, e As EventArgs) Handles cboPostgresDatabase.DropDown
        Dim oTemp = cboPostgresDatabase.SelectedItem

        Fill(False)

        cboPostgresDatabase.SelectedItem = oTemp
    End Sub

    Private Sub cboPostgresDatabase_SelectedValueChanged(sender As Object, e As EventArgs) Handles cboPostgresDatabase.SelectedValueChanged
        btnTestPostgres.Enabled = True
        btnOK.Enabled = False
    End Sub

    Private Sub txtSearchPostgresDatabase_GotFocus(sender As Object, e As EventArgs) Handles txtSearchPostgresDatabase.GotFocus
        ' InitAutoCompleteList fail if no Ip was entered
        If Not String.IsNullOrEmpty(txtPostgresServer.Text) Then
            InitAutoCompleteList()
        End If
    End Sub

    Private Sub cboWebDatabase_DropDown(sender As Object, e As EventArgs) Handles cboWebDatabase.DropDown
        Dim oTemp = cboWebDatabase.SelectedItem

        Fill(False)

        cboWebDatabase.SelectedItem = oTemp
    End Sub

    Private Sub cboWebDatabase_SelectedValueChanged(sender As Object, e As EventArgs) Handles cboWebDatabase.SelectedValueChanged
        btnTestWeb.Enabled = True
        btnOK.Enabled = False
    End Sub

    Private Sub txtSearchWebDatabase_GotFocus(sender As Object, e As EventArgs) Handles txtSearchWebDatabase.GotFocus
        ' InitAutoCompleteList fail if no Ip was entered
        If Not String.IsNullOrEmpty(txtWebServer.Text) Then
            InitAutoCompleteList()
        End If
    End Sub

    ''' <summary>
    ''' Creates the shared search popup once, only when the field for the active tab has text; later
    ''' calls return at the Nothing check, so the first tab's query and text box stay bound until
    ''' the popup is recreated.
    ''' </summary>
    Public Sub InitAutoCompleteList()
        ' Initialize auto complete list-box
        Dim oExecLayer As clExecLayer

        Try
            If TabControlConnections.SelectedTab.Name = TabSQLServer.Name Then
                If AutoCompleteList Is Nothing _
                AndAlso Not String.IsNullOrEmpty(txtSearchSQLServerDatabase.Text) Then

                    ' The popup's exec layer is built without a default database, so the search
                    ' query runs against the server's system catalog.
                    oExecLayer = GetNewExeclayer(False)

                    AutoCompleteList = New ucSearchPopUp
                    AutoCompleteList.Name = "AutoCompleteList"
                    AutoCompleteList.TabIndex = 0
                    AutoCompleteList.Visible = False
                    ' System databases and those with the excluded status value are filtered out,
                    ' and @Search is wrapped in wildcards so any substring matches.
                    AutoCompleteList.SetAutoCompleteSQL("Select [key] = db.name, [owner] = 'system', [table] = '91', [ID] = db.name " &
                                                        "FROM master.dbo.sysdatabases db " &
                                                        "WHERE db.name NOT IN ('master','tempdb','model','msdb') AND db.status != 66056 " &
                                                        "AND db.name LIKE '%' + @Search + '%' " &
                                                        "ORDER BY db.name", 10, "%")
                    AutoCompleteList.TextBox = txtSearchSQLServerDatabase
                    AutoCompleteList.AddColumn("Name", 300)
                    AutoCompleteList.ExecLayer = oExecLayer
                    AutoCompleteList.Parent = Me
                    ' The text box's bottom-left corner is converted from its parent's coordinates
                    ' to screen and then to form coordinates, so the popup sits directly below the
                    ' field whatever container holds it.
                    AutoCompleteList.Location = Me.PointToClient(txtSearchSQLServerDatabase.Parent.PointToScreen(txtSearchSQLServerDatabase.Location + New Size(0, txtSearchSQLServerDatabase.Height)))

                End If
            ElseIf TabControlConnections.SelectedTab.Name = TabPostgresql.Name Then
                If AutoCompleteList Is Nothing _
                AndAlso Not String.IsNullOrEmpty(txtSearchPostgresDatabase.Text) Then

                    oExecLayer = GetNewExeclayer(False)

                    AutoCompleteList = New ucSearchPopUp
                    AutoCompleteList.Name = "AutoCompleteList"
                    AutoCompleteList.TabIndex = 0
                    AutoCompleteList.Visible = False
                    ' ILIKE makes the PostgreSQL match case-insensitive; the template databases
                    ' and postgres are excluded from the results.
                    AutoCompleteList.SetAutoCompleteSQL("/*NO_REPLACE*/SELECT datname as ""key"", 'system' as ""owner"", '91' as ""table"" , datname as ""ID"" FROM pg_database WHERE datname NOT IN ('template0','template1','postgres') AND datname ILIKE '%' || @Search || '%' ORDER BY datname", 10, "%")
                    AutoCompleteList.TextBox = txtSearchPostgresDatabase
                    AutoCompleteList.AddColumn("Name", 300)
                    AutoCompleteList.ExecLayer = oExecLayer
                    AutoCompleteList.Parent = Me
                    AutoCompleteList.Location = Me.PointToClient(txtSearchPostgresDatabase.Parent.PointToScreen(txtSearchPostgresDatabase.Location + New Size(0, txtSearchPostgresDatabase.Height)))

                End If
            ElseIf TabControlConnections.SelectedTab.Name = TabWebPostgresql.Name Then
                If AutoCompleteList Is Nothing _
                AndAlso Not String.IsNullOrEmpty(txtSearchWebDatabase.Text) Then

                    oExecLayer = GetNewExeclayer(False)

                    AutoCompleteList = New ucSearchPopUp
                    AutoCompleteList.Name = "AutoCompleteList"
                    AutoCompleteList.TabIndex = 0
                    AutoCompleteList.Visible = False
                    AutoCompleteList.SetAutoCompleteSQL("/*NO_REPLACE*/SELECT datname as ""key"", 'system' as ""owner"", '91' as ""table"" , datname as ""ID"" FROM pg_database WHERE datname NOT IN ('template0','template1','postgres') AND datname ILIKE '%' || @Search || '%' ORDER BY datname", 10, "%")
                    AutoCompleteList.TextBox = txtSearchWebDatabase
                    AutoCompleteList.AddColumn("Name", 300)
                    AutoCompleteList.ExecLayer = oExecLayer
                    AutoCompleteList.Parent = Me
                    AutoCompleteList.Location = Me.PointToClient(txtSearchWebDatabase.Parent.PointToScreen(txtSearchWebDatabase.Location + New Size(0, txtSearchWebDatabase.Height)))
                End If
            End If

        Catch ex As Exception
            SilentlyIgnoreException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Every key first makes sure the popup exists, so the Down branch can move into its list.
    ''' </summary>
    Private Sub txtSearchSQLServerDatabase_KeyDown(sender As Object, e As KeyEventArgs) Handles txtSearchSQLServerDatabase.KeyDown
        InitAutoCompleteList()
        ' Enter commits the typed name as the selection and moves on to the test button;
        ' SuppressKeyPress stops the key from reaching the text box.
        If e.KeyCode = Keys.Enter Then
            cboSQLServerDatabase.SelectedItem = txtSearchSQLServerDatabase.Text
            btnTestSQLServer.Focus()
            e.SuppressKeyPress = True
        ElseIf e.KeyCode = Keys.Escape Then
            If Not AutoCompleteList Is Nothing _
            AndAlso AutoCompleteList.Visible Then
                AutoCompleteList.Visible = False
            Else
                cboSQLServerDatabase.SelectedItem = txtSearchSQLServerDatabase.Text
            End If

        ElseIf e.KeyCode = Keys.Down Then
            If AutoCompleteList IsNot Nothing _
            AndAlso AutoCompleteList.Items.Count > 0 Then
                AutoCompleteList.FocusFirstItem()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Enter jumps to the create button; any other key means the new name changed, so OK is
    ''' disabled.
    ''' </summary>
    Private Sub txtNewSQLServerDatabase_KeyDown(sender As Object, e As KeyEventArgs) Handles txtNewSQLServerDatabase.KeyDown
        If e.KeyCode = Keys.Enter Then
            btnNewSQLServerDB.Focus()
            e.SuppressKeyPress = True
        Else
            btnOK.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' True when SQL authentication is chosen and the method is ActiveDirectoryInteractive or
    ''' ActiveDirectoryDefault; the combo box index is mapped through dictIndexToAuthMethod.
    ''' </summary>
    Public Function IsAzureSqlInteractiveSqlAuth() As Boolean
        If Not radIntegratedSecSQLServer.Checked AndAlso
            dictIndexToAuthMethod(cboSqlAuthMethod.SelectedIndex).IsAnyOf(SqlAuthenticationMethod.ActiveDirectoryInteractive, SqlAuthenticationMethod.ActiveDirectoryDefault) Then

            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Under those two methods typing neither creates nor filters the search popup.
    ''' </summary>
    Private Sub txtSearchSQLServerDatabase_Changed(sender As Object, e As EventArgs) Handles txtSearchSQLServerDatabase.TextChanged
        If IsAzureSqlInteractiveSqlAuth() Then Return
        InitAutoCompleteList()

        ' Filtering is skipped when the text equals the selected item, for example after
        ' ItemSelected writes the chosen key into the field.
        If MakeText(cboSQLServerDatabase.SelectedItem) <> txtSearchSQLServerDatabase.Text _
            AndAlso AutoCompleteList IsNot Nothing Then
            AutoCompleteList.Filter()   ' Text changed so a new filter is needed
        End If
    End Sub

    ''' <summary>
    ''' Takes a pick from the popup into the active tab's combo box and field; only the SQL Server
    ''' branch refills its list when the key is not yet an item.
    ''' </summary>
    Private Sub AutoCompleteList_ItemSelected(sender As ucSearchPopUp, oRi As clRowIdentifier, strSearch As String, strAdditionalHint As String) Handles AutoCompleteList.ItemSelected
        If TabControlConnections.SelectedTab.Name = TabSQLServer.Name Then
            If Not cboSQLServerDatabase.Items.Contains(oRi.Key) Then
                Fill(False)
            End If
            cboSQLServerDatabase.SelectedItem = oRi.Key
            txtSearchSQLServerDatabase.Text = oRi.Key
            btnTestSQLServer.Enabled = True
            btnTestSQLServer.Focus()
        ElseIf TabControlConnections.SelectedTab.Name = TabPostgresql.Name Then
            cboPostgresDatabase.SelectedItem = oRi.Key
            txtSearchPostgresDatabase.Text = oRi.Key
            btnTestPostgres.Enabled = True
            btnTestPostgres.Focus()
        ElseIf TabControlConnections.SelectedTab.Name = TabWebPostgresql.Name Then
            cboWebDatabase.SelectedItem = oRi.Key
            txtSearchWebDatabase.Text = oRi.Key
            btnTestWeb.Enabled = True
            btnTestWeb.Focus()
        End If
    End Sub

    ''' <summary>
    ''' Handles Enter and Escape for a visible popup before the form's default dialog-key handling;
    ''' returning True consumes the key, and any other key falls through to the base class.
    ''' </summary>
    Protected Overrides Function ProcessDialogKey(keyData As Keys) As Boolean
        If TabControlConnections.SelectedTab.Name = TabSQLServer.Name Then
            If keyData = Keys.Enter Then
                If Not AutoCompleteList Is Nothing _
                AndAlso AutoCompleteList.Visible _
                AndAlso AutoCompleteList.Items.Count > 0 Then
                    Dim oSelectedItem As ListViewItem

                    ' The focused row is taken when there is one, otherwise the first row, so
                    ' Enter always picks a result.
                    oSelectedItem = If(AutoCompleteList.FocusedItem, AutoCompleteList.Items(0))

                    AutoCompleteList.Visible = False
                    ' A result may not be in the combo box yet, so the list is refilled before the
                    ' selection is set.
                    If Not cboSQLServerDatabase.Items.Contains(oSelectedItem.Text) Then
                        Fill(False)
                    End If
                    cboSQLServerDatabase.SelectedItem = oSelectedItem.Text
                    txtSearchSQLServerDatabase.Text = oSelectedItem.Text
                    btnTestSQLServer.Enabled = True
                    btnTestSQLServer.Focus()
                    Return True
                End If
            ElseIf keyData = Keys.Escape Then
                ' Escape only closes the popup and puts focus back in the search field, so the
                ' base class never sees that key press.
                If Not AutoCompleteList Is Nothing _
                            AndAlso AutoCompleteList.Visible Then
                    AutoCompleteList.Visible = False
                    txtSearchSQLServerDatabase.Focus()
                    Return True
                End If
            End If
        ElseIf TabControlConnections.SelectedTab.Name = TabPostgresql.Name Then
            If keyData = Keys.Enter Then
                If Not AutoCompleteList Is Nothing _
                AndAlso AutoCompleteList.Visible _
                AndAlso AutoCompleteList.Items.Count > 0 Then
                    Dim oSelectedItem As ListViewItem

                    oSelectedItem = If(AutoCompleteList.FocusedItem, AutoCompleteList.Items(0))

                    AutoCompleteList.Visible = False
                    If Not cboPostgresDatabase.Items.Contains(oSelectedItem.Text) Then
                        Fill(False)
                    End If
                    cboPostgresDatabase.SelectedItem = oSelectedItem.Text
                    txtSearchPostgresDatabase.Text = oSelectedItem.Text
                    btnTestPostgres.Enabled = True
                    btnTestPostgres.Focus()
                    Return True
                End If
            ElseIf keyData = Keys.Escape Then
                If Not AutoCompleteList Is Nothing _
                AndAlso AutoCompleteList.Visible Then
                    AutoCompleteList.Visible = False
                    txtSearchPostgresDatabase.Focus()
                    Return True
                End If
            End If
        ElseIf TabControlConnections.SelectedTab.Name = TabWebPostgresql.Name Then
            If keyData = Keys.Enter Then
                If Not AutoCompleteList Is Nothing _
                AndAlso AutoCompleteList.Visible _
                AndAlso AutoCompleteList.Items.Count > 0 Then
                    Dim oSelectedItem As ListViewItem

                    oSelectedItem = If(AutoCompleteList.FocusedItem, AutoCompleteList.Items(0))

                    AutoCompleteList.Visible = False
                    If Not cboWebDatabase.Items.Contains(oSelectedItem.Text) Then
                        Fill(False)
                    End If
                    cboWebDatabase.SelectedItem = oSelectedItem.Text
                    txtSearchWebDatabase.Text = oSelectedItem.Text
                    btnTestWeb.Enabled = True
                    btnTestWeb.Focus()
                    Return True
                End If
            ElseIf keyData = Keys.Escape Then
                If Not AutoCompleteList Is Nothing _
                AndAlso AutoCompleteList.Visible Then
                    AutoCompleteList.Visible = False
                    txtSearchWebDatabase.Focus()
                    Return True
                End If
            End If
        End If
        Return MyBase.ProcessDialogKey(keyData)
    End Function

    ''' <summary>
    ''' Handles both radio buttons: only the panel for the chosen mode is enabled, focus goes to its
    ''' input, and OK is disabled because the target changed.
    ''' </summary>
    Private Sub radExistingSQLServerDB_CheckedChanged(sender As Object, e As EventArgs) Handles radExistingSQLServerDB.CheckedChanged, radNewSQLServerDB.CheckedChanged
        PanelExistingSQLServerDB.Enabled = radExistingSQLServerDB.Checked
        PanelNewSQLDB.Enabled = radNewSQLServerDB.Checked

        If radExistingSQLServerDB.Checked Then
            txtSearchSQLServerDatabase.Focus()
        ElseIf radNewSQLServerDB.Checked Then
            txtNewSQLServerDatabase.Focus()
        End If
        btnOK.Enabled = False
    End Sub

End Class
