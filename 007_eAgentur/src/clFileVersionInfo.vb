''' <summary>
''' Produces version text for a file: for a path ending in lower-case ".zip" it returns the contents
''' of the neighbouring "&lt;name&gt;.zip.txt" or an empty string, otherwise the file's version
''' resource; any exception yields an empty string. FormatVersion joins major, two-digit minor, then
''' build directly followed by a three-digit private part, so 1, 2, 3, 4 gives "1.02.3004".
''' </summary>
Public Class clFileVersionInfo

    Public Shared Function VerFile(strFileName As String) As String
        Try
            strFileName = IO.Path.GetFullPath(strFileName)
            If strFileName.EndsWith(".zip") Then
                If System.IO.File.Exists(strFileName & ".txt") Then
                    Return System.IO.File.ReadAllText(strFileName & ".txt")
                Else
                    Return ""
                End If
            Else
                Dim oInfo As FileVersionInfo = FileVersionInfo.GetVersionInfo(strFileName)
                Return FormatVersion(oInfo.FileMajorPart, oInfo.FileMinorPart, oInfo.FileBuildPart, oInfo.FilePrivatePart)
            End If
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Public Shared Function VerFile(oVersion As Version) As String
        Return FormatVersion(oVersion.Major, oVersion.Minor, oVersion.Build, oVersion.Revision)
    End Function

    Friend Shared Function FormatVersion(lMajor As Integer, lMinor As Integer, lBuild As Integer, lPrivate As Integer) As String
        Return lMajor.ToString & "." & lMinor.ToString("00") & "." & lBuild.ToString("0") & lPrivate.ToString("000")
    End Function
End Class
