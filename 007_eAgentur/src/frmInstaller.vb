' Brings the files of a dependency list up to date at one location: on showing, CompareVersions
' marks each file that needs a download, and the list view shows every file with its state. The
' install pass downloads each marked file as a zip into a temporary file and writes its entries
' into the target folder, updating progress and state file by file. Failures are logged and kept
' as the file's state, and the loop goes on with the next file. With AutoStart, the pass starts on
' showing and the dialog closes with OK once no file needs a download.
Imports System.IO

''' <summary>
''' Lädt die benötigten Dateien (mdFileDependencies), die am Ort FileLocation fehlen oder zu alt sind,
''' vom Update-Server (mdEService.DownloadUpdateFile, je Datei ein Zip "Name#Version#.zip") und
''' entpackt sie dorthin: in den Update-Ordner oder in den Pfad der Installation. Mit AutoStart
''' beginnt das Laden beim Öffnen und der Dialog schließt danach.
''' </summary>
Public Class frmInstaller

    Private ReadOnly mlstFiles As List(Of mdFileDependencies.tFile)

    Public Property AutoStart As Boolean
    ''' <summary>
    ''' Decides both where versions are compared and where files are written; the update folder
    ''' unless set before showing.
    ''' </summary>
    Public Property FileLocation As mdFileDependencies.enLocation = mdFileDependencies.enLocation.enUpdateDir

    Public Sub New()
        ' The default list comes from FileDependencies(True).
        Me.New(mdFileDependencies.FileDependencies(True))
    End Sub

    Public Sub New(lstFiles As List(Of mdFileDependencies.tFile))
        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()
        mlstFiles = lstFiles
    End Sub

    Private Sub frmInstaller_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        mdLocalizer.TranslateControl(Me)
        ' Versions are compared before the list is shown, since that sets NeedDownload and the
        ' shown state.
        mdFileDependencies.CompareVersions(FileLocation, mlstFiles)
        ShowFiles()
        If AutoStart Then btnInstall.PerformClick()
    End Sub

    Private Sub ShowFiles()
        lvFiles.Items.Clear()
        For Each oFile In mlstFiles
            lvFiles.Items.Add(New ListViewItem({oFile.FileName, oFile.Version, If(oFile.NeedDownload, _T("Wird geladen"), oFile.Status)}))
        Next
    End Sub

    Private Sub btnInstall_Click(sender As Object, e As EventArgs) Handles btnInstall.Click
        btnInstall.Enabled = False
        ' Taken as a snapshot; a Maximum of at least 1 keeps the bar valid when nothing has to be
        ' loaded.
        Dim lstToLoad = mlstFiles.Where(Function(f) f.NeedDownload).ToList()
        progress.Maximum = Math.Max(1, lstToLoad.Count)
        For Each oFile In lstToLoad
            Try
                Dim strTargetDir As String = If(FileLocation = mdFileDependencies.enLocation.enUpdateDir,
                                                mdGlobals.Settings.DBProps.UpdatePath.FixedPathValue,
                                                Path.GetDirectoryName(oFile.GetTargetFileName()))
                Dim strZip As String = Path.GetTempFileName()
                mdEService.DownloadUpdateFile(oFile.GetDownloadFileName(), strZip)
                Directory.CreateDirectory(strTargetDir)
                ' Entries are written by file name only, so folders inside the zip are flattened
                ' and existing files are overwritten.
                For Each kvp In mdZipUnZip.GetZipContents(strZip)
                    File.WriteAllBytes(Path.Combine(strTargetDir, Path.GetFileName(kvp.Key)), kvp.Value)
                Next
                File.Delete(strZip)
                oFile.NeedDownload = False
                oFile.Status = _T("Geladen")
            Catch ex As Exception
                oFile.Status = ex.Message
                mdLogger.LogException("frmInstaller", ex)
            End Try
            progress.Value = Math.Min(progress.Maximum, progress.Value + 1)
            ShowFiles()
            ' DoEvents repaints the list and bar between downloads.
            Application.DoEvents()
        Next
        ' Closes only when every file is loaded; otherwise the dialog stays open with the error
        ' states.
        If AutoStart AndAlso mlstFiles.All(Function(f) Not f.NeedDownload) Then
            DialogResult = DialogResult.OK
            Close()
        End If
        btnInstall.Enabled = True
    End Sub

End Class
