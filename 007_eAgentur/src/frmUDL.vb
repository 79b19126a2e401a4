' Lets the user edit and test the connection for one of four backends (SQL Server, PostgreSQL, web
' PostgreSQL and the remote DB tab) and returns the result as a clResult. GetUDL calls ShowDlg,
' which stores the incoming connection strings in fields and picks the tab that matches dbType
' before the dialog is shown. Each tab's activation handler parses its stored string into the
' controls and writes Settings.DBType. The test and create buttons enable OK. Editing any
' connection parameter disables OK again, so a changed setup must be tested before it is accepted.
' On OK, ShowDlg takes the builder for the selected tab from GetLocalUDL and passes the other
' tabs' strings through unchanged.
Imports eAgentur.Db
Imports eAgentur.Db.MimevelLiveRemoteDb

Imports Microsoft.Data.SqlClient

Imports Npgsql

Partial Public Class frmUDL
    Inherits Form

    ''' <summary>
    ''' Created by InitAutoCompleteList and disposed and set to Nothing whenever a connection
    ''' parameter changes, so every use first checks it for Nothing.
    ''' </summary>
    Private WithEvents AutoCompleteList As ucSearchPopUp

    ''' <summary>
    ''' ShowDlg sets this from the caller; after that, each tab activation and each create button
    ''' overwrites it from Settings.DBType.
    ''' </summary>
    Private dbType As clDataEngine.enDBType
    ''' <summary>
    ''' Incoming SQL Server string. OnTabSQLServerActivated strips any leading SQLOLEDB provider
    ''' part here, in place, so after the first activation the field holds the provider-less form
    ''' the SqlConnectionStringBuilder can parse.
    ''' </summary>
    Private strSQLServerUDL As String
    ''' <summary>
    ''' Only read to fill the PostgreSQL tab; the edited string reaches the result through
    ''' GetLocalUDL, not through this field.
    ''' </summary>
    Private strPostgresUDL As String
    Private strWebPostgresUDL As String
    Private strMimevelLiveRemoteDbUDL As String
    ''' <summary>Databases created in this dialog; the one chosen among them is reported as new.</summary>
    Private arrCreatedDBs As New List(Of String)
    ''' <summary>The entries of cboSqlAuthMethod, in the designer's order.</summary>
    Private dictIndexToAuthMethod As New Dictionary(Of Integer, SqlAuthenticationMethod) From {
        {0, SqlAuthenticationMethod.SqlPassword}, {1, SqlAuthenticationMethod.NotSpecified},
        {2, SqlAuthenticationMethod.ActiveDirectoryPassword}, {3, SqlAuthenticationMethod.ActiveDirectoryIntegrated},
        {4, SqlAuthenticationMethod.ActiveDirectoryDefault}, {5, SqlAuthenticationMethod.ActiveDirectoryInteractive},
        {6, SqlAuthenticationMethod.ActiveDirectoryManagedIdentity}, {7, SqlAuthenticationMethod.ActiveDirectoryServicePrincipal}}

    ''' <summary>The connection chosen in the dialog.</summary>
    Public Class clResult
        Public DBType As clDataEngine.enDBType
        Public SQLServerUDL As String
        Public SQLPostgresUDL As String
        Public SQLWebPostgresUDL As String
        Public MimevelLiveRemoteDbUDL As String
        ''' <summary>
        ''' True only when the database chosen on OK was created by a create button of this dialog
        ''' instance; the remote DB tab always reports False.
        ''' </summary>
        Public IsNewDatabase As Boolean
        ''' <summary>
        ''' Set only from the SQL Server tab, and only when the fixed-tenant box is checked;
        ''' otherwise Nothing.
        ''' </summary>
        Public AzureTenantId As String
    End Class

    Public Sub New()
        InitializeComponent()
    End Sub

#Region "Form Load"
    ''' <summary>
    ''' Runs inside ShowDialog, so the fields and the tab chosen by ShowDlg are already set when the
    ''' controls are filled here.
    ''' </summary>
    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        TranslateControl(Me)
        ' Gives the radio pair a defined start, so an empty SQL Server string later resolves to
        ' SQL login rather than integrated security.
        radSqlServerAuth.Checked = True
        Panel1.BackgroundImage = mimevel.res.Instances.Image("search_16")

        Try
            ' The two PostgreSQL tabs are kept only in debug mode or when the user's domain equals
            ' the fixed value compared here; everyone else sees only the remaining tabs.
            If Not DebugMode(True) AndAlso
                    Not GetUserDomain().EqualsCI("EXAMPLECORP") Then
                TabControlConnections.TabPages.Remove(TabPostgresql)
                TabControlConnections.TabPages.Remove(TabWebPostgresql)
            Else
                Text = SoftwareName & " " & SoftwareVersion & " Datenverknüpfungseigenschaften"
            End If
        Catch ex As Exception
            ' If the domain or debug check throws, neither branch has run, so both tabs stay and
            ' the title is not changed.
            SilentlyIgnoreException(ex)
        End Try

        ' Fills the controls of whichever tab is selected at load time, because ShowDlg selected
        ' the tab before the form existed on screen.
        TabControlConnectionsSetActiveTab()
    End Sub

#End Region

