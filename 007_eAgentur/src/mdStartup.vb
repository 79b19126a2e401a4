''' <summary>
''' Main sets up Windows Forms, fills shared startup values naming this program, writes a boot trace
''' entry, loads WPF hosting ahead of time outside Mono, then hands control to cleAgentur.Boot.
''' cleAgentur supplies the splash and main window to that boot sequence, and raises the main window
''' once it is shown.
''' </summary>
Module mdStartup

  <STAThread>
  Public Sub Main()
    clSystemBoot.InitDpiAwareness()
    ' Visual styles and the text rendering default must be set before the first window is created.
    Application.EnableVisualStyles()
    Application.SetCompatibleTextRenderingDefault(False)

    Application.SetUnhandledExceptionMode(UnhandledExceptionMode.CatchException)

    Software = mdFieldmap.enSoftware.enIxbeRen
    ExeName = "eAgentur"
    ExecutableName = "eAgenturNET"
    SoftwareName = "ixbeRen"
    VersionSettingName = "FE_Version_NET"

    SoftwareIcon = mimevel.res.Instances.Icon("eAgentur")

    StartupProgress = New clProgressCallback(1)

    Trace("Start", "Booting " & ExeName & " Version " & mdAutoUpdate.GetMyVersion(True))

    ' We preload most of WPF here (not under Mono, which has no WPF)
    If Type.GetType("Mono.Runtime") Is Nothing Then PreloadWpf()

    Dim boot As New cleAgentur

    boot.Boot()
  End Sub

  Private Sub PreloadWpf()
    ' Creating and disposing one ElementHost control makes the WPF interop assemblies load at
    ' startup.
    Dim preload = New Integration.ElementHost
    preload.CreateControl()
    preload.Dispose()
  End Sub

  Public Class cleAgentur
    Inherits clSystemBoot


    Public Overrides Sub LoadMainForm(ByVal DataBlock As clDataBlock)
      Dim frmMainWnd = frmMain.GetInstance(DataBlock)
      MainForm = frmMainWnd

      Try
        ' The handler runs on every visibility change, but OnShowMainWnd runs only when the form
        ' is visible and has a window handle.
        AddHandler frmMainWnd.VisibleChanged, Sub ()
                                                  If frmMainWnd.IsHandleCreated AndAlso frmMainWnd.Visible Then
                                                    OnShowMainWnd(frmMainWnd)
                                                  End If
                                                End Sub
        frmMainWnd.ShowDialogWithPos()
      Catch ex As Exception
        ShowError(ex)
      End Try
    End Sub

    Public Overrides Function LoadSplash() As frmSplash
      Return New frmSplash(True)
    End Function

    Protected Overrides Sub OnShowMainWnd(frmMainWnd As frmMain)
      MyBase.OnShowMainWnd(frmMainWnd)
      frmMainWnd.Activate()
      frmMainWnd.BringToFront()
    End Sub
  End Class
End Module
