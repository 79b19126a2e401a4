' Represents one row of the inbox table "7J" as a row object whose properties map to fields by
' FieldID, and adds shared helpers that query and write such rows. A target is kept as three
' fields (key, owner and table) and a recipient as two, with the recipient's owner taken from the
' row's own Owner. ShareDocuments writes foreign-inbox rows that target other inbox rows.
' GetForeignInbox uses the target keys of such rows to split a recipient's inbox, and
' EndDocumentsSharing deletes those rows again. Writes and deletes are queued in a bulk object and
' saved in one call.
Imports eAgentur.xtbl
Imports mimevel.common.Exceptions

Public Class clInboxItem
	Inherits clCheckableNotifyRowObjectsBase
    Public Overrides ReadOnly Property TableID As String
        Get
            ' Table code for this row type; every field ID below uses it as prefix.
            Return "7J"
        End Get
    End Property

    Public Sub New()

  	End Sub

	Public Sub New(ByVal oDataBlock As clDataBlock)
		MyBase.New(oDataBlock)
	End Sub

	Public Sub New(ByVal oDataBlock As clDataBlock, ByVal oRI As clRowIdentifier)
		' Loads the row for the identifier from the data block before handing it to the base
		' class.
		MyBase.New(oDataBlock, oDataBlock.QueryRow(oRI, False))
	End Sub

	Public Sub New(ByVal oDataBlock As clDataBlock, ByVal oRow As clRowData)
		MyBase.New(oDataBlock, oRow)
	End Sub

	Public Overrides Sub SetDefaults()
		MyBase.SetDefaults()
        ' New rows start as plain inbox entries and get the table's default owner in field 7J999,
        ' the field the shared queries compare against an owner.
        [Type] = enRecipientItemType.enInbox
        SetField("7J999", EM.Table.DefaultOwner)
    End Sub

    <FieldID("7J800")> Public Property TargetID As String

    <FieldID("7J801")> Public Property TargetOwner As String

    <FieldID("7J802")> Public Property TargetTable As String

    <FieldID("7J803")> Public Property RecipientID As String

    <FieldID("7J805")> Public Property RecipientTable As String

    <FieldID("7J806")> Public Property FirstRead As Date?

    <FieldID("7J807")> Public Property LastRead As Date?

    <FieldID("7J808")> Public Property Deleted As Date?

    <FieldID("7J809")> Public Property Subject As String

    ''' <summary>
    ''' Stored as an integer holding an enRecipientItemType value, which the queries below filter
    ''' on.
    ''' </summary>
    <FieldID("7J810")> Public Property [Type] As Integer

    <FieldIDGetOnly("7J930")> Public Property Search As String

    <FieldID("7J812")> Public Property Published As Date?

    Public ReadOnly Property RecipientIcon As Image
        Get
            ' Without a recipient table there is no icon; otherwise that table's mapped icon is
            ' fetched at 16 pixels in normal state.
            If RecipientTable.IsNotEmpty Then
                Return IconStore.GetImage(TableMap(RecipientTable).Icon, 16, clIconStore.enIconState.NormalIcon)
            End If
            Return Nothing
        End Get
    End Property

    <mdColumnStyle.NoColumn>
    Public Property Target As clRowIdentifier
        Get
            ' Returns Nothing unless all three target parts are set, so a partly filled target
            ' reads as no target.
            If TargetTable.IsNotEmpty AndAlso TargetID.IsNotEmpty AndAlso TargetOwner.IsNotEmpty Then
                Return New clRowIdentifier(TargetID, TargetOwner, TargetTable)
            End If
            Return Nothing
        End Get
        Set(value As clRowIdentifier)
            SetTarget(value)
        End Set
    End Property

    Public Sub SetTarget(ByVal riTarget As clRowIdentifier)
        TargetID = riTarget.Key
        TargetOwner = riTarget.Owner
        TargetTable = riTarget.TableID
    End Sub

    <mdColumnStyle.NoColumn>
    Public Property Recipient As clRowIdentifier
        Get
            ' Unlike Target, an incomplete recipient yields an empty identifier rather than
            ' Nothing; the owner comes from this row's Owner because no recipient owner field is
            ' stored.
            If RecipientID.IsNotEmpty AndAlso RecipientTable.IsNotEmpty Then
                Return New clRowIdentifier(RecipientID, Owner, RecipientTable)
            Else
                Return New clRowIdentifier()
            End If
        End Get
        Set(value As clRowIdentifier)
            ' Assigning an identifier equal to a non-empty current recipient does nothing; any
            ' other value must pass IsValidIdentifier or a MimevelException is thrown.
            If value Is Nothing OrElse Recipient.IsEmpty OrElse Recipient.CompareTo(value) <> 0 Then
                If value IsNot Nothing AndAlso IsValidIdentifier(value) = False Then
                    Throw New MimevelException("Kein gültiger Identifier übergeben.")
                End If
                SetRecipient(value)
            End If
        End Set
    End Property

    Public Sub SetRecipient(ByVal riRecipient As clRowIdentifier)
        ' Only key and table are written; the owner of riRecipient is dropped, so reading
        ' Recipient back gives this row's Owner instead.
        RecipientID = riRecipient.Key
        RecipientTable = riRecipient.TableID
    End Sub

    Public Sub SetRead(ByVal dDate As Date)
        ' FirstRead is set on the first call only and kept afterward, while LastRead moves on
        ' every call.
        If FirstRead.HasValue = False Then
            FirstRead = dDate
        End If
        LastRead = dDate
    End Sub

    Public Sub SetUnread()
        ' Only LastRead is cleared; FirstRead keeps the first reading time.
        LastRead = Nothing
    End Sub

    Public Enum enRecipientItemType
        <ComponentModel.Description("Posteingang")>
        enInbox = 0
        <ComponentModel.Description("Benachrichtigung")>
        enNotification = 1
        <ComponentModel.Description("Fremder Posteingang")>
        enForeignInbox = 2
        <ComponentModel.Description("Popup Benachrichtigung")>
        enPopupNotification = 3
    End Enum

    Public Shared Function GetInboxRecipient(ByVal oDataBlock As clDataBlock, ByVal riEventTarget As clRowIdentifier) As clRowIdentifier
        Dim strKey As String

        ' Tables 50 and 10 are already recipients and come back unchanged; other tables are mapped
        ' below, and unmapped tables or failed lookups give Nothing.
        If riEventTarget.TableID.IsAnyOf("50", "10") Then
            Return riEventTarget
        Else
            Select Case riEventTarget.TableID
                Case "B0"
                    ' For a B0 target, look first for a table 10 row whose field 106B0 holds the
                    ' key with the same owner and return it as a KU identifier; failing that, try
                    ' table 50 the same way and return a BE identifier.
                    strKey = MakeText(oDataBlock.GetDomFirst("10000", {New String() {"106B0", riEventTarget.Key}, New String() {"10999", riEventTarget.Owner}}))
                    If strKey.IsNotEmpty Then Return New clRowIdentifier(strKey, KU.Table)

                    strKey = MakeText(oDataBlock.GetDomFirst("50000", {New String() {"506B0", riEventTarget.Key}, New String() {"50999", riEventTarget.Owner}}))
                    If strKey.IsNotEmpty Then Return New clRowIdentifier(strKey, BE.Table)
                Case "80"
                    ' An 80 target's key is reused directly as the KU key.
                    Return New clRowIdentifier(riEventTarget.Key, KU.Table)
                Case "20"
                    ' A 20 target is resolved by reading field 20610 of the matching 20 row and
                    ' using it as a KU key.
                    strKey = MakeText(oDataBlock.GetDomFirst("20610", {New String() {"20000", riEventTarget.Key}, New String() {"20999", riEventTarget.Owner}}))
                    If strKey.IsNotEmpty Then Return New clRowIdentifier(strKey, KU.Table)
            End Select
        End If

        Return Nothing
    End Function

    Public Shared Function GetForeignInbox(ByVal oDataBlock As clDataBlock,
                              ByVal oRecipientID As clRowIdentifier,
                              ByVal oCarerID As clRowIdentifier,
                              ByVal strFilterTableId As String,
                              ByVal bVisible As Boolean,
                              Optional ByVal strSubject As String = "",
                              Optional ByVal oDateFrom As Date? = Nothing,
                              Optional ByVal oDateTo As Date? = Nothing) As List(Of clRowData)

        ' Without both a recipient and a carer there is nothing to match, so an empty list is
        ' returned without querying.
        If oRecipientID Is Nothing OrElse oRecipientID.IsEmpty OrElse oCarerID Is Nothing OrElse oCarerID.IsEmpty Then
            Return New List(Of clRowData)
        End If

        '#UP: Query SEND the posteingang entries which were not removed by an forwarder
        Dim oSend As New clSQLQueryNew(EM.Table, enSqlFlags.None)
        ' Selects all EM fields joined with ER, limited to the recipient's plain inbox rows that
        ' point at table 7L, optionally narrowed by 7L800.
        oSend.Fields.AddRange(EM.Table.Fields)
        oSend.From.AddTable(ER.Table, JOIN_TYPE.INNER_JOIN)
        oSend.Where.AddSimplePart("7J802", "7L")
        oSend.Where.AddSimplePart("7J803", oRecipientID.Key)
        oSend.Where.AddSimplePart("7J805", oRecipientID.TableID)
        oSend.Where.AddSimplePart("7J810", enRecipientItemType.enInbox)
        If strFilterTableId.IsNotEmpty Then
            oSend.Where.AddSimplePart("7L800", strFilterTableId)
        End If

        '#UP: Query CARER the already processed forwarders of this recipient
        Dim oCarer As New clSQLQueryNew(EM.Table, enSqlFlags.None)
        ' Subquery of the target keys (7J800) of the carer's foreign-inbox rows that point at
        ' other 7J rows under the carer's owner.
        oCarer.Fields.Add("7J800")
        oCarer.Where.AddSimplePart("7J802", "7J")
        oCarer.Where.AddSimplePart("7J803", oCarerID.Key)
        oCarer.Where.AddSimplePart("7J805", oCarerID.TableID)
        oCarer.Where.AddSimplePart("7J999", oCarerID.Owner)
        oCarer.Where.AddSimplePart("7J810", enRecipientItemType.enForeignInbox)

        '#UP: Filter the posteingang-entries which aren't removed by an forwarder
        If bVisible Then
            ' With bVisible the inbox rows whose key is among those target keys are kept;
            ' otherwise only the rest are kept.
            oSend.Where.AddSimpleInPart("7J000", oCarer)
        Else
            oSend.Where.AddSimpleNotInPart("7J000", oCarer)
        End If

        If strSubject.IsNotEmpty Then
            ' The subject is matched anywhere in the text, as a LIKE with wildcards on both sides.
            oSend.Where.AddSimplePart("7J809", String.Format("%{0}%", strSubject), enClause_Operator.Clause_Like)
        End If

        If oDateFrom.HasValue Then
            oSend.Where.AddSimplePart("7J812", oDateFrom.Value, enClause_Operator.Clause_EqualorGreater)
        End If

        If oDateTo.HasValue Then
            ' The end day is moved to midnight of the next day, so any time of day still includes
            ' publications later that day; a value at 15:00 becomes the following 00:00.
            oSend.Where.AddSimplePart("7J812", oDateTo.Value.Date.AddDays(1), enClause_Operator.Clause_EqualorLess)
        End If

        Return oSend.GetRowDataList(oDataBlock)
    End Function

    Public Shared Function GetDefaultPublishDate() As Date
        ' In the DEV environment the publish date lies PostBoxPublishDelay seconds in the future;
        ' elsewhere it is the current time.
        If Settings.DBProps.Environment = enEnvironmentType.DEV Then
            Return Date.Now.AddSeconds(Settings.DBProps.PostBoxPublishDelay.Value)
        Else
            Return Date.Now
        End If
    End Function

    Public Shared Sub ShareDocuments(ByVal oDataBlock As clDataBlock, ByVal oRecipientID As clRowIdentifier, ByVal oDocuments As List(Of clInboxItem))
        Dim oBulk As New clRowObjectsBulk()

        For Each oDocument As clInboxItem In oDocuments
            ' Only checked documents are shared, each by a new foreign-inbox row that targets the
            ' document's identifier.
            If oDocument.Checked Then
                ' Type is set explicitly, replacing the inbox type from SetDefaults; Recipient
                ' goes through its setter, so an invalid identifier throws before the bulk is
                ' saved.
                Dim oNew As New clInboxItem(oDataBlock) With {.Subject = oDocument.Subject,
                                                .Target = oDocument.Identifier,
                                                .Recipient = oRecipientID,
                                                .Type = enRecipientItemType.enForeignInbox,
                                                .Published = GetDefaultPublishDate()}
                oNew.SaveBulk(oBulk)
            End If
        Next

        ' All queued rows are written together after the loop.
        oBulk.Save(oDataBlock)
    End Sub

    Public Shared Sub EndDocumentsSharing(ByVal oDataBlock As clDataBlock, ByVal oRecipientID As clRowIdentifier, ByVal oDocuments As List(Of clInboxItem))
        Dim oKeyList As New List(Of String)
        For Each oDocument As clInboxItem In oDocuments

            If oDocument.Checked Then
                oKeyList.Add(oDocument.Key)
            End If

        Next

        ' A non-zero Count converts to True, so nothing is queried or deleted when no document is
        ' checked.
        If oKeyList.Count Then

            Dim oSQL_del As New clSQLQueryNew(EM.Table, enSqlFlags.None)
            With oSQL_del
                .Where.AddSimplePart("7J800", oKeyList, enClause_Operator.Clause_IN)
                .Where.AddSimplePart("7J802", "7J")
                ' The target owner comes from the first document in the list, checked or not, so
                ' all documents are expected to share one owner.
                .Where.AddSimplePart("7J801", oDocuments(0).Owner)
                .Where.AddSimplePart("7J803", oRecipientID.Key)
                .Where.AddSimplePart("7J805", oRecipientID.TableID)
                .Where.AddSimplePart("7J810", enRecipientItemType.enForeignInbox)
                .Where.AddSimplePart("7J999", oRecipientID.Owner)
                Dim oBulk As New clRowObjectsBulk()
                ' Each matching foreign-inbox row is queued for deletion and the bulk is saved
                ' once, removing what ShareDocuments created for this recipient.
                .GetRowDataList(oDataBlock).ForEach(Sub(oRow) oRow.DeleteBulk(oBulk))
                oBulk.Save(oDataBlock)
            End With 'oSQL_del

        End If
    End Sub
End Class