#Region "Public Method for PRG opening the dialog"
    ''' <summary>
    ''' Returns Nothing when the dialog is cancelled (ShowDlg leaves its result empty) or when
    ''' anything throws; otherwise a clResult for the tab that was active on OK.
    ''' </summary>
    Public Shared Function GetUDL(strConnectSQLServer As String, strConnectPostgres As String, strConnectWebPostgres As String, strMimevelLiveRemoteDbUDL As String, oFrm As Form, dbType As clDataEngine.enDBType) As clResult
        Dim _frmUDL As New frmUDL

        Try
            ' The tenant ID is captured before the dialog can alter it, so it can be put back if
            ' the user does not confirm.
            Dim strTenantId = Settings.AzureTenantID
            Dim res = _frmUDL.ShowDlg(strConnectSQLServer, strConnectPostgres, strConnectWebPostgres, strMimevelLiveRemoteDbUDL, oFrm, dbType)

            If _frmUDL.DialogResult <> DialogResult.OK Then
                ' Any exit other than OK restores the tenant read at 72; on OK the caller receives
                ' the new tenant through AzureTenantId instead.
                SetEntraIdTenant(strTenantId)
            End If

            Return res
        Catch ex As Exception
            Return Nothing
        End Try

    End Function
#End Region

#Region "Central private Method - instanciate frmUDL and Show"
    ''' <param name="strSQLServerUDL">Verbindungsstring SQL Server</param>
    ''' <param name="strPostgresUDL">Verbindungsstring Postgres</param>
    ''' <param name="oFRM">Dialog Host</param>
    ''' <param name="dbType">Datenbanktyp der geöffnet wurde</param>
    Private Function ShowDlg(strSQLServerUDL As String, strPostgresUDL As String, strWebPostgresUDL As String, strMimevelLiveRemoteDbUDL As String, oFRM As Form, dbType As clDataEngine.enDBType) As clResult
        ' Stored before ShowDialog because the tab activation handlers, which run during load and
        ' on tab switches, read these fields rather than parameters.
        Me.dbType = dbType
        Me.strSQLServerUDL = strSQLServerUDL
        Me.strPostgresUDL = strPostgresUDL
        Me.strWebPostgresUDL = strWebPostgresUDL
        Me.strMimevelLiveRemoteDbUDL = strMimevelLiveRemoteDbUDL

        ' Focus auf richtigen Dialog setzen
        If dbType = clDataEngine.enDBType.SQL_SQLSERVER Then TabControlConnections.SelectTab(TabControlConnections.TabPages(TabControlConnections.TabPages.IndexOfKey("TabSQLServer")))
        ' Tabs are looked up by their key, so each SelectTab call depends on the tab page names
        ' matching these literal strings.
        If dbType = clDataEngine.enDBType.SQL_Postgres Then TabControlConnections.SelectTab(TabControlConnections.TabPages(TabControlConnections.TabPages.IndexOfKey("TabPostgresql")))
        If dbType = clDataEngine.enDBType.SQL_WebPostgres Then TabControlConnections.SelectTab(TabControlConnections.TabPages(TabControlConnections.TabPages.IndexOfKey("TabWebPostgresql")))
        If dbType = clDataEngine.enDBType.SQL_MimevelLiveRemoteDb Then TabControlConnections.SelectTab(TabControlConnections.TabPages(TabControlConnections.TabPages.IndexOfKey("TabWebMimevelLiveRemoteDb")))

        ' Stays Nothing unless the user closes the dialog with OK.
        Dim res As clResult = Nothing

        ' Änderungen übernehmne?
        If ShowDialog(oFRM) = DialogResult.OK Then
            res = New clResult

            If TabControlConnections.SelectedTab.Name = TabSQLServer.Name Then
                ' GetLocalUDL builds from the active tab's controls; the DirectCast at 118 relies
                ' on it returning a SqlConnectionStringBuilder for this tab.
                Dim builder = GetLocalUDL(True)
                ' Im UI wird nur die Provider-lose-verbindungszeichenfolge bearbeitet, also bauen wir den Vollen wieder zusammen
                ' SQLOLEDB steht immer am Anfang und kann sich nie ändern
                res.SQLServerUDL = "Provider=SQLOLEDB.1;" & builder.ToString
                ' The untouched strings come from the parameters, not the fields, so they reach
                ' the caller exactly as passed in.
                res.SQLPostgresUDL = strPostgresUDL
                res.SQLWebPostgresUDL = strWebPostgresUDL
                ' Example: create "Sales" with the create button, then confirm with "Sales"
                ' selected → True; confirm with an existing database instead → False.
                ' List.Contains compares case-sensitively.
                res.IsNewDatabase = arrCreatedDBs.Contains(DirectCast(builder, SqlConnectionStringBuilder).InitialCatalog)
                res.DBType = clDataEngine.enDBType.SQL_SQLSERVER
                res.AzureTenantId = If(chkAzureFixedTenant.Checked, txtAzureTenantID.Text, Nothing)
            ElseIf TabControlConnections.SelectedTab.Name = TabPostgresql.Name Then
                Dim builder = GetLocalUDL(True)
                res.SQLServerUDL = strSQLServerUDL
                res.SQLPostgresUDL = builder.ToString
                res.SQLWebPostgresUDL = strWebPostgresUDL
                ' Same rule as for SQL Server, but the name comes from the Npgsql builder's
                ' Database property.
                res.IsNewDatabase = arrCreatedDBs.Contains(DirectCast(builder, NpgsqlConnectionStringBuilder).Database)
                res.DBType = clDataEngine.enDBType.SQL_Postgres
            ElseIf TabControlConnections.SelectedTab.Name = TabWebPostgresql.Name Then
                Dim builder = GetLocalUDL(True)
                res.SQLServerUDL = strSQLServerUDL
                res.SQLPostgresUDL = strPostgresUDL
                res.SQLWebPostgresUDL = builder.ToString
                res.IsNewDatabase = arrCreatedDBs.Contains(DirectCast(builder, NpgsqlConnectionStringBuilder).Database)
                res.DBType = clDataEngine.enDBType.SQL_WebPostgres
            ElseIf TabControlConnections.SelectedTab Is TabWebMimevelLiveRemoteDb Then
                Dim builder = GetLocalUDL(True)
                res.SQLServerUDL = strSQLServerUDL
                res.SQLPostgresUDL = strPostgresUDL
                res.SQLWebPostgresUDL = strWebPostgresUDL
                ' Keine Neuen Datenbank, leider
                res.MimevelLiveRemoteDbUDL = builder.ToString
                res.IsNewDatabase = False
                ' If the selected tab matched none of the branches, the caller still gets a
                ' clResult, but with default field values.
                res.DBType = clDataEngine.enDBType.SQL_MimevelLiveRemoteDb
            End If

        End If

        ' Nothing on cancel; otherwise the clResult filled for the active tab.
        Return res
    End Function
