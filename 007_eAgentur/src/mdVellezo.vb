' Exports one customer or contract as an in-memory zip. ExportDataRaw builds the JSON. ExportData
' writes that JSON to a temporary file, adds the files listed in the settings' MetaInfo, zips
' everything, and removes the temporary file and folder.
Imports System.IO
Imports eAgentur.xtbl
Imports eAgentur.xtbl.VT
Imports ICSharpCode.SharpZipLib.Zip
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Converters

Public Module mdVellezo

    Public Function ExportDataRaw(oSettings As clOpenDataSettings, oKey As clRowIdentifier) As String

        ' This changes the caller's settings object, so every export loads sub-objects. Keys
        ' outside tables "10" and "20" give an empty string, which is still zipped as
        ' investments.json.
        oSettings.FillSubData = True

        If (oKey.TableID = "10") Then
            Dim customers As New clVellezoCustomersList(oSettings, {oKey})

            Return SerializeToJson(customers)
        ElseIf (oKey.TableID = "20") Then
            Dim contracts As New clVellezoContractsList(oSettings, {oKey})

            Return SerializeToJson(contracts)
        Else
            Return ""
        End If

    End Function

    Public Function ExportData(oSettings As clOpenDataSettings, oKey As clRowIdentifier) As Byte()
        oSettings.ExportFormat = clOpenDataSettings.enOpendataExportFormat.JSON

        Dim strJson = ExportDataRaw(oSettings, oKey)

        Dim strTempFolder As String = GetTemporaryFileName("dir", True, "", "").BuildUp

        Dim strTempFileName = "investments.json"
        Dim strZipFileName = strTempFileName
        strTempFileName = strTempFolder & System.IO.Path.DirectorySeparatorChar & strTempFileName
        CheckPath(strTempFolder, True, Nothing)
        WriteBinaryFile(strTempFileName, System.Text.Encoding.UTF8.GetBytes(strJson))

        ' Maps each zip entry name to its file path on disk. MetaInfo.FileInfos is read only after
        ' ExportDataRaw has run.
        Dim colFiles As New Dictionary(Of String, String)
        colFiles.Add(strZipFileName, strTempFileName)

        For Each fi As clOpenDataMetaInfo.clOpenDataFileInfo In oSettings.MetaInfo.FileInfos
            ' An entry name may repeat only with an identical path; a different path throws
            ' instead of picking one.
            If (colFiles.ContainsKey(fi.ZipFilePath)) Then
                If (Not colFiles(fi.ZipFilePath).Equals(fi.FilePath)) Then
                    Throw New clOpenDataException(_TF("Für die Datei {0} wurde ein unterschiedlicher Dateipfad gefunden ({1} und {2})", fi.ZipFilePath, fi.FilePath, colFiles(fi.ZipFilePath)))
                End If
            Else
                colFiles.Add(fi.ZipFilePath, fi.FilePath)
            End If

        Next

        Dim ms As New System.IO.MemoryStream
        Dim oZfs = StreamZip(ms, colFiles, Nothing)
        oZfs.Finish()
        oZfs.Close()

        ' Cleanup errors are ignored so the finished archive is still returned.
        ' MemoryStream.ToArray works even after the stream is closed.
        Try
            File.Delete(strTempFileName)
            Directory.Delete(strTempFolder)
        Catch ex As Exception
            SilentlyIgnoreException(ex)
        End Try

        Return ms.ToArray
    End Function

End Module
