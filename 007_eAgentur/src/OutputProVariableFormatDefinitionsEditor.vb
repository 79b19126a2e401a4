' Supplies a modal property-grid editor that opens the variable format definitions dialog over the
' running main form's data block, and it also provides shared update checks. The checks refuse an
' upgrade from versions below a set minimum. They also build a list of package names, each with
' its download location, and detect installed .NET runtimes by scanning the shared host folder.
' GetUpdateDependencies asks GetDotNetVersionRelease, which takes the highest result of
' GetDotNetVersions.
Imports System.ComponentModel
Imports System.Drawing.Design
Imports System.Windows.Forms.Design

Public Class OutputProVariableFormatDefinitionsEditor
    Inherits UITypeEditor

    ''' <summary>
    ''' The service is kept between calls, so when provider is Nothing the one from an earlier call
    ''' is reused; if none was ever obtained, no dialog opens.
    ''' </summary>
    Private editorService As IWindowsFormsEditorService = Nothing

    Public Overrides Function EditValue(context As ITypeDescriptorContext, provider As IServiceProvider, value As Object) As Object
        If (Not provider Is Nothing) Then editorService = CType(provider.GetService(GetType(IWindowsFormsEditorService)), IWindowsFormsEditorService)

        If (Not editorService Is Nothing) Then

            ' The dialog works on the running main form's data block rather than on value.
            Dim editor As New frmOutputProVariableFormatDefinitionsEditor(mdForm.GetRunningMainForm.DataBlock)

            editorService.ShowDialog(editor)
        End If
        ' The incoming value is handed back unchanged, whether or not the dialog was shown.
        Return value
    End Function


    Public Overrides Function GetEditStyle(context As ITypeDescriptorContext) As UITypeEditorEditStyle
        ' Modal makes the property grid show an ellipsis button for the property, which calls
        ' EditValue.
        Return UITypeEditorEditStyle.Modal
    End Function

    Public Overrides Function GetPaintValueSupported(context As ITypeDescriptorContext) As Boolean
        Return False
    End Function

End Class

Public Class UpdateChecks

    ''' <summary>
    ''' This returns a message that blocks the upgrade, or Nothing when the upgrade may proceed. The
    ''' check compares strings, not numbers, so "3.27.2000" sorts before "3.28.1965" and is refused,
    ''' while versions starting with any other prefix pass.
    ''' </summary>
    Public Shared Function CheckIfUpgradeIsPossible(vb As clVBA, strFromVersion As String) As String
        If strFromVersion.StartsWith("3.") AndAlso strFromVersion < "3.28.1965" Then Return "Update not possible. Please upgrade to latest stable 28 release first: Version 3.28.1965 or newer"
        If strFromVersion.StartsWith("4.") AndAlso strFromVersion < "4.28.0564" Then Return "Update not possible. Please upgrade to latest stable 28 release first: Version 4.28.0564 or newer"
        Return Nothing
    End Function

    Public Shared Function GetUpdateDependencies(vb As eAgentur.clVBA) As String()
        Dim oList As New List(Of String)

        ' The runtime package is added only when no matching 8.x runtime is found or the newest
        ' one is below 8.0.4. For example, with 8.0.2 and 8.0.10 installed, the newest is 8.0.10,
        ' so the package is left out.
        If GetDotNetVersionRelease(8) Is Nothing OrElse GetDotNetVersionRelease(8) < New Version(8, 0, 4) Then oList.Add("dotnet-runtime-8.0.4 " & "https://updates.vendor.example/update/dotnet-8.0.4.pkg")

        oList.Add("textcontrol-34-sp4 " & "https://updates.vendor.example/update/textcontrol34-SP4.pkg")
        oList.Add("common-shared-libs-1.2 " & "https://updates.vendor.example/update/common-shared-libs-1.2.pkg")
        oList.Add("Grapecity-18 " & "https://updates.vendor.example/update/Grapecity-18.pkg")
        oList.Add("TxSpellDictionaries-1.0 " & "https://updates.vendor.example/update/TxSpellDictionaries-1.0.pkg")

        Return oList.ToArray
    End Function

    Public Shared Function GetDotNetVersionRelease(majorRelease As Int32) As Version
        Dim dotNetVersions As List(Of Version) = GetDotNetVersions(majorRelease & ".*")
        ' Version ordering is numeric, so 8.0.10 ranks above 8.0.4; an empty list yields Nothing.
        Return (From x In dotNetVersions Order By x Descending).FirstOrDefault
    End Function

    Public Shared Function GetDotNetVersions(strVersionFilter As String) As List(Of Version)
        Dim dotNetVersions As New List(Of Version)
        'SOFTWARE\dotnet\Setup\InstalledVersions\x64\sharedxhost
        Dim reg As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\dotnet\Setup\InstalledVersions\x64\sharedxhost", False)
        Dim strSharedHostPath As String = reg?.GetValue("Path")
        ' When the registry key or its Path value is missing, this falls back to a dotnet folder
        ' under Program Files.
        If String.IsNullOrEmpty(strSharedHostPath) Then strSharedHostPath = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) & "\dotnet"

        Dim sharedFolderApp As String = strSharedHostPath & "\Shared\Microsoft.NETCore.App"

        If IO.Directory.Exists(sharedFolderApp) Then
            ' The filter is matched against folder names, so "8.*" matches a folder named "8.0.4".
            For Each foundDotNetCoreFile In IO.Directory.GetDirectories(sharedFolderApp, strVersionFilter)
                If Not IO.File.Exists(foundDotNetCoreFile & "\mscorlib.dll") Then Continue For

                Dim strVersion As String = IO.Path.GetFileName(foundDotNetCoreFile)
                ' A version counts only if the desktop runtime of the same version contains
                ' Windows Forms and the name has exactly three dot-separated parts, so
                ' "8.0.0-rc.1" (four parts) is skipped.
                If IO.File.Exists(strSharedHostPath & "\Shared\Microsoft.WindowsDesktop.App\" & strVersion & "\System.Windows.Forms.dll") AndAlso strVersion.Split(".").Length = 3 Then 'And a matching version of Microsoft.WindowsDesktop.App exists.
                    Try
                        ' A folder whose name fails to parse is logged and skipped, and the scan
                        ' goes on.
                        dotNetVersions.Add(Version.Parse(strVersion))
                    Catch ex As Exception
                        mdLogger.LogException("UpdateChecksScript", ex)
                    End Try
                End If
            Next
        End If

        Return dotNetVersions
    End Function

End Class
