' Boots a data session on a newly created test database, stores one product, then runs the
' server's Serve loop on a background thread at a free loopback port so the tests can request
' pages over HTTP. The base address is set up once, so every test shares one server and one data
' set.
Imports System.Net

Public Class ServerTests
    ''' <summary>
    ''' Set by Start the first time the class is used; the address ends in a slash so request paths
    ''' can be appended directly.
    ''' </summary>
    Private Shared ReadOnly mstrBase As String = Start()

    ''' <summary>
    ''' Opens the data session as the server's start does after the licence check (on a new PostgreSQL
    ''' database, user eagentur), saves one product and serves the session on a free port of this machine.
    ''' </summary>
    Private Shared Function Start() As String
        Const strServer = "Host=127.0.0.1;Port=5432;Username=eagentur;Password=eagentur", strDatabase = "dalmeria_test"
        Software = mdFieldmap.enSoftware.enDalmeRia
        ExeName = "eAgentur"
        SoftwareName = "dalmeRia"
        VersionSettingName = "FE_Version_NET"
        StartupProgress = New clProgressCallback(1)
        CommandLine = New clCommandLineArgs({"dalmeRia.Server.exe"})
        ConsoleOnly = True
        clSystemBoot.InitHostServices()
        Settings.Init(IO.Path.Combine(IO.Path.GetTempPath(), "dalmeRia.tests.settings.xml"))
        Settings.DBType = clDataEngine.enDBType.SQL_Postgres
        DBLayer = New clDBLayerPostgres(False)
        ' Works through the maintenance database to drop and recreate the test database, so each
        ' run begins empty.
        Using oServer As New clExecLayer(strServer & ";Database=postgres", "Tests", 60, False)
            Dim oFunctions = oServer.GetDBFunctions()
            If oFunctions.ExistsDatabase(strDatabase) Then oFunctions.DeleteDatabase(strDatabase)
            oFunctions.CreateDatabase(strDatabase)
        End Using
        Settings.PostgresDSN = strServer & ";Database=" & strDatabase
        Dim oDataBlock = clSystemBoot.OpenDatabase(True)
        clNewDatabase.SaveOwnerAndAllDefaults(StartupProgress, oDataBlock, Settings.UID)
        Settings.LoadDBSettings()
        clSystemBoot.OpenSession(oDataBlock)
        Call New clProduct() With {.Owner = "TP", .Name = "Testprodukt"}.Save(oDataBlock)

        ' Port 0 lets the system pick a free port; it is read and released again so the
        ' HttpListener can bind it.
        Dim oFree As New Sockets.TcpListener(IPAddress.Loopback, 0)
        oFree.Start()
        Dim strBase = "http://127.0.0.1:" & CType(oFree.LocalEndpoint, IPEndPoint).Port & "/"
        oFree.Stop()
        Dim oListener As New HttpListener
        oListener.Prefixes.Add(strBase)
        oListener.Start()
        ' Serve blocks while the listener runs, so it gets a background thread that does not keep
        ' the test process alive.
        Call New Threading.Thread(Sub() mdServer.Serve(oDataBlock, oListener)) With {.IsBackground = True}.Start()
        Return strBase
    End Function

    <Fact>
    Public Sub ListPageAndItsRowsAreServed()
        Using oClient As New WebClient With {.Encoding = Text.Encoding.UTF8}
            Dim strPage = oClient.DownloadString(mstrBase & "List/Page/Table:21/?tag=list,21000")
            Assert.Contains("<ul id=""list"">", strPage)
            ' No "{{>" include marker may be left in the served page.
            Assert.DoesNotContain("{{>", strPage)
            Assert.Contains("""Key"": ""Testprodukt""", oClient.DownloadString(mstrBase & "List/Data/Table:21/?tag=list,21000"))
        End Using
    End Sub
End Class
