' Implements self-update of the running executable in two phases. AutoUpdate picks a package flow
' when a zip package for this executable sits in the updates path, and a classic flow that copies
' a newer executable otherwise. In both flows the normal instance decides whether an update is
' needed, prepares files and hands over to another process, either a ".upd.exe" copy or an
' extracted helper, and then exits. The ".upd.exe" instance, recognised by IsNormalVersion,
' applies deferred renames, updates dependent files, records the frontend version and copies
' itself back over the main executable before restarting it. Deferred renames are collected in the
' module-level dictionary and handed to the second phase through a ".onupdate" file. Retrying file
' helpers, version and OS checks, and pre-update database probes support these flows.
Imports ICSharpCode.SharpZipLib.Zip
Imports System.Reflection
Imports System.Text
Imports mimevel.common.Exceptions

Public Module mdAutoUpdate
    ''' <summary>
    ''' Suffix of update package files. GetUpdatePackageName and the dependency loop append it to a
    ''' base name, and GetLocalPackageVersionPath repeats the same text as a literal.
    ''' </summary>
    Const cstrMimevelPkgSuffix As String = ".xpectopkg"
    ''' <summary>
    ''' Name of the optional zip entry whose VB.NET source GetUpdateChecksScript compiles and
    ''' CheckUpgradePossibleScript runs.
    ''' </summary>
    Const cstrUpdateCheckScriptFileName As String = "UpdateChecks.vb"

    Public Const FILE_ACTION_MAX_RETRIES As Integer = 3
    ''' <summary>
    ''' Pause in milliseconds between failed attempts in TryKill, TryRename and TryCopy. The dialogs
    ''' in this module also use it as the return value of one button. They test only for 1000, so
    ''' any other answer counts as the non-1000 choice.
    ''' </summary>
    Public Const FILE_ACTION_RETRY_BREAK As Integer = 2000


    ''' <summary>
    ''' Maps each deferred file that was written under a temporary name to its final path.
    ''' UpdateLocalFileIfPackageIsNewer fills it, and AutoUpdateNew writes it as "REN source target"
    ''' lines for the second phase. Keys are unique, so adding the same temporary path twice raises
    ''' ArgumentException, which the writer catches.
    ''' </summary>
    Dim mlstPendingFileRenameOperations As New Dictionary(Of String, String)

    ''' <summary>
    ''' Example: updates path "U\" and ExecutableName "app" probe "U\app.xpectopkg".
    ''' GetUpdatePackageName inserts no separator, so the path must already end with one. The
    ''' classic branch adds the separator itself before "app.exe".
    ''' </summary>
    Public Sub AutoUpdate(strUpdatesPath As String, oProgress As clProgressCallback, bForceCheckFieldmap As Boolean, forceUpdateWithoutAsking As Boolean)
        Dim strPackagePath As String = GetUpdatePackageName(strUpdatesPath)
        If IO.File.Exists(strPackagePath) Then
            AutoUpdateNew(strPackagePath, oProgress, bForceCheckFieldmap, forceUpdateWithoutAsking)
        Else
            AutoUpdateClassic(strUpdatesPath & System.IO.Path.DirectorySeparatorChar & ExecutableName & ".exe", oProgress, bForceCheckFieldmap, forceUpdateWithoutAsking)
        End If
    End Sub

    ''' <summary>
    ''' Check to see if the "upd.exe" version was started from the UpdatePath
    ''' </summary>
    Public Function IsNormalVersion() As Boolean
        ' The second-phase copy is started from the application directory as "<name>.upd.exe". Its
        ' own entry-assembly path therefore decides which branch of the update flows runs.
        Return Not System.Reflection.Assembly.GetEntryAssembly.Location.EndsWithCI(".upd.exe")
    End Function

    ''' <summary>
    ''' In the normal instance this compares the main exe with the version stored in the database
    ''' and, if needed, copies the new exe onto ".upd.exe" and starts it. The started copy takes the
    ''' Else branch, refreshes other files and finally copies itself over the main exe.
    ''' </summary>
    Public Sub AutoUpdateClassic(strNewExe As String, oProgress As clProgressCallback, bForceCheckFieldmap As Boolean, forceUpdateWithoutAsking As Boolean)
        Try
            Dim strOldExe As String = CommandLine.ApplicationDir & System.IO.Path.DirectorySeparatorChar & ExecutableName & ".upd.exe"
            Dim strMainExe As String = CommandLine.ApplicationDir & System.IO.Path.DirectorySeparatorChar & ExecutableName & ".exe"
            Dim strAdditionalParams As String = ""
            If bForceCheckFieldmap Then
                strAdditionalParams = "/checkfieldmap"
            End If

            If IsNormalVersion() Then
                ' Removes a ".upd.exe" left over from an earlier run with a single attempt, so no
                ' retry pause is spent on it.
                TryKill(strOldExe, 1)

                ' The stored value can carry a channel suffix, because SaveCurrentFrontendVersion
                ' writes GetMyVersion(True). Splitting on "-" keeps only the version, so
                ' "3.18.1766 - Beta" becomes "3.18.1766".
                Dim strOrgFileVersion As String = Settings.DBProps.FrontEndVersionNET.Value.Split("-"c)(0).Trim()

                Dim strNewExeVersion As String = clFileVersionInfo.VerFile(strMainExe)
                ' Versions are compared as strings. An update is needed when the local main exe
                ' text sorts before the version recorded in the database.
                Dim bNeedUpdate As Boolean = strNewExeVersion < strOrgFileVersion

                'Current version is newer in each case, so we have to check the version file from the update path as fallback!
                Dim updateFileFromUpdatePath As String = GetUpdatePackageName(Settings.DBProps.UpdatePath.FixedPathValue)
                ' Stays empty when no package file exists, which disables the downgrade check
                ' below.
                Dim updatePackageVersion As String = If(IO.File.Exists(updateFileFromUpdatePath), GetUpdatePackageVersion(updateFileFromUpdatePath), "")

                ' The downgrade path applies only with a known package version, a local exe newer
                ' than the stored version and FrontEndForceDowngrade enabled. Any difference
                ' between the package version and the local exe version then forces the update.
                If Not String.IsNullOrEmpty(updatePackageVersion) AndAlso strNewExeVersion > strOrgFileVersion AndAlso Settings.DBProps.FrontEndForceDowngrade.Value Then
                    If mdTools.FileExist(strNewExe) Then
                        oProgress.SubMessage = _T("Vergleiche Version der lokalen Programmdatei mit Update-Datei")
                        If updatePackageVersion <> strNewExeVersion Then
                            bNeedUpdate = True
                        End If
                        Trace("AutoUpdate Downgrade? LocalExe Version" & strNewExeVersion & " UpdatePackageVersion=" & updatePackageVersion & " bNeedUpdate=" & CStr(bNeedUpdate))
                    End If
                End If

                If Not bNeedUpdate Then Return

                If Not forceUpdateWithoutAsking OrElse Not AskUpdate(strNewExeVersion, updatePackageVersion) Then
                    Return
                End If

                ' CheckOSForUpdate returns False only when the .NET 4 Full check fails and the new
                ' exe is above the version threshold. In every other case the flow continues.
                If Not CheckOSForUpdate(strNewExe) Then
                    Return
                End If

                ' TryRestartApp rebuilds the arguments from CommandLine, so removing the switch
                ' here keeps it out of the started ".upd.exe" process.
                CommandLine.RemoveSwitch("testdb")

                LogInfo("AutoUpdateClassic", "Version alt:" & clFileVersionInfo.VerFile(strMainExe) & " => Version " & clFileVersionInfo.VerFile(strNewExe))
                ' Copies the exe from the updates path onto "<name>.upd.exe" and starts it with
                ' "/checkfieldmap" when requested. This process exits inside TryRestartApp on
                ' success.
                UpdateFileAndRestart(oProgress, "Update: ", strNewExe, strOldExe, strAdditionalParams)
            Else
                oProgress.Message = _T("Update (neue Version): Zusatzdateien")

                'on new version, also the minimal other files for precheck scripts
                AutoUpdateOtherFiles(True)
                ' Compiled script DLLs in the temp folder are named after the executable; they are
                ' removed or renamed aside so they are not reused across versions.
                ClearCompiledDlls()
                ' The old config and the listed System assemblies are renamed with a timestamped
                ' ".old~" suffix, so they no longer exist under their original names in the
                ' application directory.
                TryRenameToOldBackup(strMainExe & ".config")

                TryRenameToOldBackup(CommandLine.ApplicationDir & "\System.Data.dll")
                TryRenameToOldBackup(CommandLine.ApplicationDir & "\System.Data.Common.dll")
                TryRenameToOldBackup(CommandLine.ApplicationDir & "\System.Data.Odbc.dll")
                TryRenameToOldBackup(CommandLine.ApplicationDir & "\System.Data.OleDb.dll")
                TryRenameToOldBackup(CommandLine.ApplicationDir & "\System.ComponentModel.Primitives.dll")

                ' Last step of the second phase: copies ".upd.exe" over the main exe and restarts
                ' it.
                UpdateFrontendVersionSettingAndRestart(strOldExe, strMainExe, oProgress, bForceCheckFieldmap)
            End If
        Catch ex As Exception
            ' Any exception in either phase ends up here. Nothing is restarted after it, so the
            ' current process keeps running.
            ShowError(ex, _T("Update Fehlgeschlagen"))
        End Try
    End Sub

    ''' <summary>
    ''' True means "proceed with the update". Three cases proceed without a dialog: the user domain
    ''' is not the one compared against, the database is a live remote database, or the
    ''' disableupdatecheck switch is set. An empty package version or identical versions return
    ''' False. Otherwise the user is asked to upgrade or downgrade.
    ''' </summary>
    Private Function AskUpdate(strVersionMainExe As String, strVersionUpdatePathExe As String) As Boolean
        If Not GetUserDomain().EqualsCI("vendordomain") Then Return True 'Immer updaten
        If Settings.DBType = clDataEngine.enDBType.SQL_MimevelLiveRemoteDb Then Return True 'Lokal wird nur die Version angezeigt, bei LiveRemoteDB aber donwnskalieren
        If CommandLine.SwitchUsed("disableupdatecheck") Then Return True 'Immer updaten

        If String.IsNullOrWhiteSpace(strVersionUpdatePathExe) Then Return False 'New only

        If mdTools.IsNotEmpty(strVersionMainExe) AndAlso mdTools.IsNotEmpty(strVersionUpdatePathExe) AndAlso strVersionMainExe.Equals(strVersionUpdatePathExe) Then
            Return False
        End If

        ' A package version that fails to parse stays 0.0.0. The local version then counts as
        ' newer and the downgrade question appears. An unparsable local version throws from the
        ' Version constructor, and both callers catch that in their Try blocks.
        Dim verUpdate As New Version(0, 0, 0)
        If Not String.IsNullOrEmpty(strVersionUpdatePathExe) Then
            System.Version.TryParse(strVersionUpdatePathExe, verUpdate)
        End If
        Dim verLocal As New Version(strVersionMainExe)

        ' Example: local "4.11.0500" and package "4.12.0513" parse to 4.11.500 and 4.12.513. The
        ' local version is lower, so the upgrade question is shown, and answer 1000 ("do not
        ' update") returns False.
        If verLocal < verUpdate Then
            Dim nAnswer = ShowInfo(Nothing, _T("Update anwenden?"), _TF("Ihre Software-Version (Version {0}) kann auf eine neuere Version aus dem Update-Verzeichnis ({1}) aktualisiert werden", strVersionMainExe, strVersionUpdatePathExe), _T("Soll ihre lokale Version jetzt aktualisiert werden?"), "", New String() {_Option("Auf Neue Version aktualisieren", FILE_ACTION_RETRY_BREAK), _Option("Nicht aktualisieren", 1000)})
            If nAnswer = 1000 Then Return False
        Else
            Dim nAnswer = ShowInfo(Nothing, _T("Update anwenden?"),
                              _TF("Ihre Software-Version (Version {0}) ist NEUER als die Version aus dem Update-Verzeichnis ({1})", strVersionMainExe, strVersionUpdatePathExe),
                              _T("Soll ihre lokale Version jetzt auf die ÄLTERE Version zurückgesetzt werden?"),
                              "", New String() {_Option("Aktuelle (neuere) Version beibehalten", 1000), _Option("Auf die ältere Version aus dem Updateverzeichnis zurücksetzen", FILE_ACTION_RETRY_BREAK)})
            If nAnswer = 1000 Then Return False
        End If

        Return True
    End Function
    ''' <summary>
    ''' Runs in the ".upd.exe" instance. If this copy is newer than the stored frontend version, it
    ''' sets the testdb switch for the restarted main exe. For the two named products below their
    ''' thresholds, it also replaces the stored value with this exe's version including the channel
    ''' name.
    ''' </summary>
    Private Sub UpdateFrontendVersionSettingAndRestart(strUpdExe As String, strMainExe As String, oProgress As clProgressCallback, bForceCheckFieldmap As Boolean)
        If clFileVersionInfo.VerFile(strUpdExe) > Settings.DBProps.FrontEndVersionNET.Value Then
            CommandLine.AddSwitch("testdb")
            ' For enIxbeRen below 3.18.1766 and enDalmeRia below 4.12.0513, the stored
            ' version is replaced here by this program's version including the channel name.
            If Software = enSoftware.enIxbeRen AndAlso Settings.DBProps.FrontEndVersionNET.Value < "3.18.1766" Then
                Settings.DBProps.FrontEndVersionNET.Value = GetMyVersion(True)
            End If
            If Software = enSoftware.enDalmeRia AndAlso Settings.DBProps.FrontEndVersionNET.Value < "4.12.0513" Then
                Settings.DBProps.FrontEndVersionNET.Value = GetMyVersion(True)
            End If
        Else
            CommandLine.RemoveSwitch("testdb")

        End If

        ' The main exe started next sees afterupdatecomplete. GetCommandLine below picks it up
        ' together with any testdb switch set above.
        CommandLine.AddSwitch("afterupdatecomplete")
        Dim strAdditionalParams As String = CommandLine.GetCommandLine()
        If bForceCheckFieldmap Then
            strAdditionalParams &= "/checkfieldmap"
        End If
        ' Copies this ".upd.exe" over the main exe, which must first be deletable or renameable,
        ' and restarts it.
        UpdateFileAndRestart(oProgress, "Update (neue Version): ", strUpdExe, strMainExe, strAdditionalParams)
    End Sub

    ''' <summary>
    ''' Entry point for MimeVelPkg Updates
    ''' Checks for the "upd.exe" version to check if there is an update pending
    ''' If it is a normal version, copy the upd.exe file over the normal exe -> kill old upd.exe if it is not unlocked then
    ''' restart with extracting all the normal files.
    ''' </summary>
    Public Sub AutoUpdateNew(strUpdatePackagePath As String, oProgress As clProgressCallback, bForceCheckFieldmap As Boolean, forceUpdateWithoutAsking As Boolean)
        Dim strUpdateExeFilePath As String = $"{CommandLine.ApplicationDir}{System.IO.Path.DirectorySeparatorChar}{ExecutableName}.upd.exe"
        Dim strMainExeFilePath As String = $"{CommandLine.ApplicationDir}{System.IO.Path.DirectorySeparatorChar}{ExecutableName}.exe"
        Dim bIsFirstStartAfterNewUpdate As Boolean = False
        Try
            ' Carries the pending rename list from the normal instance to the ".upd.exe" instance.
            ' The second phase deletes it after applying the renames.
            Dim strAutoUpdateDummyFile As String = $"{CommandLine.ApplicationDir}{System.IO.Path.DirectorySeparatorChar}{ExecutableName}.onupdate"
            If IsNormalVersion() Then

                'Check for and delete leftover update exe files and wait for access
                TryKillOrRename(strAutoUpdateDummyFile)

                ' Opens the package through the configured update path, not through
                ' strUpdatePackagePath, and disposes it at End Using.
                Using pkgzip As ZipFile = OpenUpdatePackageZipFile()
                    Dim updatePackageVersion = GetUpdatePackageVersion(pkgzip)

                    ' A package without "version.txt" yields no version, and the update is
                    ' skipped.
                    If IsEmpty(updatePackageVersion) Then Return

                    'Currently installed version is updatePackageVersion in the versionFile
                    'the updateFile was copied into the local also with a little differnt version to determine that it is a copy run
                    Dim strLocalPackageVersionPath As String = GetLocalPackageVersionPath(ExecutableName)
                    ' "<name>.xpectopkg-version" in the application directory records the last
                    ' installed package version. An empty string means it was never written.
                    Dim currentInstalledVersion As String = TryReadAllText(strLocalPackageVersionPath, "")
                    Dim localAppExeVersion As String = GetExeVersion(strMainExeFilePath)

                    If IsEmpty(currentInstalledVersion) Then
                        currentInstalledVersion = localAppExeVersion
                        Trace("AutoUpdateNew", $"Localversionfile does not exist, use version {currentInstalledVersion} from application")
                    Else
                        ' The version file already matches the package but the exe does not.
                        ' Answer 1000 ("Ja") sets the current version to the exe version so the
                        ' inequality below triggers an update. Any other answer leaves both equal,
                        ' so no update happens.
                        If localAppExeVersion <> currentInstalledVersion AndAlso currentInstalledVersion = updatePackageVersion Then
                            Dim nAnswer = ShowInfo(Nothing, _T("Abweichende lokale Versionen"), _TF("Die Versionen der lokalen Anwendung und der Versionsdatei unterscheiden sich, sodass das Update nicht installiert wird. Soll von der Version der lokalen Anwendung {0} auf die Version {1} aus der Versionsdatei und dem Updatepfad upgedated werden?", localAppExeVersion, currentInstalledVersion), Nothing, Nothing, New String() {_Option("Ja", 1000), _Option("Abbrechen", FILE_ACTION_RETRY_BREAK)})
                            If nAnswer = 1000 Then
                                currentInstalledVersion = localAppExeVersion
                                Trace("AutoUpdateNew", "Update from localexeversion to version of updatepackage and versionfile in exe path.")
                            Else
                                Trace("AutoUpdateNew", "Update canceld: version of updatepackage and versionfile is equal.")
                            End If
                        Else
                            Trace("AutoUpdateNew", $"Version from Localversionfile {strLocalPackageVersionPath} is {currentInstalledVersion}")
                        End If
                    End If

                    ' Text comparison. When the installed version sorts after the package version,
                    ' the run is a downgrade and stops unless FrontEndForceDowngrade is set.
                    If currentInstalledVersion <> updatePackageVersion Then
                        If Not String.IsNullOrEmpty(updatePackageVersion) AndAlso currentInstalledVersion > updatePackageVersion Then
                            Trace("AutoUpdateNew", "AutoUpdate Downgrade? LocalExe Version" & currentInstalledVersion & " UpdatePackageVersion=" & updatePackageVersion)
                            If Not Settings.DBProps.FrontEndForceDowngrade.Value Then
                                Trace("AutoUpdate Downgrade? FrontEndForceDowngrade = False --> No Downgrade")
                                Return
                            End If
                        End If
                        ' forceUpdateWithoutAsking skips AskUpdate entirely. Otherwise a False
                        ' answer ends the update here.
                        If Not forceUpdateWithoutAsking AndAlso Not AskUpdate(currentInstalledVersion, updatePackageVersion) Then
                            Return
                        End If

                        ' Each dependencies line is "base source". Example: "Lib X" requires
                        ' "<updatepath>Lib.xpectopkg". The second word appears only in the error
                        ' raised when that package is missing.
                        For Each f In GetDependenciesFileLines()
                            Dim parts = f.Split(" "c)
                            Dim pkgBaseName = parts(0)
                            Dim updatePkg As New clFileName(Settings.DBProps.UpdatePath.FixedPathValue + pkgBaseName + cstrMimevelPkgSuffix)
                            If Not updatePkg.Exists Then
                                Throw New MimevelException($"Can't Update: Missing dependency file {updatePkg.BuildUp()} from {parts(1)}")
                            End If
                            Dim updatePkgVersion = GetUpdatePackageVersion(updatePkg.BuildUp())
                            ' Dependency packages are extracted as non-main packages, so their
                            ' files are not redirected to an ".upd" exe name. Each keeps its own
                            ' version file through strPackageName.
                            UpdateLocalFileIfPackageIsNewer(updatePkg.BuildUp(), pkgBaseName, "", updatePkgVersion, False, False)
                            IO.File.WriteAllText(strLocalPackageVersionPath, updatePackageVersion)
                        Next
                        ' Only files that could not be replaced in place produce entries. Without
                        ' entries no file is written, and the second phase skips rename
                        ' processing.
                        If mlstPendingFileRenameOperations.Count > 0 Then
                            IO.File.WriteAllText(strAutoUpdateDummyFile, String.Join(vbCrLf, mlstPendingFileRenameOperations.Select(Function(x) $"REN {x.Key} {x.Value}")))
                        End If
                        Dim strApplicationDirectory As String = System.IO.Path.GetDirectoryName(ExePath)
                        ' Writes autoupdate.conf beside the running exe with the package path, and
                        ' the settings file path as additional_parameters.
                        WriteAutoUpdateConf(strUpdatePackagePath, strApplicationDirectory, Settings.SettingsFilePath)

                        'copy the updater helper away
                        ExtractSingleFileFromUpdatePackage(strUpdatePackagePath, strApplicationDirectory, "mimevelUpgradeHelper.exe")
                        ' Hands over the current version, application directory, exe name, package
                        ' path and settings file. The application then exits so that its files are
                        ' released.
                        Dim oProcessStartInfo = New ProcessStartInfo("mimevelUpgradeHelper.exe", $"update {GetMyVersion()} ""{strApplicationDirectory}"" ""{ExecutableName}.exe"" ""{strUpdatePackagePath}"" ""{Settings.SettingsFilePath}"" ") With {.UseShellExecute = False}
                        Process.Start(oProcessStartInfo)
                        ExitApplication()
                        bIsFirstStartAfterNewUpdate = False
                    Else
                        Trace("AutoUpdateNew", $"No update: local version {currentInstalledVersion} is equal to version from updatepackage {updatePackageVersion}")
                    End If
                End Using
                If bIsFirstStartAfterNewUpdate Then
                    ' kein update, einfach nur die normale exe direkt weiter starten
                    Dim strAdditionalParams As String = If(bForceCheckFieldmap, "/checkfieldmap", "")
                    strAdditionalParams &= If(IsNotEmpty(strAdditionalParams), " ", "") & "/afterupdatecomplete"
                    If Not TryRestartApp(strUpdateExeFilePath, strAdditionalParams) Then
                        MsgBox(_TF("{0} konnte nicht gestartet werden!", strUpdateExeFilePath), vbInformation)
                    End If
                End If
            Else
                ' Second phase, running as ".upd.exe".
                oProgress.Message = _T("Update (neue Version): Programmdateien")

                Dim strPendingFileRenameOperationsFile = strAutoUpdateDummyFile
                If IO.File.Exists(strPendingFileRenameOperationsFile) Then
                    ' Applies the renames recorded by the first phase before other files are
                    ' refreshed.
                    ProcessPendingFileRenameOperations(strPendingFileRenameOperationsFile)
                End If

                oProgress.Message = _T("Update (neue Version): Zusatzdateien")

                'on new version, also the minimal other files for precheck scripts
                AutoUpdateOtherFiles(True)
                ClearCompiledDlls()
                ' Renames the main exe's ".config" aside and ignores failures.
                ClearOldNetConfigFile(strMainExeFilePath)
                ' Finishes like the classic flow by copying ".upd.exe" over the main exe and
                ' restarting it.
                UpdateFrontendVersionSettingAndRestart(strUpdateExeFilePath, strMainExeFilePath, oProgress, bForceCheckFieldmap)
            End If
        Catch ex As Exception
            ShowError(ex, _T("Update Fehlgeschlagen"))
        End Try
    End Sub

    ''' <summary>
    ''' Can be used to extract a specified file from a updatepackage filr. Used during the update procedure to update the updater itsself
    ''' </summary>
    Private Sub ExtractSingleFileFromUpdatePackage(strUpdatePackagePath As String, strExeDir As String, filename As String)
        ' A missing entry makes GetZipEntryAsBytes return Nothing, and WriteAllBytes then throws.
        ' Errors are only shown and not rethrown, so AutoUpdateNew still goes on to start the
        ' helper.
        Try
            Using pkgzip As ZipFile = New ZipFile(strUpdatePackagePath)
                Dim filebytes As Byte() = GetZipEntryAsBytes(pkgzip, filename)
                System.IO.File.WriteAllBytes(IO.Path.Combine(strExeDir, filename), filebytes)
            End Using
        Catch ex As Exception
            ShowError($"Could not update updater: {ex.ToString()}")
        End Try
    End Sub

    ''' <summary>
    ''' Writes the autoupdateconf for the updater script in the directory of the currently running exe file
    ''' </summary>
    Public Sub WriteAutoUpdateConf(strUpdatePackagePath As String, strInstallDir As String, strAdditionalStartArguments As String)
        ' The file is written next to the running exe, whatever strInstallDir is.
        Dim strAutoUpdateConfFile = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(ExePath), "autoupdate.conf")
        Dim strAutoUpdateConf = $"version:1
			install_dir={strInstallDir}
			main_exe_name={System.IO.Path.GetFileName(ExePath)}
			update_pkg_name={strUpdatePackagePath}
			additional_parameters={strAdditionalStartArguments}"
        ' The literal's continuation lines carry source indentation. TrimLeadingSpaces removes it,
        ' so every key starts at column one.
        strAutoUpdateConf = TrimLeadingSpaces(strAutoUpdateConf)
        ' Rewrites only when the file is missing or its content differs, which leaves an identical
        ' file untouched.
        If Not IO.File.Exists(strAutoUpdateConfFile) OrElse IO.File.ReadAllText(strAutoUpdateConfFile) <> strAutoUpdateConf Then
            IO.File.WriteAllText(strAutoUpdateConfFile, strAutoUpdateConf)
        End If
    End Sub

    Private Function TrimLeadingSpaces(str As String) As String
        ' Splits only on CRLF, so the literal's line breaks must be CRLF for the indentation to be
        ' stripped. Example: "a" & vbCrLf & "   b" becomes "a" & vbCrLf & "b".
        Return String.Join(vbCrLf, str.Split(New String() {vbCrLf}, StringSplitOptions.None).Select(Function(x) x.TrimStart()))
    End Function

    Private Function TryReadAllText(strFile As String, Optional strDefault As String = Nothing) As String
        If IO.File.Exists(strFile) Then
            ' Content is trimmed, so a trailing newline in a version file does not break equality
            ' checks against package versions.
            Return IO.File.ReadAllText(strFile).Trim()
        Else
            Return strDefault
        End If
    End Function

    Private Sub ProcessPendingFileRenameOperations(strPendingFileRenameOperationsFile As String)
        ' Each "REN source target" line is split on single spaces, with index 1 as source and
        ' index 2 as target. Paths must therefore contain no spaces. Lines not starting with "REN
        ' " are ignored.
        For Each line As String In IO.File.ReadAllLines(strPendingFileRenameOperationsFile)
            If line.StartsWith("REN ") Then
                Dim source As String = line.Split(" ")(1)
                Dim dest As String = line.Split(" ")(2)
                TryRename(source, dest)
            End If
        Next
        ' Deleted after processing, so a later start does not replay the same renames.
        TryKill(strPendingFileRenameOperationsFile)
    End Sub

    Private Function MakeLocalPath(strFileName As String) As String
        Return $"{CommandLine.ApplicationDir}{System.IO.Path.DirectorySeparatorChar}{strFileName}"
    End Function

    Private Function GetLocalPackageVersionPath(strPackageName As String) As String
        ' Example: "app" gives "<ApplicationDir>\app.xpectopkg-version".
        Return MakeLocalPath(strPackageName & ".xpectopkg" & "-version")
    End Function

    ''' <summary>
    ''' Extracts the package into the application directory when its version differs from the local
    ''' version file or that file is missing. Each entry except "version.txt" is written only if the
    ''' target is missing or its SHA-256 differs. Locked files are renamed to ".old" or deferred as
    ''' ".upd" plus a pending rename. The main package's exe always goes to
    ''' strMainPackageExeUpdFilename.
    ''' </summary>
    Private Sub UpdateLocalFileIfPackageIsNewer(strUpdatePackagePath As String, strPackageName As String, strMainPackageExeUpdFilename As String, strPackageVersion As String, bForceOverwrite As Boolean, bIsMainPackage As Boolean)
        Dim strLocalPackageVersionPath = GetLocalPackageVersionPath(strPackageName)
        Dim bNeedUpdate As Boolean = False
        If Not IO.File.Exists(strLocalPackageVersionPath) Then
            bNeedUpdate = True
        Else
            bNeedUpdate = TryReadAllText(strLocalPackageVersionPath) <> strPackageVersion
        End If
        Dim strPotentiallyDownlevelExeRenamedPath As String = Nothing
        If bNeedUpdate Then
            Dim zipContents = GetZipContents(strUpdatePackagePath)
            For Each pair In zipContents
                If pair.Key = "version.txt" Then
                    Encoding.UTF8.GetString(pair.Value).Trim()
                    ' The version inside the package overrides the passed-in version, so the local
                    ' version file records what was actually extracted.
                    strPackageVersion = Encoding.UTF8.GetString(pair.Value).Trim()
                Else
                    Dim bIsDownlevelExe As Boolean = False
                    ' Entry names are kept inside the application directory: ".." becomes "_" and
                    ' leading slashes are dropped. Example: "../x/a.dll" becomes "_/x/a.dll".
                    Dim strPotentiallyDownlevelExePath As String = pair.Key.Replace("..", "_").TrimStart("\"c, "/"c)
                    Dim strPotentiallyDownlevelExeFullPath As String = MakeLocalPath(strPotentiallyDownlevelExePath)
                    Dim strWriteFilePath As String = strPotentiallyDownlevelExeFullPath
                    ' Creates any subfolders that entries need before writing.
                    System.IO.Directory.CreateDirectory(System.IO.Path.GetDirectoryName(strPotentiallyDownlevelExeFullPath))
                    ' In the main package the running exe cannot be overwritten. Its new bytes go
                    ' to the separate upd file name, and the rename to the real name is deferred.
                    If bIsMainPackage AndAlso strPotentiallyDownlevelExePath.EqualsCI($"{ExecutableName}.exe") Then
                        bIsDownlevelExe = True
                        strPotentiallyDownlevelExeRenamedPath = MakeLocalPath(strMainPackageExeUpdFilename)
                        strWriteFilePath = strPotentiallyDownlevelExeRenamedPath
                    End If
                    ' Files whose hash already matches are skipped, so unchanged files are never
                    ' touched even when other files changed.
                    If Not IO.File.Exists(strWriteFilePath) OrElse GetFileHash(strWriteFilePath) <> clCryptoAPI.CreateHashSHA256(pair.Value) Then
                        ' Existing files other than the redirected exe are deleted first. If
                        ' deletion fails, the file is renamed to ".old". If that fails too, the
                        ' new bytes go to "<target>.upd" and are queued as a deferred rename.
                        If FileExist(strWriteFilePath) AndAlso strWriteFilePath <> strPotentiallyDownlevelExeRenamedPath Then
                            Try
                                IO.File.Delete(strWriteFilePath)
                                strWriteFilePath = strPotentiallyDownlevelExeFullPath
                            Catch ex As Exception
                                Try
                                    TryKill(strWriteFilePath & ".old")
                                    TryRename(strWriteFilePath, strWriteFilePath & ".old")
                                    strWriteFilePath = strPotentiallyDownlevelExeFullPath
                                Catch ex2 As Exception
                                    bIsDownlevelExe = True
                                    If strWriteFilePath = strPotentiallyDownlevelExeFullPath Then
                                        strWriteFilePath = strWriteFilePath & ".upd"
                                    End If
                                End Try
                            End Try
                        End If
                        ' Deferred write: the bytes go to the temporary name and the rename to the
                        ' final target is queued. If that write fails, a plain "<target>.upd" is
                        ' written without queuing a rename.
                        If bIsDownlevelExe Then
                            Trace($"Writing deferred update file {strWriteFilePath} for target {strPotentiallyDownlevelExeFullPath}")
                            Try
                                WriteAllBytesWithErrorReporting(strWriteFilePath, pair.Value)
                                Try
                                    mlstPendingFileRenameOperations.Add(strWriteFilePath, strPotentiallyDownlevelExeFullPath)
                                Catch ex As ArgumentException
                                    If mlstPendingFileRenameOperations.ContainsKey(strWriteFilePath) Then
                                        ShowError(ex, _TF("Warnung: Die Liste für PendingFileRenameOperations enthält den Key {0} bereits. Ignoriere neuen Eintrag", strWriteFilePath))
                                    End If
                                End Try
                                Continue For
                            Catch ex As Exception
                                WriteAllBytesWithErrorReporting(strPotentiallyDownlevelExeFullPath & ".upd", pair.Value)
                                Continue For
                            End Try
                        End If
                        Trace($"updating local file {strWriteFilePath}")
                        WriteAllBytesWithErrorReporting(strWriteFilePath, pair.Value)
                    End If
                End If
            Next
            ' Falls back to reading the version from the package when none was passed and no
            ' "version.txt" entry was met.
            If strPackageVersion Is Nothing Then
                strPackageVersion = GetUpdatePackageVersion(strUpdatePackagePath)
            End If
            ' For the main package the redirected exe must exist afterwards. With no exe entry the
            ' path is Nothing, File.Exists returns False, and the exception is raised.
            If bIsMainPackage AndAlso Not IO.File.Exists(strPotentiallyDownlevelExeRenamedPath) Then
                Throw New MimevelException($"Update failed: missing update exe {strPotentiallyDownlevelExeRenamedPath}. strUpdatePackagePath={strUpdatePackagePath}")
            End If
            ' Recording the version makes the next run skip this package until its version
            ' changes.
            System.IO.File.WriteAllText(strLocalPackageVersionPath, strPackageVersion)
        End If
    End Sub

    Private Sub WriteAllBytesWithErrorReporting(strDestPath As String, bytes As Byte())
        Try
            System.IO.File.WriteAllBytes(strDestPath, bytes)
        Catch ex As Exception
            ShowError("Could not update " & strDestPath & " because " & ex.Message)
            ' Shows the error, then rethrows so callers can switch to their fallback or abort.
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Reads the version from the version.txt file from an xpecotpkg zip file
    ''' </summary>
    ''' <param name="strPackageName">The xpectopkg file</param>
    Private Function GetUpdatePackageVersion(strPackageName As String) As String
        Using oZip As New ZipFile(strPackageName)
            ' The zip is disposed as soon as the version has been read.
            Return GetUpdatePackageVersion(oZip)
        End Using
    End Function

    Private Function GetUpdatePackageVersion(oZip As ZipFile) As String
        ' Returns Nothing when the entry is absent, and the trimmed UTF-8 text otherwise.
        Return GetZipEntryAsUTF8(oZip, "version.txt")?.Trim()
    End Function

    Public Function GetUpdatePackageName(strUpdatesPath As String) As String
        ' Plain concatenation with no separator inserted. Example: "U\" and "app" give
        ' "U\app.xpectopkg".
        Return strUpdatesPath & ExecutableName & cstrMimevelPkgSuffix
    End Function

    ''' <summary>
    ''' Path of Dependencies File Name
    ''' </summary>
    Public Function GetDependenciesFileName() As String
        Dim oFile As New clFileName(Settings.DBProps.UpdatePath.FixedPathValue + ExecutableName + ".dependencies")
        Return oFile.BuildUp
    End Function

    ''' <summary>
    ''' MimevelPkg Dependencies from File
    ''' </summary>
    Public Function GetDependenciesFileLines() As String()
        Dim strFileName As String = GetDependenciesFileName()
        If IO.File.Exists(strFileName) Then
            Return IO.File.ReadAllLines(strFileName)
        End If
        ' A missing dependencies file yields an empty array, so the dependency loop does nothing.
        Return {}
    End Function


    ''' <summary>
    ''' The caller owns the returned ZipFile and must dispose it.
    ''' </summary>
    Public Function OpenUpdatePackageZipFile() As ZipFile
        Dim updatePkgFilePath As New clFileName(GetUpdatePackageName(Settings.DBProps.UpdatePath.FixedPathValue))
        Return New ZipFile(updatePkgFilePath.BuildUp())
    End Function

    ''' <summary>
    ''' Executes the "CheckIfUpgradeIsPossible" function in the optional UpdateChecks.vb file within the update package
    ''' </summary>
    ''' <returns>Nothing if the upgrade is possible, an error message if it is not</returns>
    Public Function CheckUpgradePossibleScript() As String
        Using oZip As ZipFile = OpenUpdatePackageZipFile()
            Return CheckUpgradePossibleScript(oZip)
        End Using
    End Function

    ''' <summary>
    ''' Executes the "CheckIfUpgradeIsPossible" function in the optional UpdateChecks.vb file within the update package
    ''' </summary>
    ''' <returns>Nothing if the upgrade is possible, an error message if it is not</returns>
    Public Function CheckUpgradePossibleScript(oZip As ZipFile) As String
        Dim scriptClass = GetUpdateChecksScript(GetZipEntryAsUTF8(oZip, cstrUpdateCheckScriptFileName))
        ' The script receives a clVBA context named "PreUpdateCheck" and the running version.
        ' MakeText converts its result to the message string.
        Dim oVBA = New clVBA(Nothing, "PreUpdateCheck")
        Return MakeText(InvokeFunction(scriptClass, "CheckIfUpgradeIsPossible", oVBA, GetMyVersion()))
    End Function

    Friend Function GetUpdateChecksScript(oZip As ZipFile) As Type
        Return GetUpdateChecksScript(GetZipEntryAsUTF8(oZip, cstrUpdateCheckScriptFileName))
    End Function

    ''' <summary>
    ''' Returns Nothing when there is no script text. Otherwise it compiles the text as a VB.NET
    ''' code item and returns the first type named "UpdateChecks", or Nothing if there is none.
    ''' </summary>
    Friend Function GetUpdateChecksScript(strUpdateChecksScriptText As String) As Type
        If strUpdateChecksScriptText Is Nothing Then Return Nothing
        Const strCodeItemName As String = "frmExeUpdate.UpdateChecksScript"
        Dim oUpdateCheckScriptAssembly As System.Reflection.Assembly =
            GetAssembly(New clCodeItems.clCode() {New clCodeItems.clCode() With {.Code = strUpdateChecksScriptText, .Filled = True, .CodeType = "VB.NET", .Name = strCodeItemName}}, strCodeItemName)
        Return oUpdateCheckScriptAssembly.GetTypes().Where(Function(x) x.Name = "UpdateChecks").Select(Function(x) x).FirstOrDefault()
    End Function

    Friend Function InvokeFunction(oClassType As Type, strMethod As String, ParamArray params() As Object) As Object
        ' Looks the method up by name on the type and raises a MimevelException when it does not
        ' exist.
        Dim oCheckScriptUpdateMethod As System.Reflection.MethodInfo = oClassType.GetMethod(strMethod)
        If oCheckScriptUpdateMethod Is Nothing Then
            Throw New MimevelException($"Method {strMethod} in UpdateChecks script of update package not found.")
        End If
        Return oCheckScriptUpdateMethod.Invoke(strMethod, params)
    End Function

    Friend Function GetZipEntryAsUTF8(oZip As ZipFile, name As String) As String
        Dim scriptBytes = GetZipEntryAsBytes(oZip, name)
        ' Nothing when the entry is absent; otherwise the bytes decoded as UTF-8.
        If scriptBytes Is Nothing Then
            Return Nothing
        End If
        Return System.Text.Encoding.UTF8.GetString(scriptBytes)
    End Function

    Friend Function GetZipEntryAsBytes(oZip As ZipFile, name As String) As Byte()
        ' FindEntry is called with ignoreCase True, so entry names match regardless of case; a
        ' negative index means not found.
        Dim indexOfZipEntry = oZip.FindEntry(name, True)
        If indexOfZipEntry < 0 Then
            Return Nothing
        End If
        Dim zEntry As ZipEntry = oZip.EntryByIndex(indexOfZipEntry)
        Using sourceStream As IO.Stream = oZip.GetInputStream(zEntry)
            ' The buffer is pre-sized to the entry's uncompressed size before the stream is copied
            ' in.
            Dim memStream = New System.IO.MemoryStream(CInt(zEntry.Size))
            sourceStream.CopyTo(memStream)
            Return memStream.ToArray()
        End Using
    End Function

    ''' <summary>
    ''' Removes or renames the target first, because TryCopy is called without overwrite. It copies
    ''' with up to three attempts, then starts the target, which exits this process on success.
    ''' </summary>
    Private Sub UpdateFileAndRestart(oProgress As clProgressCallback, strMessagePrefix As String, strSourceExe As String, strTargetExe As String, strAdditionalStartArguments As String)
        If FileExist(strTargetExe) Then
            oProgress.Message = _TF("{0} Ziel wird gelöscht", strMessagePrefix)
            If Not TryKillOrRename(strTargetExe) Then
                MsgBox(_TF("{0} konnte nicht gelöscht werden! Evtl. wurde eAgentur mehrmals gestartet. Bitte beenden Sie diese jetzt.", strTargetExe), vbInformation)
                Return
            End If
        End If

        'copy
        oProgress.Message = _TF("{0} wird kopiert", strMessagePrefix)
        If Not TryCopy(strSourceExe, strTargetExe) Then
            MsgBox(_TF("{0} konnte nicht aktualisiert werden! Evtl. wurde eAgentur mehrmals gestartet. Bitte beenden Sie diese jetzt.", System.Reflection.Assembly.GetExecutingAssembly.GetName().Name), vbInformation)
            Return
        End If

        'restart
        If Not TryRestartApp(strTargetExe, strAdditionalStartArguments) Then
            MsgBox(_TF("{0} konnte nicht gestartet werden!", strTargetExe), vbInformation)
        End If
    End Sub

    Private Function CheckOSForUpdate(strNewExe As String) As Boolean
