Imports System.IO
Imports System.IO.Compression

''' <summary>
''' OpenData export of customers, contracts, affiliates and compliances as one ZIP: the data file
''' (XML or JSON, as the partner's OpenData setting says) and, on request, the records' files.
''' </summary>
Public Class clInvestmentData

    ''' <summary>
    ''' The kinds of OpenData documents, by schema and version
    ''' </summary>
    Public Enum enOpendataDocument
        enUndefined = 0
        enCustomerV1
        enContractV1
        enAffiliateV1
        enComplianceV1
        enCustomerV2
        enContractV2
        enAffiliateV2
    End Enum

    Private Const DATA_FILE_NAME As String = "data"

    Private moSettings As clOpenDataSettings

    Public Sub New(oDataBlock As clDataBlock, strPartner As String)
        moSettings = New clOpenDataSettings(oDataBlock, strPartner)
    End Sub

    ''' <summary>
    ''' Exports the records into a ZIP and returns its bytes; strData receives the data file's text.
    ''' All keys must belong to one table (customers, contracts, affiliates or compliances).
    ''' </summary>
    ''' <param name="bWithFiles">add the files of each record with an extension the setting allows</param>
    Public Function ExportData(colKeys As List(Of clRowIdentifier), ByRef strData As String, bWithFiles As Boolean,
                               Optional oProgress As clProgressCallback = Nothing, Optional strDataFileName As String = Nothing) As Byte()
        strData = mdOpenData.ExportDataRaw(moSettings, colKeys)
        Dim strExtension As String = If(moSettings.ExportFormat = clOpenDataSettings.enOpendataExportFormat.JSON, ".json", ".xml")
        Using oStream As New MemoryStream()
            Using oZip As New ZipArchive(oStream, ZipArchiveMode.Create, True)
                Using oWriter As New StreamWriter(oZip.CreateEntry(Coalesce(strDataFileName, DATA_FILE_NAME & strExtension)).Open(), New System.Text.UTF8Encoding(False))
                    oWriter.Write(strData)
                End Using
                If bWithFiles Then
                    oProgress?.Start()
                    For Each oKey In colKeys
                        For Each oFile In clFile.GetRelatedFiles(moSettings.DataBlock, oKey)
                            If Not moSettings.AllowedFileExtensions.Contains(Path.GetExtension(oFile.FileName).TrimStart("."c).ToLowerInvariant()) Then Continue For
                            Using oEntry = oZip.CreateEntry(oKey.TableID & "_" & oKey.Key & "/" & Path.GetFileName(oFile.FileName)).Open()
                                Dim arrBytes = oFile.GetBytes()
                                oEntry.Write(arrBytes, 0, arrBytes.Length)
                            End Using
                        Next
                        oProgress?.IncrementQuick(1)
                    Next
                End If
            End Using
            Return oStream.ToArray()
        End Using
    End Function

    ''' <summary>
    ''' The text of the data file (the XML or JSON entry at the top of the ZIP), Nothing when there is none
    ''' </summary>
    Public Shared Function ExtractDataFileFromZip(strZipFilePath As String) As String
        Using oZip As ZipArchive = ZipFile.OpenRead(FixPath(strZipFilePath))
            Dim oEntry = oZip.Entries.FirstOrDefault(Function(e) Not e.FullName.Contains("/") AndAlso
                                                        (e.Name.EndsWith(".xml", StringComparison.OrdinalIgnoreCase) OrElse e.Name.EndsWith(".json", StringComparison.OrdinalIgnoreCase)))
            If oEntry Is Nothing Then Return Nothing
            Using oReader As New StreamReader(oEntry.Open(), System.Text.Encoding.UTF8)
                Return oReader.ReadToEnd()
            End Using
        End Using
    End Function

End Class
