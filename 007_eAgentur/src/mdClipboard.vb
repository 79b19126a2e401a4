''' <summary>
''' Reads CSV data placed on the clipboard under the "csv" format into a DataTable named
''' "Clipboard". The header, delimiter, quote and line-limit options go to clCSVImport. Returns
''' Nothing when the clipboard holds no such data.
''' </summary>
Module mdClipboard
    Public Function GetRecordsetFromClipBoard(Progress As clProgressCallback, pbHeaderExist As Boolean, strDelimiter As String, strQuote As String, lMaxLines As Integer, bFetchMode As Boolean) As DataTable
        Dim oStream = DirectCast(Clipboard.GetDataObject().GetData("csv"), System.IO.MemoryStream)
        If oStream Is Nothing Then Return Nothing

        Dim lSize = CInt(oStream.Length)
        Dim oStreamReader As New System.IO.StreamReader(oStream, System.Text.Encoding.Default)

        Dim oDataTable = clCSVImport.GetRecordsetFromStream(Progress, oStreamReader, lSize, pbHeaderExist, strDelimiter, strQuote, lMaxLines)
        oDataTable.TableName = "Clipboard"

        Return oDataTable
    End Function

End Module
