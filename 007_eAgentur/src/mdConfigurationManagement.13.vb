' Checks the report configuration for references that point at nothing and records each finding in
' a clConfigCheck. CheckReportReferences runs a fixed sequence of checks against the report table
' (RE.Table): header, footer, stationery and e-mail cover report fields, reports included by meta
' and select reports, attachment lists, report names held in database settings and in the
' MimevelOnline configuration, receipt types, and hard-coded custom-field columns in web queries.
' It then hands over to CheckActiveReportSubReports and CheckReportQueries. Each finding adds a
' clConfigError and clears the Boolean result, but the run continues so later checks still report
' their own findings. Between checks, a user cancellation on the optional progress callback ends
' the run and returns the result gathered so far.
Option Explicit On

Imports System.IO

Imports eAgentur.Status
Imports eAgentur.OutStorage
Imports eAgentur.xtbl
Imports Renci.SshNet
Imports Renci.SshNet.Sftp

Partial Public Module mdConfigurationManagement

    ''' <summary>
    ''' The result starts True and is set False alongside each error added here, and the two
    ''' delegated checks at the end can also turn it False. A cancelled run returns whatever was
    ''' gathered up to that point, so True on its own does not prove every check ran.
    ''' </summary>
    Private Function CheckReportReferences(ByVal oDataBlock As clDataBlock, ByVal oCheckData As clConfigCheck, Optional ByVal oProgress As clProgressCallback = Nothing) As Boolean
        CheckReportReferences = True

        ' The entity name is used as the alias of the inner copy of the report table in the
        ' correlated subqueries below, while RE.Table.SQLFieldPrefixTableAlias refers to the outer
        ' row being tested.
        Dim sSrcTableName As String = RE.Table.Entity

        Dim oSQL As New clSQLQueryNew(RE.Table)
        oSQL.Fields.AddRange({"90000", "90006", "90999"})
        oSQL.Where.Parts.Add(New clSQLQueryNew.clConditionNotEmpty("90006"))
        ' Counts the reports whose 90000 equals the outer row's 90006 value and whose 90999 equals
        ' the outer row's 90999. Example: report A has 90006 = "HDR" and 90999 = 1; if no row has
        ' 90000 = "HDR" with 90999 = 1, the count is 0 and A is returned.
        Dim p1_1 As String = "(SELECT COUNT(*) FROM " & RE.Table.SQLTableName & " " & sSrcTableName & vbNewLine _
                            & "WHERE (" & vbNewLine _
                            & sSrcTableName & "." & FieldMap("90000").RealFieldName & " = " & RE.Table.SQLFieldPrefixTableAlias & "." & FieldMap("90006").RealFieldName & vbNewLine _
                            & "AND" & vbNewLine _
                            & sSrcTableName & "." & FieldMap("90999").RealFieldName & " = " & RE.Table.SQLFieldPrefixTableAlias & "." & FieldMap("90999").RealFieldName & "))"
        ' Keeps only rows whose subquery count is 0, so the loop below sees only dangling header
        ' references.
        oSQL.Where.Parts.Add(New clSQLQueryNew.clConditionComplex(p1_1, "0", mdPublicEnums.enClause_Operator.Clause_Equals))
        For Each oRow As clRowData In oSQL.GetRowDataList(oDataBlock)
            ' The error carries both the referencing report and an identifier built from the raw
            ' field value, which lets the finding point at the missing target.
            oCheckData.AddErrorDataRecord(New clConfigError(enConfigError.MissingHeaderReport, _TF("Der Header-Bericht {0} vom Bericht {1} existiert nicht ({2})", oRow.FieldData("90006").ValueString, oRow.Key, oRow.WebFullID), oRow.Identifier, New clRowIdentifier(oRow.FieldData("90006").ValueString, RE.Table)))
            CheckReportReferences = False
        Next

        If oProgress IsNot Nothing AndAlso oProgress.UserTerminated Then Return CheckReportReferences

        oSQL = New clSQLQueryNew(RE.Table)
        ' Same anti-join pattern as above, this time for the footer reference in 90007.
        oSQL.Fields.AddRange({"90000", "90007", "90999"})
        oSQL.Where.Parts.Add(New clSQLQueryNew.clConditionNotEmpty("90007"))
        Dim p2_1 As String = "(SELECT COUNT(*) FROM " & RE.Table.SQLTableName & " " & sSrcTableName & vbNewLine _
                            & "WHERE (" & vbNewLine _
                            & sSrcTableName & "." & FieldMap("90000").RealFieldName & " = " & RE.Table.SQLFieldPrefixTableAlias & "." & FieldMap("90007").RealFieldName & vbNewLine _
                            & "AND" & vbNewLine _
                            & sSrcTableName & "." & FieldMap("90999").RealFieldName & " = " & RE.Table.SQLFieldPrefixTableAlias & "." & FieldMap("90999").RealFieldName & "))"
        oSQL.Where.Parts.Add(New clSQLQueryNew.clConditionComplex(p2_1, "0", mdPublicEnums.enClause_Operator.Clause_Equals))
        For Each oRow As clRowData In oSQL.GetRowDataList(oDataBlock)
            oCheckData.AddErrorDataRecord(New clConfigError(enConfigError.MissingFooterReport, _TF("Der Footer-Bericht {0} vom Bericht {1} existiert nicht ({2})", oRow.FieldData("90007").ValueString, oRow.Key, oRow.WebFullID), oRow.Identifier, New clRowIdentifier(oRow.FieldData("90007").ValueString, RE.Table)))
            CheckReportReferences = False
        Next

        If oProgress IsNot Nothing AndAlso oProgress.UserTerminated Then Return CheckReportReferences

        oSQL = New clSQLQueryNew(RE.Table)
        oSQL.Fields.AddRange({"90000", "90819", "90999"})
        ' The value "Standard" is excluded from this check, so it never produces a
        ' missing-stationery error even though no report row carries that key.
        oSQL.Where.AddSimplePart("90819", "Standard", mdPublicEnums.enClause_Operator.Clause_NotEqual)
        oSQL.Where.Parts.Add(New clSQLQueryNew.clConditionNotEmpty("90819"))
        Dim p3_1 As String = "(SELECT COUNT(*) FROM " & RE.Table.SQLTableName & " " & sSrcTableName & vbNewLine _
                             & "WHERE (" & vbNewLine _
                             & sSrcTableName & "." & FieldMap("90000").RealFieldName & " = " & RE.Table.SQLFieldPrefixTableAlias & "." & FieldMap("90819").RealFieldName & vbNewLine _
                             & "AND" & vbNewLine _
                             & sSrcTableName & "." & FieldMap("90999").RealFieldName & " = " & RE.Table.SQLFieldPrefixTableAlias & "." & FieldMap("90999").RealFieldName & "))"
        oSQL.Where.Parts.Add(New clSQLQueryNew.clConditionComplex(p3_1, "0", mdPublicEnums.enClause_Operator.Clause_Equals))
        For Each oRow As clRowData In oSQL.GetRowDataList(oDataBlock)
            oCheckData.AddErrorDataRecord(New clConfigError(enConfigError.MissingStationaryReport, _TF("Der Briefpapierbericht {0} vom Bericht {1} existiert nicht ({2})", oRow.FieldData("90819").ValueString, oRow.Key, oRow.WebFullID), oRow.Identifier, New clRowIdentifier(oRow.FieldData("90819").ValueString, RE.Table)))
            CheckReportReferences = False
        Next

        If oProgress IsNot Nothing AndAlso oProgress.UserTerminated Then Return CheckReportReferences

        oSQL = New clSQLQueryNew(RE.Table)
        ' Same pattern for the e-mail cover report reference in 90826.
        oSQL.Fields.AddRange({"90000", "90826", "90999"})
        oSQL.Where.Parts.Add(New clSQLQueryNew.clConditionNotEmpty("90826"))
        Dim p4_1 As String = "(SELECT COUNT(*) FROM " & RE.Table.SQLTableName & " " & sSrcTableName & vbNewLine _
                             & "WHERE (" & vbNewLine _
                             & sSrcTableName & "." & FieldMap("90000").RealFieldName & " = " & RE.Table.SQLFieldPrefixTableAlias & "." & FieldMap("90826").RealFieldName & vbNewLine _
                             & "AND" & vbNewLine _
                             & sSrcTableName & "." & FieldMap("90999").RealFieldName & " = " & RE.Table.SQLFieldPrefixTableAlias & "." & FieldMap("90999").RealFieldName & "))"
        oSQL.Where.Parts.Add(New clSQLQueryNew.clConditionComplex(p4_1, "0", mdPublicEnums.enClause_Operator.Clause_Equals))
        For Each oRow As clRowData In oSQL.GetRowDataList(oDataBlock)
            oCheckData.AddErrorDataRecord(New clConfigError(enConfigError.MissingArchivEmaiCoverReport, _TF("Der E-Mail-Anschreiben-Bericht {0} vom Bericht {1} existiert nicht ({2})", oRow.FieldData("90826").ValueString, oRow.Key, oRow.WebFullID), oRow.Identifier, New clRowIdentifier(oRow.FieldData("90826").ValueString, RE.Table)))
            CheckReportReferences = False
        Next

        If oProgress IsNot Nothing AndAlso oProgress.UserTerminated Then Return CheckReportReferences

        oSQL = New clSQLQueryNew(RE.Table)
        ' Meta reports keep their included reports in the definition stored in 90800; rows with an
        ' empty 90800 are skipped, and so are items with an empty ReportID.
        oSQL.Where.AddSimplePart("90801", mdReport.enReportType.enRT_MetaReport)
        For Each oRow As clRowData In oSQL.GetRowDataList(oDataBlock)
            If Not oRow.FieldData("90800").Empty Then
                Dim oReportDefinitions As New clMetaReport.clMetaReportDefinitions
                oReportDefinitions.Load(oRow.FieldData("90800").ValueString)
                For Each oItem As clMetaReport.clMetaReportItem In oReportDefinitions.Items
                    If IsNotEmpty(oItem.ReportID) Then
                        Dim oReportID As New clRowIdentifier(oItem.ReportID, RE.Table)
                        ' Existence is checked through the data engine by identifier rather than
                        ' by SQL, because the referenced IDs come from the parsed definition and
                        ' not from a column.
                        If Not oDataBlock.GetDataEngine.CheckIDExists(oReportID) Then
                            oCheckData.AddErrorDataRecord(New clConfigError(enConfigError.MissingIncludedReport, _TF("Der inkludierte Bericht {0} vom Meta-Report {1} existiert nicht ({2})", oReportID.Key, oRow.Key, oRow.WebFullID), oRow.Identifier, oReportID))
                            CheckReportReferences = False
                        End If
                    End If
                Next
            End If
        Next

        If oProgress IsNot Nothing AndAlso oProgress.UserTerminated Then Return CheckReportReferences

        oSQL = New clSQLQueryNew(RE.Table)
        ' Same walk as for meta reports, but the 90800 definition is parsed with the select-report
        ' definition class.
        oSQL.Where.AddSimplePart("90801", mdReport.enReportType.enRT_SelectReport)
        For Each oRow As clRowData In oSQL.GetRowDataList(oDataBlock)
            If Not oRow.FieldData("90800").Empty Then
                Dim oReportDefinitions As New clSelectReportReport.clSelectReportReportDefinitions
                oReportDefinitions.Load(oRow.FieldData("90800").ValueString)
                For Each oItem As clSelectReportReport.clSelectReportReportDefinitions.Item In oReportDefinitions.Items
                    If IsNotEmpty(oItem.ReportID) Then
                        Dim oReportID As New clRowIdentifier(oItem.ReportID, RE.Table)
                        If Not oDataBlock.GetDataEngine.CheckIDExists(oReportID) Then
                            oCheckData.AddErrorDataRecord(New clConfigError(enConfigError.MissingIncludedReport, _TF("Der inkludierte Bericht {0} vom Select-Report {1} existiert nicht ({2})", oReportID.Key, oRow.Key, oRow.WebFullID), oRow.Identifier, oReportID))
                            CheckReportReferences = False
                        End If
                    End If
                Next
            End If
        Next

        If oProgress IsNot Nothing AndAlso oProgress.UserTerminated Then Return CheckReportReferences

        oSQL = New clSQLQueryNew(RE.Table)
        ' Attachment lists live in 90813, and only rows where that field is not empty are read.
        oSQL.Where.Parts.Add(New clSQLQueryNew.clConditionNotEmpty("90813"))
        For Each oRow As clRowData In oSQL.GetRowDataList(oDataBlock)
            ' Cancellation is tested per row here, because each attachment entry can require a
            ' lookup in the data engine and in archive storage.
            If oProgress IsNot Nothing AndAlso oProgress.UserTerminated Then Return CheckReportReferences
            ' Entries may be separated by semicolons, commas or line breaks, and empty pieces are
            ' dropped. Example: "A;B" followed by CR LF and "C" yields A, B, C.
            Dim asAttachedFiles() As String = oRow.FieldData("90813").ValueString.Split({";"c, ","c, vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries)
            For Each sAttachedFile In asAttachedFiles
                If Not String.IsNullOrEmpty(sAttachedFile) Then
                    Dim oFileData As clRowIdentifier = Nothing
                    ' An entry containing a tab is tried as a serialized row identifier. If
                    ' DeSerialize throws, the exception is swallowed and oFileData stays Nothing,
                    ' so the entry falls through to the later branches.
                    If sAttachedFile.Contains(vbTab) Then
                        Try
                            oFileData = clRowIdentifier.DeSerialize(sAttachedFile)
                        Catch ex As Exception

                        End Try
                    End If
                    ' Entries prefixed with "[CMS_File]_" are parsed here. If parsing throws, for
                    ' example on an unknown table code or a string that is too short, the whole
                    ' entry is skipped.
                    If oFileData Is Nothing AndAlso sAttachedFile.StartsWith("[CMS_File]_") Then
                        Dim sDataString As String = sAttachedFile.Substring("[CMS_File]_".Length)
                        Dim sID As String
                        Try
                            If sDataString.StartsWith("[CMS_CONTEXT:") Then
                                Dim oTable As TableMap.Entry = TableMap(sDataString.Substring("[CMS_CONTEXT:".Length, 2))
                                sID = sDataString.Substring("[CMS_CONTEXT:".Length + 3)
                            End If
                        Catch ex As Exception
                            Continue For
                        End Try
                    End If

                    ' An entry of exactly nine characters is taken as a key in the report table,
                    ' and this replaces any identifier obtained from DeSerialize.
                    If sAttachedFile.Length = 9 Then
                        oFileData = New clRowIdentifier(sAttachedFile, RE.Table)
                    End If

                    ' Identifiers from table "90" are checked as reports and those from "7Q" as
                    ' file records. Identifiers from any other table get no check here.
                    If oFileData IsNot Nothing Then
                        If oFileData.TableID = "90" Then
                            If Not oDataBlock.GetDataEngine.CheckIDExists(oFileData) Then
                                oCheckData.AddErrorDataRecord(New clConfigError(enConfigError.MissingIncludedReport, _TF("Der Bericht {0}, der beim Bericht {1} als Anhang hinterlegt ist, existiert nicht ({2})", oFileData.Key, oRow.Key, oRow.WebFullID), oRow.Identifier, oFileData))
                                CheckReportReferences = False
                            End If
                        ElseIf oFileData.TableID = "7Q" Then
                            If Not oDataBlock.GetDataEngine.CheckIDExists(oFileData) Then
                                oCheckData.AddErrorDataRecord(New clConfigError(enConfigError.MissingAttachmentFileRecord, _TF("Der Dateidatensatz {0}, der beim Bericht {1} als Anhang hinterlegt ist, existiert nicht ({2})", oFileData.Key, oRow.Key, oRow.WebFullID), oRow.Identifier, oFileData))
                                CheckReportReferences = False
                            Else
                                ' For an existing file record, the file path stored on it must
                                ' also exist in archive storage, so a record whose file is gone is
                                ' still reported.
                                Dim oFile As New clFile(oDataBlock, oDataBlock.QueryRow(oFileData))
                                If Not clArchiveStorage.Exists(FixPath(oFile.File)) Then
                                    oCheckData.AddErrorDataRecord(New clConfigError(enConfigError.MissingAttachmentFile, _TF("Die Datei {0}, die beim Bericht {1} als Anhang hinterlegt ist, existiert nicht ({2})", oFile.Key, oFile.Identifier.Key, oFile.Identifier.WebFullID)))
                                    CheckReportReferences = False
                                End If
                            End If
                        End If
                    Else
                        ' Without an identifier, the entry text itself is treated as a path in
                        ' archive storage; this also covers "[CMS_File]_" entries that produced no
                        ' identifier.
                        If Not clArchiveStorage.Exists(mdTools.FixPath(sAttachedFile)) Then
                            oCheckData.AddErrorDataRecord(New clConfigError(enConfigError.MissingAttachmentFile, _TF("Die Datei {0}, die beim Bericht {1} als Anhang hinterlegt ist, existiert nicht ({2})", sAttachedFile, oRow.Key, oRow.WebFullID), oRow.Identifier))
                            CheckReportReferences = False
                        End If
                    End If
                End If
            Next
        Next

        If oProgress IsNot Nothing AndAlso oProgress.UserTerminated Then Return CheckReportReferences

        ' Each report named in a database setting must match an existing report either by 90000 or
        ' by 90001. An empty setting is not checked.
        If IsNotEmpty(Settings.DBProps.DMSRemindDocumentReportName.Value)
            Dim sql As New clSQLQueryNew(RE.Table)
            ' OR logic makes the two simple parts alternatives, so one match on either field is
            ' enough.
            sql.Where.Logic = mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_OR
            sql.Where.AddSimplePart("90000", Settings.DBProps.DMSRemindDocumentReportName.Value)
            sql.Where.AddSimplePart("90001", Settings.DBProps.DMSRemindDocumentReportName.Value)
            If sql.GetFirstRowData(oDataBlock) Is Nothing Then
                ' The error points at the setting's name in the PM table rather than at a report
                ' row, because the broken reference lives in the settings.
                oCheckData.AddErrorDataRecord(New clConfigError(enConfigError.MissingDMSRemindDocumentReport, _TF("Die Bericht {0}, der in der Einstellung DMSRemindDocumentReportName hinterlegt ist, existiert nicht", Settings.DBProps.DMSRemindDocumentReportName.Value), New clRowIdentifier("DMSRemindDocumentReportName", PM.Table)))
                CheckReportReferences = False
            End If
        End If

        If oProgress IsNot Nothing AndAlso oProgress.UserTerminated Then Return CheckReportReferences

        ' Same lookup for the report named in DMSRequestDocumentReportName.
        If IsNotEmpty(Settings.DBProps.DMSRequestDocumentReportName.Value)
            Dim sql As New clSQLQueryNew(RE.Table)
            sql.Where.Logic = mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_OR
            sql.Where.AddSimplePart("90000", Settings.DBProps.DMSRequestDocumentReportName.Value)
            sql.Where.AddSimplePart("90001", Settings.DBProps.DMSRequestDocumentReportName.Value)
            If sql.GetFirstRowData(oDataBlock) Is Nothing Then
                oCheckData.AddErrorDataRecord(New clConfigError(enConfigError.MissingDMSRemindDocumentReport, _TF("Die Bericht {0}, der in der Einstellung DMSRequestDocumentReportName hinterlegt ist, existiert nicht", Settings.DBProps.DMSRequestDocumentReportName.Value), New clRowIdentifier("DMSRequestDocumentReportName", PM.Table)))
                CheckReportReferences = False
            End If
        End If

        If oProgress IsNot Nothing AndAlso oProgress.UserTerminated Then Return CheckReportReferences
        ' Same lookup for the report named in DesiredShippingTypeEMailReport.
        If IsNotEmpty(Settings.DBProps.DesiredShippingTypeEMailReport.Value)
            Dim sql As New clSQLQueryNew(RE.Table)
            sql.Where.Logic = mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_OR
            sql.Where.AddSimplePart("90000", Settings.DBProps.DesiredShippingTypeEMailReport.Value)
            sql.Where.AddSimplePart("90001", Settings.DBProps.DesiredShippingTypeEMailReport.Value)
            If sql.GetFirstRowData(oDataBlock) Is Nothing Then
                oCheckData.AddErrorDataRecord(New clConfigError(enConfigError.MissingDesiredShippingTypeEMailReport, _TF("Die Bericht {0}, der in der Einstellung DesiredShippingTypeEMailReport hinterlegt ist, existiert nicht", Settings.DBProps.DesiredShippingTypeEMailReport.Value), New clRowIdentifier("DesiredShippingTypeEMailReport", PM.Table)))
                CheckReportReferences = False
            End If
        End If

        If oProgress IsNot Nothing AndAlso oProgress.UserTerminated Then Return CheckReportReferences
        If IsNotEmpty(Settings.DBProps.MimevelOnlineAPIConfiguration.Value) Then
            ' The MimevelOnline configuration is parsed from the XML stored in the setting. The
            ' default, custom and printable report lists are each optional and are skipped when
            ' Nothing.
            Dim config = eAgentur.clMimevelOnlineAPIConfiguration.FromXML(Settings.DBProps.MimevelOnlineAPIConfiguration.Value)
            If config.Reports IsNot Nothing Then
                If config.Reports.DefaultReports IsNot Nothing Then
                    For Each report In config.Reports.DefaultReports
                        ' Entries with an empty value are ignored, so only report IDs that are
                        ' actually filled in are checked for existence.
                        If IsEmpty(report.Value) Then Continue For
                        Dim id As New clRowIdentifier(report.Value, RE.Table)
                        If Not oDataBlock.GetDataEngine.CheckIDExists(id) Then
                            oCheckData.AddErrorDataRecord(New clConfigError(enConfigError.MissingMimevelOnlineReport, _TF("Die Bericht {0}, der in der MimevelOnline-Konfiguration für {1} hinterlegt ist, existiert nicht", id, report.Key), New clRowIdentifier("MimevelOnlineAPIConfiguration", PM.Table)))
                            CheckReportReferences = False
                        End If
                    Next
                End If
                ' Pairs each custom report list with a label for the message, so a single loop
                ' serves both custom and printable reports. A list that is Nothing is skipped by
                ' the check below.
                For Each lists In New Tuple(Of clMimevelOnlineAPIConfiguration.clReportSettings.clCustomReport(), String)() {
                        New Tuple(Of clMimevelOnlineAPIConfiguration.clReportSettings.clCustomReport(), String)(config.Reports.CustomReports, "Custom-Report"),
                        New Tuple(Of clMimevelOnlineAPIConfiguration.clReportSettings.clCustomReport(), String)(config.Reports.PrintableReports, "Printable-Report")
                    }
                    If lists.Item1 IsNot Nothing Then
                        For Each report In lists.Item1
                            If IsEmpty(report.Value) Then Continue For
                            Dim id As New clRowIdentifier(report.Value, RE.Table)
                            If Not oDataBlock.GetDataEngine.CheckIDExists(id) Then
                                ' The doubled braces in the interpolated string leave literal {0},
                                ' {1} and {2} placeholders for _TF to fill with the id, the label
                                ' and the report key.
                                oCheckData.AddErrorDataRecord(New clConfigError(enConfigError.MissingMimevelOnlineCustomReport, _TF($"Die Bericht {{0}}, der in der MimevelOnline-Konfiguration als {{1}} für {{2}} hinterlegt ist, existiert nicht", id, lists.Item2, report.Key), New clRowIdentifier("MimevelOnlineAPIConfiguration", PM.Table)))
                                CheckReportReferences = False
                            End If
                        Next
                    End If
                Next
            End If
        End If

        If oProgress IsNot Nothing AndAlso oProgress.UserTerminated Then Return CheckReportReferences
        oSQL = New clSQLQueryNew(RE.Table)
        oSQL.Fields.AddRange({"90000", "90656", "90999"})
        ' A left join brings in the receipt-type table (DT) on 90656 = 56000 and 90999 = 56999.
        ' Reports whose receipt type has no match get NULL in the joined columns.
        oSQL.From.AddTable(DT.Table, mdPublicEnums.JOIN_TYPE.LEFT_JOIN, New mdFieldmap.JoinMapEntry("90", "56", "90656", "56000", "90999", "56999", Nothing, True, False, True, True, False, False))
        ' Combining Clause_IS with Modifier_NOT gives IS NOT NULL, so reports without a receipt
        ' type are not reported.
        oSQL.Where.AddSimplePart("90656", Nothing, (enClause_Operator.Clause_IS Or enClause_Operator.Modifier_NOT))
        ' A NULL 56000 marks a failed join. Together with the previous condition, this returns
        ' only reports whose receipt type does not exist.
        oSQL.Where.AddSimplePart("56000", Nothing, mdPublicEnums.enClause_Operator.Clause_IS)
        For Each oRow As clRowData In oSQL.GetRowDataList(oDataBlock)
            oCheckData.AddErrorDataRecord(New clConfigError(enConfigError.MissingReceiptTypeForReport, _TF("Die BelegTyp {0} vom Bericht {1} existiert nicht ({2})", oRow.FieldData("90656").ValueString, oRow.Key, oRow.WebFullID), oRow.Identifier, New clRowIdentifier(oRow.FieldData("90656").ValueString, DT.Table)))
            CheckReportReferences = False
        Next
        If oProgress IsNot Nothing AndAlso oProgress.UserTerminated Then Return CheckReportReferences
        oSQL = New clSQLQueryNew(RE.Table)
        oSQL.Fields.AddRange({"90000", "90003", "90999"})
        oSQL.Where.Parts.Add(New clSQLQueryNew.clConditionNotEmpty("90003"))
        For Each oRow As clRowData In oSQL.GetRowDataList(oDataBlock)
            ' Each web query in 90003 is scanned, and any non-empty result produces one error
            ' listing all the offending columns, joined with commas.
            Dim lstProblems As List(Of String) = ExtractHardCodedCustomFieldsFromWebQuery(oRow.FieldData("90003").ValueString)
            If lstProblems.Count > 0 Then
                oCheckData.AddErrorDataRecord(New clConfigError(enConfigError.HardCodedCustomFieldColumnsinWebQuery, _TF("Die Abfrage vom Bericht {0} enthält hart codierte WebCustomFeld-Spalten ({1}) ({2})", oRow.Key, String.Join(", ", lstProblems.ToArray()), oRow.WebFullID), oRow.Identifier))
                CheckReportReferences = False
            End If
        Next
        If oProgress IsNot Nothing AndAlso oProgress.UserTerminated Then Return CheckReportReferences
        ' The delegated call sits on the left of AndAlso, so it always runs, even when earlier
        ' checks already set the result to False, and its findings are still collected.
        CheckReportReferences = CheckActiveReportSubReports(oDataBlock, oCheckData, oProgress) AndAlso CheckReportReferences
        CheckReportReferences = CheckReportQueries(oDataBlock, oCheckData, oProgress) AndAlso CheckReportReferences
    End Function

    ''' <summary>
    ''' Parses the layout XML of each ActiveReports report and checks that every subreport control
    ''' names a report that can be resolved by name or ID. It follows the same result and
    ''' cancellation rules as CheckReportReferences.
    ''' </summary>
    Private Function CheckActiveReportSubReports(ByVal oDataBlock As clDataBlock, ByVal oCheckData As clConfigCheck, Optional ByVal oProgress As clProgressCallback = Nothing) As Boolean
        CheckActiveReportSubReports = True

        If oProgress IsNot Nothing AndAlso oProgress.UserTerminated Then Return CheckActiveReportSubReports

        Dim oSQL As New clSQLQueryNew(RE.Table)
        oSQL.Fields.AddRange({"90000", "90800", "90999"})
        ' Only ActiveReports-type reports that have a stored layout in 90800 are parsed.
        oSQL.Where.AddSimplePart("90801", mdReport.enReportType.enRT_ActiveReports)
        oSQL.Where.Parts.Add(New clSQLQueryNew.clConditionNotEmpty("90800"))

        For Each oRow As clRowData In oSQL.GetRowDataList(oDataBlock)
            ' Cancellation is tested per report, because each one needs an XML parse.
            If oProgress IsNot Nothing AndAlso oProgress.UserTerminated Then Return CheckActiveReportSubReports

            Dim oBlob As New clBLOB
            ' The stored value is assigned as a hex string to a clBLOB, and its stream supplies
            ' the XML document to parse.
            oBlob.HexString = oRow.FieldData("90800").ValueStringNullable
            Dim oDoc As New Xml.XmlDocument
            oDoc.Load(oBlob.Stream)

            ' SubReports
            For Each oElement As Xml.XmlElement In oDoc.DocumentElement.GetElementsByTagName("Control")
                ' The type comparison ignores case, so any casing of "ar.subreport" matches.
                If oElement.HasAttribute("Type") AndAlso oElement.GetAttribute("Type").ToLower.Equals("ar.subreport") Then
                    ' Clearing the inner XML removes any Control elements nested inside the
                    ' subreport, so only the subreport's own ReportName attribute is checked.
                    oElement.InnerXml = String.Empty

                    If oElement.HasAttribute("ReportName") Then
                        Dim sReportName As String = oElement.Attributes("ReportName").Value
                        If IsNotEmpty(sReportName) Then
                            ' GetReportIdentifierFromNameOrID returning Nothing means the name
                            ' matches no report. Subreports with an empty name are not reported.
                            If GetReportIdentifierFromNameOrID(oDataBlock, sReportName) Is Nothing Then
                                ' In this message {2} is the subreport name and {0} the containing
                                ' report, so the argument order differs from the placeholder
                                ' order.
                                oCheckData.AddErrorDataRecord(New clConfigError(enConfigError.MissingIncludedActiveReport, _TF("Der SubReport {2} vom Bericht {0} existiert nicht ({1}) ", oRow.Key, oRow.WebFullID, sReportName), oRow.Identifier, New clRowIdentifier(sReportName, RE.Table)))
                                CheckActiveReportSubReports = False
                            End If
                        End If
                    End If
                End If
            Next
        Next

    End Function

End Module
