' Enforces a "second set of eyes" compliance rule whenever a record is saved, blocking the save
' unless an open case can document or approve the change. Run picks the frontdesk or backoffice
' field configuration by session type and builds a clComplianceFields from it. That object
' collects the changed compliance and verify fields and holds the verify fields back from the
' pending SQL. Run then fetches an open case on the main thread, flags it as needing verification,
' merges the held-back values into its change-data XML, saves it and adds a work entry.
' NoCaseSelectedException is how a save is refused with a user-facing message.
Imports eAgentur.clDataChangeEventMgr
Imports System.Threading

Public Class clDataChangeEvent_Compliance
    Inherits clMessage

    ''' <summary>
    ''' Passing 0 hours turns off the grace period after creation, so frontdesk changes are checked
    ''' even on freshly created records.
    ''' </summary>
    Friend ReadOnly FrontdeskComplianceFieldConfiguration As New clComplianceFieldsConfiguration(0, New Tuple(Of String, String)(Settings.DBProps.CaseManagementFrontdeskSecondSetOfEyesComplianceFields.Value, "CaseManagementFrontdeskSecondSetOfEyesComplianceFields"), New Tuple(Of String, String)(Settings.DBProps.CaseManagementFrontdeskSecondSetOfEyesVerifyFields.Value, "CaseManagementFrontdeskSecondSetOfEyesVerifyFields"))
    ''' <summary>
    ''' Unlike the frontdesk configuration, the grace period comes from a setting, so backoffice
    ''' changes to new records can go unchecked for that many hours.
    ''' </summary>
    Friend ReadOnly BackofficeComplianceFieldConfiguration As New clComplianceFieldsConfiguration(Settings.DBProps.CaseManagementSecondSetOfEyesComplianceNewRecordNotTrackingHours.Value, New Tuple(Of String, String)(Settings.DBProps.CaseManagementSecondSetOfEyesComplianceFields.Value, "CaseManagementSecondSetOfEyesComplianceFields"), New Tuple(Of String, String)(Settings.DBProps.CaseManagementSecondSetOfEyesVerifyFields.Value, "CaseManagementSecondSetOfEyesVerifyFields"))

    ''' <summary>
    ''' Always returns Nothing. The save is blocked only by throwing NoCaseSelectedException, and
    ''' compliance is enforced through side effects on the session, its SQL and the case.
    ''' </summary>
    Public Overrides Function Run(DataBlock As clDataBlock, lType As enChangeEventMessageType, oSession As clSession) As Object

        'Hidden fields could not be controlled in this event
        If IsFlagSet(lType, enChangeEventMessageType.Delete) OrElse IsFlagSet(lType, enChangeEventMessageType.Anonymise) Then
            Return Nothing
        End If


        ' When the save is driven by a case, that case's change data is parsed here.
        ' clComplianceFields uses it to let through verify-field changes that the case itself is
        ' applying.
        Dim oSaveCase As clCase = Nothing
        Dim oCaseChangedData As clChangedData = Nothing
        If oSession.SaveSession IsNot Nothing Then
            If oSession.SaveSession.TargetCase IsNot Nothing Then
                oSaveCase = oSession.SaveSession.TargetCase
                oCaseChangedData = clChangedData.CreateFromXML(oSaveCase.ChangedData)
            End If
        End If

        ' Item1 is the configuration and Item2 the collected values. Building Item2 already
        ' removes verify fields from the session rows and SQL, and that happens before any of the
        ' early returns below.
        Dim ComplianceFieldSet =
            If (
                SessionInfo.SessionType = clSessionInfo.enSessionType.enFrontdesk,
                New Tuple(Of clComplianceFieldsConfiguration, clComplianceFields)(FrontdeskComplianceFieldConfiguration,
                                                                                  New clComplianceFields(clSessionInfo.enSessionType.enFrontdesk, oSession, FrontdeskComplianceFieldConfiguration, oSaveCase, oCaseChangedData)
                                                                                  ),
                New Tuple(Of clComplianceFieldsConfiguration, clComplianceFields)(BackofficeComplianceFieldConfiguration,
                                                                                  New clComplianceFields(clSessionInfo.enSessionType.enBackoffice, oSession, BackofficeComplianceFieldConfiguration, oSaveCase, oCaseChangedData)
                                                                                  )
                )


        ' If no monitored field is affected by this save, no case is required.
        If ComplianceFieldSet.Item2.ComplianceFieldValues.Count = 0 AndAlso ComplianceFieldSet.Item2.VerifyFieldValues.Count = 0 Then
            Return Nothing
        End If

        ' RowOld is Nothing for inserts, so the grace period only applies to updates. For example,
        ' with 24 hours, a record created 10 hours ago returns here unchecked.
        If oSession.RowOld IsNot Nothing AndAlso ComplianceFieldSet.Item1.IgnoreFirstChangesAfterCreationInHours > 0 Then

            If oSession.RowOld.Created IsNot Nothing AndAlso
               (DateTime.Now - oSession.RowOld.Created < TimeSpan.FromHours(ComplianceFieldSet.Item1.IgnoreFirstChangesAfterCreationInHours)) Then

                Return Nothing

            End If

        End If

        Dim oVerifyCase As clCase = Nothing
        Dim strNewWorkTitle As String = Nothing
        Dim blnDone As Boolean = False
        ' GetOpenCase is given MainForm, so it runs on the UI thread. This worker thread polls
        ' blnDone every 100 ms until the delegate has finished. Without a save session, a new one
        ' is built from the new row's identifier.
        InvokeInMainThread(Sub()
                               oVerifyCase =
                                CurrentCases.GetOpenCase(
                                    DataBlock,
                                    MainForm,
                                    If(oSession.SaveSession, New clDataBlock.clSaveSession(oSession.RowNew.Identifier)),
                                    True
                                )
                               blnDone = True
                           End Sub, True)

        While blnDone = False
            Thread.Sleep(100)
        End While

        ' The message depends on the field kind. Compliance fields need a case to document the
        ' change, while verify fields alone need a case through which the change is approved.
        If oVerifyCase Is Nothing Then
            If ComplianceFieldSet.Item2.ComplianceFieldValues.Count > 0 Then
                Throw New NoCaseSelectedException(
                    _TF(
                        "Speichern nicht möglich: Die hinterlegten Compliance-Anforderungen erfordern für die Dokumentation der Änderung einen offenen Vorgang."
                    )
                )

            Else

                Throw New NoCaseSelectedException(
                    _TF(
                        "Speichern nicht möglich: Die hinterlegten Compliance-Anforderungen erfordern für die Freigabe der Änderung über einen offenen Vorgang."
                    )
                )

            End If
        End If

        Dim oOpenCase As clCase = Nothing
        ' Looks for the same case among the session's current cases by identifier; if several
        ' match, the last one wins. Both objects are flagged below so the displayed copy agrees
        ' with the one being saved.
        For Each aCurrentCase As clCase In SessionInfo.CurrentCases
            If aCurrentCase.Identifier.Equals(oVerifyCase.Identifier) Then
                oOpenCase = aCurrentCase
            End If
        Next

        oVerifyCase.NeedsVerification = True
        If oOpenCase IsNot Nothing Then
            oOpenCase.NeedsVerification = True
        End If

        ' Only verify fields produce change data on the case. Compliance fields were saved
        ' normally and only cause the case to be flagged and a work entry to be added.
        If ComplianceFieldSet.Item2.OldVerifyValues.Any OrElse ComplianceFieldSet.Item2.VerifyFieldValues.Any Then

            Dim oDataToVerify As clChangedData
            ' Existing change data on the case is extended rather than replaced, so earlier
            ' pending changes survive.
            If IsNotEmpty(oVerifyCase.ChangedData) Then
                oDataToVerify = clChangedData.CreateFromXML(oVerifyCase.ChangedData)
            Else
                oDataToVerify = New clChangedData
            End If

            ' Updates are keyed by the old row's identifier and inserts by the new row's
            ' identifier.
            Dim oRowIdentifier = If(oSession.DiffRow IsNot Nothing, oSession.RowOld.Identifier, oSession.RowNew.Identifier)

            If Not ComplianceFieldSet.Item2.OldVerifyValues.Any() Then

                'create Items
                For Each oFieldData In ComplianceFieldSet.Item2.VerifyFieldValues
                    ' Without recorded old values, each new value is paired with an empty field of
                    ' the same definition as its old side.
                    oDataToVerify.AddChangedField(
                        oRowIdentifier,
                        New clRowData.clFieldData(oFieldData.Field, Nothing),
                        oFieldData
                    )
                Next

            Else

                For Each oValue In ComplianceFieldSet.Item2.OldVerifyValues
                    Dim OldField = oValue.Value

                    ' Each recorded old value is paired with the new value of the same FieldID.
                    ' Find yields Nothing if no new value matches.
                    oDataToVerify.AddChangedField(
                        oRowIdentifier,
                        OldField,
                        ComplianceFieldSet.Item2.VerifyFieldValues.Find(Function(oFieldData) oFieldData.Field.FieldID = oValue.Key.FieldID)
                    )

                Next


            End If

            ' The serialized XML is what is stored on the case. The open UI copy receives the same
            ' string below.
            oVerifyCase.ChangedData = oDataToVerify.GetXml

            If oOpenCase IsNot Nothing Then
                ' A case that exists only in memory cannot hold pending changes, so the save is
                ' refused.
                If oOpenCase.Row.Status = clRowData.enRowStatus.enPreparedForAdding Then
                    Throw New NoCaseSelectedException(_TF("Speichern nicht möglich: Der aktuell geöffnete Vorgang muss in der Datenbank gespeichert sein."))
                Else
                    oOpenCase.ChangedData = oVerifyCase.ChangedData
                End If
            End If

        End If

        If oOpenCase IsNot Nothing Then
            ' Update UI 
            oOpenCase.RefreshUI()
        End If

        ' The case is saved before the work entry is added. strNewWorkTitle is still Nothing at
        ' this point, and the returned ID is stored on the session.
        oVerifyCase.Save()
        oSession.WVID = oVerifyCase.AddWork(strNewWorkTitle)

        Return Nothing

    End Function

    ''' <summary>
    ''' Parsed monitored-field lists for one session type, built once when the event object is
    ''' created.
    ''' </summary>
    Friend Class clComplianceFieldsConfiguration
        ''' <summary>
        ''' Zero or less disables the grace-period check in Run.
        ''' </summary>
        Friend IgnoreFirstChangesAfterCreationInHours As Integer
        Friend ComplianceFields As List(Of mdFieldmap.FieldMap.Entry)
        Friend VerifyFields As List(Of mdFieldmap.FieldMap.Entry)

        Friend Sub New(nIgnoreFirstChangesAfterCreationInHours As Integer, oComplianceFields As Tuple(Of String, String), oVerifyFields As Tuple(Of String, String))
            IgnoreFirstChangesAfterCreationInHours = nIgnoreFirstChangesAfterCreationInHours
            ComplianceFields = GetMonitoredFields(oComplianceFields.Item1, oComplianceFields.Item2)
            VerifyFields = GetMonitoredFields(oVerifyFields.Item1, oVerifyFields.Item2)
        End Sub

        ''' <summary>
        ''' Distinct table IDs covered by either list. Union already removes duplicates.
        ''' </summary>
        Friend ReadOnly Property MonitoredTables As List(Of String)
            Get
                Return ComplianceFields.Select(Function(x) x.TableID).Union(VerifyFields.Select(Function(x) x.TableID)).Distinct().ToList()
            End Get
        End Property

        ''' <summary>
        ''' Parses IDs separated by commas or spaces. Five characters name a field, two characters
        ''' add every non-special field of a table, and "-" plus a field ID excludes that field. For
        ''' example, "AB -AB123" would yield all fields of table AB except AB123. Unknown IDs are
        ''' reported and skipped.
        ''' </summary>
        Private Shared Function GetMonitoredFields(strFieldIds As String, strSettingsName As String) As List(Of mdFieldmap.FieldMap.Entry)
            Dim oSplitFields = strFieldIds.Split(New Char() {","c, " "c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(s) s.Trim).Where(Function(s) s <> "").ToArray
            If oSplitFields Is Nothing OrElse oSplitFields.Length = 0 Then
                Return New List(Of mdFieldmap.FieldMap.Entry)
            End If

            Dim straSingleFieldIDs = Array.FindAll(oSplitFields, Function(FieldId) FieldId.Length = 5).ToList()
            Dim straAllFieldsOfTable = oSplitFields.Where(Function(fieldId) fieldId.Length = 6 AndAlso fieldId.StartsWith("-"c)).Select(Function(fieldId) fieldId.Substring(1)).ToList()
            Dim straSingleTableIDs = Array.FindAll(oSplitFields, Function(TableId) TableId.Length = 2).ToList()
            ' IDs of any other length are invalid and are gathered only so that they appear in the
            ' warning.
            Dim strForgotten = Array.FindAll(oSplitFields, Function(FieldId) Not FieldId.Length.IsAnyOf(2, 5, 6)).ToList()
            'Hint: This is something we should check at the FieldsGrid of the General Settings Form
            Dim Unknown = straSingleFieldIDs.Union(straAllFieldsOfTable).Union(strForgotten).Where(Function(x) Not FieldMap.ContainsKey(x)).ToList()
            Dim UnknownTables = straSingleTableIDs.FindAll(Function(TableId) Not TableMap.ContainsKey(TableId)).ToList()
            Dim AllUnknownIDs = Unknown.Union(UnknownTables).ToList()

            If AllUnknownIDs.Count > 0 Then
                ' ShowInfoOnce limits how often the warning is repeated; the listed IDs are simply
                ' not monitored.
                ShowInfoOnce(
                    Nothing,
                    _TF(
                        "Achtung! " & vbCrLf &
                        $"Die Einstellung {strSettingsName} enthält unbekannte Felder: " & vbCrLf &
                        "{0}" & vbCrLf &
                        "Sie können deshalb bei der Compliance-Prüfung in dieser Sitzung nicht berücksichtigt werden",
                        String.Join(", ", AllUnknownIDs)
                    )
                )
            End If

            Dim Output = straSingleFieldIDs.Select(Function(x) FieldMap(x)).ToList()
            If UnknownTables.Count > 0 Then
                ' Unknown tables are dropped before expansion, so the TableMap lookup below only
                ' sees known keys.
                straSingleTableIDs.RemoveAll(Function(strTable) strTable.IsAnyOf(UnknownTables.ToArray()))
            End If

            straSingleTableIDs.ForEach(Sub(TableId) TableMap(TableId).Fields.ForEach(Sub(oField) If Not oField.IsSpecialField Then Output.Add(oField)))
            ' Exclusions apply to table-expanded and explicitly listed fields alike. Remove drops
            ' only the first matching entry and does nothing when Find returns Nothing.
            straAllFieldsOfTable.ForEach(Sub(FieldID) Output.Remove(Output.Find(Function(oField) oField.FieldID = FieldID)))

            Return Output
        End Function

    End Class

    ''' <summary>
    ''' Compares the session's rows against a configuration. It records compliance values as they
    ''' are and withdraws verify values from the save so that they wait for approval on a case.
    ''' </summary>
    Friend Class clComplianceFields

        Private ReadOnly mSessionType As clSessionInfo.enSessionType

        Friend ComplianceFieldValues As New List(Of clRowData.clFieldData)
        Friend OldComplianceValues As New Dictionary(Of mdFieldmap.FieldMap.Entry, clRowData.clFieldData)
        Friend OldVerifyValues As New Dictionary(Of mdFieldmap.FieldMap.Entry, clRowData.clFieldData)
        Friend VerifyFieldValues As New List(Of clRowData.clFieldData)

        Public Sub New(enSessionType As clSessionInfo.enSessionType,
                       oSession As clDataChangeEventMgr.clSession,
                       oComplianceFieldsConfiguration As clComplianceFieldsConfiguration,
                       oSaveCase As clCase,
                       oCaseChangedData As clChangedData
                       )

            mSessionType = enSessionType

            ' For updates, DiffRow holds only the changed fields. For inserts, every field in
            ' RowNew counts as a change whose old value is empty.
            For Each oField In oComplianceFieldsConfiguration.ComplianceFields
                If oSession.DiffRow IsNot Nothing Then
                    If oSession.DiffRow.Fields.Contains(oField) Then
                        ComplianceFieldValues.Add(oSession.DiffRow.FieldData(oField, Nothing))
                        OldComplianceValues(oField) = oSession.RowOld.FieldData(oField, Nothing)
                    End If
                Else
                    If oSession.RowNew.Fields.Contains(oField) Then
                        ComplianceFieldValues.Add(oSession.RowNew.FieldData(oField, Nothing))
                        OldComplianceValues(oField) = New clRowData.clFieldData(oField, Nothing)
                    End If
                End If
            Next

            ' A verify field is held back unless the save comes from a case that is applying its
            ' change data and ChangeOk accepts this old-to-new transition; only then is the field
            ' saved directly.
            For Each oField In oComplianceFieldsConfiguration.VerifyFields
                If oSession.DiffRow IsNot Nothing Then
                    If oSession.DiffRow.Fields.Contains(oField) AndAlso
                       (oSaveCase Is Nothing OrElse
                        oCaseChangedData Is Nothing OrElse
                        Not oSaveCase.ChangedDataApplying OrElse
                        Not oCaseChangedData.ChangeOk(
                            oSession.DiffRow.Identifier,
                            oSession.RowOld.FieldData(oField, Nothing),
                            oSession.DiffRow.FieldData(oField, Nothing)
                        )
                       ) Then
                        VerifyFieldValues.Add(oSession.DiffRow.FieldData(oField, Nothing))
                        OldVerifyValues(oField) = oSession.RowOld.FieldData(oField, Nothing)
                        ' The field is stripped from every row and from the SQL, so the database
                        ' keeps its old value until the change is approved.
                        oSession.RowNew.RemoveField(oField)
                        oSession.DiffRow.RemoveField(oField)
                        oSession.RowOld.RemoveField(oField)
                        oSession.SQL.RemoveFieldAndValue(oField)
                    End If
                Else
                    If oSession.RowNew.Fields.Contains(oField) Then
                        VerifyFieldValues.Add(oSession.RowNew.FieldData(oField, Nothing))
                        OldVerifyValues(oField) = New clRowData.clFieldData(oField, Nothing)
                        ' For inserts only the SQL is stripped, and the new row still carries the
                        ' value.
                        oSession.SQL.RemoveFieldAndValue(oField)
                    End If
                End If
            Next

            ' If only system fields remain, the statement is set to do nothing, so a save that
            ' changed only verify fields writes nothing.
            If GetResultFields(oSession.SQL).Count = 0 Then
                oSession.SQL.StatementType = clSQLQuery.STATEMENT_TYPE.TYPE_NONE
            End If

        End Sub

        ''' <summary>
        ''' Five-character field names with these endings count as system fields when deciding
        ''' whether anything is left to save.
        ''' </summary>
        Private Shared gmarrSystemFieldSuffixes() As String = {"000", "100", "200", "999", "900", "903", "904", "907", "908"}

        Private Function GetResultFields(oQuery As clSQLQuery) As List(Of String)

            Dim arrResult As New List(Of String)

            For Each strField In oQuery.Fields
                ' Das LEFT JOIN, das die Auflösung des IDs liefert, wird weggelassen
                If CStr(strField).Length <> 5 OrElse Not CStr(strField).EndsWithAnyOf(gmarrSystemFieldSuffixes) Then
                    arrResult.Add(CStr(strField))
                End If
            Next

            Return arrResult

        End Function


    End Class


End Class

''' <summary>
''' Raised from Run to refuse a save that the compliance rules do not allow. The message text is
''' shown to the user.
''' </summary>
Public Class NoCaseSelectedException
    Inherits Exception

    Public Sub New(strMessage As String)
        MyBase.New(strMessage)
    End Sub
End Class
