Imports System.IO

''' <summary>
'''   Temporäre Dateien und Ordner im Temp-Pfad der Anwendung (mdGlobals.TempPath)
''' </summary>
Public Module mdTemporaryFiles

    Private ReadOnly gDeleteOnExit As New List(Of String)

    ''' <summary>
    '''   Liefert einen freien Dateinamen "~mimevel_[Marker_][Name]" im Temp-Pfad
    ''' </summary>
    ''' <param name="strExtension">Endung mit oder ohne Punkt; "Folder" legt einen Ordner an</param>
    ''' <param name="bDeleteOnExit">Datei bzw. Ordner wird beim Programmende gelöscht</param>
    ''' <param name="strPrefix">Anfang des Dateinamens; ohne Namen wird ein eindeutiger Name gebildet</param>
    ''' <param name="strMarker">Kennzeichen für sensible Daten, steht vor dem Namen</param>
    Public Function GetTemporaryFileName(strExtension As String, Optional bDeleteOnExit As Boolean = True, Optional strPrefix As String = "", Optional strMarker As String = "") As clFileName
        Dim strDir As String = TempPath
        If String.IsNullOrEmpty(strDir) Then strDir = Path.GetTempPath()
        Directory.CreateDirectory(strDir)

        Dim strBase As String = "~mimevel_" & If(String.IsNullOrEmpty(strMarker), "", strMarker & "_") & MakeText(strPrefix)
        If String.IsNullOrEmpty(strPrefix) Then strBase &= Guid.NewGuid.ToString("N")

        Dim oFN As New clFileName(Path.Combine(strDir, strBase & "." & MakeText(strExtension).TrimStart("."c)))
        Dim strFileName As String = oFN.FileName
        Dim n As Integer = 1
        While File.Exists(oFN.BuildUp()) OrElse Directory.Exists(oFN.BuildUp())
            oFN.FileName = strFileName & "_" & n
            n += 1
        End While

        If String.Equals(strExtension, "Folder", StringComparison.OrdinalIgnoreCase) Then
            Directory.CreateDirectory(oFN.BuildUp())
        End If
        If bDeleteOnExit Then
            SyncLock gDeleteOnExit
                If gDeleteOnExit.Count = 0 Then AddHandler AppDomain.CurrentDomain.ProcessExit, AddressOf DeleteTemporaryFiles
                gDeleteOnExit.Add(oFN.BuildUp())
            End SyncLock
        End If
        Return oFN
    End Function

    Private Sub DeleteTemporaryFiles(sender As Object, e As EventArgs)
        SyncLock gDeleteOnExit
            For Each strPath In gDeleteOnExit
                Try
                    If Directory.Exists(strPath) Then
                        Directory.Delete(strPath, True)
                    ElseIf File.Exists(strPath) Then
                        File.Delete(strPath)
                    End If
                Catch ex As IOException
                    ' still in use: the file stays in the temp path
                Catch ex As UnauthorizedAccessException
                End Try
            Next
            gDeleteOnExit.Clear()
        End SyncLock
    End Sub

End Module
