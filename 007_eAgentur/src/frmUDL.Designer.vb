Partial Class frmUDL
    Inherits System.Windows.Forms.Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmUDL))
        TabControlConnections = New TabControl()
        TabSQLServer = New TabPage()
        frmSQLServerConnectionDetails = New GroupBox()
        chkTrustServerCertificate = New CheckBox()
        chkTransportEncryption = New CheckBox()
        txtSQLServerConnectTimeout = New TextBox()
        Label17 = New Label()
        Label1 = New Label()
        radNewSQLServerDB = New RadioButton()
        radExistingSQLServerDB = New RadioButton()
        PanelExistingSQLServerDB = New Panel()
        btnKillSQLServer = New Button()
        Panel1 = New Panel()
        txtSearchSQLServerDatabase = New TextBox()
        cboSQLServerDatabase = New ComboBox()
        btnTestSQLServer = New Button()
        Label2 = New Label()
        PanelNewSQLDB = New Panel()
        txtNewSQLServerDatabase = New TextBox()
        btnNewSQLServerDB = New System.Windows.Forms.Button()
        Label3 = New Label()
        Panel2 = New Panel()
        PanelSQLServerAuth = New Panel()
        grpAzureTenant = New GroupBox()
        txtAzureTenantID = New TextBox()
        chkAzureFixedTenant = New CheckBox()
        lblMethod = New Label()
        cboSqlAuthMethod = New ComboBox()
        lblPassword = New Label()
        lblUsername = New Label()
        txtSQLUserName = New TextBox()
        txtSQLPWD = New TextBox()
        radSqlServerAuth = New RadioButton()
        radIntegratedSecSQLServer = New RadioButton()
        Label6 = New Label()
        txtSQLServer = New TextBox()
        TabPostgresql = New TabPage()
        GroupBox1 = New GroupBox()
        Label18 = New Label()
        txtPostgresServerConnectTimeout = New TextBox()
        Label4 = New Label()
        radNewPostgresDB = New RadioButton()
        radExistingPostgresDB = New RadioButton()
        PanelExistingPostgresDB = New Panel()
        btnKillPostgres = New Button()
        Panel4 = New Panel()
        txtSearchPostgresDatabase = New TextBox()
        cboPostgresDatabase = New ComboBox()
        btnTestPostgres = New Button()
        Label5 = New Label()
        PanelNewPostgresDB = New Panel()
        txtNewPostgresDatabase = New TextBox()
        btnNewPostgres = New Button()
        Label7 = New Label()
        Panel6 = New Panel()
        PanelPostgresAuth = New Panel()
        Label8 = New Label()
        Label9 = New Label()
        txtPostgresUserName = New TextBox()
        txtPostgresPWD = New TextBox()
        lblPostgresAuth = New Label()
        Label10 = New Label()
        txtPostgresServer = New TextBox()
        TabWebPostgresql = New TabPage()
        GroupBox2 = New GroupBox()
        Label19 = New Label()
        txtWebPostgresConnectTimeout = New TextBox()
        Label11 = New Label()
        radNewWebDB = New RadioButton()
        radExistingWebDB = New RadioButton()
        PanelExistingWebDB = New Panel()
        btnKillWeb = New Button()
        Panel9 = New Panel()
        txtSearchWebDatabase = New TextBox()
        cboWebDatabase = New ComboBox()
        btnTestWeb = New Button()
        Label12 = New Label()
        PanelNewWebDBD = New Panel()
        txtNewWebDatabase = New TextBox()
        btnNewWeb = New System.Windows.Forms.Button()
        Label13 = New Label()
        Panel11 = New Panel()
        PanelWebAuth = New Panel()
        Label14 = New Label()
        Label15 = New Label()
        txtWebUserName = New TextBox()
        txtWebPWD = New TextBox()
        lblWebAuth = New Label()
        Label16 = New Label()
        txtWebServer = New TextBox()
        TabWebMimevelLiveRemoteDb = New TabPage()
        Label25 = New Label()
        btnMimevelLiveConnectionTest = New Button()
        Label24 = New Label()
        Label23 = New Label()
        txtMimevelLiveRemoteDbUrl = New TextBox()
        Panel3 = New Panel()
        Label21 = New Label()
        txtMimevelLiveApiKey = New TextBox()
        Label22 = New Label()
        btnCancel = New Button()
        btnOK = New Button()
        TabControlConnections.SuspendLayout()
        TabSQLServer.SuspendLayout()
        frmSQLServerConnectionDetails.SuspendLayout()
        PanelExistingSQLServerDB.SuspendLayout()
        PanelNewSQLDB.SuspendLayout()
        Panel2.SuspendLayout()
        PanelSQLServerAuth.SuspendLayout()
        grpAzureTenant.SuspendLayout()
        TabPostgresql.SuspendLayout()
        GroupBox1.SuspendLayout()
        PanelExistingPostgresDB.SuspendLayout()
        PanelNewPostgresDB.SuspendLayout()
        Panel6.SuspendLayout()
        PanelPostgresAuth.SuspendLayout()
        TabWebPostgresql.SuspendLayout()
        GroupBox2.SuspendLayout()
        PanelExistingWebDB.SuspendLayout()
        PanelNewWebDBD.SuspendLayout()
        Panel11.SuspendLayout()
        PanelWebAuth.SuspendLayout()
        TabWebMimevelLiveRemoteDb.SuspendLayout()
        Panel3.SuspendLayout()
        SuspendLayout()
        ' 
        ' TabControlConnections
        ' 
        TabControlConnections.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        TabControlConnections.Controls.Add(TabSQLServer)
        TabControlConnections.Controls.Add(TabPostgresql)
        TabControlConnections.Controls.Add(TabWebPostgresql)
        TabControlConnections.Controls.Add(TabWebMimevelLiveRemoteDb)
        TabControlConnections.Location = New Point(0, 0)
        TabControlConnections.Margin = New Padding(4, 3, 4, 3)
        TabControlConnections.Name = "TabControlConnections"
        TabControlConnections.SelectedIndex = 0
        TabControlConnections.Size = New Size(436, 657)
        TabControlConnections.TabIndex = 15
        ' 
        ' TabSQLServer
        ' 
        TabSQLServer.Controls.Add(frmSQLServerConnectionDetails)
        TabSQLServer.Controls.Add(Label1)
        TabSQLServer.Controls.Add(radNewSQLServerDB)
        TabSQLServer.Controls.Add(radExistingSQLServerDB)
        TabSQLServer.Controls.Add(PanelExistingSQLServerDB)
        TabSQLServer.Controls.Add(Label2)
        TabSQLServer.Controls.Add(PanelNewSQLDB)
        TabSQLServer.Controls.Add(Label3)
        TabSQLServer.Controls.Add(Panel2)
        TabSQLServer.Controls.Add(Label6)
        TabSQLServer.Controls.Add(txtSQLServer)
        TabSQLServer.Location = New Point(4, 24)
        TabSQLServer.Margin = New Padding(4, 3, 4, 3)
        TabSQLServer.Name = "TabSQLServer"
        TabSQLServer.Padding = New Padding(4, 3, 4, 3)
        TabSQLServer.Size = New Size(428, 629)
        TabSQLServer.TabIndex = 0
        TabSQLServer.Text = "SQL Server"
        TabSQLServer.UseVisualStyleBackColor = True
        ' 
        ' frmSQLServerConnectionDetails
        ' 
        frmSQLServerConnectionDetails.Controls.Add(chkTrustServerCertificate)
        frmSQLServerConnectionDetails.Controls.Add(chkTransportEncryption)
        frmSQLServerConnectionDetails.Controls.Add(txtSQLServerConnectTimeout)
        frmSQLServerConnectionDetails.Controls.Add(Label17)
        frmSQLServerConnectionDetails.Location = New Point(38, 97)
        frmSQLServerConnectionDetails.Margin = New Padding(4, 3, 4, 3)
        frmSQLServerConnectionDetails.Name = "frmSQLServerConnectionDetails"
        frmSQLServerConnectionDetails.Padding = New Padding(4, 3, 4, 3)
        frmSQLServerConnectionDetails.Size = New Size(337, 107)
        frmSQLServerConnectionDetails.TabIndex = 15
        frmSQLServerConnectionDetails.TabStop = False
        frmSQLServerConnectionDetails.Text = "Verbindungs-Einstellungen"
        ' 
        ' chkTrustServerCertificate
        ' 
        chkTrustServerCertificate.AutoSize = True
        chkTrustServerCertificate.Location = New Point(12, 76)
        chkTrustServerCertificate.Name = "chkTrustServerCertificate"
        chkTrustServerCertificate.Size = New Size(156, 19)
        chkTrustServerCertificate.TabIndex = 3
        chkTrustServerCertificate.Text = "Serverzertifikat vertrauen"
        chkTrustServerCertificate.UseVisualStyleBackColor = True
        ' 
        ' chkTransportEncryption
        ' 
        chkTransportEncryption.AutoSize = True
        chkTransportEncryption.Location = New Point(12, 51)
        chkTransportEncryption.Name = "chkTransportEncryption"
        chkTransportEncryption.Size = New Size(160, 19)
        chkTransportEncryption.TabIndex = 3
        chkTransportEncryption.Text = "Transportverschlüsselung"
        chkTransportEncryption.UseVisualStyleBackColor = True
        ' 
        ' txtSQLServerConnectTimeout
        ' 
        txtSQLServerConnectTimeout.Location = New Point(121, 22)
        txtSQLServerConnectTimeout.Margin = New Padding(4, 3, 4, 3)
        txtSQLServerConnectTimeout.Name = "txtSQLServerConnectTimeout"
        txtSQLServerConnectTimeout.Size = New Size(209, 23)
        txtSQLServerConnectTimeout.TabIndex = 2
        ' 
        ' Label17
        ' 
        Label17.AutoSize = True
        Label17.Location = New Point(12, 25)
        Label17.Margin = New Padding(4, 0, 4, 0)
        Label17.Name = "Label17"
        Label17.Size = New Size(100, 15)
        Label17.TabIndex = 1
        Label17.Text = "Connect Timeout"
        ' 
        ' Label1
        ' 
        Label1.AutoSize = True
        Label1.Location = New Point(7, 15)
        Label1.Margin = New Padding(4, 0, 4, 0)
        Label1.Name = "Label1"
        Label1.Size = New Size(384, 15)
        Label1.TabIndex = 0
        Label1.Text = "Geben Sie folgende Angaben an, um zu SQL Server-Daten zu verbinden:"
        ' 
        ' radNewSQLServerDB
        ' 
        radNewSQLServerDB.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        radNewSQLServerDB.AutoSize = True
        radNewSQLServerDB.Location = New Point(37, 559)
        radNewSQLServerDB.Margin = New Padding(4, 3, 4, 3)
        radNewSQLServerDB.Name = "radNewSQLServerDB"
        radNewSQLServerDB.Size = New Size(183, 19)
        radNewSQLServerDB.TabIndex = 11
        radNewSQLServerDB.Text = "Eine &neue Datenbank erstellen"
        radNewSQLServerDB.UseVisualStyleBackColor = True
        ' 
        ' radExistingSQLServerDB
        ' 
        radExistingSQLServerDB.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        radExistingSQLServerDB.AutoSize = True
        radExistingSQLServerDB.Checked = True
        radExistingSQLServerDB.Location = New Point(38, 464)
        radExistingSQLServerDB.Margin = New Padding(4, 3, 4, 3)
        radExistingSQLServerDB.Name = "radExistingSQLServerDB"
        radExistingSQLServerDB.Size = New Size(232, 19)
        radExistingSQLServerDB.TabIndex = 10
        radExistingSQLServerDB.TabStop = True
        radExistingSQLServerDB.Text = "Eine &bestehende Datenbank verwenden"
        radExistingSQLServerDB.UseVisualStyleBackColor = True
        ' 
        ' PanelExistingSQLServerDB
        ' 
        PanelExistingSQLServerDB.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        PanelExistingSQLServerDB.Controls.Add(btnKillSQLServer)
        PanelExistingSQLServerDB.Controls.Add(Panel1)
        PanelExistingSQLServerDB.Controls.Add(txtSearchSQLServerDatabase)
        PanelExistingSQLServerDB.Controls.Add(cboSQLServerDatabase)
        PanelExistingSQLServerDB.Controls.Add(btnTestSQLServer)
        PanelExistingSQLServerDB.Location = New Point(12, 487)
        PanelExistingSQLServerDB.Margin = New Padding(4, 3, 4, 3)
        PanelExistingSQLServerDB.Name = "PanelExistingSQLServerDB"
        PanelExistingSQLServerDB.Size = New Size(388, 69)
        PanelExistingSQLServerDB.TabIndex = 0
        ' 
        ' btnKillSQLServer
        ' 
        btnKillSQLServer.AutoSize = True
        btnKillSQLServer.Location = New Point(320, 32)
        btnKillSQLServer.Margin = New Padding(4, 3, 4, 3)
        btnKillSQLServer.Name = "btnKillSQLServer"
        btnKillSQLServer.Size = New Size(46, 29)
        btnKillSQLServer.TabIndex = 13
        btnKillSQLServer.Text = "Kill"
        btnKillSQLServer.UseVisualStyleBackColor = True
        btnKillSQLServer.Visible = False
        ' 
        ' Panel1
        ' 
        Panel1.BackColor = Color.Transparent
        Panel1.BackgroundImageLayout = ImageLayout.Zoom
        Panel1.Location = New Point(289, 38)
        Panel1.Margin = New Padding(4, 3, 4, 3)
        Panel1.Name = "Panel1"
        Panel1.Size = New Size(19, 18)
        Panel1.TabIndex = 12
        ' 
        ' txtSearchSQLServerDatabase
        ' 
        txtSearchSQLServerDatabase.Location = New Point(54, 36)
        txtSearchSQLServerDatabase.Margin = New Padding(4, 3, 4, 3)
        txtSearchSQLServerDatabase.Name = "txtSearchSQLServerDatabase"
        txtSearchSQLServerDatabase.Size = New Size(227, 23)
        txtSearchSQLServerDatabase.TabIndex = 0
        ' 
        ' cboSQLServerDatabase
        ' 
        cboSQLServerDatabase.DropDownStyle = ComboBoxStyle.DropDownList
        cboSQLServerDatabase.FormattingEnabled = True
        cboSQLServerDatabase.Location = New Point(54, 6)
        cboSQLServerDatabase.Margin = New Padding(4, 3, 4, 3)
        cboSQLServerDatabase.Name = "cboSQLServerDatabase"
        cboSQLServerDatabase.Size = New Size(227, 23)
        cboSQLServerDatabase.TabIndex = 1
        ' 
        ' btnTestSQLServer
        ' 
        btnTestSQLServer.Location = New Point(284, 3)
        btnTestSQLServer.Margin = New Padding(4, 3, 4, 3)
        btnTestSQLServer.Name = "btnTestSQLServer"
        btnTestSQLServer.Size = New Size(82, 25)
        btnTestSQLServer.TabIndex = 2
        btnTestSQLServer.Text = "Testen"
        btnTestSQLServer.UseVisualStyleBackColor = True
        ' 
        ' Label2
        ' 
        Label2.AutoSize = True
        Label2.Location = New Point(7, 45)
        Label2.Margin = New Padding(4, 0, 4, 0)
        Label2.Name = "Label2"
        Label2.Size = New Size(197, 15)
        Label2.TabIndex = 0
        Label2.Text = "1. Geben Sie einen Servernamen ein:"
        ' 
        ' PanelNewSQLDB
        ' 
        PanelNewSQLDB.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        PanelNewSQLDB.Controls.Add(txtNewSQLServerDatabase)
        PanelNewSQLDB.Controls.Add(btnNewSQLServerDB)
        PanelNewSQLDB.Enabled = False
        PanelNewSQLDB.Location = New Point(12, 582)
        PanelNewSQLDB.Margin = New Padding(4, 3, 4, 3)
        PanelNewSQLDB.Name = "PanelNewSQLDB"
        PanelNewSQLDB.Size = New Size(388, 33)
        PanelNewSQLDB.TabIndex = 14
        ' 
        ' txtNewSQLServerDatabase
        ' 
        txtNewSQLServerDatabase.Location = New Point(54, 2)
        txtNewSQLServerDatabase.Margin = New Padding(4, 3, 4, 3)
        txtNewSQLServerDatabase.Name = "txtNewSQLServerDatabase"
        txtNewSQLServerDatabase.Size = New Size(227, 23)
        txtNewSQLServerDatabase.TabIndex = 0
        ' 
        ' btnNewSQLServerDB
        ' 
        btnNewSQLServerDB.Location = New Point(284, 2)
        btnNewSQLServerDB.Margin = New Padding(4, 3, 4, 3)
        btnNewSQLServerDB.Name = "btnNewSQLServerDB"
        btnNewSQLServerDB.Size = New Size(82, 24)
        btnNewSQLServerDB.TabIndex = 1
        btnNewSQLServerDB.Text = "Erstellen"
        btnNewSQLServerDB.UseVisualStyleBackColor = True
        ' 
        ' Label3
        ' 
        Label3.AutoSize = True
        Label3.Location = New Point(7, 211)
        Label3.Margin = New Padding(4, 0, 4, 0)
        Label3.Name = "Label3"
        Label3.Size = New Size(322, 15)
        Label3.TabIndex = 0
        Label3.Text = "2. Geben Sie Informationen zur Anmeldung beim Server ein:"
        ' 
        ' Panel2
        ' 
        Panel2.Controls.Add(PanelSQLServerAuth)
        Panel2.Controls.Add(radSqlServerAuth)
        Panel2.Controls.Add(radIntegratedSecSQLServer)
        Panel2.Location = New Point(12, 229)
        Panel2.Margin = New Padding(4, 3, 4, 3)
        Panel2.Name = "Panel2"
        Panel2.Size = New Size(388, 208)
        Panel2.TabIndex = 13
        ' 
        ' PanelSQLServerAuth
        ' 
        PanelSQLServerAuth.Controls.Add(grpAzureTenant)
        PanelSQLServerAuth.Controls.Add(lblMethod)
        PanelSQLServerAuth.Controls.Add(cboSqlAuthMethod)
        PanelSQLServerAuth.Controls.Add(lblPassword)
        PanelSQLServerAuth.Controls.Add(lblUsername)
        PanelSQLServerAuth.Controls.Add(txtSQLUserName)
        PanelSQLServerAuth.Controls.Add(txtSQLPWD)
        PanelSQLServerAuth.Enabled = False
        PanelSQLServerAuth.Location = New Point(31, 52)
        PanelSQLServerAuth.Margin = New Padding(4, 3, 4, 3)
        PanelSQLServerAuth.Name = "PanelSQLServerAuth"
        PanelSQLServerAuth.Size = New Size(354, 153)
        PanelSQLServerAuth.TabIndex = 4
        ' 
        ' grpAzureTenant
        ' 
        grpAzureTenant.Controls.Add(txtAzureTenantID)
        grpAzureTenant.Controls.Add(chkAzureFixedTenant)
        grpAzureTenant.Location = New Point(11, 97)
        grpAzureTenant.Name = "grpAzureTenant"
        grpAzureTenant.Size = New Size(337, 53)
        grpAzureTenant.TabIndex = 7
        grpAzureTenant.TabStop = False
        grpAzureTenant.Text = "Azure Tenant"
        ' 
        ' txtAzureTenantID
        ' 
        txtAzureTenantID.Location = New Point(115, 19)
        txtAzureTenantID.Margin = New Padding(4, 3, 4, 3)
        txtAzureTenantID.Name = "txtAzureTenantID"
        txtAzureTenantID.Size = New Size(199, 23)
        txtAzureTenantID.TabIndex = 7
        ' 
        ' chkAzureFixedTenant
        ' 
        chkAzureFixedTenant.AutoSize = True
        chkAzureFixedTenant.Location = New Point(12, 22)
        chkAzureFixedTenant.Name = "chkAzureFixedTenant"
        chkAzureFixedTenant.Size = New Size(99, 19)
        chkAzureFixedTenant.TabIndex = 6
        chkAzureFixedTenant.Text = "Festlegen auf:"
        chkAzureFixedTenant.UseVisualStyleBackColor = True
        ' 
        ' lblMethod
        ' 
        lblMethod.AutoSize = True
        lblMethod.Location = New Point(11, 12)
        lblMethod.Margin = New Padding(4, 0, 4, 0)
        lblMethod.Name = "lblMethod"
        lblMethod.Size = New Size(58, 15)
        lblMethod.TabIndex = 5
        lblMethod.Text = "Methode:"
        ' 
        ' cboSqlAuthMethod
        ' 
        cboSqlAuthMethod.DropDownStyle = ComboBoxStyle.DropDownList
        cboSqlAuthMethod.FormattingEnabled = True
        cboSqlAuthMethod.Items.AddRange(New Object() {"Sql Password", "Standard", "Microsoft Entra Password", "Microsoft Entra Integrated", "Microsoft Entra Default", "Microsoft Entra MFA", "Microsoft Entra Managed ID", "Microsoft Entra Service Principal"})
        cboSqlAuthMethod.Location = New Point(109, 9)
        cboSqlAuthMethod.Margin = New Padding(4, 3, 4, 3)
        cboSqlAuthMethod.Name = "cboSqlAuthMethod"
        cboSqlAuthMethod.Size = New Size(216, 23)
        cboSqlAuthMethod.TabIndex = 4
        ' 
        ' lblPassword
        ' 
        lblPassword.AutoSize = True
        lblPassword.Location = New Point(10, 71)
        lblPassword.Margin = New Padding(4, 0, 4, 0)
        lblPassword.Name = "lblPassword"
        lblPassword.Size = New Size(61, 15)
        lblPassword.TabIndex = 3
        lblPassword.Text = "Kennwort:"
        ' 
        ' lblUsername
        ' 
        lblUsername.AutoSize = True
        lblUsername.Location = New Point(10, 41)
        lblUsername.Margin = New Padding(4, 0, 4, 0)
        lblUsername.Name = "lblUsername"
        lblUsername.Size = New Size(86, 15)
        lblUsername.TabIndex = 3
        lblUsername.Text = "Benutzername:"
        ' 
        ' txtSQLUserName
        ' 
        txtSQLUserName.Location = New Point(108, 38)
        txtSQLUserName.Margin = New Padding(4, 3, 4, 3)
        txtSQLUserName.Name = "txtSQLUserName"
        txtSQLUserName.Size = New Size(217, 23)
        txtSQLUserName.TabIndex = 0
        ' 
        ' txtSQLPWD
        ' 
        txtSQLPWD.Location = New Point(108, 68)
        txtSQLPWD.Margin = New Padding(4, 3, 4, 3)
        txtSQLPWD.Name = "txtSQLPWD"
        txtSQLPWD.Size = New Size(217, 23)
        txtSQLPWD.TabIndex = 1
        txtSQLPWD.UseSystemPasswordChar = True
        ' 
        ' radSqlServerAuth
        ' 
        radSqlServerAuth.AutoSize = True
        radSqlServerAuth.Location = New Point(27, 30)
        radSqlServerAuth.Margin = New Padding(4, 3, 4, 3)
        radSqlServerAuth.Name = "radSqlServerAuth"
        radSqlServerAuth.Size = New Size(318, 19)
        radSqlServerAuth.TabIndex = 2
        radSqlServerAuth.Text = "Spe&zifischen Benutzernamen und Kennwort verwenden:"
        radSqlServerAuth.UseVisualStyleBackColor = True
        ' 
        ' radIntegratedSecSQLServer
        ' 
        radIntegratedSecSQLServer.AutoSize = True
        radIntegratedSecSQLServer.Checked = True
        radIntegratedSecSQLServer.Location = New Point(27, 3)
        radIntegratedSecSQLServer.Margin = New Padding(4, 3, 4, 3)
        radIntegratedSecSQLServer.Name = "radIntegratedSecSQLServer"
        radIntegratedSecSQLServer.Size = New Size(270, 19)
        radIntegratedSecSQLServer.TabIndex = 1
        radIntegratedSecSQLServer.TabStop = True
        radIntegratedSecSQLServer.Text = "&Integrierte Sicherheit von Windows verwenden"
        radIntegratedSecSQLServer.UseVisualStyleBackColor = True
        ' 
        ' Label6
        ' 
        Label6.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        Label6.AutoSize = True
        Label6.Location = New Point(7, 440)
        Label6.Margin = New Padding(4, 0, 4, 0)
        Label6.Name = "Label6"
        Label6.Size = New Size(262, 15)
        Label6.TabIndex = 4
        Label6.Text = "3. Wählen Sie die Datenbank auf dem Server aus:"
        ' 
        ' txtSQLServer
        ' 
        txtSQLServer.Location = New Point(37, 67)
        txtSQLServer.Margin = New Padding(4, 3, 4, 3)
        txtSQLServer.Name = "txtSQLServer"
        txtSQLServer.Size = New Size(338, 23)
        txtSQLServer.TabIndex = 0
        ' 
        ' TabPostgresql
        ' 
        TabPostgresql.Controls.Add(GroupBox1)
        TabPostgresql.Controls.Add(Label4)
        TabPostgresql.Controls.Add(radNewPostgresDB)
        TabPostgresql.Controls.Add(radExistingPostgresDB)
        TabPostgresql.Controls.Add(PanelExistingPostgresDB)
        TabPostgresql.Controls.Add(Label5)
        TabPostgresql.Controls.Add(PanelNewPostgresDB)
        TabPostgresql.Controls.Add(Label7)
        TabPostgresql.Controls.Add(Panel6)
        TabPostgresql.Controls.Add(Label10)
        TabPostgresql.Controls.Add(txtPostgresServer)
        TabPostgresql.Location = New Point(4, 24)
        TabPostgresql.Margin = New Padding(4, 3, 4, 3)
        TabPostgresql.Name = "TabPostgresql"
        TabPostgresql.Padding = New Padding(4, 3, 4, 3)
        TabPostgresql.Size = New Size(428, 629)
        TabPostgresql.TabIndex = 1
        TabPostgresql.Text = "Postgresql"
        TabPostgresql.UseVisualStyleBackColor = True
        ' 
        ' GroupBox1
        ' 
        GroupBox1.Controls.Add(Label18)
        GroupBox1.Controls.Add(txtPostgresServerConnectTimeout)
        GroupBox1.Location = New Point(38, 97)
        GroupBox1.Margin = New Padding(4, 3, 4, 3)
        GroupBox1.Name = "GroupBox1"
        GroupBox1.Padding = New Padding(4, 3, 4, 3)
        GroupBox1.Size = New Size(337, 52)
        GroupBox1.TabIndex = 28
        GroupBox1.TabStop = False
        GroupBox1.Text = "Verbindungs-Einstellungen"
        ' 
        ' Label18
        ' 
        Label18.AutoSize = True
        Label18.Location = New Point(12, 25)
        Label18.Margin = New Padding(4, 0, 4, 0)
        Label18.Name = "Label18"
        Label18.Size = New Size(100, 15)
        Label18.TabIndex = 28
        Label18.Text = "Connect Timeout"
        ' 
        ' txtPostgresServerConnectTimeout
        ' 
        txtPostgresServerConnectTimeout.Location = New Point(121, 22)
        txtPostgresServerConnectTimeout.Margin = New Padding(4, 3, 4, 3)
        txtPostgresServerConnectTimeout.Name = "txtPostgresServerConnectTimeout"
        txtPostgresServerConnectTimeout.Size = New Size(206, 23)
        txtPostgresServerConnectTimeout.TabIndex = 27
        ' 
        ' Label4
        ' 
        Label4.AutoSize = True
        Label4.Location = New Point(7, 15)
        Label4.Margin = New Padding(4, 0, 4, 0)
        Label4.Name = "Label4"
        Label4.Size = New Size(395, 15)
        Label4.TabIndex = 15
        Label4.Text = "Geben Sie folgende Angaben an, um zum Postgresql-Server zu verbinden:"
        ' 
        ' radNewPostgresDB
        ' 
        radNewPostgresDB.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        radNewPostgresDB.AutoSize = True
        radNewPostgresDB.Location = New Point(37, 433)
        radNewPostgresDB.Margin = New Padding(4, 3, 4, 3)
        radNewPostgresDB.Name = "radNewPostgresDB"
        radNewPostgresDB.Size = New Size(183, 19)
        radNewPostgresDB.TabIndex = 24
        radNewPostgresDB.Text = "Eine &neue Datenbank erstellen"
        radNewPostgresDB.UseVisualStyleBackColor = True
        ' 
        ' radExistingPostgresDB
        ' 
        radExistingPostgresDB.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        radExistingPostgresDB.AutoSize = True
        radExistingPostgresDB.Checked = True
        radExistingPostgresDB.Location = New Point(37, 335)
        radExistingPostgresDB.Margin = New Padding(4, 3, 4, 3)
        radExistingPostgresDB.Name = "radExistingPostgresDB"
        radExistingPostgresDB.Size = New Size(232, 19)
        radExistingPostgresDB.TabIndex = 23
        radExistingPostgresDB.TabStop = True
        radExistingPostgresDB.Text = "Eine &bestehende Datenbank verwenden"
        radExistingPostgresDB.UseVisualStyleBackColor = True
        ' 
        ' PanelExistingPostgresDB
        ' 
        PanelExistingPostgresDB.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        PanelExistingPostgresDB.Controls.Add(btnKillPostgres)
        PanelExistingPostgresDB.Controls.Add(Panel4)
        PanelExistingPostgresDB.Controls.Add(txtSearchPostgresDatabase)
        PanelExistingPostgresDB.Controls.Add(cboPostgresDatabase)
        PanelExistingPostgresDB.Controls.Add(btnTestPostgres)
        PanelExistingPostgresDB.Location = New Point(10, 357)
        PanelExistingPostgresDB.Margin = New Padding(4, 3, 4, 3)
        PanelExistingPostgresDB.Name = "PanelExistingPostgresDB"
        PanelExistingPostgresDB.Size = New Size(388, 69)
        PanelExistingPostgresDB.TabIndex = 16
        ' 
        ' btnKillPostgres
        ' 
        btnKillPostgres.AutoSize = True
        btnKillPostgres.Location = New Point(320, 32)
        btnKillPostgres.Margin = New Padding(4, 3, 4, 3)
        btnKillPostgres.Name = "btnKillPostgres"
        btnKillPostgres.Size = New Size(46, 29)
        btnKillPostgres.TabIndex = 13
        btnKillPostgres.Text = "Kill"
        btnKillPostgres.UseVisualStyleBackColor = True
        btnKillPostgres.Visible = False
        ' 
        ' Panel4
        ' 
        Panel4.BackColor = Color.Transparent
        Panel4.Location = New Point(289, 38)
        Panel4.Margin = New Padding(4, 3, 4, 3)
        Panel4.Name = "Panel4"
        Panel4.Size = New Size(19, 18)
        Panel4.TabIndex = 12
        ' 
        ' txtSearchPostgresDatabase
        ' 
        txtSearchPostgresDatabase.Location = New Point(54, 36)
        txtSearchPostgresDatabase.Margin = New Padding(4, 3, 4, 3)
        txtSearchPostgresDatabase.Name = "txtSearchPostgresDatabase"
        txtSearchPostgresDatabase.Size = New Size(227, 23)
        txtSearchPostgresDatabase.TabIndex = 0
        ' 
        ' cboPostgresDatabase
        ' 
        cboPostgresDatabase.DropDownStyle = ComboBoxStyle.DropDownList
        cboPostgresDatabase.FormattingEnabled = True
        cboPostgresDatabase.Location = New Point(54, 5)
        cboPostgresDatabase.Margin = New Padding(4, 3, 4, 3)
        cboPostgresDatabase.Name = "cboPostgresDatabase"
        cboPostgresDatabase.Size = New Size(227, 23)
        cboPostgresDatabase.TabIndex = 1
        ' 
        ' btnTestPostgres
        ' 
        btnTestPostgres.Location = New Point(284, 3)
        btnTestPostgres.Margin = New Padding(4, 3, 4, 3)
        btnTestPostgres.Name = "btnTestPostgres"
        btnTestPostgres.Size = New Size(82, 25)
        btnTestPostgres.TabIndex = 2
        btnTestPostgres.Text = "Testen"
        btnTestPostgres.UseVisualStyleBackColor = True
        ' 
        ' Label5
        ' 
        Label5.AutoSize = True
        Label5.Location = New Point(6, 45)
        Label5.Margin = New Padding(4, 0, 4, 0)
        Label5.Name = "Label5"
        Label5.Size = New Size(197, 15)
        Label5.TabIndex = 17
        Label5.Text = "1. Geben Sie einen Servernamen ein:"
        ' 
        ' PanelNewPostgresDB
        ' 
        PanelNewPostgresDB.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        PanelNewPostgresDB.Controls.Add(txtNewPostgresDatabase)
        PanelNewPostgresDB.Controls.Add(btnNewPostgres)
        PanelNewPostgresDB.Enabled = False
        PanelNewPostgresDB.Location = New Point(10, 459)
        PanelNewPostgresDB.Margin = New Padding(4, 3, 4, 3)
        PanelNewPostgresDB.Name = "PanelNewPostgresDB"
        PanelNewPostgresDB.Size = New Size(388, 32)
        PanelNewPostgresDB.TabIndex = 26
        ' 
        ' txtNewPostgresDatabase
        ' 
        txtNewPostgresDatabase.Location = New Point(54, 2)
        txtNewPostgresDatabase.Margin = New Padding(4, 3, 4, 3)
        txtNewPostgresDatabase.Name = "txtNewPostgresDatabase"
        txtNewPostgresDatabase.Size = New Size(227, 23)
        txtNewPostgresDatabase.TabIndex = 0
        ' 
        ' btnNewPostgres
        ' 
        btnNewPostgres.Location = New Point(284, 2)
        btnNewPostgres.Margin = New Padding(4, 3, 4, 3)
        btnNewPostgres.Name = "btnNewPostgres"
        btnNewPostgres.Size = New Size(82, 24)
        btnNewPostgres.TabIndex = 1
        btnNewPostgres.Text = "Erstellen"
        btnNewPostgres.UseVisualStyleBackColor = True
        ' 
        ' Label7
        ' 
        Label7.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        Label7.AutoSize = True
        Label7.Location = New Point(7, 152)
        Label7.Margin = New Padding(4, 0, 4, 0)
        Label7.Name = "Label7"
        Label7.Size = New Size(322, 15)
        Label7.TabIndex = 18
        Label7.Text = "2. Geben Sie Informationen zur Anmeldung beim Server ein:"
        ' 
        ' Panel6
        ' 
        Panel6.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        Panel6.Controls.Add(PanelPostgresAuth)
        Panel6.Controls.Add(lblPostgresAuth)
        Panel6.Location = New Point(10, 170)
        Panel6.Margin = New Padding(4, 3, 4, 3)
        Panel6.Name = "Panel6"
        Panel6.Size = New Size(413, 127)
        Panel6.TabIndex = 25
        ' 
        ' PanelPostgresAuth
        ' 
        PanelPostgresAuth.Controls.Add(Label8)
        PanelPostgresAuth.Controls.Add(Label9)
        PanelPostgresAuth.Controls.Add(txtPostgresUserName)
        PanelPostgresAuth.Controls.Add(txtPostgresPWD)
        PanelPostgresAuth.Location = New Point(27, 29)
        PanelPostgresAuth.Margin = New Padding(4, 3, 4, 3)
        PanelPostgresAuth.Name = "PanelPostgresAuth"
        PanelPostgresAuth.Size = New Size(358, 81)
        PanelPostgresAuth.TabIndex = 4
        ' 
        ' Label8
        ' 
        Label8.AutoSize = True
        Label8.Location = New Point(19, 45)
        Label8.Margin = New Padding(4, 0, 4, 0)
        Label8.Name = "Label8"
        Label8.Size = New Size(61, 15)
        Label8.TabIndex = 3
        Label8.Text = "Kennwort:"
        ' 
        ' Label9
        ' 
        Label9.AutoSize = True
        Label9.Location = New Point(19, 15)
        Label9.Margin = New Padding(4, 0, 4, 0)
        Label9.Name = "Label9"
        Label9.Size = New Size(86, 15)
        Label9.TabIndex = 3
        Label9.Text = "Benutzername:"
        ' 
        ' txtPostgresUserName
        ' 
        txtPostgresUserName.Location = New Point(117, 12)
        txtPostgresUserName.Margin = New Padding(4, 3, 4, 3)
        txtPostgresUserName.Name = "txtPostgresUserName"
        txtPostgresUserName.Size = New Size(217, 23)
        txtPostgresUserName.TabIndex = 0
        ' 
        ' txtPostgresPWD
        ' 
        txtPostgresPWD.Location = New Point(117, 42)
        txtPostgresPWD.Margin = New Padding(4, 3, 4, 3)
        txtPostgresPWD.Name = "txtPostgresPWD"
        txtPostgresPWD.Size = New Size(217, 23)
        txtPostgresPWD.TabIndex = 1
        txtPostgresPWD.UseSystemPasswordChar = True
        ' 
        ' lblPostgresAuth
        ' 
        lblPostgresAuth.AutoSize = True
        lblPostgresAuth.Location = New Point(23, 10)
        lblPostgresAuth.Margin = New Padding(4, 0, 4, 0)
        lblPostgresAuth.Name = "lblPostgresAuth"
        lblPostgresAuth.Size = New Size(300, 15)
        lblPostgresAuth.TabIndex = 2
        lblPostgresAuth.Text = "Spe&zifischen Benutzernamen und Kennwort verwenden:"
        ' 
        ' Label10
        ' 
        Label10.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        Label10.AutoSize = True
        Label10.Location = New Point(7, 316)
        Label10.Margin = New Padding(4, 0, 4, 0)
        Label10.Name = "Label10"
        Label10.Size = New Size(262, 15)
        Label10.TabIndex = 21
        Label10.Text = "3. Wählen Sie die Datenbank auf dem Server aus:"
        ' 
        ' txtPostgresServer
        ' 
        txtPostgresServer.Location = New Point(37, 67)
        txtPostgresServer.Margin = New Padding(4, 3, 4, 3)
        txtPostgresServer.Name = "txtPostgresServer"
        txtPostgresServer.Size = New Size(338, 23)
        txtPostgresServer.TabIndex = 19
        ' 
        ' TabWebPostgresql
        ' 
        TabWebPostgresql.Controls.Add(GroupBox2)
        TabWebPostgresql.Controls.Add(Label11)
        TabWebPostgresql.Controls.Add(radNewWebDB)
        TabWebPostgresql.Controls.Add(radExistingWebDB)
        TabWebPostgresql.Controls.Add(PanelExistingWebDB)
        TabWebPostgresql.Controls.Add(Label12)
        TabWebPostgresql.Controls.Add(PanelNewWebDBD)
        TabWebPostgresql.Controls.Add(Label13)
        TabWebPostgresql.Controls.Add(Panel11)
        TabWebPostgresql.Controls.Add(Label16)
        TabWebPostgresql.Controls.Add(txtWebServer)
        TabWebPostgresql.Location = New Point(4, 24)
        TabWebPostgresql.Margin = New Padding(4, 3, 4, 3)
        TabWebPostgresql.Name = "TabWebPostgresql"
        TabWebPostgresql.Padding = New Padding(4, 3, 4, 3)
        TabWebPostgresql.Size = New Size(428, 629)
        TabWebPostgresql.TabIndex = 2
        TabWebPostgresql.Text = "Webdatenbank"
        TabWebPostgresql.UseVisualStyleBackColor = True
        ' 
        ' GroupBox2
        ' 
        GroupBox2.Controls.Add(Label19)
        GroupBox2.Controls.Add(txtWebPostgresConnectTimeout)
        GroupBox2.Location = New Point(38, 97)
        GroupBox2.Margin = New Padding(4, 3, 4, 3)
        GroupBox2.Name = "GroupBox2"
        GroupBox2.Padding = New Padding(4, 3, 4, 3)
        GroupBox2.Size = New Size(352, 50)
        GroupBox2.TabIndex = 29
        GroupBox2.TabStop = False
        GroupBox2.Text = "Verbindungs-Einstellungen"
        ' 
        ' Label19
        ' 
        Label19.AutoSize = True
        Label19.Location = New Point(12, 25)
        Label19.Margin = New Padding(4, 0, 4, 0)
        Label19.Name = "Label19"
        Label19.Size = New Size(100, 15)
        Label19.TabIndex = 28
        Label19.Text = "Connect Timeout"
        ' 
        ' txtWebPostgresConnectTimeout
        ' 
        txtWebPostgresConnectTimeout.Location = New Point(118, 22)
        txtWebPostgresConnectTimeout.Margin = New Padding(4, 3, 4, 3)
        txtWebPostgresConnectTimeout.Name = "txtWebPostgresConnectTimeout"
        txtWebPostgresConnectTimeout.Size = New Size(229, 23)
        txtWebPostgresConnectTimeout.TabIndex = 27
        ' 
        ' Label11
        ' 
        Label11.AutoSize = True
        Label11.Location = New Point(7, 15)
        Label11.Margin = New Padding(4, 0, 4, 0)
        Label11.Name = "Label11"
        Label11.Size = New Size(422, 15)
        Label11.TabIndex = 15
        Label11.Text = "Geben Sie folgende Angaben an, um zum Web Postgresql-Server zu verbinden:"
        ' 
        ' radNewWebDB
        ' 
        radNewWebDB.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        radNewWebDB.AutoSize = True
        radNewWebDB.Enabled = False
        radNewWebDB.Location = New Point(37, 431)
        radNewWebDB.Margin = New Padding(4, 3, 4, 3)
        radNewWebDB.Name = "radNewWebDB"
        radNewWebDB.Size = New Size(183, 19)
        radNewWebDB.TabIndex = 24
        radNewWebDB.Text = "Eine &neue Datenbank erstellen"
        radNewWebDB.UseVisualStyleBackColor = True
        ' 
        ' radExistingWebDB
        ' 
        radExistingWebDB.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        radExistingWebDB.AutoSize = True
        radExistingWebDB.Checked = True
        radExistingWebDB.Location = New Point(37, 333)
        radExistingWebDB.Margin = New Padding(4, 3, 4, 3)
        radExistingWebDB.Name = "radExistingWebDB"
        radExistingWebDB.Size = New Size(232, 19)
        radExistingWebDB.TabIndex = 23
        radExistingWebDB.TabStop = True
        radExistingWebDB.Text = "Eine &bestehende Datenbank verwenden"
        radExistingWebDB.UseVisualStyleBackColor = True
        ' 
        ' PanelExistingWebDB
        ' 
        PanelExistingWebDB.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        PanelExistingWebDB.Controls.Add(btnKillWeb)
        PanelExistingWebDB.Controls.Add(Panel9)
        PanelExistingWebDB.Controls.Add(txtSearchWebDatabase)
        PanelExistingWebDB.Controls.Add(cboWebDatabase)
        PanelExistingWebDB.Controls.Add(btnTestWeb)
        PanelExistingWebDB.Location = New Point(13, 355)
        PanelExistingWebDB.Margin = New Padding(4, 3, 4, 3)
        PanelExistingWebDB.Name = "PanelExistingWebDB"
        PanelExistingWebDB.Size = New Size(388, 69)
        PanelExistingWebDB.TabIndex = 16
        ' 
        ' btnKillWeb
        ' 
        btnKillWeb.AutoSize = True
        btnKillWeb.Enabled = False
        btnKillWeb.Location = New Point(320, 32)
        btnKillWeb.Margin = New Padding(4, 3, 4, 3)
        btnKillWeb.Name = "btnKillWeb"
        btnKillWeb.Size = New Size(46, 29)
        btnKillWeb.TabIndex = 13
        btnKillWeb.Text = "Kill"
        btnKillWeb.UseVisualStyleBackColor = True
        btnKillWeb.Visible = False
        ' 
        ' Panel9
        ' 
        Panel9.BackColor = Color.Transparent
        Panel9.Location = New Point(289, 38)
        Panel9.Margin = New Padding(4, 3, 4, 3)
        Panel9.Name = "Panel9"
        Panel9.Size = New Size(19, 18)
        Panel9.TabIndex = 12
        ' 
        ' txtSearchWebDatabase
        ' 
        txtSearchWebDatabase.Location = New Point(54, 36)
        txtSearchWebDatabase.Margin = New Padding(4, 3, 4, 3)
        txtSearchWebDatabase.Name = "txtSearchWebDatabase"
        txtSearchWebDatabase.Size = New Size(227, 23)
        txtSearchWebDatabase.TabIndex = 0
        ' 
        ' cboWebDatabase
        ' 
        cboWebDatabase.DropDownStyle = ComboBoxStyle.DropDownList
        cboWebDatabase.FormattingEnabled = True
        cboWebDatabase.Location = New Point(54, 5)
        cboWebDatabase.Margin = New Padding(4, 3, 4, 3)
        cboWebDatabase.Name = "cboWebDatabase"
        cboWebDatabase.Size = New Size(227, 23)
        cboWebDatabase.TabIndex = 1
        ' 
        ' btnTestWeb
        ' 
        btnTestWeb.Location = New Point(284, 3)
        btnTestWeb.Margin = New Padding(4, 3, 4, 3)
        btnTestWeb.Name = "btnTestWeb"
        btnTestWeb.Size = New Size(82, 25)
        btnTestWeb.TabIndex = 2
        btnTestWeb.Text = "Testen"
        btnTestWeb.UseVisualStyleBackColor = True
        ' 
        ' Label12
        ' 
        Label12.AutoSize = True
        Label12.Location = New Point(7, 45)
        Label12.Margin = New Padding(4, 0, 4, 0)
        Label12.Name = "Label12"
        Label12.Size = New Size(197, 15)
        Label12.TabIndex = 17
        Label12.Text = "1. Geben Sie einen Servernamen ein:"
        ' 
        ' PanelNewWebDBD
        ' 
        PanelNewWebDBD.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        PanelNewWebDBD.Controls.Add(txtNewWebDatabase)
        PanelNewWebDBD.Controls.Add(btnNewWeb)
        PanelNewWebDBD.Enabled = False
        PanelNewWebDBD.Location = New Point(13, 457)
        PanelNewWebDBD.Margin = New Padding(4, 3, 4, 3)
        PanelNewWebDBD.Name = "PanelNewWebDBD"
        PanelNewWebDBD.Size = New Size(388, 32)
        PanelNewWebDBD.TabIndex = 26
        ' 
        ' txtNewWebDatabase
        ' 
        txtNewWebDatabase.Enabled = False
        txtNewWebDatabase.Location = New Point(54, 2)
        txtNewWebDatabase.Margin = New Padding(4, 3, 4, 3)
        txtNewWebDatabase.Name = "txtNewWebDatabase"
        txtNewWebDatabase.Size = New Size(227, 23)
        txtNewWebDatabase.TabIndex = 0
        ' 
        ' btnNewWeb
        ' 
        btnNewWeb.Enabled = False
        btnNewWeb.Location = New Point(284, 2)
        btnNewWeb.Margin = New Padding(4, 3, 4, 3)
        btnNewWeb.Name = "btnNewWeb"
        btnNewWeb.Size = New Size(82, 24)
        btnNewWeb.TabIndex = 1
        btnNewWeb.Text = "Erstellen"
        btnNewWeb.UseVisualStyleBackColor = True
        ' 
        ' Label13
        ' 
        Label13.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        Label13.AutoSize = True
        Label13.Location = New Point(7, 150)
        Label13.Margin = New Padding(4, 0, 4, 0)
        Label13.Name = "Label13"
        Label13.Size = New Size(322, 15)
        Label13.TabIndex = 18
        Label13.Text = "2. Geben Sie Informationen zur Anmeldung beim Server ein:"
        ' 
        ' Panel11
        ' 
        Panel11.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        Panel11.Controls.Add(PanelWebAuth)
        Panel11.Controls.Add(lblWebAuth)
        Panel11.Location = New Point(10, 167)
        Panel11.Margin = New Padding(4, 3, 4, 3)
        Panel11.Name = "Panel11"
        Panel11.Size = New Size(402, 134)
        Panel11.TabIndex = 25
        ' 
        ' PanelWebAuth
        ' 
        PanelWebAuth.Controls.Add(Label14)
        PanelWebAuth.Controls.Add(Label15)
        PanelWebAuth.Controls.Add(txtWebUserName)
        PanelWebAuth.Controls.Add(txtWebPWD)
        PanelWebAuth.Enabled = False
        PanelWebAuth.Location = New Point(27, 29)
        PanelWebAuth.Margin = New Padding(4, 3, 4, 3)
        PanelWebAuth.Name = "PanelWebAuth"
        PanelWebAuth.Size = New Size(358, 76)
        PanelWebAuth.TabIndex = 4
        ' 
        ' Label14
        ' 
        Label14.AutoSize = True
        Label14.Location = New Point(19, 45)
        Label14.Margin = New Padding(4, 0, 4, 0)
        Label14.Name = "Label14"
        Label14.Size = New Size(61, 15)
        Label14.TabIndex = 3
        Label14.Text = "Kennwort:"
        ' 
        ' Label15
        ' 
        Label15.AutoSize = True
        Label15.Location = New Point(19, 15)
        Label15.Margin = New Padding(4, 0, 4, 0)
        Label15.Name = "Label15"
        Label15.Size = New Size(86, 15)
        Label15.TabIndex = 3
        Label15.Text = "Benutzername:"
        ' 
        ' txtWebUserName
        ' 
        txtWebUserName.Location = New Point(117, 12)
        txtWebUserName.Margin = New Padding(4, 3, 4, 3)
        txtWebUserName.Name = "txtWebUserName"
        txtWebUserName.Size = New Size(217, 23)
        txtWebUserName.TabIndex = 0
        ' 
        ' txtWebPWD
        ' 
        txtWebPWD.Location = New Point(117, 42)
        txtWebPWD.Margin = New Padding(4, 3, 4, 3)
        txtWebPWD.Name = "txtWebPWD"
        txtWebPWD.Size = New Size(217, 23)
        txtWebPWD.TabIndex = 1
        txtWebPWD.UseSystemPasswordChar = True
        ' 
        ' lblWebAuth
        ' 
        lblWebAuth.AutoSize = True
        lblWebAuth.Location = New Point(23, 12)
        lblWebAuth.Margin = New Padding(4, 0, 4, 0)
        lblWebAuth.Name = "lblWebAuth"
        lblWebAuth.Size = New Size(300, 15)
        lblWebAuth.TabIndex = 2
        lblWebAuth.Text = "Spe&zifischen Benutzernamen und Kennwort verwenden:"
        ' 
        ' Label16
        ' 
        Label16.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        Label16.AutoSize = True
        Label16.Location = New Point(7, 314)
        Label16.Margin = New Padding(4, 0, 4, 0)
        Label16.Name = "Label16"
        Label16.Size = New Size(262, 15)
        Label16.TabIndex = 21
        Label16.Text = "3. Wählen Sie die Datenbank auf dem Server aus:"
        ' 
        ' txtWebServer
        ' 
        txtWebServer.Location = New Point(37, 67)
        txtWebServer.Margin = New Padding(4, 3, 4, 3)
        txtWebServer.Name = "txtWebServer"
        txtWebServer.Size = New Size(338, 23)
        txtWebServer.TabIndex = 19
        ' 
        ' TabWebMimevelLiveRemoteDb
        ' 
        TabWebMimevelLiveRemoteDb.Controls.Add(Label25)
        TabWebMimevelLiveRemoteDb.Controls.Add(btnMimevelLiveConnectionTest)
        TabWebMimevelLiveRemoteDb.Controls.Add(Label24)
        TabWebMimevelLiveRemoteDb.Controls.Add(Label23)
        TabWebMimevelLiveRemoteDb.Controls.Add(txtMimevelLiveRemoteDbUrl)
        TabWebMimevelLiveRemoteDb.Controls.Add(Panel3)
        TabWebMimevelLiveRemoteDb.Location = New Point(4, 24)
        TabWebMimevelLiveRemoteDb.Margin = New Padding(4, 3, 4, 3)
        TabWebMimevelLiveRemoteDb.Name = "TabWebMimevelLiveRemoteDb"
        TabWebMimevelLiveRemoteDb.Padding = New Padding(4, 3, 4, 3)
        TabWebMimevelLiveRemoteDb.Size = New Size(428, 629)
        TabWebMimevelLiveRemoteDb.TabIndex = 3
        TabWebMimevelLiveRemoteDb.Text = "mimevel.Live Remote"
        TabWebMimevelLiveRemoteDb.UseVisualStyleBackColor = True
        ' 
        ' Label25
        ' 
        Label25.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        Label25.AutoSize = True
        Label25.Location = New Point(10, 129)
        Label25.Margin = New Padding(4, 0, 4, 0)
        Label25.Name = "Label25"
        Label25.Size = New Size(115, 15)
        Label25.TabIndex = 31
        Label25.Text = "3. Verbindung testen"
        ' 
        ' btnMimevelLiveConnectionTest
        ' 
        btnMimevelLiveConnectionTest.Location = New Point(43, 147)
        btnMimevelLiveConnectionTest.Margin = New Padding(4, 3, 4, 3)
        btnMimevelLiveConnectionTest.Name = "btnMimevelLiveConnectionTest"
        btnMimevelLiveConnectionTest.Size = New Size(82, 25)
        btnMimevelLiveConnectionTest.TabIndex = 30
        btnMimevelLiveConnectionTest.Text = "Testen"
        btnMimevelLiveConnectionTest.UseVisualStyleBackColor = True
        ' 
        ' Label24
        ' 
        Label24.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        Label24.AutoSize = True
        Label24.Location = New Point(10, 64)
        Label24.Margin = New Padding(4, 0, 4, 0)
        Label24.Name = "Label24"
        Label24.Size = New Size(376, 15)
        Label24.TabIndex = 29
        Label24.Text = "2. Geben Sie einen ApiKey eines Benutzers mit RightAdmin Privileg ein"
        ' 
        ' Label23
        ' 
        Label23.AutoSize = True
        Label23.Location = New Point(10, 16)
        Label23.Margin = New Padding(4, 0, 4, 0)
        Label23.Name = "Label23"
        Label23.Size = New Size(173, 15)
        Label23.TabIndex = 27
        Label23.Text = "1. Geben Sie die Server-URL ein:"
        ' 
        ' txtMimevelLiveRemoteDbUrl
        ' 
        txtMimevelLiveRemoteDbUrl.Location = New Point(40, 38)
        txtMimevelLiveRemoteDbUrl.Margin = New Padding(4, 3, 4, 3)
        txtMimevelLiveRemoteDbUrl.Name = "txtMimevelLiveRemoteDbUrl"
        txtMimevelLiveRemoteDbUrl.Size = New Size(338, 23)
        txtMimevelLiveRemoteDbUrl.TabIndex = 28
        ' 
        ' Panel3
        ' 
        Panel3.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        Panel3.Controls.Add(Label21)
        Panel3.Controls.Add(txtMimevelLiveApiKey)
        Panel3.Controls.Add(Label22)
        Panel3.Location = New Point(14, 83)
        Panel3.Margin = New Padding(4, 3, 4, 3)
        Panel3.Name = "Panel3"
        Panel3.Size = New Size(413, 39)
        Panel3.TabIndex = 26
        ' 
        ' Label21
        ' 
        Label21.AutoSize = True
        Label21.Location = New Point(29, 7)
        Label21.Margin = New Padding(4, 0, 4, 0)
        Label21.Name = "Label21"
        Label21.Size = New Size(52, 15)
        Label21.TabIndex = 3
        Label21.Text = "Api-Key:"
        ' 
        ' txtMimevelLiveApiKey
        ' 
        txtMimevelLiveApiKey.Location = New Point(127, 3)
        txtMimevelLiveApiKey.Margin = New Padding(4, 3, 4, 3)
        txtMimevelLiveApiKey.Name = "txtMimevelLiveApiKey"
        txtMimevelLiveApiKey.Size = New Size(217, 23)
        txtMimevelLiveApiKey.TabIndex = 0
        ' 
        ' Label22
        ' 
        Label22.AutoSize = True
        Label22.Location = New Point(23, 10)
        Label22.Margin = New Padding(4, 0, 4, 0)
        Label22.Name = "Label22"
        Label22.Size = New Size(0, 15)
        Label22.TabIndex = 2
        ' 
        ' btnCancel
        ' 
        btnCancel.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        btnCancel.DialogResult = DialogResult.Cancel
        btnCancel.Location = New Point(184, 663)
        btnCancel.Margin = New Padding(4, 3, 4, 3)
        btnCancel.Name = "btnCancel"
        btnCancel.Size = New Size(120, 30)
        btnCancel.TabIndex = 24
        btnCancel.Text = "Abbrechen"
        btnCancel.UseVisualStyleBackColor = True
        ' 
        ' btnOK
        ' 
        btnOK.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        btnOK.DialogResult = DialogResult.OK
        btnOK.Enabled = False
        btnOK.Location = New Point(312, 663)
        btnOK.Margin = New Padding(4, 3, 4, 3)
        btnOK.Name = "btnOK"
        btnOK.Size = New Size(120, 30)
        btnOK.TabIndex = 23
        btnOK.Text = "OK"
        btnOK.UseVisualStyleBackColor = True
        ' 
        ' frmUDL
        ' 
        AutoScaleDimensions = New SizeF(6F, 13F)
        AutoScaleMode = AutoScaleMode.Font
        BackColor = SystemColors.Window
        ClientSize = New Size(436, 705)
        Controls.Add(btnCancel)
        Controls.Add(btnOK)
        Controls.Add(TabControlConnections)
        FormBorderStyle = FormBorderStyle.FixedDialog
        Icon = CType(resources.GetObject("$this.Icon"), Icon)
        Margin = New Padding(7)
        Name = "frmUDL"
        StartPosition = FormStartPosition.CenterScreen
        Text = "Datenverknüpfungseigenschaften"
        TopMost = True
        TabControlConnections.ResumeLayout(False)
        TabSQLServer.ResumeLayout(False)
        TabSQLServer.PerformLayout()
        frmSQLServerConnectionDetails.ResumeLayout(False)
        frmSQLServerConnectionDetails.PerformLayout()
        PanelExistingSQLServerDB.ResumeLayout(False)
        PanelExistingSQLServerDB.PerformLayout()
        PanelNewSQLDB.ResumeLayout(False)
        PanelNewSQLDB.PerformLayout()
        Panel2.ResumeLayout(False)
        Panel2.PerformLayout()
        PanelSQLServerAuth.ResumeLayout(False)
        PanelSQLServerAuth.PerformLayout()
        grpAzureTenant.ResumeLayout(False)
        grpAzureTenant.PerformLayout()
        TabPostgresql.ResumeLayout(False)
        TabPostgresql.PerformLayout()
        GroupBox1.ResumeLayout(False)
        GroupBox1.PerformLayout()
        PanelExistingPostgresDB.ResumeLayout(False)
        PanelExistingPostgresDB.PerformLayout()
        PanelNewPostgresDB.ResumeLayout(False)
        PanelNewPostgresDB.PerformLayout()
        Panel6.ResumeLayout(False)
        Panel6.PerformLayout()
        PanelPostgresAuth.ResumeLayout(False)
        PanelPostgresAuth.PerformLayout()
        TabWebPostgresql.ResumeLayout(False)
        TabWebPostgresql.PerformLayout()
        GroupBox2.ResumeLayout(False)
        GroupBox2.PerformLayout()
        PanelExistingWebDB.ResumeLayout(False)
        PanelExistingWebDB.PerformLayout()
        PanelNewWebDBD.ResumeLayout(False)
        PanelNewWebDBD.PerformLayout()
        Panel11.ResumeLayout(False)
        Panel11.PerformLayout()
        PanelWebAuth.ResumeLayout(False)
        PanelWebAuth.PerformLayout()
        TabWebMimevelLiveRemoteDb.ResumeLayout(False)
        TabWebMimevelLiveRemoteDb.PerformLayout()
        Panel3.ResumeLayout(False)
        Panel3.PerformLayout()
        ResumeLayout(False)
    End Sub

End Class
