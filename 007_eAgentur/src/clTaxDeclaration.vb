''' <summary>
''' Produces an export file for a reporting record and returns its export path, or Nothing on
''' failure. It resolves the reporting record, loads its header, base row and report lines, builds a
''' file name under the export folder, hands generation to the FEIN generator, then saves the
''' header.
''' </summary>
Public Class clTaxDeclaration
  

    Public Const REPORTING_TOKEN_FEIN As String = "FEIN"
    Public Const FO_FEIN As String = "FO_FEIN"

    Public Shared Function CreateDatei(DataBlock As clDataBlock, oRI As clRowIdentifier, strReportingType As String) As String
        ' Forwards Nothing as the submission type.
        Return CreateDatei(DataBlock, oRI, strReportingType, Nothing)
    End Function

    Public Shared Function CreateDatei(DataBlock As clDataBlock, oRI As clRowIdentifier, strReportingType As String, oPatchType As Meldewesen.mdReporting.enSubmissionType) As String

        Dim oMeldung As clRowIdentifier
        Dim oFile As clFileTransmission = Nothing
        ' For a C6 row, the reporting record is found through the transmission's MeldungsID and
        ' owner in the ML table; otherwise oRI is the record itself and oFile stays Nothing.
        If oRI.TableID = "C6" Then
            oFile = New clFileTransmission(DataBlock, oRI)
            oMeldung = New clRowIdentifier(oFile.MeldungsID, oFile.Owner, xtbl.ML.Table)
        Else
            oMeldung = oRI
        End If
        Dim oKopf As clRowData = clReporting.GetKopf(DataBlock, oMeldung)

        Dim oBasis As clRowData

        ' The GS key comes from Q332A when filled, else from Q362A; the owner always comes from
        ' Q3999.
        If oKopf.FieldData("Q332A", Nothing).Empty Then
            oBasis = DataBlock.QueryRow(New clRowIdentifier(oKopf.FieldData("Q362A", Nothing).ValueString,
                                                    oKopf.FieldData("Q3999", Nothing).ValueString, xtbl.GS.Table), False)
        Else
            oBasis = DataBlock.QueryRow(New clRowIdentifier(oKopf.FieldData("Q332A", Nothing).ValueString, oKopf.FieldData("Q3999", Nothing).ValueString, xtbl.GS.Table), False)
        End If

        '' Hole alle Berichte
        Dim oLines As List(Of clRowData) = clReporting.GetReports(DataBlock, oKopf, oMeldung)

        Try

            Dim strFullFN As String = Settings.DBProps.ExportPath.FixedPathValue & "Meldungen\"
            mdTools.CheckPath(strFullFN, True, Nothing)
            clReporting.AppendGenericFilename(strFullFN, strReportingType, oKopf, False)

            ' Only FO_FEIN generates content; other types keep the generic name, and the header is
            ' still saved.
            Select Case strReportingType
                Case FO_FEIN
                    strFullFN = clTaxDeclarationFEIN.ReportingFEIN(DataBlock, oKopf, oBasis, oLines, strFullFN, oFile, oPatchType)
            End Select

            ' Saving after generation persists any header changes the generator made.
            oKopf.Save(DataBlock, Nothing, Nothing)

            Return mdTools.MakeExportPath(strFullFN)

        Catch exReportAbort As clReportingAbortException
            Return Nothing
        Catch ex As Exception
            mdTools.ShowError(ex, _T("Die Dateierzeugung ist fehlgeschlagen.", Nothing), True)
        End Try
        Return Nothing


    End Function

End Class