#End Region 'Central
#Region "Tab control events"
    Private Sub TabControlConnections_SelectedIndexChanged(sender As Object, e As EventArgs) Handles TabControlConnections.SelectedIndexChanged
        TabControlConnectionsSetActiveTab()
    End Sub

    ''' <summary>
    ''' Runs on load and on every tab switch. Each handler writes the global Settings.DBType, so
    ''' switching tabs changes that setting even if the dialog is later cancelled.
    ''' </summary>
    Private Sub TabControlConnectionsSetActiveTab()
        If TabControlConnections.SelectedTab Is TabSQLServer Then
            OnTabSQLServerActivated()
        ElseIf TabControlConnections.SelectedTab Is TabWebPostgresql Then
            OnTabWebPostgresqlActivated()
        ElseIf TabControlConnections.SelectedTab Is TabPostgresql Then
            OnTabPostgresqlActivated()
        ElseIf TabControlConnections.SelectedTab Is TabWebMimevelLiveRemoteDb Then
            OnTabWebMimevelLiveRemoteDbActivated()
        End If
    End Sub
#End Region
#Region "SQLServer - Tab Funktionen"
    Private Sub OnTabSQLServerActivated()
        Settings.DBType = clDataEngine.enDBType.SQL_SQLSERVER

        ' Remove Provider-portion, we do not change this
        For Each strLookFor In {"provider=sqloledb.1;", "provider=sqloledb;"}
            If strSQLServerUDL.ToLower() Like strLookFor.ToLower & "*" Then
                ' Overwriting the field makes repeated activations harmless, because the stripped
                ' string no longer matches either pattern.
                strSQLServerUDL = Mid(strSQLServerUDL, Len(strLookFor) + 1, Integer.MaxValue)
            End If
        Next

        Dim oSQLBuilder As New SqlConnectionStringBuilder(strSQLServerUDL)

        If oSQLBuilder.DataSource IsNot Nothing AndAlso
                    IsNotEmpty(oSQLBuilder.DataSource) Then
            txtSQLServer.Text = oSQLBuilder.DataSource
        End If

        ' Integrated security comes from the string, or, when there is no string at all, from the
        ' radio state already set.
        If oSQLBuilder.IntegratedSecurity OrElse
                (radIntegratedSecSQLServer.Checked AndAlso
                     String.IsNullOrEmpty(strSQLServerUDL)) Then
            radIntegratedSecSQLServer.Checked = True
        Else
            radSqlServerAuth.Checked = True
        End If

        txtSQLUserName.Text = oSQLBuilder.UserID
        txtSQLPWD.Text = oSQLBuilder.Password
        txtSQLServerConnectTimeout.Text = oSQLBuilder.ConnectTimeout.ToString


        ' Maps the parsed authentication method back to its combo index through the dictionary.
        ' Setting the index raises cboSqlAuthMethod_SelectedIndexChanged, which disables OK.
        cboSqlAuthMethod.SelectedIndex = dictIndexToAuthMethod.GetKeyByValue(oSQLBuilder.Authentication)

        ' The tenant ID from Settings is shown only for interactive sign-in, and the fixed-tenant
        ' box is ticked exactly when that ID is not empty.
        If oSQLBuilder.Authentication = SqlAuthenticationMethod.ActiveDirectoryInteractive Then
            txtAzureTenantID.Text = Settings.AzureTenantID
            If IsNotEmpty(txtAzureTenantID.Text) Then
                chkAzureFixedTenant.Checked = True
            Else
                chkAzureFixedTenant.Checked = False
            End If
        End If

        ' When the string contains no trust-certificate key, the box defaults to checked;
        ' otherwise it mirrors the parsed value.
        If Not strSQLServerUDL.ContainsCI("Trust Server Certificate=") Then
            chkTrustServerCertificate.Checked = True
        Else
            chkTrustServerCertificate.Checked = oSQLBuilder.TrustServerCertificate
        End If
        chkTransportEncryption.Checked = oSQLBuilder.Encrypt

        ' Called directly as well, because the combo event does not fire when the index is already
        ' the same.
        SetSqlServerUsernameAndPasswordEnabledStatus(oSQLBuilder.Authentication)

        ' Fill runs only when a connection string exists to connect with.
        If IsNotEmpty(strSQLServerUDL) Then
            Fill(True)
        End If
        ' Adds the configured catalog when the list lacks it, so the SelectedItem assignment at
        ' 231 finds a matching item. An empty catalog is added as well.
        If cboSQLServerDatabase.Items.IndexOf(oSQLBuilder.InitialCatalog) = -1 Then
            cboSQLServerDatabase.Items.Add(oSQLBuilder.InitialCatalog)
        End If
        txtSearchSQLServerDatabase.Text = oSQLBuilder.InitialCatalog

        ' The popup may still be open from an earlier edit; it is hidden so it does not cover the
        ' refreshed tab.
        If AutoCompleteList IsNot Nothing Then
            AutoCompleteList.Visible = False
        End If

        cboSQLServerDatabase.SelectedItem = oSQLBuilder.InitialCatalog
    End Sub

    ''' <summary>
    ''' Starts from a base state (user name shown, password and tenant group hidden), then each case
    ''' only turns on what it needs. Example: ActiveDirectoryIntegrated hides both fields,
    ''' ActiveDirectoryInteractive shows the user name and the tenant group, and
    ''' ActiveDirectoryManagedIdentity, which has no case, keeps only the user name. The labels
    ''' follow their fields.
    ''' </summary>
    Private Sub SetSqlServerUsernameAndPasswordEnabledStatus(nAuthenticationmethod As SqlAuthenticationMethod)
        txtSQLUserName.Visible = True
        txtSQLPWD.Visible = False
        grpAzureTenant.Visible = False

        Select Case nAuthenticationmethod
            Case SqlAuthenticationMethod.SqlPassword
                txtSQLPWD.Visible = True
            Case SqlAuthenticationMethod.NotSpecified
                txtSQLPWD.Visible = True
            Case SqlAuthenticationMethod.ActiveDirectoryPassword
                txtSQLPWD.Visible = True
            Case SqlAuthenticationMethod.ActiveDirectoryIntegrated
                txtSQLUserName.Visible = False
            Case SqlAuthenticationMethod.ActiveDirectoryInteractive
                txtSQLUserName.Visible = True
                grpAzureTenant.Visible = True
            Case SqlAuthenticationMethod.ActiveDirectoryServicePrincipal
                txtSQLPWD.Visible = True
            Case SqlAuthenticationMethod.ActiveDirectoryDefault
                txtSQLPWD.Visible = False
        End Select

        lblUsername.Visible = txtSQLUserName.Visible
        lblPassword.Visible = txtSQLPWD.Visible
    End Sub
#End Region
#Region "Postgres Tab Funktionen"
    Private Sub OnTabPostgresqlActivated()
        Settings.DBType = clDataEngine.enDBType.SQL_Postgres

        dbType = Settings.DBType

        ' Pooling = False applies only to this local builder, which is read for display and then
        ' dropped.
        Dim oSQLBuilder As New NpgsqlConnectionStringBuilder(strPostgresUDL) With {.Pooling = False}

        If oSQLBuilder.Host IsNot Nothing Then
            txtPostgresServer.Text = oSQLBuilder.Host
        End If

        txtPostgresUserName.Text = oSQLBuilder.Username
        txtPostgresPWD.Text = oSQLBuilder.Password
        txtPostgresServerConnectTimeout.Text = oSQLBuilder.Timeout.ToString

        If IsNotEmpty(strPostgresUDL) Then
            Fill(True)
        End If

        ' Unlike the SQL Server tab, the database is not added to the list first, so it can be
        ' selected only if Fill listed it.
        cboPostgresDatabase.SelectedItem = oSQLBuilder.Database
    End Sub

    Private Sub OnTabWebPostgresqlActivated()
        Settings.DBType = clDataEngine.enDBType.SQL_WebPostgres

        dbType = Settings.DBType

        ' Same parsing as the PostgreSQL tab, but from the web string and into the web tab's
        ' controls.
        Dim oSQLBuilder As New NpgsqlConnectionStringBuilder(strWebPostgresUDL) With {.Pooling = False}

        If oSQLBuilder.Host IsNot Nothing Then
            txtWebServer.Text = oSQLBuilder.Host
        End If

        txtWebUserName.Text = oSQLBuilder.Username
        txtWebPWD.Text = oSQLBuilder.Password
        txtWebPostgresConnectTimeout.Text = oSQLBuilder.Timeout.ToString

        If IsNotEmpty(strWebPostgresUDL) Then
            Fill(True)
        End If

        cboWebDatabase.SelectedItem = oSQLBuilder.Database
    End Sub
#End Region
    Private Sub OnTabWebMimevelLiveRemoteDbActivated()
        Settings.DBType = clDataEngine.enDBType.SQL_MimevelLiveRemoteDb

        dbType = Settings.DBType

        ' Parses the stored string into server URL and API key; only these two values are shown on
        ' this tab.
        Dim oCfg As New clMimevelLiveRemoteDbDSNStringBuilder(strMimevelLiveRemoteDbUDL)

        If oCfg.ServerSchemeAndHost IsNot Nothing Then
            txtMimevelLiveRemoteDbUrl.Text = oCfg.ServerSchemeAndHost
        End If

        txtMimevelLiveApiKey.Text = oCfg.ApiKey

        If IsNotEmpty(strMimevelLiveRemoteDbUDL) Then
            Fill(True)
        End If
    End Sub

#Region "Datenbank anlegen"
    ''' <summary>
    ''' Creates the typed database with the manager for the current inputs, refreshes the list, and
    ''' records the name so ShowDlg reports IsNewDatabase. OK is enabled here without a separate
    ''' test.
    ''' </summary>
    Private Sub btnNewSQLServerDB_Click(sender As Object, e As EventArgs) Handles btnNewSQLServerDB.Click
        ' Reads back the backend that the active tab's activation last wrote to Settings.
        dbType = Settings.DBType

        ' The name is trimmed before use, so surrounding spaces never reach ExistsDatabase or
        ' CreateDatabase.
        Dim strDBName As String = txtNewSQLServerDatabase.Text.Trim

        Using oProgress = frmIndeterminatedProgress.ShowProgress(Me)
            Dim mngExec As clExecLayer.clDBFunctions
            Try
                mngExec = GetNewManager(False, False)

                If mngExec.ExistsDatabase(strDBName, False) Then
                    ShowError(Me, _TF("Es existiert bereits eine Datenbank mit dem Namen {0}", strDBName))
                    btnNewSQLServerDB.Enabled = True
                    ' Leaving the Using block disposes the progress window on this early return
                    ' too.
                    Exit Sub
                End If

                mngExec.CreateDatabase(strDBName)

                ' The list is refreshed before the SelectedItem assignment below, so the new name
                ' is among the items.
                Fill(False)

                ' Recorded only after CreateDatabase succeeded, so a failed attempt is never
                ' reported as a new database.
                arrCreatedDBs.Add(strDBName)

                cboSQLServerDatabase.SelectedItem = strDBName
                btnOK.Enabled = True
                btnOK.Focus()
                btnNewSQLServerDB.Enabled = False
                ShowInfo(Me, _T("Datenbank angelegt", Nothing), _TF("Die Datenbank {0} wurde erfolgreich angelegt.", strDBName), Nothing, Nothing, Nothing, garveLin.Net.Tools.TaskDialog.TaskDialogIcon.Information, False, -1, -1)

            Catch ex As Exception
                ShowError(Me, ex, _T("Beim Erzeugen der Datenbank ist ein Fehler aufgetreten.", Nothing), True)
                btnNewSQLServerDB.Enabled = True
            End Try
        End Using
    End Sub

    Private Sub btnNewPostgres_Click(sender As Object, e As EventArgs) Handles btnNewPostgres.Click
        dbType = Settings.DBType

        ' Unlike the SQL Server button, the name is taken as typed, without trimming.
        Dim strDBName As String = txtNewPostgresDatabase.Text

        Using oProgress = frmIndeterminatedProgress.ShowProgress(Me)
            Dim mngExec As clExecLayer.clDBFunctions

            Try
                mngExec = GetNewManager(False, False)

                If mngExec.ExistsDatabase(strDBName, False) Then
                    ShowError(Me, _TF("Es existiert bereits eine Datenbank mit dem Namen {0}", strDBName))
                    btnNewPostgres.Enabled = True
                    Exit Sub
                End If

                mngExec.CreateDatabase(strDBName)

                Fill(False)

                arrCreatedDBs.Add(strDBName)

                cboPostgresDatabase.SelectedItem = strDBName
                btnOK.Enabled = True
                btnOK.Focus()
                btnNewPostgres.Enabled = False
                ShowInfo(Me, _T("Datenbank angelegt", Nothing), _TF("Die Datenbank {0} wurde erfolgreich angelegt.", strDBName), Nothing, Nothing, Nothing, garveLin.Net.Tools.TaskDialog.TaskDialogIcon.Information, False, -1, -1)
            Catch ex As Exception
                ShowError(Me, ex, _T("Beim Erzeugen der Datenbank ist ein Fehler aufgetreten.", Nothing), True)
                btnNewPostgres.Enabled = True
            End Try
        End Using
    End Sub
