' Before a report row is deleted, this handler checks where the report is still referenced: in
' variant reports, combined documents, master reports, header, footer or stationery slots, process
' actions, marketing actions, the online API configuration and campaigns. If any reference other
' than a campaign is found, it shows all matches as one message and throws to stop the delete. If
' only campaigns reference the report, the user may clear those campaign columns, which are saved
' in one bulk, or cancel. Whatever the message type, workflow rows tied to printing or scanning
' this report are deleted afterwards. GetFieldData supplies the report name used in every message.
Imports System.Runtime.InteropServices
Imports System.Timers
Imports TallComponents.PDF.Rasterizer.Configuration
Imports mimevel
Imports mimevel.common.Exceptions
Imports eAgentur.Globals
Imports eAgentur.RuleSystem.clRule
Imports eAgentur.Plugins.clPlugin

Public Class clDataChangeEvent_Report
    Inherits clDataChangeEventMgr.clMessage

    Public Overrides Function Run(DataBlock As clDataBlock, lType As clDataChangeEventMgr.enChangeEventMessageType, oSQL As clSQLQuery,
                                  oDiffRow As clRowData, oRowNew As clRowData, oRowOld As clRowData, strUser As String) As Object
        ' Both flag bits must be set, so DELETE Or Before enters the checks while a DELETE message
        ' without Before skips straight to the job cleanup below.
        If (lType And clDataChangeEventMgr.enChangeEventMessageType.DELETE) > 0 AndAlso (lType And clDataChangeEventMgr.enChangeEventMessageType.Before) > 0 Then
            ' Each message text is a key mapped to the count query that produces it, so a message
            ' is collected only when its query finds rows; Add would throw on a repeated text.
            Dim alQueries As New Dictionary(Of String, clSQLQueryNew)
            Dim alReferences As New List(Of String)
            ' Counts select-type reports whose non-empty ReportData, read as XML, contains an Item
            ' whose ReportID attribute equals this report's key.
            Dim oSQLVariantCount As New clSQLQueryNew(xtbl.RE.Table)
            oSQLVariantCount.Fields.Add(New clSQLQueryNew.clGroupFunctionField(xtbl.RE.ID, clSQLQuery.GROUPFUNC.GROUPFUNC_DOMCount))
            oSQLVariantCount.Where.AddSimplePart(xtbl.RE.ReportType, MakeInt(mdReport.enReportType.enRT_SelectReport))
            oSQLVariantCount.Where.Parts.Add(New clSQLQueryNew.clConditionNotEmpty(xtbl.RE.ReportData))
            If mdGlobals.DBLayer.SQLServer Then
                ' Single quotes in the key are doubled because the key is placed inside a SQL
                ' string literal; IsNull turns a missing attribute into '' so the != '' test is
                ' true only on a match.
                oSQLVariantCount.Where.Parts.Add(New clSQLQueryNew.clConditionComplex("IsNull(Cast(" & mdGlobals.DBLayer.DB_SCHEMA & ".UnHtml(RE_ReportData) AS XML).value('(/Document/Item[@ReportID=""" & Replace(oRowOld.Key, "'", "''") & """]/@ReportID)[1]', 'nvarchar(MAX)'),'') != ''"))
            ElseIf mdGlobals.DBLayer.Postgres Then
                ' On Postgres, xpath_exists performs the same attribute match after UnHtml, with
                ' the result cast to xml.
                oSQLVariantCount.Where.Parts.Add(New clSQLQueryNew.clConditionComplex("xpath_exists('(/Document/Item[@ReportID=""" & Replace(oRowOld.Key, "'", "''") & """]/@ReportID)[1]', " & mdGlobals.DBLayer.DB_SCHEMA & ".UnHtml(RE_ReportData)::xml) "))
            Else
                ' Any database other than SQL Server or Postgres throws here, which also stops the
                ' delete.
                Throw New MimevelException("Wrong DataBase")
            End If

            alQueries.Add(_TF("Der Bericht {0} ({1}) wird in Variantenberichten verwendet.", oRowOld.Key, GetFieldData(oDiffRow, oRowNew, oRowOld, xtbl.RE.ReportName).ValueString), oSQLVariantCount)

            Dim oSQLCombidocCount As New clSQLQueryNew(xtbl.RE.Table)
            oSQLCombidocCount.Fields.Add(New clSQLQueryNew.clGroupFunctionField(xtbl.RE.ID, clSQLQuery.GROUPFUNC.GROUPFUNC_DOMCount))
            oSQLCombidocCount.Where.AddSimplePart(xtbl.RE.ReportType, MakeInt(mdReport.enReportType.enRT_MetaReport))
            oSQLCombidocCount.Where.Parts.Add(New clSQLQueryNew.clConditionNotEmpty(xtbl.RE.ReportData))
            If mdGlobals.DBLayer.SQLServer Then
                ' Same XPath test for meta reports, with an extra NTEXT cast before the XML cast
                ' on SQL Server.
                oSQLCombidocCount.Where.Parts.Add(New clSQLQueryNew.clConditionComplex("IsNull(Cast(Cast(" & mdGlobals.DBLayer.DB_SCHEMA & ".UnHtml(RE_ReportData) AS NTEXT) AS XML).value('(/Document/Item[@ReportID=""" & Replace(oRowOld.Key, "'", "''") & """]/@ReportID)[1]', 'nvarchar(MAX)'),'') != ''"))
            ElseIf mdGlobals.DBLayer.Postgres Then
                oSQLCombidocCount.Where.Parts.Add(New clSQLQueryNew.clConditionComplex(" xpath_exists('(/Document/Item[@ReportID=""" & Replace(oRowOld.Key, "'", "''") & """]/@ReportID)[1]', " & mdGlobals.DBLayer.DB_SCHEMA & ".UnHtml(RE_ReportData)::xml) "))
            Else
                Throw New MimevelException("Wrong DataBase")
            End If
            alQueries.Add(_TF("Der Bericht {0} ({1}) wird in Kombidokumenten verwendet.", oRowOld.Key, GetFieldData(oDiffRow, oRowNew, oRowOld, xtbl.RE.ReportName).ValueString), oSQLCombidocCount)

            'Masterberichtsblätter abprüfen
            Dim oSQLMasterReportCount As New clSQLQueryNew(xtbl.RE.Table)
            oSQLMasterReportCount.Fields.Add(New clSQLQueryNew.clGroupFunctionField(xtbl.RE.ID, clSQLQuery.GROUPFUNC.GROUPFUNC_DOMCount))
            ' A report counts as a master when other reports store its key in MasterReportId.
            oSQLMasterReportCount.Where.AddSimplePart(xtbl.RE.MasterReportId, oRowOld.Key)
            alQueries.Add(_TF("Der Bericht {0} ({1}) wird als Masterbericht verwendet.", oRowOld.Key, GetFieldData(oDiffRow, oRowNew, oRowOld, xtbl.RE.ReportName).ValueString), oSQLMasterReportCount)

            Dim oSQLHeaderFooterPaperCount As New clSQLQueryNew(xtbl.RE.Table)
            oSQLHeaderFooterPaperCount.Fields.Add(New clSQLQueryNew.clGroupFunctionField(xtbl.RE.ID, clSQLQuery.GROUPFUNC.GROUPFUNC_DOMCount))
            ' OR logic makes a row count when any one of the three sub-report columns holds the
            ' key.
            oSQLHeaderFooterPaperCount.Where.Logic = mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_OR
            oSQLHeaderFooterPaperCount.Where.AddSimplePart(xtbl.RE.Header, oRowOld.Key)
            oSQLHeaderFooterPaperCount.Where.AddSimplePart(xtbl.RE.Footer, oRowOld.Key)
            oSQLHeaderFooterPaperCount.Where.AddSimplePart(xtbl.RE.StationaryID, oRowOld.Key)
            alQueries.Add(_TF("Der Bericht {0} ({1}) wird noch als Unterbericht (Kopfzeile/Fußzeile/Briefpapier) verwendet.", oRowOld.Key, GetFieldData(oDiffRow, oRowNew, oRowOld, xtbl.RE.ReportName).ValueString), oSQLHeaderFooterPaperCount)

            Dim oSQLProcessTransisionCount As New clSQLQueryNew(xtbl.PA.Table)
            oSQLProcessTransisionCount.Fields.Add(New clSQLQueryNew.clGroupFunctionField(xtbl.PA.ID, clSQLQuery.GROUPFUNC.GROUPFUNC_DOMCount))
            ' The % wildcards match the key anywhere inside the action value, so key 12 also
            ' matches a value that contains 123.
            oSQLProcessTransisionCount.Where.AddSimplePart(xtbl.PA.Value, "%" & oRowOld.Key & "%", mdPublicEnums.enClause_Operator.Clause_Like)
            oSQLProcessTransisionCount.Where.AddSimplePart(xtbl.PA.Type, clProcessAction.enActionType.report.ToString)
            alQueries.Add(_TF("Der Bericht {0} ({1}) wird noch in Prozessübergängen verwendet.", oRowOld.Key, GetFieldData(oDiffRow, oRowNew, oRowOld, xtbl.RE.ReportName).ValueString), oSQLProcessTransisionCount)

            Dim oSQLMarketingActionCount As New clSQLQueryNew(xtbl.MC.Table)
            oSQLMarketingActionCount.Fields.Add(New clSQLQueryNew.clGroupFunctionField(xtbl.MC.ID, clSQLQuery.GROUPFUNC.GROUPFUNC_DOMCount))
            oSQLMarketingActionCount.Where.AddSimplePart(xtbl.MC.Coupon, oRowOld.Key)
            alQueries.Add(_TF("Der Bericht {0} ({1}) ist noch in Marketingaktionen hinterlegt.", oRowOld.Key, GetFieldData(oDiffRow, oRowNew, oRowOld, xtbl.RE.ReportName).ValueString), oSQLMarketingActionCount)

            ' A count above zero keeps that query's message; the messages keep the order in which
            ' they were added.
            For Each oItem As KeyValuePair(Of String, clSQLQueryNew) In alQueries
                If DataBlock.GetDataEngine.GetIntFromQuery(oItem.Value) > 0 Then
                    alReferences.Add(oItem.Key)
                End If
            Next

            ' The online API configuration is parsed only when the setting has a value; an empty
            ' setting skips this check.
            If IsNotEmpty(Settings.DBProps.MimevelOnlineAPIConfiguration.Value) Then
                Dim oConfig As clMimevelOnlineAPIConfiguration = clMimevelOnlineAPIConfiguration.FromXML(Settings.DBProps.MimevelOnlineAPIConfiguration.Value)
                For Each report As clMimevelOnlineAPIConfiguration.clReportSettings.clDefaultReport In oConfig.Reports.DefaultReports
                    ' Exit For stops at the first matching default report, so this loop adds at
                    ' most one message.
                    If MakeText(report.Value).Equals(oRowOld.Key) Then
                        alReferences.Add(_TF("Der Bericht {0} ({1}) ist noch in der MimevelOnlineAPIConfiguration hinterlegt.", oRowOld.Key, GetFieldData(oDiffRow, oRowNew, oRowOld, xtbl.RE.ReportName).ValueString))
                        Exit For
                    End If
                Next
                Dim lCustomReports As clMimevelOnlineAPIConfiguration.clReportSettings.clCustomReport()()
                ' Custom and printable reports are scanned as two groups. Exit For leaves only the
                ' inner loop, so each group can add one message, two at most.
                lCustomReports = {oConfig.Reports.CustomReports, oConfig.Reports.PrintableReports}
                For Each types In lCustomReports
                    For Each report In types
                        If MakeText(report.Value).Equals(oRowOld.Key) Then
                            alReferences.Add(_TF("Der Bericht {0} ({1}) ist noch in der MimevelOnlineAPIConfiguration hinterlegt.", oRowOld.Key, GetFieldData(oDiffRow, oRowNew, oRowOld, xtbl.RE.ReportName).ValueString))
                            Exit For
                        End If
                    Next
                Next
            End If

            ' This query has no count field yet. It is deep-cloned before the count is added, so
            ' the original can still load the full campaign rows later if references must be
            ' cleared.
            Dim oSQLCampaignCount As New clSQLQueryNew(xtbl.KP.Table)
            oSQLCampaignCount.Where.Logic = mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_OR
            oSQLCampaignCount.Where.AddSimplePart(xtbl.KP.Report1, oRowOld.Key)
            oSQLCampaignCount.Where.AddSimplePart(xtbl.KP.Report2, oRowOld.Key)
            oSQLCampaignCount.Where.AddSimplePart(xtbl.KP.Report3, oRowOld.Key)
            oSQLCampaignCount.Where.AddSimplePart(xtbl.KP.Report4, oRowOld.Key)
            oSQLCampaignCount.Where.AddSimplePart(xtbl.KP.Report5, oRowOld.Key)
            Dim oSQLCampaignCountExcludeDeleteRow As clSQLQueryNew = oSQLCampaignCount.CloneDeep
            oSQLCampaignCountExcludeDeleteRow.Fields.Add(New clSQLQueryNew.clGroupFunctionField(xtbl.KP.ID, clSQLQuery.GROUPFUNC.GROUPFUNC_DOMCount))
            ' The campaign count is taken before the decision below, because campaigns are handled
            ' differently depending on whether other references exist.
            Dim lCampaignCounts As Integer = DataBlock.GetDataEngine.GetIntFromQuery(oSQLCampaignCountExcludeDeleteRow)

            ' Campaigns block the delete only together with other references. In that case they
            ' are listed as one more reason instead of being offered for clearing.
            If alReferences.Count > 0 Then
                If lCampaignCounts > 0 Then
                    alReferences.Add(_TF("Der Bericht {0} ({1}) ist noch in Kampagnen hinterlegt.", oRowOld.Key, GetFieldData(oDiffRow, oRowNew, oRowOld, xtbl.RE.ReportName).ValueString))
                End If
                ' The heading goes to index 0 so it comes before the reasons in the joined text.
                alReferences.Insert(0, _TF("Der Bericht {0} ({1}) kann nicht gelöscht werden:", oRowOld.Key, GetFieldData(oDiffRow, oRowNew, oRowOld, xtbl.RE.ReportName).ValueString))
                ' The same joined text is first shown to the user and then thrown, which aborts
                ' the delete.
                ShowError(Join(alReferences.ToArray, vbNewLine))
                Throw New MimevelException(Join(alReferences.ToArray, vbNewLine))
            End If

            'Kampagnen aktualisieren
            If lCampaignCounts > 0 Then
                Dim lRes As Integer
                ' Only the wording changes: exactly one campaign gets the singular text, and two
                ' or more get the text showing the count.
                If lCampaignCounts = 1 Then
                    lRes = ShowInfo(Nothing, _T(""), _TF("Der Bericht {0} ({1}) ist noch in einer Kampagne hinterlegt" & vbNewLine & "Soll die Referenz auf den Bericht aus den Kampagnen gelöscht werden?", oRowOld.Key, GetFieldData(oDiffRow, oRowNew, oRowOld, xtbl.RE.ReportName).ValueString), _T(""),, {_Option("Referenz Löschen", 1000), _Option("Abbrechen", 2000)})
                Else
                    lRes = ShowInfo(Nothing, _T(""), _TF("Der Bericht {0} ({1}) ist noch in {2} Kampagnen hinterlegt" & vbNewLine & "Soll die Referenz auf den Bericht aus den Kampagnen gelöscht werden?", oRowOld.Key, GetFieldData(oDiffRow, oRowNew, oRowOld, xtbl.RE.ReportName).ValueString, lCampaignCounts), _T(""),, {_Option("Referenzen Löschen", 1000), _Option("Abbrechen", 2000)})
                End If

                ' 1000 is the value of the clear option. Any other result, including cancel,
                ' throws with an empty message and stops the delete.
                If lRes = 1000 Then
                    Dim oBulk As New clRowObjectsBulk
                    For Each oRow In oSQLCampaignCount.GetRowDataList(DataBlock)
                        ' Only columns that hold exactly this key are cleared. A campaign that
                        ' uses the report in slots 2 and 4 has both set to Nothing and is saved
                        ' once.
                        If oRow.FieldData(xtbl.KP.Report1).ValueString.Equals(oRowOld.Key) Then oRow.SetFieldData(xtbl.KP.Report1, Nothing, False)
                        If oRow.FieldData(xtbl.KP.Report2).ValueString.Equals(oRowOld.Key) Then oRow.SetFieldData(xtbl.KP.Report2, Nothing, False)
                        If oRow.FieldData(xtbl.KP.Report3).ValueString.Equals(oRowOld.Key) Then oRow.SetFieldData(xtbl.KP.Report3, Nothing, False)
                        If oRow.FieldData(xtbl.KP.Report4).ValueString.Equals(oRowOld.Key) Then oRow.SetFieldData(xtbl.KP.Report4, Nothing, False)
                        If oRow.FieldData(xtbl.KP.Report5).ValueString.Equals(oRowOld.Key) Then oRow.SetFieldData(xtbl.KP.Report5, Nothing, False)
                        oRow.SaveBulk(oBulk)
                    Next
                    ' All changed campaigns are written in a single bulk save before the report
                    ' row itself is removed.
                    oBulk.Save(DataBlock,,, True)
                Else
                    Throw New MimevelException(_T(""))
                End If
            End If
        End If

        'Jobs löschen
        Dim oPrintSQL As New clSQLQueryNew(xtbl.WR.Table)
        ' OR logic matches workflow rows whose Condition is exactly "print," or "scan," followed
        ' by the key; other formats are not matched.
        oPrintSQL.Where.Logic = mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_OR
        oPrintSQL.Where.AddSimplePart(xtbl.WR.Condition, "print," & oRowOld.Key)
        oPrintSQL.Where.AddSimplePart(xtbl.WR.Condition, "scan," & oRowOld.Key)
        Dim oPrintJobs As List(Of clRowData) = oPrintSQL.GetRowDataList(DataBlock)

        ' With no matching jobs, no bulk is built and nothing is saved.
        If oPrintJobs.Count > 0 Then
            Dim oBulk As New clRowObjectsBulk
            For Each oRow As clRowData In oPrintJobs
                oRow.DeleteBulk(oBulk)
            Next

            oBulk.Save(DataBlock,,, True)
        End If

        ' No value is returned. A delete is stopped only by the exceptions thrown above.
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the field's data by priority. With only a new row, the new row is used. With an old
    ''' row, a changed value in the diff row wins over the old value. For example, on delete with an
    ''' old row and a diff row that lacks the report name, the old row's name is returned. A missing
    ''' field or missing rows yield an empty field data object instead of Nothing.
    ''' </summary>
    Private Function GetFieldData(oDiffRow As clRowData, oRowNew As clRowData, oRowOld As clRowData, strFieldID As String) As clRowData.clFieldData
        If oDiffRow Is Nothing AndAlso oRowOld Is Nothing AndAlso oRowNew IsNot Nothing Then
            If Not oRowNew.ContainsField(strFieldID) Then Return New clRowData.clFieldData(strFieldID, Nothing)
            Return oRowNew.FieldData(strFieldID)
        ElseIf oRowOld IsNot Nothing Then
            If oDiffRow IsNot Nothing AndAlso oDiffRow.ContainsField(strFieldID) Then Return oDiffRow.FieldData(strFieldID)
            If Not oRowOld.ContainsField(strFieldID) Then Return New clRowData.clFieldData(strFieldID, Nothing)
            Return oRowOld.FieldData(strFieldID)
        Else
            Return New clRowData.clFieldData(strFieldID, Nothing)
        End If
    End Function
End Class
