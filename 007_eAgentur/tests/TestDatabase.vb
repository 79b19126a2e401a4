''' <summary>
''' Opens the data engine, data block and session on PostgreSQL (127.0.0.1, user eagentur) the way
''' clSystemBoot.Boot does after the licence check. The database is created new for each test run.
''' </summary>
Public Module TestDatabase
    ' EAGENTUR_TEST_DB names another database, so that two runs side by side don't share one.
    Public ReadOnly DatabaseName As String = If(Environment.GetEnvironmentVariable("EAGENTUR_TEST_DB"), "eagentur_test")
    Public Const ServerDSN As String = "Host=127.0.0.1;Port=5432;Username=eagentur;Password=eagentur"

    Private moDataBlock As clDataBlock
    Private ReadOnly moLock As New Object

    Public Function Open() As clDataBlock
        SyncLock moLock
            If moDataBlock IsNot Nothing Then Return moDataBlock
            ' The globals that Sub Main sets before Boot.
            Software = garveLin.mdFieldmap.enSoftware.enIxbeRen
            ExeName = "eAgentur"
            SoftwareName = "ixbeRen"
            VersionSettingName = "FE_Version_NET"
            StartupProgress = New clProgressCallback(1)
            CommandLine = New clCommandLineArgs({"eAgentur.exe"})
            ConsoleOnly = True
            clSystemBoot.InitHostServices()

            Dim strSettings = Path.Combine(Path.GetTempPath(), DatabaseName & ".settings.xml")
            File.Delete(strSettings)
            Settings.Init(strSettings)
            ' Files that the jobs write (exports, archive) go to a folder of this run.
            Dim strData = Path.Combine(Path.GetTempPath(), DatabaseName & ".data")
            If Directory.Exists(strData) Then Directory.Delete(strData, True)
            Settings.DataPath = strData & Path.DirectorySeparatorChar
            Settings.DBType = clDataEngine.enDBType.SQL_Postgres
            Using oServer As New clExecLayer(ServerDSN & ";Database=postgres", "Tests", 60, False)
                Dim oFunctions = oServer.GetDBFunctions()
                If oFunctions.ExistsDatabase(DatabaseName) Then oFunctions.DeleteDatabase(DatabaseName)
                oFunctions.CreateDatabase(DatabaseName)
            End Using
            Settings.PostgresDSN = ServerDSN & ";Database=" & DatabaseName

            Dim oDataBlock = clSystemBoot.OpenDatabase(True)
            clNewDatabase.SaveOwnerAndAllDefaults(StartupProgress, oDataBlock, Settings.UID)
            Settings.LoadDBSettings()
            clSystemBoot.OpenSession(oDataBlock)
            moDataBlock = oDataBlock
            Return moDataBlock
        End SyncLock
    End Function
End Module
