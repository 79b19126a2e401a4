''' <summary>
''' Summarises the spool entries of one mass-action run into groups by recipient country, page
''' count, both, or neither, and returns one object per group. GetSendMetaData builds a derived
''' table that reads PageCount and RecipientCountry from each spool row's print-job XML. It wraps
''' that table in a grouping query chosen by the split option and runs it with the run ID as a
''' parameter. Each result row then becomes an instance holding the three properties.
''' </summary>
Public Class clSendMetaData

    Const ALIAS_RecipientCountry = "RecipientCountry"
    Const ALIAS_DocumentPageCount = "DocumentPageCount"
    Const ALIAS_DocumentCount = "DocumentsCount"
    ''' <summary>
    ''' Only the first matching node per print job is read; a job without one yields NULL and forms
    ''' its own group.
    ''' </summary>
    Const PageCountPart = "CONVERT(XML, dbo.unhtml(Config_SP_Spool.SP_PrintJob)).value('(//printjob/PageCount/.)[1]', 'int')"
    Const RecipientsCountriesPart = "CONVERT(XML, dbo.unhtml(Config_SP_Spool.SP_PrintJob)).value('(//printjob/RecipientCountry/.)[1]', 'varchar(50)')"

    Public Property RecipientCountry As String
    Public Property DocumentPageCount As Integer
    Public Property DocumentsCount As Integer

    Public Shared Function GetSendMetaData(oDataBlock As clDataBlock, strMassActionRunID As String, oSortOption As clPrintReportMassActionRunner.enSplitMasterfile) As List(Of clSendMetaData)
        GetSendMetaData = New List(Of clSendMetaData)
        ' The derived table, aliased SpoolMeta, is shared by every branch below; only the outer
        ' SELECT, GROUP BY and ORDER BY differ.
        Dim strFrom As String = String.Format("(
			SELECT PageCount = {0}, RecipientCountry = {1}
			FROM Config_SP_Spool 
			WHERE SP_ZusatzID = @MassActionRunID 
			)SpoolMeta ", PageCountPart, RecipientsCountriesPart)
        Dim strSQL As String = String.Empty
        Select Case oSortOption
            Case clPrintReportMassActionRunner.enSplitMasterfile.SplitByCountry
                ' A code found in Common_LD_Laender is shown as its LD_NameDE name, otherwise as
                ' the raw code; grouping stays by code while sorting uses the displayed value.
                strSQL &= String.Format("SELECT {0} = IsNull((SELECT LD_NameDE FROM Common_LD_Laender WHERE LD_Code = SpoolMeta.RecipientCountry), SpoolMeta.RecipientCountry), COUNT(*) AS {1} 
					FROM {2} 
					GROUP BY SpoolMeta.RecipientCountry 
					ORDER BY {3}", ALIAS_RecipientCountry, ALIAS_DocumentCount, strFrom, ALIAS_RecipientCountry)
            Case clPrintReportMassActionRunner.enSplitMasterfile.SplitByPageCount
                strSQL &= String.Format("SELECT SpoolMeta.PageCount AS {0}, COUNT(*) AS {1} 
					FROM {2} 
					GROUP BY SpoolMeta.PageCount 
					ORDER BY {3}", ALIAS_DocumentPageCount, ALIAS_DocumentCount, strFrom, ALIAS_DocumentPageCount)
            Case clPrintReportMassActionRunner.enSplitMasterfile.SplitByCountryAndPageCount
                strSQL &= String.Format("SELECT {0} = IsNull((SELECT LD_NameDE FROM Common_LD_Laender WHERE LD_Code = SpoolMeta.RecipientCountry), SpoolMeta.RecipientCountry), SpoolMeta.PageCount AS {1}, COUNT(*) AS {2} 
					FROM {3} 
					GROUP BY SpoolMeta.RecipientCountry, SpoolMeta.PageCount 
					ORDER BY {4}", ALIAS_RecipientCountry, ALIAS_DocumentPageCount, ALIAS_DocumentCount, strFrom, ALIAS_RecipientCountry)
            ' Any other option, including NoSplit, yields a single total-count row with no
            ' grouping.
            Case Else
                strSQL &= String.Format("SELECT COUNT(*) AS {0} 
					FROM {1}", ALIAS_DocumentCount, strFrom)
        End Select
        Dim dtMetaData As DataTable = oDataBlock.DataEngine.GetDataTableFromQuery(strSQL, True, {DBLayer.NewParameter("MassActionRunID", strMassActionRunID)}, -1)
        For Each R As DataRow In dtMetaData.Rows
            Dim oMetaData As New clSendMetaData
            ' Columns the chosen query did not select default to "" or 0, so a page-count split
            ' leaves RecipientCountry empty.
            oMetaData.RecipientCountry = If(dtMetaData.Columns.Contains(ALIAS_RecipientCountry) AndAlso IsNotEmpty(R(ALIAS_RecipientCountry).ToString), MakeText(R(ALIAS_RecipientCountry)), "")
            oMetaData.DocumentPageCount = If(dtMetaData.Columns.Contains(ALIAS_DocumentPageCount) AndAlso IsNotEmpty(R(ALIAS_DocumentPageCount).ToString), MakeInt(R(ALIAS_DocumentPageCount)), 0)
            oMetaData.DocumentsCount = If(dtMetaData.Columns.Contains(ALIAS_DocumentCount) AndAlso IsNotEmpty(R(ALIAS_DocumentCount).ToString), MakeInt(R(ALIAS_DocumentCount)), 0)

            ' Rows whose three values are all empty or zero are dropped, except under NoSplit, so
            ' a run with no spool rows still returns one entry with DocumentsCount 0.
            If Not IsEmpty(oMetaData.RecipientCountry) OrElse oMetaData.DocumentPageCount <> 0 OrElse oMetaData.DocumentsCount <> 0 OrElse oSortOption = clPrintReportMassActionRunner.enSplitMasterfile.NoSplit Then
                GetSendMetaData.Add(oMetaData)
            End If
        Next
    End Function
End Class
