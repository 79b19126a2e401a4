Imports System.IO
Imports System.Runtime.InteropServices

''' <summary>
''' Start of the program: reads the command line and the settings file, connects to the database
''' (asking through frmUDL when no valid connection is stored), initialises the data engine, checks
''' the licence for the product start, creates user and session and opens the main window.
''' The program (cleAgentur) decides which splash and main window it shows.
''' </summary>
Public MustInherit Class clSystemBoot

    ''' <summary>Master key part of the licence token encryption (placeholder, like the other hidden values).</summary>
    Public Const gstrMK As String = "<MASTER_KEY>"

    Private Shared mbDataEngineInitialized As Boolean = False
    Public Shared Property ShuttingDown As Boolean = False
    Public Shared Property IsUDLValid As Boolean = False

    Protected Splash As frmSplash
    Protected DataBlock As clDataBlock

    Public Shared ReadOnly Property IsDataEngineInitialized As Boolean
        Get
            Return mbDataEngineInitialized
        End Get
    End Property

    Public Shared ReadOnly Property IsShuttingDown As Boolean
        Get
            Return ShuttingDown
        End Get
    End Property

    <DllImport("user32.dll")>
    Private Shared Function SetProcessDPIAware() As Boolean
    End Function

    ''' <summary>
    ''' The process declares itself DPI aware, so Windows does not stretch its windows. Other systems
    ''' have no such switch.
    ''' </summary>
    Public Shared Sub InitDpiAwareness()
        If Environment.OSVersion.Platform = PlatformID.Win32NT Then SetProcessDPIAware()
    End Sub

    Public MustOverride Sub LoadMainForm(ByVal DataBlock As clDataBlock)

    Public Overridable Function LoadSplash() As frmSplash
        Return New frmSplash(False)
    End Function

    Protected Overridable Sub OnShowMainWnd(frmMainWnd As frmMain)
        frmSplash.HideSplash()
        StartupProgress.Done()
    End Sub

    Public Sub Boot()
        CommandLine = New clCommandLineArgs(Environment.GetCommandLineArgs())
        ConsoleOnly = CommandLine.SwitchUsed(clCommandLineArgs.Switch_Script) OrElse
                      CommandLine.SwitchUsed(clCommandLineArgs.Switch_BatchJob) OrElse
                      CommandLine.SwitchUsed(clCommandLineArgs.Switch_BatchJobs)
        InteractiveMode = Not ConsoleOnly
        If CommandLine.SwitchUsed(clCommandLineArgs.Switch_Trace) Then
            ' /trace writes the trace into a file (/trace=path: that file)
            If IsNotEmpty(CommandLine.Switches(clCommandLineArgs.Switch_Trace)) Then TraceToFilePath = CommandLine.Switches(clCommandLineArgs.Switch_Trace)
            TraceToFile = True
        End If
        InitHostServices()
        ' A hidden window of the UI thread, for code on other threads that must run there.
        MainThreadSyncContext = New Form
        Dim hUIThreadWindow = MainThreadSyncContext.Handle
        gmSynchronizationContext = Threading.SynchronizationContext.Current

        If Not ConsoleOnly Then
            Splash = LoadSplash()
            Splash.Progress = StartupProgress
            Splash.Show()
            Application.DoEvents()
        End If

        Settings.Init(If(CommandLine.Switches.ContainsKey(clCommandLineArgs.Switch_Settings) AndAlso IsNotEmpty(CommandLine.Switches(clCommandLineArgs.Switch_Settings)),
                         CommandLine.Switches(clCommandLineArgs.Switch_Settings),
                         Path.Combine(CommandLine.ApplicationDir, ExeName & ".settings.xml")))
        DBLayer = CreateDBLayer(Settings.DBType)

        Dim bNewDatabase As Boolean = False
        Do While Not CanConnect(DBLayer.GetDSN())
            Dim res = frmUDL.GetUDL(Settings.DSN, Settings.PostgresDSN, Settings.WebDSN, Settings.MimevelLiveRemoteDbDSN, Splash, Settings.DBType)
            If res Is Nothing Then
                ExitApplication()
                Return
            End If
            Settings.DBType = res.DBType
            DBLayer = CreateDBLayer(res.DBType)
            Settings.DSN = res.SQLServerUDL
            Settings.PostgresDSN = res.SQLPostgresUDL
            Settings.WebDSN = res.SQLWebPostgresUDL
            If res.MimevelLiveRemoteDbUDL IsNot Nothing Then Settings.MimevelLiveRemoteDbDSN = res.MimevelLiveRemoteDbUDL
            If res.AzureTenantId IsNot Nothing Then Settings.AzureTenantID = res.AzureTenantId
            bNewDatabase = res.IsNewDatabase
        Loop
        IsUDLValid = True

        DataBlock = OpenDatabase(bNewDatabase OrElse CommandLine.SwitchUsed(clCommandLineArgs.Switch_TestDB))
        If DataBlock Is Nothing Then
            ShowError(_T("Die Datenbank konnte nicht initialisiert werden.", Nothing))
            ExitApplication()
            Return
        End If

        If bNewDatabase Then
            If Settings.SetupCreateDB Then
                clNewDatabase.SaveOwnerAndAllDefaults(StartupProgress, DataBlock, Settings.UID)
            Else
                frmSplash.HideSplash()
                Using oFrm As New garveLin.frmNewDatabase(DataBlock)
                    If oFrm.ShowInputBox() <> DialogResult.OK Then
                        ExitApplication()
                        Return
                    End If
                    oFrm.SaveOwnerAndDefaults()
                End Using
            End If
        End If

        Settings.LoadDBSettings()
        If Not IsMasterkeyValid(GetMasterKey()) Then PromptForMasterkey()
        InitLocalizations(DataBlock.GetDataEngine())

        ' Everything behind this point needs a valid licence for the product start.
        If mdLicense.LicenseCheck(GetLicenseTaskForProductStart(), Not ConsoleOnly) = mdLicense.enLicense.enLicExpired Then
            frmSplash.HideSplash()
            ShowError(_TF("Für {0} liegt keine gültige Lizenz vor. Das Programm wird beendet.", SoftwareName))
            ExitApplication()
            Return
        End If

        OpenSession(DataBlock)
        If CommandLine.SwitchUsed(clCommandLineArgs.Switch_Admin) AndAlso clRightsManagement.CheckAdminPWD() Then RightsManager.AddFullAccess()
        If Not RightsManager.CheckRight(clRightsManagement.Right_fnStartup) Then
            ShowError(_TF("Der Benutzer {0} darf {1} nicht starten.", User.UserID, SoftwareName))
            ExitApplication()
            Return
        End If

        If ConsoleOnly Then
            RunConsoleJobs(DataBlock)
            ExitApplication()
            Return
        End If

        LoadMainForm(DataBlock)
        Cleanup(DataBlock)
    End Sub

    ''' <summary>
    ''' Opens data engine and data block on the stored connection (Settings, DBLayer): prepares the
    ''' server, checks the schema and lets the engine create or check the tables (bCheckDB).
    ''' Nothing when the engine could not be initialised.
    ''' </summary>
    Public Shared Function OpenDatabase(bCheckDB As Boolean) As clDataBlock
        If DBLayer.SQLServer Then CType(DBLayer, clDBLayerSQLServer).PrepareAuthToken()
        If DBLayer.Postgres OrElse DBLayer.WebPostgres Then DBLayer.InstallPLJava()

        Dim oEngine As clDataEngine = DataEngineFactory(ExeName)
        If DBLayer.MimevelLiveRemoteDb Then CType(DBLayer, clDBLayerMimevelLiveRemoteDb).InitMimevelLiveDataBaseType(oEngine.ExecLayer)
        DBLayer.CheckDBSchema(oEngine)
        DBLayer.CheckKompatibilityLevel(oEngine.ExecLayer)

        ' Init rebuilds the global field and table maps; until it is through, settings and log entries
        ' must not be written through them (a reopen in a running session).
        Dim bSessionOpen = mbDataEngineInitialized
        mbDataEngineInitialized = False
        Try
            If Not oEngine.Init(bCheckDB, CommandLine.SwitchUsed(clCommandLineArgs.Switch_CheckFieldMap), StartupProgress) Then Return Nothing
        Finally
            mbDataEngineInitialized = bSessionOpen
        End Try
        Return New clDataBlock(oEngine, New clCache, ExeName)
    End Function

    ''' <summary>
    ''' After the licence check: the user of this machine, the default session with its rights, the
    ''' change events and the globals that the windows read.
    ''' </summary>
    Public Shared Sub OpenSession(oDataBlock As clDataBlock)
        DefaultSessionInfo = New clSessionInfo(oDataBlock, New clUserLocal(oDataBlock), True)
        InitDataEvents_Internal(oDataBlock)
        LookupList = New clLookupList(oDataBlock)
        UserInformation = New clUserInformation(oDataBlock)
        MimevelLiveClient = New clMimevelLiveClient(Settings.DBProps.MimevelLiveServerAddress.Value)
        PhoneNumberUtil = PhoneNumbers.PhoneNumberUtil.GetInstance()
        SoftwareVersion = mdAutoUpdate.GetMyVersion(False)
        SoftwareCoreVersion = mdAutoUpdate.GetMyCoreVersion()
        mbDataEngineInitialized = True
    End Sub

    ''' <summary>/script=Module.Proc runs one script, /batchjob=ID one batch job, /batchjobs all due jobs.</summary>
    Private Shared Sub RunConsoleJobs(oDataBlock As clDataBlock)
        Dim strResult As String = Nothing
        If CommandLine.SwitchUsed(clCommandLineArgs.Switch_Script) Then
            Dim arrScript = MakeText(CommandLine.Switches(clCommandLineArgs.Switch_Script)).Split("."c)
            strResult = MakeText(New clVBA(oDataBlock, "Boot").ExecuteScript(arrScript(0), arrScript.Last()))
        ElseIf CommandLine.SwitchUsed(clCommandLineArgs.Switch_BatchJob) Then
            strResult = New clBatchJob(oDataBlock, oDataBlock.GetRow(CommandLine.Switches(clCommandLineArgs.Switch_BatchJob), xtbl.BJ.Table.DefaultOwner, xtbl.BJ.Table.TableID, False, False)).Run()
        Else
            strResult = clBatchJob.WorkDueJobs(oDataBlock)
        End If
        If IsNotEmpty(strResult) Then Console.Error.WriteLine(strResult)
    End Sub

    Private Shared Function CreateDBLayer(eType As clDataEngine.enDBType) As clDBLayer
        Select Case eType
            Case clDataEngine.enDBType.SQL_Postgres, clDataEngine.enDBType.SQL_WebPostgres : Return New clDBLayerPostgres(False)
            Case clDataEngine.enDBType.SQL_MimevelLiveRemoteDb : Return New clDBLayerMimevelLiveRemoteDb
            Case Else : Return New clDBLayerSQLServer
        End Select
    End Function

    Private Shared Function CanConnect(strDSN As String) As Boolean
        If IsEmpty(strDSN) Then Return False
        Try
            Using oConn = DBLayer.NewConnection(strDSN)
                oConn.Open()
            End Using
            Return True
        Catch ex As Exception
            LogException("clSystemBoot.CanConnect", ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The services that the libraries (mimevel.common, mimevel.apiclient) ask their host for.
    ''' </summary>
    Public Shared Sub InitHostServices()
        Dim oServices As New clHostServices
        mimevel.common.Globals.Init(oServices)
        mimevel.apiclient.Services.InitSite(oServices)
        ' The program runs: forms and controls take the data blocks they are given.
        frmManagedForm.InDesignMode = False : ucManagedControl.InDesignMode = False
    End Sub

    ''' <summary>Releases what Boot opened; also called with Nothing by ExitApplication.</summary>
    Public Shared Sub Cleanup(oDataBlock As clDataBlock)
        ShuttingDown = True
        frmSplash.HideSplash()
        If oDataBlock IsNot Nothing Then
            oDataBlock.GetDataEngine()?.Dispose()
            oDataBlock.Dispose()
        End If
    End Sub
End Class