#If Not CONFIG = "LiveSim" Then
        ' Only in non-LiveSim builds. When .NET 4 Full is missing, the update is blocked only if
        ' the new exe's version text sorts above "3.3.9999". The other two branches just show a
        ' notice and still return True.
        If Not CheckOSNetVersion() Then
            If clFileVersionInfo.VerFile(strNewExe) > "3.3.9999" Then
                ' In console-only mode the notices are skipped, but the result is unchanged.
                If Not ConsoleOnly Then
                    ShowInfo(frmSplash.Instance, _T("Update nicht möglich"), _T("Die Aktualisierung der Software auf die neue Version kann nicht durchgeführt werden. " &
                                                                                "Ihr Rechner erfüllt die Mindestanforderungen derzeit nicht.",
                                                                                "Die Aktualisierung der Software auf die neue Version kann nicht durchgeführt werden. " &
                                                                                "Ihr Rechner erfüllt die Mindestanforderungen derzeit nicht. Für den Betrieb der nächsten Softwareversion von eAgentur " &
                                                                                "ist ein installiertes .NET Framework 4.0 Full nötig. Bitte wenden Sie sich an Ihre EDV."))
                End If
                Return False
            ElseIf Not CheckOSCompatiblity() Then
                If Not ConsoleOnly Then
                    ShowInfo(frmSplash.Instance, _T("Betriebssystem Update notwendig"), _T("Sehr geehrter Benutzer, " &
                                                                                           "wir werden in den nächsten Monaten ein Update veröffentlichen für das ihr Rechner aktualisiert werden muss. " &
                                                                                           "Für den Betrieb unserer Software benötigen Sie: Windows XP Service Pack 3, Windows Vista Service Pack 1, Windows 7 oder Windows 8. " &
                                                                                           "Auf diesem Rechner muss zusätzlich das Microsoft .NET Framework 4.0 installiert sein." & vbCrLf &
                                                                                           "Bitte wenden Sie sich an ihre EDV damit die nötigen Aktualisierungen durchgeführt werden."))
                End If
            Else
                If Not ConsoleOnly Then
                    ShowInfo(frmSplash.Instance, _T("Framework Update notwendig"), _T("Sehr geehrter Benutzer, " &
                                                                                      "wir werden in den nächsten Monaten ein Update veröffentlichen für das ihr Rechner aktualisiert werden muss. " &
                                                                               "Auf ihrem Rechner muss das Microsoft .NET Framework 4.0 installiert sein." & vbCrLf &
                                                                               "Bitte wenden Sie sich an ihre EDV damit die nötigen Aktualisierungen durchgeführt werden."))
                End If
            End If
        End If
