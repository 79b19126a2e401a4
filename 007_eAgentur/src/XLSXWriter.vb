Imports System.IO
Imports ClosedXML.Excel

Namespace Global.ExcelDataReader

    ''' <summary>
    ''' Schreibt eine DataTable als XLSX-Arbeitsmappe (ClosedXML): optionale Kopfzeilen, dann die
    ''' Spaltenüberschriften und die Zeilen. Vertrauliche Daten bekommen den Vertraulichkeitsvermerk
    ''' als erste Zeile.
    ''' </summary>
    Public Class XLSXWriter

        Public Sub WriteXLSX(strFileName As String, oTable As DataTable, bWriteColumnNames As Boolean, arrHeaderLines As String(), bUseRealFieldNames As Boolean, bContainsSensitiveData As Boolean)
            Using oStream As FileStream = File.Create(strFileName)
                WriteXLSX(oStream, oTable, bWriteColumnNames, arrHeaderLines, bUseRealFieldNames, bContainsSensitiveData)
            End Using
        End Sub

        Public Sub WriteXLSX(oStream As Stream, oTable As DataTable, bWriteColumnNames As Boolean, arrHeaderLines As String(), bUseRealFieldNames As Boolean, bContainsSensitiveData As Boolean)
            Using oWorkbook As New XLWorkbook()
                Dim oSheet = oWorkbook.Worksheets.Add(If(IsEmpty(oTable.TableName), "Daten", oTable.TableName))
                Dim nRow As Integer = 1
                If bContainsSensitiveData Then
                    oSheet.Cell(nRow, 1).Value = Global.eAgentur.mdGlobals.Settings.DBProps.SensitiveInformationMarker.Value
                    nRow += 1
                End If
                For Each strLine In If(arrHeaderLines, {})
                    oSheet.Cell(nRow, 1).Value = strLine
                    nRow += 1
                Next
                If bWriteColumnNames Then
                    For nCol = 0 To oTable.Columns.Count - 1
                        Dim strName = oTable.Columns(nCol).ColumnName
                        oSheet.Cell(nRow, nCol + 1).Value = If(bUseRealFieldNames, strName, Global.eAgentur.mdGlobals.FieldMap.FriendlyNamebyRealName(strName))
                        oSheet.Cell(nRow, nCol + 1).Style.Font.Bold = True
                    Next
                    nRow += 1
                End If
                For Each oRow As DataRow In oTable.Rows
                    For nCol = 0 To oTable.Columns.Count - 1
                        oSheet.Cell(nRow, nCol + 1).Value = XLCellValue.FromObject(If(IsDBNull(oRow(nCol)), Nothing, oRow(nCol)))
                    Next
                    nRow += 1
                Next
                oWorkbook.SaveAs(oStream)
            End Using
        End Sub

    End Class

End Namespace