#End Region

#Region "Test DB connection"

    ''' <summary>
    ''' Returns the database name for the active tab according to its existing/new radio. It returns
    ''' Nothing for the remote DB tab or when neither radio is checked.
    ''' </summary>
    Private Function GetDBName() As String
        If TabControlConnections.SelectedTab.Name = TabSQLServer.Name Then
            If radExistingSQLServerDB.Checked Then
                Dim _DBName As String = cboSQLServerDatabase.SelectedItem
                ' When no list item is selected, the text typed in the search box is used instead.
                If IsEmpty(_DBName) AndAlso IsNotEmpty(txtSearchSQLServerDatabase.Text) Then
                    _DBName = txtSearchSQLServerDatabase.Text
                End If
                Return _DBName
            ElseIf radNewSQLServerDB.Checked Then
                Return txtNewSQLServerDatabase.Text
            End If
        ElseIf TabControlConnections.SelectedTab.Name = TabPostgresql.Name Then
            If radExistingPostgresDB.Checked Then
                Return cboPostgresDatabase.SelectedItem
            ElseIf radNewPostgresDB.Checked Then
                Return txtNewPostgresDatabase.Text
            End If
        ElseIf TabControlConnections.SelectedTab.Name = TabWebPostgresql.Name Then
            If radExistingWebDB.Checked Then
                Return cboWebDatabase.SelectedItem
            ElseIf radNewWebDB.Checked Then
                Return txtNewWebDatabase.Text
            End If
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Tests the SQL Server inputs and enables OK only if the database is found and the user does
    ''' not cancel the version or collation prompt. The Finally block re-enables the button and
    ''' disposes the manager on every path.
    ''' </summary>
    Private Sub btnTestSQLServer_Click(sender As Object, e As EventArgs) Handles btnTestSQLServer.Click
        Dim strDBName As String = GetDBName()

        btnTestSQLServer.Enabled = False

        Dim mngExec As clExecLayer.clDBFunctions = Nothing

        Try
            mngExec = GetNewManager(False, False)

            If mngExec Is Nothing Then
                Exit Sub
            End If

            Dim bOK As Boolean = mngExec.ExistsDatabase(strDBName, True)

            ' When ExistsDatabase says no (for example when the login cannot list databases), the
            ' name in the search box is checked by connecting to it directly.
            If Not bOK Then
                ' Datenbanknamen aus dem Textfeld holen
                Dim sqlLocalUDL = TryCast(GetLocalUDL(False), SqlConnectionStringBuilder)
                strDBName = txtSearchSQLServerDatabase.Text
                If IsEmpty(strDBName) Then
                    ' Without a name there is nothing to connect to, so OK is disabled and the
                    ' user is asked to type one.
                    btnOK.Enabled = False
                    ShowInfo(_T("Bitte Datenbankname in das Suchfeld eintippen, da ohne Datenbankname auf diesem Server nicht geprüft werden kann ob die Datenbanken existiert.", Nothing), Nothing)
                    Exit Sub
                End If
                sqlLocalUDL.InitialCatalog = strDBName
                Using dbae = New clExecLayer(sqlLocalUDL.ToString(), "frmUDL", 10, False)
                    ' ORIGINAL_DB_NAME() returns the database named in the connection string; a
                    ' case-insensitive match confirms the connection really opened that database.
                    bOK = MakeText(dbae.ExecuteScalar("SELECT ORIGINAL_DB_NAME()", Nothing, -1, True)).EqualsCI(strDBName)
                    If bOK Then
                        cboSQLServerDatabase.Items.Clear()
                        cboSQLServerDatabase.Items.Add(strDBName)
                        ' The list is reduced to the confirmed name, and a new manager is taken
                        ' for the checks that follow.
                        cboSQLServerDatabase.SelectedIndex = 0

                        mngExec = GetNewManager(False, True)
                    End If
                End Using
            End If

            If bOK Then
                Try
                    ' Any ] in the name is doubled, so "a]b" becomes [a]]b] and the bracketed
                    ' identifier stays closed.
                    Dim strSQLVersion As String = $"SELECT PM_Value FROM [{If(strDBName, "").Replace("]", "]]")}].[{DBLayer.DB_SCHEMA}].Config_PM_Parameters WHERE PM_Key = '{VersionSettingName}'"
                    Dim strDBVersion As String = MakeText(mngExec.ExecuteScalar(strSQLVersion))

                    If IsNotEmpty(strDBVersion) Then
                        Dim strMyVersion As String = GetMyVersion(False)
                        ' Example: stored "5.2.0-beta" becomes "5.2.0", and with the app at 5.3.1,
                        ' Minor 2 < 3 shows the warning. A text System.Version cannot parse ends
                        ' in the empty Catch, and the warning is skipped.
                        strDBVersion = strDBVersion.Split("-"c)(0).Trim

                        Dim myVersion As System.Version = New System.Version(strMyVersion)
                        Dim dbVersion As System.Version = New System.Version(strDBVersion)

                        If dbVersion.Minor < myVersion.Minor Then
                            Dim taskResult As Integer = 0
                            taskResult = ShowInfo(Me, "Abweichende Version", $"Es wurde die {SoftwareName}-Version {strMyVersion} gestartet. Diese ist allerdings aktueller als die bisher verwendete Version {strDBVersion}. Ein Start mit der neueren {SoftwareName}-Version {strMyVersion} führt unweigerlich zu einem Update der Datenbank auf diese Version. Dadurch kann die Datenstruktur verändert werden, was erhebliche manuelle Folgearbeiten nach sich ziehen kann.", Nothing, Nothing, New String() {CStr(_Option("Ja, ich möchte trotzdem starten.", 1000)), CStr(_Option("Abbrechen", 2000))}, garveLin.Net.Tools.TaskDialog.TaskDialogIcon.Information, False, -1, -1)

                            ' 2000 is the ID given to the "Abbrechen" option; returning here
                            ' leaves OK disabled.
                            If taskResult = 2000 Then
                                Exit Sub
                            End If
                        End If
                    End If
                Catch ex As Exception
                End Try

                Try
                    Dim sqlDbColl = String.Format(DBLayer.SQL_SELECT_DATABASE_COLLATION, strDBName)
                    Dim dbColl As String = MakeText(mngExec.ExecuteScalar(sqlDbColl))

                    If IsNotEmpty(dbColl) AndAlso
                            dbColl <> "Latin1_General_CI_AS" Then
                        Dim taskResult As Integer = ShowInfo(Me, "Abweichende Datenbankcollation", String.Format("Die Datenbank wurde mit der Collation {0} eingerichtet. Diese weicht von der Examplecorp Standard-Collation {1} ab.", dbColl, "Latin1_General_CI_AS"),
                            _T("Solange die Datenbank noch nicht initialisiert wurde, wird bei anlegen der Tabellen versucht die Collation auf den Standard zu ändern. Solange alle Text Spalten die gleiche Collation haben, funktioniert die Software problemlos, nur bei abweichenden Collations kann es zu Problemen bei Vergleichen von Spalten mit unterschiedlichen Collations kommen. Überprüfen Sie dazu Ihre Datenbank.", Nothing),
                            Nothing, New String() {CStr(_Option("Ja, ich möchte trotzdem starten.", 1000)), CStr(_Option("Abbrechen", 2000))}, garveLin.Net.Tools.TaskDialog.TaskDialogIcon.Information, False, -1, -1)

                        If taskResult = 2000 Then
                            Exit Sub
                        End If
                    End If
                Catch ex As Exception
                End Try

                ' Reached only when the database exists and neither prompt was cancelled.
                btnOK.Enabled = True
                btnOK.Focus()
            Else
                MessageBox.Show(_TF("Die Datenbank {0} existiert nicht", strDBName))
            End If
        Catch ex As Exception
            ShowError(Me, ex, _TF("Die Verbindung mit der Datenbank {0} konnte nicht hergestellt werden.", strDBName), True)
        Finally
            btnTestSQLServer.Enabled = True
            If mngExec IsNot Nothing Then mngExec.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Same flow as the SQL Server test, but without the direct-connect fallback and the collation
    ''' check. A missing database shows no message and leaves OK unchanged.
    ''' </summary>
    Private Sub btnTestPostgres_Click(sender As Object, e As EventArgs) Handles btnTestPostgres.Click
        Dim strDBName As String = GetDBName()

        btnTestPostgres.Enabled = False
        Dim mngExec As clExecLayer.clDBFunctions = Nothing

        Try
            mngExec = GetNewManager(False, False)


            If mngExec Is Nothing Then
                Exit Sub
            End If

            Dim bOK As Boolean = mngExec.ExistsDatabase(strDBName, True)

            If bOK Then
                Try
                    Dim strSQLVersion As String = $"SELECT PM_Value FROM [{If(strDBName, "").Replace("]", "]]")}].[{DBLayer.DB_SCHEMA}].Config_PM_Parameters WHERE PM_Key = '{VersionSettingName}'"
                    Dim strDBVersion As String = MakeText(mngExec.ExecuteScalar(strSQLVersion))

                    If IsNotEmpty(strDBVersion) Then
                        Dim strMyVersion As String = GetMyVersion(False)
                        strDBVersion = strDBVersion.Split("-"c)(0).Trim

                        Dim myVersion As System.Version = New System.Version(strMyVersion)
                        Dim dbVersion As System.Version = New System.Version(strDBVersion)

                        If dbVersion.Minor < myVersion.Minor Then
                            Dim taskResult As Integer = 0
                            taskResult = ShowInfo(Me, "Abweichende Version", $"Es wurde die {SoftwareName}-Version {strMyVersion} gestartet. Diese ist allerdings aktueller als die bisher verwendet Version {strDBVersion}. Ein Start mit der neueren ExamplecorpPro-Version{strMyVersion} führt unweigerlich zu einem Update der Datenbank auf diese Version. Dadurch kann die Datenstruktur verändert werden, was erhebliche manuelle Folgearbeiten nach sich ziehen kann.", Nothing, Nothing, New String() {CStr(_Option("Ja, ich möchte trotzdem starten.", 1000)), CStr(_Option("Abbrechen", 2000))}, garveLin.Net.Tools.TaskDialog.TaskDialogIcon.Information, False, -1, -1)

                            If taskResult = 2000 Then
                                Exit Sub
                            End If
                        End If
                    End If
                Catch ex As Exception
                End Try


                btnOK.Enabled = True
                btnOK.Focus()
            End If
        Catch ex As Exception
            ShowError(Me, ex, _TF("Die Verbindung mit der Datenbank {0} konnte nicht hergestellt werden.", strDBName), True)
        Finally
            btnTestPostgres.Enabled = True
        End Try
    End Sub
#End Region

#Region "Connection parameters changed"
    Private Sub cboSqlAuthMethod_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboSqlAuthMethod.SelectedIndexChanged
        ' -1 (no selection) is skipped because the dictionary has no such key. Any change disables
        ' OK, so the new method must be tested first.
        If cboSqlAuthMethod.SelectedIndex > -1 Then SetSqlServerUsernameAndPasswordEnabledStatus(dictIndexToAuthMethod(cboSqlAuthMethod.SelectedIndex))
        btnOK.Enabled = False
    End Sub

    Private Sub radSqlServerAuth_CheckedChanged(sender As Object, e As EventArgs) Handles radSqlServerAuth.CheckedChanged, radIntegratedSecSQLServer.CheckedChanged
        ' Handles both radios of the pair; the credentials panel is usable only for SQL login.
        PanelSQLServerAuth.Enabled = radSqlServerAuth.Checked
        btnOK.Enabled = False
    End Sub

    Private Sub chkAzureFixedTenant_CheckedChanged(sender As Object, e As EventArgs) Handles chkAzureFixedTenant.CheckedChanged
        txtAzureTenantID.Enabled = chkAzureFixedTenant.Checked
        btnOK.Enabled = False
    End Sub

    ''' <summary>
    ''' Handles both radios, enables only the panel of the checked one, and moves focus to its
    ''' input.
    ''' </summary>
    Private Sub radExistingPostgresDB_CheckedChanged(sender As Object, e As EventArgs) Handles radExistingPostgresDB.CheckedChanged, radNewPostgresDB.CheckedChanged
        PanelExistingPostgresDB.Enabled = radExistingPostgresDB.Checked
        PanelNewPostgresDB.Enabled = radNewPostgresDB.Checked
        If radExistingPostgresDB.Checked Then txtSearchPostgresDatabase.Focus() Else txtNewPostgresDatabase.Focus()
        btnOK.Enabled = False
    End Sub

    Private Sub radExistingWebDB_CheckedChanged(sender As Object, e As EventArgs) Handles radExistingWebDB.CheckedChanged
        PanelExistingWebDB.Enabled = radExistingWebDB.Checked
        PanelNewWebDBD.Enabled = radNewWebDB.Checked
        If radExistingWebDB.Checked Then txtSearchWebDatabase.Focus() Else txtNewWebDatabase.Focus()
        btnOK.Enabled = False
    End Sub

    ''' <summary>
    ''' Shared by both search boxes; the sender decides which combo is affected. The popup is
    ''' initialised first. Enter commits the text and jumps to the test button (SuppressKeyPress
    ''' stops the key from reaching the box). The first Escape closes an open popup, and a second
    ''' one commits the text. Down moves into the popup when it has items.
    ''' </summary>
    Private Sub txtSearchDatabase_KeyDown(sender As Object, e As KeyEventArgs) Handles txtSearchPostgresDatabase.KeyDown, txtSearchWebDatabase.KeyDown
        Dim cboDatabase = If(sender Is txtSearchPostgresDatabase, cboPostgresDatabase, cboWebDatabase)
        InitAutoCompleteList()
        If e.KeyCode = Keys.Enter Then
            cboDatabase.SelectedItem = CType(sender, TextBox).Text
            If sender Is txtSearchPostgresDatabase Then btnTestPostgres.Focus() Else btnTestWeb.Focus()
            e.SuppressKeyPress = True
        ElseIf e.KeyCode = Keys.Escape Then
            If AutoCompleteList IsNot Nothing AndAlso AutoCompleteList.Visible Then
                AutoCompleteList.Visible = False
            Else
                cboDatabase.SelectedItem = CType(sender, TextBox).Text
            End If
        ElseIf e.KeyCode = Keys.Down AndAlso AutoCompleteList IsNot Nothing AndAlso AutoCompleteList.Items.Count > 0 Then
            AutoCompleteList.FocusFirstItem()
        End If
    End Sub

    Private Sub txtSearchDatabase_TextChanged(sender As Object, e As EventArgs) Handles txtSearchPostgresDatabase.TextChanged, txtSearchWebDatabase.TextChanged
        InitAutoCompleteList()
        Dim cboDatabase = If(sender Is txtSearchPostgresDatabase, cboPostgresDatabase, cboWebDatabase)
        ' The popup is filtered only when the text differs from the selected item, so typing that
        ' merely matches the current selection does not refilter the list.
        If MakeText(cboDatabase.SelectedItem) <> CType(sender, TextBox).Text AndAlso AutoCompleteList IsNot Nothing Then
            AutoCompleteList.Filter()
        End If
    End Sub

    ''' <summary>Server or login changed: the old test and database list no longer hold.</summary>
    Private Sub ConnectionParameter_TextChanged(sender As Object, e As EventArgs) Handles txtSQLServer.TextChanged, txtSQLUserName.TextChanged, txtSQLPWD.TextChanged,
            txtPostgresServer.TextChanged, txtPostgresUserName.TextChanged, txtPostgresPWD.TextChanged, txtWebServer.TextChanged, txtWebUserName.TextChanged, txtWebPWD.TextChanged
        ' OK waits for a new test, and the popup is disposed so its list is rebuilt for the
        ' changed server on next use.
        btnOK.Enabled = False
        If AutoCompleteList IsNot Nothing Then
            AutoCompleteList.Dispose()
            AutoCompleteList = Nothing
        End If
        ' The web login panel is usable only while a web server name is entered.
        If sender Is txtWebServer Then PanelWebAuth.Enabled = IsNotEmpty(txtWebServer.Text)
    End Sub
#End Region

End Class