#End If
        Return True
    End Function

    ''' <returns>True=Datei bereits aktuell oder erfolgreich aktualisiert, False bei fehlgeschlagener Aktualisierung</returns>
    Public Function UpdateFile(strOrgFileName As String, strDestFileName As String) As Boolean
        ' Acts only when the source version sorts above the destination version and the
        ' destination could be removed. In all other cases it returns True without copying.
        If IsNewerVersion(strOrgFileName, strDestFileName) AndAlso TryKillOrRename(strDestFileName) Then
            If strDestFileName.EndsWith(".zip") Then
                Dim failedfilenames As List(Of String) = New List(Of String)
                ' Zip destinations are extracted into the destination's folder instead of being
                ' copied. Any file that failed extraction makes the whole update return False.
                SimpleUnZip(strOrgFileName, System.IO.Path.GetDirectoryName(strDestFileName), Nothing, failedfilenames, False, False)
                If failedfilenames.Count > 0 Then
                    ShowError(_TF("Update der Dateien für die Abhängigkeit {0} ist fehlgeschlagen: {1}" & vbCrLf & "{2}", strOrgFileName, String.Join(vbCrLf, failedfilenames), GetStackTrace(1)))
                    Return False
                End If
                ' A companion "<zip>.txt" is copied alongside the extracted zip.
                Return TryCopy(strOrgFileName & ".txt", strDestFileName & ".txt")
            Else
                Return TryCopy(strOrgFileName, strDestFileName)
            End If
        Else
            Return True
        End If
    End Function

    Private Sub ClearCompiledDlls()
        Try
            ' Matches "<ExecutableName>.*.dll" in the user's temp folder; any error, such as a
            ' locked folder, is ignored.
            For Each strFile In System.IO.Directory.GetFiles(System.IO.Path.GetTempPath, ExecutableName & ".*.dll")
                TryKillOrRename(strFile)
            Next
        Catch ex As Exception
            SilentlyIgnoreException(ex)
        End Try
    End Sub

    Private Sub ClearOldNetConfigFile(strMainExe As String)
        Try
            TryRenameToOldBackup(strMainExe & ".config")
        Catch ex As Exception
            SilentlyIgnoreException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Prüfen, ob alle anderen eAgentur Komponenten auf neuestem Stand sind
    ''' </summary>
    Public Sub AutoUpdateOtherFiles(bAutoStart As Boolean)
        ' The hourglass lasts for the whole check and is lifted only while the installer dialog is
        ' shown.
        Using mdHourglass.SetHourglass()
            ' Nothing happens when the installation is already current. Otherwise the update
            ' folder is checked, and the installer dialog is offered if that folder is outdated
            ' too.
            If Not CheckUp2Date(enLocation.enInstallation) Then
                If Not CheckUp2Date(enLocation.enUpdateDir) Then
                    Using TemporaryRemoveHourglass()
                        Dim oForm = New frmInstaller
                        oForm.AutoStart = bAutoStart
                        oForm.FileLocation = enLocation.enUpdateDir
                        oForm.ShowDialog()
                    End Using
                End If
                ' Once the update folder holds current files, UpdateSystem brings the installation
                ' up to date from it.
                If CheckUp2Date(enLocation.enUpdateDir) Then
                    UpdateSystem()
                End If
            End If
            ' Runs whether or not any update happened.
            clWordFileHandler.CheckTextControlDependencies()
        End Using
    End Sub

    Public Sub AutoUpdateOtherFile(strOtherFileName As String, Optional bOnlyExisting As Boolean = False, Optional bAutoStart As Boolean = True)
        ' Selects dependency entries whose file name matches case-insensitively. No match means
        ' there is nothing to update.
        Dim oFileList As List(Of tFile) = mdFileDependencies.FileDependencies(bOnlyExisting).Where(Function(x) x.FileName.EqualsCI(strOtherFileName)).Select(Function(x) x).ToList()
        If oFileList.Count = 0 Then
            Return
        End If

        ' Unlike AutoUpdateOtherFiles, the installer dialog opens only when both locations are
        ' outdated for these files.
        If Not CheckUp2Date(enLocation.enInstallation, oFileList) AndAlso Not CheckUp2Date(enLocation.enUpdateDir, oFileList) Then
            Dim oForm = New frmInstaller(oFileList)
            oForm.AutoStart = bAutoStart
            oForm.FileLocation = enLocation.enUpdateDir
            oForm.ShowDialog()
        End If
        If CheckUp2Date(enLocation.enUpdateDir, oFileList) Then
            UpdateSystem(oFileList)
        End If
    End Sub


    ''' <summary>
    ''' Tries deletion first with TryKill's default of three attempts, then a timestamped rename.
    ''' True means the name is now free.
    ''' </summary>
    Public Function TryKillOrRename(strFileName As String) As Boolean
        If FileExist(strFileName) Then
            TryKill(strFileName)
        End If
        If FileExist(strFileName) Then
            TryRenameToOldBackup(strFileName)
        End If
        Return Not FileExist(strFileName)
    End Function

    Public Function TryRenameToOldBackup(strFilename As String) As Boolean
        ' Format "u" is the universal sortable date-time. Colons become hyphens because colons are
        ' not valid in Windows file names.
        TryRename(strFilename, strFilename & ".old~" & Date.Now.ToString("u").Replace(":"c, "-"c))
        Return Not FileExist(strFilename)
    End Function

    Public Sub TryKill(strFileName As String, Optional nTries As Integer = 3)
        ' Stops as soon as the file is gone. Between failed attempts it sleeps, but not after the
        ' last one, so nTries = 1 never waits.
        For i As Integer = 1 To nTries
            If FileExist(strFileName) Then
                Try
                    clArchiveStorage.Delete(strFileName)
                Catch ex As Exception
                    If i < nTries Then
                        System.Threading.Thread.Sleep(FILE_ACTION_RETRY_BREAK)
                    End If
                End Try
            Else
                Return
            End If
        Next
    End Sub

    ''' <summary>
    ''' Try x times to rename the file
    ''' </summary>
    Public Sub TryRename(strSourceFile As String, strDest As String)
        ' On the real file system it makes up to three move attempts with pauses and exits on the
        ' first success. Failures and a missing source end silently. Other storage providers get a
        ' single RenameTo call.
        If clArchiveStorage.GetArchiveStorageProvider(strSourceFile).IsRealFilesystem Then
            If System.IO.File.Exists(strSourceFile) Then
                For i As Integer = 1 To 3
                    Try
                        System.IO.File.Move(strSourceFile, strDest)
                    Catch ex As Exception
                        If i < 3 Then
                            System.Threading.Thread.Sleep(FILE_ACTION_RETRY_BREAK)
                        End If
                        Continue For
                    End Try
                    Exit For
                Next
            End If
        Else
            clArchiveStorage.GetStorageSpec(strSourceFile).RenameTo(strDest)
        End If
    End Sub

    ''' <summary>
    ''' Try to copy the file with several Retries for locked files
    ''' </summary>
    Public Function TryCopy(strSourceFile As String, strDest As String, Optional bOverwriteExisting As Boolean = False) As Boolean
        Return TryCopy(New clFileName(strSourceFile), New clFileName(strDest), bOverwriteExisting)
    End Function

    Public Function TryCopy(oSourceFile As clFileName, oDest As clFileName, Optional bOverwriteExisting As Boolean = False) As Boolean
        Dim strSource As String = oSourceFile.BuildUp()
        Dim strDest As String = oDest.BuildUp()
        ' Up to three attempts. Success returns True immediately; exhausting all attempts returns
        ' False.
        For n As Integer = 1 To 3
            ' Only when both ends are on the real file system is File.Copy used. Otherwise the
            ' copy runs as a stream through the storage providers.
            If clArchiveStorage.GetArchiveStorageProvider(strSource).IsRealFilesystem AndAlso clArchiveStorage.GetArchiveStorageProvider(strDest).IsRealFilesystem Then
                Try
                    ' #35726: Wenn das Ziel durch mehrere Verzeichnisstrukturen genestet ist, dann können wir es bei der Installation evtl. noch nicht geben.
                    ' -> Also immer dafür sorgen, dass es existiert.
                    CheckPath(New clFileName(strDest).Path, True)
                    System.IO.File.Copy(strSource, strDest, bOverwriteExisting)
                    If FileExist(strDest) Then
                        Return True
                    Else
                        TraceWarn("mdTools.TryCopy: strDest file not found after copying from '" & strSource & "' to '" & strDest & "'")
                    End If
                Catch ex As Exception
                    TraceWarn("mdTools.TryCopy: Exception trying to copy from '" & strSource & "' to '" & strDest & "': " & ex.Message)
                    ' The existing-file error is not retried when overwriting is off, because
                    ' repeating the copy cannot succeed.
                    If Not bOverwriteExisting AndAlso TypeOf ex Is System.IO.IOException AndAlso System.Runtime.InteropServices.Marshal.GetHRForException(ex) = -2147024816 Then
                        ' File exists
                        Return False
                    End If
                    If n < 3 Then
                        System.Threading.Thread.Sleep(FILE_ACTION_RETRY_BREAK)
                    End If
                End Try
            Else
                Dim ssSource As clArchiveStorageSpec = clArchiveStorage.GetStorageSpec(strSource)
                Dim ssDest As clArchiveStorageSpec = clArchiveStorage.GetStorageSpec(strDest)
                Try
                    ' On non-file-system storage an existing target without overwrite returns
                    ' False immediately.
                    If ssDest.Exists AndAlso Not bOverwriteExisting Then
                        Return False
                    End If
                    Using oSource As System.IO.Stream = ssSource.AsStream(System.IO.FileAccess.Read), oDestStream As System.IO.Stream = ssDest.AsStream(IO.FileAccess.Write)
                        oSource.CopyTo(oDestStream)
                        ' The committed name from the provider is split back into oDest, so
                        ' callers see the final stored location.
                        oDest.SplitUp(ssDest.StorageProvider.Commit(oDestStream, strDest))
                    End Using
                    Return True
                Catch ex As Exception
                    TraceWarn("mdTools.TryCopy (" & ssDest.StorageProvider.ArchiveStorageType.ToString() & "): Exception trying to copy from '" & strSource & "' to '" & strDest & "': " & ex.Message)
                    If n < 3 Then
                        System.Threading.Thread.Sleep(FILE_ACTION_RETRY_BREAK)
                    End If
                End Try
            End If
        Next ' For n = 1 To 3
        Return False
    End Function

    Public Sub TrySetAttrNormal(strFileName As String)
        Try
            ' Clears attributes such as read-only so that later reads or deletes are not blocked;
            ' failures are ignored.
            SetAttr(strFileName, vbNormal)
        Catch ex As Exception
            SilentlyIgnoreException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Rotate the file into "old" versions
    ''' </summary>
    ''' <param name="strFilePath">Full Filepath without .nr</param>
    ''' <param name="nNumOldVersions">Number of old file versions (rotated .nr files)</param>
    Public Sub RotateFile(strFilePath As String, nNumOldVersions As Integer)
        ' Example with 2 versions: delete "f.2", move "f.1" to "f.2", move "f" to "f.1". After
        ' that "f" is free for a new write.
        TryKill(strFilePath & "." & nNumOldVersions)
        For n As Integer = nNumOldVersions - 1 To 0 Step -1
            Dim strTo As String = strFilePath & "." & (n + 1)
            Dim strFrom As String = If(n > 0, strFilePath & "." & n, strFilePath)
            If clArchiveStorage.Exists(strFrom) Then
                TryRename(strFrom, strTo)
            End If
        Next
    End Sub

    Public Sub WriteFileWithBackup(strFilePath As String, strContents As String, Optional nNumBackups As Integer = 5)
        ' Rotation frees the base name before the new content is written.
        RotateFile(strFilePath, nNumBackups)
        System.IO.File.WriteAllText(strFilePath, strContents)
    End Sub

    Public Function IsNewerVersion(strNewFile As String, strOldFile As String) As Boolean
        ' Attributes are cleared on both files before their versions are read.
        TrySetAttrNormal(strNewFile)
        TrySetAttrNormal(strOldFile)

        Dim org As String = clFileVersionInfo.VerFile(strOldFile)
        Dim new1 As String = clFileVersionInfo.VerFile(strNewFile)
        ' Compares the version strings as text.
        Return new1 > org
    End Function

    Public Function CurrentExePath() As String
        ' When the entry assembly is a ".dll" hosted by an exe of the same base name, this yields
        ' the exe path.
        Return System.Reflection.Assembly.GetEntryAssembly.Location.Replace(".dll", ".exe")
    End Function

    Public Sub RestartApp()
        Dim oFrm As New frmSimplePleaseWaitMessageForm("Die Software wird neu gestartet ...")
        oFrm.Show()
        If GetMainForm()?.Form IsNot Nothing Then GetMainForm().Form.Hide()
        ' DoEvents lets the wait form paint and the main form hide before the short pause and the
        ' new process start.
        Application.DoEvents()
        System.Threading.Thread.Sleep(500)

        ' Clears the current switches so that they are not carried into the restart arguments.
        CommandLine.Switches.Clear()
        ShellExecute("OPEN", CurrentExePath(), CommandLine.GetCommandLine(, {"settings"}))
        ExitApplication()
    End Sub

    Public Function TryRestartApp(strFileName As String, Optional strAdditionalStartArguments As String = "") As Boolean
        Try
            Dim oFrm As New frmSimplePleaseWaitMessageForm("Die Software wird neu gestartet ...")
            oFrm.Show()
            If GetMainForm()?.Form IsNot Nothing Then GetMainForm().Form.Hide()

            ' Arguments are the rebuilt command line plus the extra arguments. The wait form is
            ' disposed only after the process has started.
            Dim oStartInfo = New ProcessStartInfo(strFileName, CommandLine.GetCommandLine(, {"settings"}) & " " & strAdditionalStartArguments)
            Process.Start(oStartInfo)
            oFrm.Dispose()
            ExitApplication()
            Return True
        Catch ex As Exception
            LogException("mdAutoUpdate.TryRestartApp", ex)
            Return False
        End Try
    End Function

    Public Function CheckOSCompatiblity() As Boolean
        Dim strSPVersion As String = Environment.OSVersion.ServicePack
        ' Takes the first character after the last space, so "Service Pack 3" becomes "3". MakeInt
        ' converts it for the checks below.
        If IsNotEmpty(strSPVersion) AndAlso strSPVersion.Contains(" "c) Then
            strSPVersion = strSPVersion.Substring(strSPVersion.LastIndexOf(" "c) + 1, 1)
        End If

        Dim realOSVersion As String = Environment.OSVersion.Version.Major.ToString() & "." & Environment.OSVersion.Version.Minor.ToString()
        Dim strMinOSVersion As String = "6.0"
        Dim nSPVersion As Integer = MakeInt(strSPVersion)


        Select Case realOSVersion
            Case "5.1"
                Return nSPVersion >= 3 'Windows XP cmp minimum SP3 OS
            Case "5.2"
                Return nSPVersion >= 2 'Windows XP x64 / Server 2003 minimum SP2
            Case "6.0"
                Return True 'Vista, ok since SP1
            Case "6.1"
                Return True 'Windows 7 ok since SP1
            Case "6.2"
                Return True 'Windows 8 has no SP, since it also updates to Blue and other system patches automatically
            Case Else
                'Current and potentially future os versions
                Return realOSVersion >= strMinOSVersion
        End Select
    End Function

    Public Function CheckOSNetVersion() As Boolean
        ' Reads "Install" under the v4 Full key; a missing value defaults to "0" and gives False.
        Return MakeBool(RegGetSetting(Microsoft.Win32.Registry.LocalMachine, "SOFTWARE\Microsoft\NET Framework Setup\NDP\v4\Full", "Install", "0"))
    End Function

    Public Function Isx64() As Boolean
        Return Environment.Is64BitProcess
    End Function

    Public Function GetMyVersion(Optional bIncludeChannelName As Boolean = False) As String
        ' Version of the entry assembly's file, optionally with its channel name.
        Return GetExeVersion(System.Reflection.Assembly.GetEntryAssembly().Location, bIncludeChannelName)
    End Function

    Public Function GetExeVersion(strExeFilePath As String, Optional bIncludeChannelName As Boolean = False) As String
        Dim oInfo As FileVersionInfo = FileVersionInfo.GetVersionInfo(strExeFilePath)
        ' Uses the four file-version parts. When requested, a non-empty Comments field is appended
        ' as the channel, as in "<version> - Beta".
        Dim strh As String = clFileVersionInfo.FormatVersion(oInfo.FileMajorPart, oInfo.FileMinorPart, oInfo.FileBuildPart, oInfo.FilePrivatePart)
        If bIncludeChannelName AndAlso IsNotEmpty(oInfo.Comments) Then
            strh &= " - " & oInfo.Comments
        End If
        Return strh
    End Function

    Public Function GetMyCoreVersion() As String
        ' The two named products read a custom core-version attribute from the entry assembly.
        ' Others use the executing assembly's file version.
        If Software = enSoftware.enIxbeRen OrElse Software = enSoftware.enDalmeRia Then
            Return GetExeCoreVersion(System.Reflection.Assembly.GetEntryAssembly().Location)
        Else
            Return GetExeVersion(Reflection.Assembly.GetExecutingAssembly().Location)
        End If
    End Function

    Public Function GetExeCoreVersion(strExeFilePath As String) As String
        ' LoadFrom loads the file as an assembly to read its attribute; without the attribute the
        ' result is an empty string.
        Dim attr = Reflection.Assembly.LoadFrom(strExeFilePath).GetCustomAttribute(GetType(AssemblyCoreVersionAttribute))
        If attr Is Nothing Then Return String.Empty
        With New Version(CType(attr, AssemblyCoreVersionAttribute).Version)
            Return clFileVersionInfo.FormatVersion(.Major, .Minor, .Build, .Revision)
        End With
    End Function

    ''' <summary>
    ''' Returns 0 when the running version equals the stored one. It returns 1 when nothing is
    ''' stored or the running version is newer, and 2 when the running version is older, meaning an
    ''' update is available. The stored value is compared without its channel suffix.
    ''' </summary>
    Public Function CheckFrontendVersion() As Integer
        CheckFrontendVersion = 0
        Dim strMyVersion As String = GetMyVersion()


        Dim strOrgFileVersion As String = Settings.DBProps.FrontEndVersionNET.Value.Split("-"c)(0).Trim()

        If strOrgFileVersion = "" Then
            strOrgFileVersion = ""
            CheckFrontendVersion = 1 'Initial angelegt
        ElseIf strMyVersion < strOrgFileVersion OrElse strOrgFileVersion = "" Then
            CheckFrontendVersion = 2 'update available
        ElseIf strMyVersion > strOrgFileVersion Then
            CheckFrontendVersion = 1 'version saved
        End If

    End Function

    Friend Sub SaveCurrentFrontendVersion()
        ' Stores the version with its channel name; readers strip the suffix again by splitting on
        ' "-".
        Settings.DBProps.FrontEndVersionNET.Value = GetMyVersion(True)
    End Sub

    Public Function GetDefaultApp(ByVal strAppName As String, ByVal strCustom As String) As Byte()
        Dim wc = CreateWebClient()
        Dim strVersion As String = GetMyVersion(True)
        ' Only the first two dot-separated parts are used. Example: "4.12.0513 - Beta" gives "4"
        ' and "12".
        Dim myVersion As String() = strVersion.Split(".")

        If IsNotEmpty(strCustom) Then
            ' A non-empty custom name is appended after an underscore.
            strCustom = "_" & strCustom
        Else
            strCustom = ""
        End If

        GetDefaultApp = wc.DownloadData("https://updates.vendor.example/update/app_" & strAppName & "_" & myVersion(0) & "." & myVersion(1) & strCustom & ".xml")

    End Function

    ''' <summary>
    ''' Collects every reason that blocks an update into colErrors and returns True only when none
    ''' was added. A differing major version is always an error. A lower new version adds an error
    ''' only if the user declines the downgrade (answer 1000). Version-dependent checks key on the
    ''' second dot part, compared as text against fixed thresholds.
    ''' </summary>
    Friend Function CheckVersionForUpdate(strNewVersion As String, strOldVersion As String, colErrors As List(Of String)) As Boolean
        Dim oNewVersion As String() = strNewVersion.Split(".")

        If New Version(strNewVersion).Major <> New Version(strOldVersion).Major Then
            colErrors.Add(_T("Der Softwaretyp passt nicht mit dem aktuellen Softwaretyp überein."))
        End If

        If New Version(strNewVersion) < New Version(strOldVersion) Then
            If ShowInfo(Nothing, "Versions-Downgrade?", $"Die neue Version {strNewVersion} ist älter als die aktuelle Version {strOldVersion}." & vbCrLf & "Downgrade erlauben?", Nothing, Nothing, New String() {_Option("Nein. Aktuelle Version behalten", 1000), _Option("Ja. Downgrade auf ÄLTERE Version", FILE_ACTION_RETRY_BREAK)}) = 1000 Then
                colErrors.Add(_T("Die neue Version ist älter als die aktuelle Version."))
            End If
        End If

        'jede software prüfen
        If oNewVersion.Length > 1 Then
            If ("20" <= oNewVersion(1)) Then
                ' From this threshold on, each of the listed new subsystems must be switched on in
                ' the database properties, and each one that is off adds its own error.
                If Not Settings.DBProps.UseNewAddresses.Value Then
                    colErrors.Add(_T("Updates auf neuere Versionen erfordern die Nutzung des Adresssystems."))
                End If
                If Not Settings.DBProps.UseNewCalculation.Value Then
                    colErrors.Add(_T("Updates auf neuere Versionen erfordern die Nutzung des neuen Berechnungssystems."))
                End If
                If Not Settings.DBProps.UseNewBankAccounts.Value Then
                    colErrors.Add(_T("Updates auf neuere Versionen erfordern die Nutzung der neuen Bankverbindungen."))
                End If
                If Not Settings.DBProps.UseNewBankAccountUsage.Value Then
                    colErrors.Add(_T("Updates auf neuere Versionen erfordern die Nutzung von Zweckkonten."))
                End If
                If Not Settings.DBProps.UseNewFondsCosts.Value Then
                    colErrors.Add(_T("Updates auf neuere Versionen erfordern die Nutzung der neuen Kostenberechnungen."))
                End If
                If Not Settings.DBProps.UseNewQueryDesigner.Value Then
                    colErrors.Add(_T("Updates auf neuere Versionen erfordern die Nutzung des neuen Abfragedesigners."))
                End If
            End If
        End If

        If oNewVersion.Length > 1 Then
            ' From this threshold on, receipts must not be stored in the database.
            If ("22" <= oNewVersion(1)) AndAlso Settings.DBProps.StoreReceiptsInDatabase.Value Then
                colErrors.Add(_T("Updates auf neuere Versionen erfordern das Speichern von Belegen auf der Festplatte anstatt in der Datenbank."))
            End If
        End If

        'sichtprüfung auf irgendweche Versionen
        If oNewVersion.Length > 1 Then
            If ("23" <= oNewVersion(1)) Then
                'Grundlage für die Sortierung Cast(8000 as Integer)
                Dim lstProbeStringFieldsToIntegerConversion = New List(Of String)
                ' The data block is taken from the pool and returned at End Using.
                Using oDB As clDataBlock = clDataBlockPool.Acquire("frmExeUpdate")
                    Dim testFields = New String() {"63811", "6L802", "73803", "7G808", "7I800", "7P802", "7S802", "A2816", "G1805", "I1800", "P1810", "P6803", "Q1804", "R0809", "R2802", "S2801"}
                    For Each fieldId In testFields 'Die guten Kandidaten aus DDC
                        ' Fields not present in the field map are skipped, so they can never
                        ' produce an error.
                        If Not mdGlobals.FieldMap.ContainsKey(fieldId) Then
                            Continue For
                        End If
                        Dim entry = mdGlobals.FieldMap(fieldId)
                        Try
                            'Effizienterston was wir können (SQL)
                            Dim myQuery = New clSQLQueryNew(entry.Table)
                            ' Selects only the cast column. If the database cannot convert any
                            ' stored value, the query throws and the field is listed as blocking.
                            myQuery.Fields.Add(New clSQLQueryNew.clAdvancedSubqueryField($"Cast( {entry.RealFieldName} AS Integer)", "TEST_SORT"))
                            Dim someValue = oDB.GetDataEngine().GetDataTableFromQuery(myQuery, True)
                            'Then this seems fine (no other columns)
                        Catch exce As Exception
                            lstProbeStringFieldsToIntegerConversion.Add($"{entry.Table.SQLTableName}: Feld {entry.RealFieldName} ({entry.FieldID})")
                        End Try
                    Next
                End Using

                If lstProbeStringFieldsToIntegerConversion.Count > 0 Then
                    Dim intro As String = "Die Umstellung aller Sortierungsfelder auf den Datentyp Ganzzahl kann nicht automatisch durchgeführt werden, da in folgenden Tabellen Texte in den Spalten stehen, die nicht automatisch in Zahlen konvertiert werden können: "

                    intro &= vbCrLf & String.Join(vbCrLf, lstProbeStringFieldsToIntegerConversion.ToArray())
                    intro &= vbCrLf & "Die Datenbank muss vom Support zuerst bereinigt werden."
                    colErrors.Add(intro)
                End If
            End If
        End If

        If oNewVersion.Length > 1 Then
            If ("29" <= oNewVersion(1)) Then
                'Check if deprecated option "BuchungssystemBankImHaben" is set. If yes the database Update is canceled
                Using oDB As clDataBlock = clDataBlockPool.Acquire("frmExeUpdate")
                    ' Reads the value column of the property row whose key equals the option name.
                    ' A True result blocks the update.
                    Dim myQuery = New clSQLQueryNew(xtbl.PM.Table)
                    myQuery.Fields.Add("93001")
                    myQuery.Where.AddSimplePart("93000", "BuchungssystemBankImHaben")
                    If oDB.GetDataEngine().GetBoolFromQuery(myQuery) Then
                        colErrors.Add(_T("Updates auf neuere Versionen erfordern, das die Einstellung BuchungssystemBankImHaben nicht aktiviert ist, da diese Option entfernt wird."))
                    End If
                End Using
            End If
        End If

        If oNewVersion.Length > 1 Then
            If ("31" <= oNewVersion(1)) Then
                Dim lstProbeStringFieldsToIntegerConversion = New List(Of String)
                Using oDB As clDataBlock = clDataBlockPool.Acquire("frmExeUpdate")
                    Dim testFields = New String() {"R7803", "R0803", "S3807"}
                    For Each fieldId In testFields
                        If Not mdGlobals.FieldMap.ContainsKey(fieldId) Then
                            Continue For
                        End If
                        Dim entry = mdGlobals.FieldMap(fieldId)
                        Try
                            Dim myQuery = New clSQLQueryNew(entry.Table)
                            ' Same probe as above for a second set of fields; any cast failure
                            ' lists the field.
                            myQuery.Fields.Add(New clSQLQueryNew.clAdvancedSubqueryField($"Cast( {entry.RealFieldName} AS Integer)", "TEST_INTERVALL"))
                            Dim someValue = oDB.GetDataEngine().GetDataTableFromQuery(myQuery, True)
                        Catch exce As Exception
                            lstProbeStringFieldsToIntegerConversion.Add($"{entry.Table.SQLTableName}: Feld {entry.RealFieldName} ({entry.FieldID})")
                        End Try
                    Next
                End Using
                If lstProbeStringFieldsToIntegerConversion.Count > 0 Then
                    Dim intro As String = "Die Umstellung der Risiko-Intervalle auf den Datentyp Ganzzahl kann nicht automatisch durchgeführt werden, da in folgenden Tabellen Texte in den Spalten stehen, die nicht automatisch in Zahlen konvertiert werden können: "
                    intro &= vbCrLf & String.Join(vbCrLf, lstProbeStringFieldsToIntegerConversion.ToArray())
                    intro &= vbCrLf & "Die Datenbank muss vom Support zuerst bereinigt werden."
                    colErrors.Add(intro)
                End If
            End If
        End If

        ' The caller shows colErrors. Blocks whose threshold does not apply add nothing.
        If colErrors.Count > 0 Then
            Return False
        End If
        Return True
    End Function

End Module
