''' <summary>
''' Pushes a saved data change to every configured newsletter provider and records what was sent in
''' spool entries of table C5. The constructor loads the web settings of category "Newsletter" once,
''' and Run makes one pass per setting. Each pass builds a provider object through
''' clNewsletter.Factory, checks the monitored fields and the opt-in state, and then adds, updates,
''' deletes or re-creates the contact according to the change type. A provider ID it gets back is
''' written into the new row, the diff row, the pending SQL statement or the address, so the same
''' save stores it. Exceptions inside a pass are logged and, once an entry exists, saved on it as
''' "401 error".
''' </summary>
Public Class clDataChangeEvent_Newsletter
    Inherits clDataChangeEventMgr.clMessage
    ''' <summary>
    ''' Row object for table C5; each property is bound to a column by its FieldID attribute. Run
    ''' fills one entry per provider pass and persists it with the inherited Save.
    ''' </summary>
    Private Class clNewsletterSpoolerEntry
        Inherits clRowObjectsBase
        ''' <summary>
        ''' Parameterless constructor; Run only creates entries through the DataBlock overload
        ''' below.
        ''' </summary>
        Public Sub New()
            MyBase.New()
        End Sub
        Public Sub New(DataBlock As clDataBlock)
            MyBase.New(DataBlock)
        End Sub
        ''' <summary>
        ''' Names the table whose columns the FieldID attributes below refer to.
        ''' </summary>
        Public Overrides ReadOnly Property TableID As String
            Get
                Return "C5"
            End Get
        End Property

        <FieldID("C56B0")>
        Public Property AddressID As String


        <FieldID("C5800")>
        Public Property Provider As String

        ''' <summary>
        ''' Set to Date.Now when Run creates the entry.
        ''' </summary>
        <FieldID("C5801")>
        Public Property Starddate As Date?

        <FieldID("C5803")>
        Public Property JobID As String

        <FieldID("C5804")>
        Public Property Status As String


        <FieldID("C5805")>
        Public Property SourceObject As String


        <FieldID("C5809")>
        Public Property AdditionalInfos As String


        ''' <summary>
        ''' Holds the contact JSON built for the provider; on failure it is put at the start of
        ''' Message.
        ''' </summary>
        <FieldID("C5811")>
        Public Property History As String


        ''' <summary>
        ''' On success, the action summary built with _TF; on failure, the error text, any response
        ''' body and the stack trace.
        ''' </summary>
        <FieldID("C5812")>
        Public Property Message As String


        <FieldID("C5814")>
        Public Property Sender As String
    End Class
    ''' <summary>
    ''' Filled only in the constructor, so settings added later are not seen by this instance. An
    ''' empty list makes Run return at once.
    ''' </summary>
    Private colNewsletterSettings As List(Of clSettings.clWebSetting) = Nothing
    Public Sub New(oDatablock As clDataBlock)
        MyBase.New()
        ' Each returned setting drives one provider pass in Run.
        colNewsletterSettings = clSettings.clWebSettings.GetWebSettingsOfCategory("Newsletter")
    End Sub

    ''' <summary>
    ''' GetFieldData
    ''' </summary>
    ''' <param name="oDataBlock">The datablock</param>
    ''' <param name="strFieldID">The fieldid</param>
    ''' <param name="oRowOld">The old row of the data</param>
    ''' <param name="oRowNew">The new row of the data</param>
    Private Function GetFieldData(oDataBlock As clDataBlock, oRowOld As clRowData, oRowNew As clRowData, strFieldID As String) As clRowData.clFieldData
        ' The new row may not carry every field, so it is used only when it contains the field.
        ' Otherwise the old row is used, and with neither row an empty field data holding Nothing
        ' is returned, so callers can read ValueString or ValueInteger without null checks.
        Dim oFieldMap As FieldMap.Entry = oDataBlock.FieldMap(strFieldID)
        If oRowNew IsNot Nothing AndAlso oRowNew.Fields.Contains(oFieldMap) Then
            Return oRowNew.FieldData(oFieldMap, Nothing)
        ElseIf oRowOld IsNot Nothing Then
            Return oRowOld.FieldData(oFieldMap, Nothing)
        Else
            Return New clRowData.clFieldData(oFieldMap, Nothing)
        End If
    End Function

    ''' <summary>
    ''' FieldEmpty
    ''' </summary>
    ''' <param name="oDataBlock">The datablock</param>
    ''' <param name="strFieldID">The fieldid</param>
    ''' <param name="oRowOld">The old row of the data</param>
    ''' <param name="oRowNew">The new row of the data</param>
    Private Function FieldEmpty(oDataBlock As clDataBlock, oRowOld As clRowData, oRowNew As clRowData, strFieldID As String) As Boolean
        ' True when the value resolved by GetFieldData is Nothing or "".
        Dim oVal As String = GetFieldData(oDataBlock, oRowOld, oRowNew, strFieldID).ValueString
        Return String.IsNullOrEmpty(oVal)
    End Function

    ''' <summary>
    ''' Datachange
    ''' </summary>
    ''' <param name="DataBlock">The datablock</param>
    ''' <param name="oSQL">The SQL object to add/change fields/values</param>
    ''' <param name="oRowOld">The Row before</param>
    ''' <param name="oRowNew">The row after</param>
    ''' <param name="strUser">The user name</param>
    Public Overrides Function Run(DataBlock As clDataBlock, lType As clDataChangeEventMgr.enChangeEventMessageType, oSQL As clSQLQuery, oDiffRow As clRowData, oRowNew As clRowData, oRowOld As clRowData, strUser As String) As Object
        ' With no newsletter settings there is no provider to inform.
        If colNewsletterSettings.Count = 0 Then Return Nothing

        ' While synchronizing, the AddNew and Anonymise branches also add B0900 = True to the SQL,
        ' and the Update branch writes a new ID through oAddress instead of the SQL.
        Dim bNoSQLProtocol As Boolean = IsFlagSet(lType, clDataChangeEventMgr.enChangeEventMessageType.Synchronizing)

        For Each oSetting As clSettings.clWebSetting In colNewsletterSettings
            ' A setting whose "skip" value converts to True through MakeBool is passed over.
            If MakeBool(oSetting.GetSetting("skip")) Then Continue For
            ' Declared outside the Try so the Catch can still mark this entry as failed and save
            ' it.
            Dim oSQ As clNewsletterSpoolerEntry = Nothing
            Try
                ' Nothing from the factory is logged, and the Return then ends Run, so the
                ' remaining settings are not processed either.
                Dim oNewsLetter As INewsletter = clNewsletter.Factory(DataBlock, oSetting)
                If (oNewsLetter Is Nothing) Then
                    LogError("clDataChangeEvent_Newsletter", "GetNewsletterSetting", $"The class for the setting {oSetting.Name} cannot be initialized.")
                    Return Nothing
                End If

                'Only run blocks with monitored fields changes
                Dim colChangedFields As New List(Of String)
                ' A monitored field counts as changed when it is in the diff row; without a diff
                ' row, every monitored field the new row carries counts. Example: diff row {X, Y}
                ' and monitored {X, Z} gives {X}.
                For Each oMonitoredField As FieldMap.Entry In oNewsLetter.MonitoredFields
                    If oDiffRow IsNot Nothing Then
                        If oDiffRow.Fields.Contains(oMonitoredField) Then colChangedFields.Add(oMonitoredField.FieldID)
                    ElseIf oRowNew IsNot Nothing Then
                        If oRowNew.Fields.Contains(oMonitoredField) Then colChangedFields.Add(oMonitoredField.FieldID)
                    End If
                Next
                ' On delete, every field of xtbl.AD is added, so the list is not empty whenever
                ' that table has fields and the provider pass goes ahead.
                If IsFlagSet(lType, clDataChangeEventMgr.enChangeEventMessageType.Delete) Then
                    'If searchfield is changed, the newsletterID may be updated also!
                    colChangedFields.AddRange(xtbl.AD.Table.Fields.Select(Function(oField As FieldMap.Entry) oField.FieldID))
                End If

                'If we have a hasOptin events, we have  to use this to run a sql update.
                Dim bHasOptin = False
                ' Opt-in is true as soon as the B0883 integer (from the new row, else the old row)
                ' has the bit given by any list mapping value set; the loop stops at the first
                ' match.
                For Each oMapping As KeyValuePair(Of String, Integer) In oNewsLetter.ListMapping
                    If IsBitSet(GetFieldData(DataBlock, oRowOld, oRowNew, "B0883").ValueInteger, oMapping.Value) Then
                        bHasOptin = True
                        Exit For
                    End If
                Next


                Dim oNewsletterArgs As clNewsletterHasOptInArgs = Nothing
                ' When no mapped bit is set, the enNewsletterHasOptIn event lets other handlers
                ' decide through HasOptIn. oNewsletterArgs stays non-Nothing only in this case,
                ' and that later forces a subscription update in the Update branch.
                If Not bHasOptin Then
                    oNewsletterArgs = New clNewsletterHasOptInArgs(oDiffRow, oRowNew, oRowOld, oSetting)
                    DataChangeEventMgr.eAgenturEvent(DataBlock, clDataChangeEventMgr.enAction.enNewsletterHasOptIn, oNewsletterArgs)
                    bHasOptin = oNewsletterArgs.HasOptIn
                End If

                ' The stored provider ID sits in the field the provider names, read from the new
                ' row first and then the old row.
                Dim strMailchimpID As String = GetFieldData(DataBlock, oRowOld, oRowNew, oNewsLetter.NewsletterIDFieldID).ValueString

                ' Without opt-in and without a stored ID there is no contact to change, so this
                ' setting is skipped.
                If Not bHasOptin AndAlso colChangedFields.Count > 0 AndAlso IsEmpty(strMailchimpID) Then
                    Continue For
                End If

                ' Only here is the provider contacted and a spool entry written, so a pass with no
                ' changed field leaves no trace.
                If colChangedFields.Count > 0 Then


                    ' GetAddressRow overlays the new row on the old one, so contact data stays
                    ' complete when the new row holds only some fields.
                    Dim oAddress As New clAddress(DataBlock, GetAddressRow(oRowOld, oRowNew))
                    oSQ = New clNewsletterSpoolerEntry(DataBlock)
                    oSQ.AddressID = oAddress.Key
                    ' Provider and Sender get fixed prefixes; JobID and SourceObject both take the
                    ' serialized address identifier.
                    oSQ.Provider = "Newsletter_" & oNewsLetter.ProviderType
                    oSQ.Starddate = Date.Now
                    oSQ.JobID = oAddress.Identifier.SerializeWithUnderscores
                    oSQ.Sender = "24_" & oAddress.Owner
                    oSQ.SourceObject = oAddress.Identifier.SerializeWithUnderscores


                    Dim oNewsletterContact = oNewsLetter.CreateContact(oAddress)
                    ' ElseIf chain: only the first matching flag among AddNew, Anonymise, Update
                    ' and Delete is handled.
                    If IsFlagSet(lType, clDataChangeEventMgr.enChangeEventMessageType.AddNew) Then
                        ' Without an address there is no contact to add; this returns from Run, so
                        ' later settings are skipped and no spool entry is saved.
                        If IsEmpty(oNewsletterContact.Email) Then Return Nothing
                        'If Newlestter Key is not set, we should add a contact here.
                        If bHasOptin Then
                            oSQ.History = oNewsLetter.GetJsonFromContact(oNewsletterContact)
                            ' AddContact returns the provider ID, which goes into the new row and
                            ' the insert so it is stored with the record.
                            strMailchimpID = oNewsLetter.AddContact(oNewsletterContact)
                            oRowNew.SetFieldData(oNewsLetter.NewsletterIDFieldID, strMailchimpID, False)
                            If Not bNoSQLProtocol Then
                                oSQL.AddFieldAndValue(oNewsLetter.NewsletterIDFieldID, strMailchimpID, clSQLQuery.enExpressionType.NormalField)
                            Else
                                ' While synchronizing, the same ID is written and B0900 is also
                                ' set to True.
                                oSQL.AddFieldAndValue(oNewsLetter.NewsletterIDFieldID, strMailchimpID, clSQLQuery.enExpressionType.NormalField)
                                oSQL.AddFieldAndValue("B0900", True, clSQLQuery.enExpressionType.NormalField)
                            End If
                            oSQ.History = oNewsLetter.GetJsonFromContact(oNewsletterContact)

                            ' The subscription is updated in its own call after the add, and the
                            ' message names both actions.
                            oNewsLetter.UpdateSubscribtion(oNewsletterContact)
                            oSQ.Message = _TF("{0} and {1} ID {2}", GetDescription(clNewsletter.enNewsletterAction.enUpdate), GetDescription(clNewsletter.enNewsletterAction.enSubscribe), strMailchimpID)
                        End If
                    ElseIf IsFlagSet(lType, clDataChangeEventMgr.enChangeEventMessageType.Anonymise) Then
                        ' The contact is deleted only when the provider's DeleteAndAnoymiseAction
                        ' is enNoSet and an ID is stored. The ID is then cleared in the new row,
                        ' the diff row and the SQL. Example: ID "abc" with enNoSet leads to
                        ' DeleteContact and Nothing written to the ID field.
                        If CType(oNewsLetter.DeleteAndAnoymiseAction, clNewsletter.enNewsletterAction) = clNewsletter.enNewsletterAction.enNoSet AndAlso IsNotEmpty(strMailchimpID) Then
                            oNewsLetter.DeleteContact(oNewsletterContact)
                            oRowNew.SetFieldData(oNewsLetter.NewsletterIDFieldID, Nothing, False)
                            oDiffRow.SetFieldData(oNewsLetter.NewsletterIDFieldID, Nothing, False)
                            If Not bNoSQLProtocol Then
                                oSQL.AddFieldAndValue(oNewsLetter.NewsletterIDFieldID, Nothing, clSQLQuery.enExpressionType.NormalField)
                            Else
                                oSQL.AddFieldAndValue(oNewsLetter.NewsletterIDFieldID, Nothing, clSQLQuery.enExpressionType.NormalField)
                                oSQL.AddFieldAndValue("B0900", True, clSQLQuery.enExpressionType.NormalField)
                            End If
                            oSQ.Message = _TF("{0} ID {1}", GetDescription(clNewsletter.enNewsletterAction.enDelete), strMailchimpID)
                        End If
                    ElseIf IsFlagSet(lType, clDataChangeEventMgr.enChangeEventMessageType.Update) Then
                        'Check Email
                        Dim blnDeletedOldContact As Boolean = False
                        ' Remember the old contact to remove when one of the two compared fields
                        ' changed value.
                        Dim strDeleteContactMailchimpID As String = ""
                        Dim strOldEmail = ""
                        Dim strFieldID = ""
                        ' Compared only when both rows carry B0822. A change clears
                        ' strMailchimpID, so a new contact is added below if opt-in holds. The old
                        ' ID is kept for deletion only when "deleteContactOnEmailChange" is true.
                        If oRowNew.ContainsField("B0822") AndAlso oRowOld.ContainsField("B0822") Then
                            If oRowOld.FieldData("B0822", Nothing).ValueString <> oRowNew.FieldData("B0822", Nothing).ValueString Then
                                If IsNotEmpty(strMailchimpID) AndAlso MakeBool(oSetting.GetSetting("deleteContactOnEmailChange")) Then
                                    strDeleteContactMailchimpID = strMailchimpID
                                    blnDeletedOldContact = True
                                    strOldEmail = oRowOld.FieldData("B0822", Nothing).ValueString
                                End If
                                strMailchimpID = Nothing
                                strFieldID = "B0822"
                            End If
                        End If
                        ' Same check for B0821. B0822 is checked first and clears strMailchimpID,
                        ' so the deletion ID and old value are taken here only when B0822 did not
                        ' change.
                        If oRowNew.ContainsField("B0821") AndAlso oRowOld.ContainsField("B0821") Then
                            If oRowOld.FieldData("B0821", Nothing).ValueString <> oRowNew.FieldData("B0821", Nothing).ValueString Then
                                If IsNotEmpty(strMailchimpID) AndAlso MakeBool(oSetting.GetSetting("deleteContactOnEmailChange")) Then
                                    strDeleteContactMailchimpID = strMailchimpID
                                    blnDeletedOldContact = True
                                    strOldEmail = oRowOld.FieldData("B0821", Nothing).ValueString
                                End If
                                strMailchimpID = Nothing
                                strFieldID = "B0821"
                            End If
                        End If
                        ' Runs only when deletion was requested and both the old ID and the old
                        ' value are present.
                        If blnDeletedOldContact AndAlso IsNotEmpty(strDeleteContactMailchimpID) AndAlso IsNotEmpty(strOldEmail) Then
                            'Delete old Record
                            Dim oSQCloseOldContact As clNewsletterSpoolerEntry = Nothing
                            ' Own Try, so a failed removal is logged on its own entry and does not
                            ' stop the new contact from being created below.
                            Try
                                ' Clone of the address row with the changed field set back to its
                                ' old value.
                                Dim oAddressOldEmail As New clAddress(DataBlock, oAddress.Row.Clone)
                                oAddressOldEmail.SetField(strFieldID, strOldEmail)
                                Dim oNewsletterContactOldEmail = oNewsLetter.CreateContact(oAddressOldEmail)
                                oSQCloseOldContact = New clNewsletterSpoolerEntry(DataBlock)
                                oSQCloseOldContact.AddressID = oAddress.Key
                                oSQCloseOldContact.Provider = "Newsletter_" & oNewsLetter.ProviderType
                                oSQCloseOldContact.Starddate = Date.Now
                                oSQCloseOldContact.JobID = oAddress.Identifier.SerializeWithUnderscores
                                oSQCloseOldContact.Sender = "24_" & oAddress.Owner
                                oSQCloseOldContact.SourceObject = oAddress.Identifier.SerializeWithUnderscores
                                ' History is the new contact's JSON with its email text replaced
                                ' by the old value.
                                oSQCloseOldContact.History = oNewsLetter.GetJsonFromContact(oNewsletterContact).Replace(oNewsletterContact.Email, strOldEmail)
                                oNewsLetter.DeleteContact(strDeleteContactMailchimpID)
                                ' Clears the ID of the deleted contact, so it is not carried into
                                ' the calls below.
                                oNewsletterContact.Id = Nothing
                                oSQCloseOldContact.Message = _TF("{0} ID {1}", GetDescription(clNewsletter.enNewsletterAction.enDelete), strDeleteContactMailchimpID)
                                ' This entry is saved right away, while the main entry is saved at
                                ' the end of the pass.
                                oSQCloseOldContact.Status = "901 finished"
                                oSQCloseOldContact?.Save(DataBlock)

                            Catch e As Exception
                                If DebugMode(True) Then ShowError(e, "Fehler bei der Newsletteranbindung", True)
                                LogException("clDataChangeEvent_Newsletter", e)
                                Dim strResponse = ""
                                Try
                                    If TypeOf e Is System.Net.WebException Then
                                        Dim oResponse As System.Net.HttpWebResponse = CType(CType(e, System.Net.WebException).Response, System.Net.HttpWebResponse)
                                        ' The response body is read only while the stream is still
                                        ' at position 0; any failure while reading it is ignored.
                                        If oResponse.GetResponseStream.Position = 0 Then
                                            strResponse = vbCrLf & clInetTransfer.ReadResponse(oResponse)
                                            Trace("clDataChangeEvent_Newsletter" & vbCrLf & strResponse, "", "")
                                        End If

                                    End If
                                Catch ex As Exception
                                End Try
                                ' Non-Nothing only if the failure happened after the entry was
                                ' created.
                                If oSQCloseOldContact IsNot Nothing Then
                                    oSQCloseOldContact.Status = "401 error"
                                    oSQCloseOldContact.Message = MakeText(oSQ.History) & strResponse & vbCrLf & e.Message & vbCrLf & e.StackTrace
                                    oSQCloseOldContact.Save(DataBlock)
                                End If
                            End Try

                        End If
                        ' Opt-in but no ID (never added, or cleared by a field change above), so a
                        ' new contact is added and its ID written into the diff row and the new
                        ' row.
                        If bHasOptin AndAlso IsEmpty(strMailchimpID) Then
                            'If Newlestter Key is not set, we should add a contact here.
                            If IsEmpty(oNewsletterContact.Email) Then Return Nothing
                            oSQ.History = oNewsLetter.GetJsonFromContact(oNewsletterContact)
                            strMailchimpID = oNewsLetter.AddContact(oNewsletterContact)
                            oDiffRow.SetFieldData(oNewsLetter.NewsletterIDFieldID, strMailchimpID, False)
                            oRowNew.SetFieldData(oNewsLetter.NewsletterIDFieldID, strMailchimpID, False)
                            If Not bNoSQLProtocol Then
                                oSQL.AddFieldAndValue(oNewsLetter.NewsletterIDFieldID, strMailchimpID, clSQLQuery.enExpressionType.NormalField)
                            Else
                                ' While synchronizing, the ID goes into the address object instead
                                ' of the SQL statement.
                                oAddress.SetField(oNewsLetter.NewsletterIDFieldID, strMailchimpID)
                            End If
                            oNewsLetter.UpdateSubscribtion(oNewsletterContact)
                            oSQ.Message = _TF("{0} and {1} ID {2}", GetDescription(clNewsletter.enNewsletterAction.enCreate), GetDescription(clNewsletter.enNewsletterAction.enSubscribe), strMailchimpID)
                        ElseIf IsNotEmpty(strMailchimpID) Then
                            If IsEmpty(oNewsletterContact.Email) Then Return Nothing
                            oSQ.History = oNewsLetter.GetJsonFromContact(oNewsletterContact)
                            oNewsLetter.UpdateContact(oNewsletterContact)
                            oSQ.History = oNewsLetter.GetJsonFromContact(oNewsletterContact)
                            ' The subscription is also refreshed when B0883 changed or when opt-in
                            ' came from the event rather than from the bit check.
                            If colChangedFields.Contains("B0883") OrElse oNewsletterArgs IsNot Nothing Then
                                oNewsLetter.UpdateSubscribtion(oNewsletterContact)
                                oSQ.Message = _TF("{0} and {1} ID {2}", GetDescription(clNewsletter.enNewsletterAction.enUpdate), GetDescription(clNewsletter.enNewsletterAction.enSubscribe), strMailchimpID)
                            Else
                                oSQ.Message = _TF("{0} ID {1}", GetDescription(clNewsletter.enNewsletterAction.enUpdate), strMailchimpID)
                            End If

                        End If

                    ElseIf IsFlagSet(lType, clDataChangeEventMgr.enChangeEventMessageType.Delete) AndAlso
                    CType(oNewsLetter.DeleteAndAnoymiseAction, clNewsletter.enNewsletterAction) = clNewsletter.enNewsletterAction.enNoSet AndAlso
                    IsNotEmpty(strMailchimpID) Then
                        ' Delete uses the same conditions as Anonymise but leaves the rows and the
                        ' SQL untouched.
                        oNewsLetter.DeleteContact(oNewsletterContact)
                        oSQ.Message = _TF("{0} ID {1}", GetDescription(clNewsletter.enNewsletterAction.enDelete), strMailchimpID)
                    End If
                    ' Reached for every change type in this block, so the entry is saved as
                    ' finished even when no branch acted.
                    oSQ.Status = "901 finished"
                    oSQ?.Save(DataBlock)
                End If
            Catch e As Exception
                ' Shows a dialog only in debug mode; the exception is always logged and is not
                ' rethrown, so the loop continues with the next setting.
                If DebugMode(True) Then ShowError(e, "Fehler bei der Newsletteranbindung", True)
                LogException("clDataChangeEvent_Newsletter", e)
                Dim strResponse = ""
                Try
                    If TypeOf e Is System.Net.WebException Then
                        Dim oResponse As System.Net.HttpWebResponse = CType(CType(e, System.Net.WebException).Response, System.Net.HttpWebResponse)
                        If oResponse.GetResponseStream.Position = 0 Then
                            strResponse = vbCrLf & clInetTransfer.ReadResponse(oResponse)
                            Trace("clDataChangeEvent_Newsletter" & vbCrLf & strResponse, "", "")
                        End If

                    End If
                Catch ex As Exception
                    ' A failure while reading the response must not hide the original error, which
                    ' is still recorded below.
                    SilentlyIgnoreException(ex)
                End Try
                ' oSQ exists only if the failure came after its creation; it is then saved with
                ' the history, the response body, the message and the stack trace.
                If oSQ IsNot Nothing Then
                    oSQ.Status = "401 error"
                    oSQ.Message = MakeText(oSQ.History) & strResponse & vbCrLf & e.Message & vbCrLf & e.StackTrace
                    oSQ.Save(DataBlock)

                End If
            End Try


        Next
        ' Every path returns Nothing; the results travel through the rows, the SQL statement and
        ' the spool entries.
        Return Nothing

    End Function

    'Helper to join data of row old and row new
    Private Function GetAddressRow(oRowOld As clRowData, oRowNew As clRowData) As clRowData
        ' Starts from a clone of the old row, and every field of the new row overwrites it.
        ' Example: old {A=1, B=2} and new {B=3} give {A=1, B=3}.
        Dim oResult As clRowData

        If oRowOld IsNot Nothing Then
            oResult = oRowOld.Clone()
            If oRowNew IsNot Nothing Then
                For Each oField In oRowNew.Fields
                    oResult.SetFieldData(oField, oRowNew.FieldData(oField, Nothing))
                Next
            End If
        Else
            ' With no old row the new row is cloned; if both are Nothing this throws, and Run's
            ' Catch handles it.
            oResult = oRowNew.Clone
        End If

        Return oResult
    End Function
End Class
