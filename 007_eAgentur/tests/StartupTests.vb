' Tests for program start, which use the data block that TestDatabase.Open builds. The first test
' opens the main window without a message loop and checks what it contains. The second test writes
' the address of a local licence server into the settings file and checks that the product-start
' licence check is refused. Control searches go through AllControls, and the server's readiness is
' polled through CanConnect.
Imports System.Diagnostics
Imports System.Net.Sockets
Imports System.Windows.Forms
Imports System.Xml

Public Class StartupTests
    ''' <summary>
    ''' TestDatabase.Open returns the block it cached on the first call, so every test instance
    ''' shares one database and one session.
    ''' </summary>
    Private ReadOnly moDataBlock As clDataBlock = TestDatabase.Open()

    ''' <summary>The main window as cleAgentur.LoadMainForm builds it, shown without its message loop.</summary>
    <Fact>
    Public Sub MainWindowOpensWithToolbarsTreeAndStatusBar()
        Dim frm = frmMain.GetInstance(moDataBlock)
        Try
            frm.Show()
            ' With no message loop running, DoEvents runs the pending load and layout messages so
            ' the controls exist before they are inspected.
            Application.DoEvents()
            Assert.True(frm.Visible)
            Assert.NotEmpty(AllControls(frm).OfType(Of ucToolStrip)().SelectMany(Function(t) t.Items.Cast(Of ToolStripItem)()))
            Assert.NotEmpty(AllControls(frm.DataExplorer).OfType(Of ucFilterTree)())
            ' Single fails unless exactly one status strip exists, and its first item must already
            ' carry text.
            Assert.NotEmpty(AllControls(frm).OfType(Of mimevelStatusStrip)().Single().Items(0).Text)
        Finally
            frm.Close()
            frm.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' The product-start check asks the licence server that the settings file names; the stand-in
    ''' (stubs/LicenseServer) refuses, so the program must not start.
    ''' </summary>
    <Fact>
    Public Sub ProductStartIsRefusedByTheLicenceServer()
        ' Port 0 makes the system pick a free port. The listener is stopped again so that the
        ' Python server can bind that same port.
        Dim oPort As New TcpListener(System.Net.IPAddress.Loopback, 0)
        oPort.Start()
        Dim nPort = CType(oPort.LocalEndpoint, System.Net.IPEndPoint).Port
        oPort.Stop()
        Dim strRoot = Path.GetDirectoryName(GetType(StartupTests).Assembly.Location)
        ' Walks up one folder at a time from the test assembly's folder until it finds the one
        ' that contains the stubs tree.
        Do Until File.Exists(Path.Combine(strRoot, "stubs", "LicenseServer", "LicenseServer.py"))
            strRoot = Path.GetDirectoryName(strRoot.TrimEnd(Path.DirectorySeparatorChar))
        Loop
        Using oServer = Process.Start(New ProcessStartInfo("python3", """" & Path.Combine(strRoot, "stubs", "LicenseServer", "LicenseServer.py") & """ " & nPort) With {.UseShellExecute = False})
            Try
                ' This is the same settings file that TestDatabase.Open created. The added
                ' LicenseServerUrl element only takes effect after Settings.Init reads the file
                ' again.
                Dim strSettings = Path.Combine(Path.GetTempPath(), TestDatabase.DatabaseName & ".settings.xml")
                Dim oXml As New XmlDocument
                oXml.Load(strSettings)
                oXml.DocumentElement.AppendChild(oXml.CreateElement("LicenseServerUrl")).InnerText = "http://127.0.0.1:" & nPort & "/"
                oXml.Save(strSettings)
                Settings.Init(strSettings)
                Dim dEnd = Now.AddSeconds(10)
                ' Polls every 100 ms, for at most 10 seconds, until the started server accepts a
                ' connection.
                Do Until Now > dEnd OrElse CanConnect(nPort)
                    Threading.Thread.Sleep(100)
                Loop

                Assert.Equal(mdLicense.enLicense.enLicExpired, mdLicense.LicenseCheck(mdLicense.GetLicenseTaskForProductStart(), False))
                Assert.False(mdLicense.ActivationExists())
            Finally
                oServer.Kill()
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Returns True only when a TCP connection is accepted. A refused connection raises
    ''' SocketException and gives False.
    ''' </summary>
    Private Shared Function CanConnect(nPort As Integer) As Boolean
        Try
            Using oClient As New TcpClient("127.0.0.1", nPort)
                Return True
            End Using
        Catch ex As SocketException
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Yields every descendant depth-first, each parent before its own children, so controls nested
    ''' in panels and strips are found too.
    ''' </summary>
    Private Shared Iterator Function AllControls(oParent As Control) As IEnumerable(Of Control)
        For Each oChild As Control In oParent.Controls
            Yield oChild
            For Each oGrandChild In AllControls(oChild)
                Yield oGrandChild
            Next
        Next
    End Function
End Class
