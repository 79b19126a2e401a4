' Gives the process and its windows taskbar application IDs derived from a distinct name.
' InitSuperbarProperties must run first: it stores the distinct name and builds the base ID.
' SetWindowGroup extends that base ID, and SetRelaunchCommand passes the distinct name along.
' Every method swallows its errors.
Imports eAgentur.DotNet35

''' <summary>
''' Helper functions using Windows 7 API.
''' </summary>
Friend Class clWindows7Helpers
    Private Const appIdBase As String = "ixbeRen "

    ''' <summary>
    ''' Stays Nothing until InitSuperbarProperties runs; before that, SetWindowGroup concatenates
    ''' only the extension.
    ''' </summary>
    Private Shared baseName As String
    Private Shared distinctName As String = ""


    ''' <summary>
    ''' Eine neue Property für Windows 7 Userinterface setzen:
    ''' </summary>
    Friend Shared Sub InitSuperbarProperties(ByVal distinctName As String)
        Try
            clWindows7Helpers.distinctName = distinctName
            baseName = appIdBase & distinctName
            'Length must not exceed 128 characters or behavior is undefined.
            If baseName.Length > 128 Then baseName = baseName.Left(128)
            Windows7Api.SetProcessAppId(baseName)
        Catch ex As Exception
            SilentlyIgnoreException(ex)
        End Try
    End Sub

    Public Shared Sub SetRelaunchCommand(ByVal windowHandle As IntPtr, ByVal cmd As String, ByVal displayName As String, ByVal iconResourceSpec As String)
        Try
            ' The command is cut to its first 255 characters.
            If cmd.Length > 255 Then cmd = cmd.Substring(0, 255)
            Windows7Api.SetRelaunchCommand(windowHandle, cmd, distinctName, displayName, iconResourceSpec)
        Catch ex As Exception
            SilentlyIgnoreException(ex)
        End Try
    End Sub

    Public Shared Sub SetWindowGroup(ByVal windowHandle As IntPtr, ByVal groupExtension As String)
        Try
            ' Windows given the same extension get the same ID and are grouped together on the
            ' taskbar.
            Windows7Api.SetWindowAppId(windowHandle, baseName & groupExtension)
        Catch ex As Exception
            SilentlyIgnoreException(ex)
        End Try
    End Sub

    Public Shared Sub InitWindows7SuperbarAware(ByVal strSettingsFile As String)
        Try
            ' Hashing the settings file string gives each settings file its own ID, so instances
            ' using different settings files are grouped apart.
            InitSuperbarProperties(clCryptoAPI.CreateHash(strSettingsFile))
        Catch ex As Exception
            SilentlyIgnoreException(ex)
        End Try
    End Sub

End Class
