' Wraps a register client to run the full process of looking up companies, requesting to view
' their register entries, ordering documents, polling order status and archiving the downloaded
' files, and records each step as database events, files, relations and properties.
' SearchEntities, RequestToView, RefreshViewStatus, DocumentOrder, RefreshBasketStatus and
' DownloadAndArchiveDocuments are meant to run in that order: each step fills fields on
' clLegalEntity or clDocumentData that the next step reads, such as Ekrn, ApplicationNumber,
' BasketNumber and DownloadUrls. Shared query builders locate the stored events and files so that
' DownloadAllRequestedFiles can resume pending orders in a batch. Downloaded JSON documents are
' deserialized into the nested content classes, which feed the merge-conflict and beneficial-owner
' row helpers.
Imports System.ComponentModel

Public Class clTransparenzregisterService
    Inherits clManagedClass
#Region "Consts"
    ''' <summary>
    ''' Every event and file this service creates or queries is tagged with this value, so changing
    ''' it hides all previously stored records from the queries below.
    ''' </summary>
    Private Const EVENT_NAME As String = "TransparenzregisterEinsicht"
#End Region
#Region "Member Variables"
    ''' <summary>
    ''' Stays Nothing when the settings category does not yield exactly one entry, and every
    ''' instance method that calls the API uses it without a check.
    ''' </summary>
    Private moClient As mimevel.apiclient.transparenzregister.TransparenzregisterClient
#End Region

#Region "Constructor"
    ''' <summary>
    ''' The client is built once per instance here, so settings changed later do not reach an
    ''' existing service object.
    ''' </summary>
    Public Sub New(oDataBlock As clDataBlock)
        MyBase.New(oDataBlock)
        InitClient()
    End Sub
#End Region

#Region "Client"

    ''' <summary>
    ''' Reads the settings category and builds the REST client from its single entry. In a DEV
    ''' environment it writes "true" into useTestSystem when that setting is empty, before the
    ''' client is created, so the client is built with that value. An explicit value already in the
    ''' settings is left untouched.
    ''' </summary>
    Private Sub InitClient()
        If moClient Is Nothing Then
            Dim colSettings = clSettings.clWebSettings.GetWebSettingsOfCategory("Transparenzregister")
            If colSettings.Count = 1 Then
                If Settings.DBProps.Environment = enEnvironmentType.DEV Then
                    If IsEmpty(colSettings.Item(0).GetSetting("useTestSystem")) Then
                        colSettings.Item(0).SetSetting("useTestSystem", "true")
                    End If
                End If
                moClient = GetRestClient(Of mimevel.apiclient.transparenzregister.TransparenzregisterClient)(colSettings.Item(0))
            End If
        End If
    End Sub
#End Region

#Region "Data"

    ''' <summary>
    ''' Builds an AD query limited to address types from enLegalEntitity through
    ''' enDomesticGovernmentBody, which relies on the order of the enum values. Participants and
    ''' legal representatives that fall inside that range are removed again by the NOT IN condition.
    ''' The KU join is added only when the running software is enIxbeRen.
    ''' </summary>
    Public Shared Function GetCompaniesAddressesSQL(ByVal strSystem As enSoftware) As clSQLQueryNew

        Dim oAddressQuery = New clSQLQueryNew(xtbl.AD.Table)
        If Software = enSoftware.enIxbeRen Then
            oAddressQuery.From.AddTable(xtbl.KU.Table, JOIN_TYPE.INNER_JOIN)
        End If
        oAddressQuery.Where.Parts.Add(New clSQLQueryNew.clConditionBetween(FieldMap.Item("B0891"),
                                                             clAddress.enAddressType.enLegalEntitity, clAddress.enAddressType.enDomesticGovernmentBody))
        oAddressQuery.Where.Parts.Add(New clSQLQueryNew.clConditionNotIn(FieldMap.Item("B0891"), {clAddress.enAddressType.enParticipant, clAddress.enAddressType.enLegalRepresentative}))

        Return oAddressQuery
    End Function

    ''' <summary>
    ''' Shared base for every event-row query: events carrying EVENT_NAME, whose address lies in the
    ''' same legal-entity type range as GetCompaniesAddressesSQL, and whose 7K67K is empty. The
    ''' empty 7K67K filter keeps only top-level request events and leaves out the per-document
    ''' events that DocumentOrder links to a parent. The selected fields include C7912 and 7M803,
    ''' which the clLegalEntity row constructor reads as application and basket numbers.
    ''' </summary>
    Private Shared Function GetEventBaseQuery() As clSQLQueryNew
        Dim oEventQuery = New clSQLQueryNew(xtbl.EE.Table)
        oEventQuery.Fields.AddRange({"7K000", "7K806", "7K807", "7K999", "7K904", "7L801", "B0000", "B0890", "B0870", "C7912", "7M803"})
        oEventQuery.From.AddTable(xtbl.ER.Table, JOIN_TYPE.LEFT_JOIN)
        oEventQuery.From.AddTable(xtbl.AD.Table, JOIN_TYPE.LEFT_JOIN)
        oEventQuery.From.AddTable(xtbl.IR.Table, JOIN_TYPE.LEFT_JOIN)
        ' The PJ join uses an explicit map instead of the default join, tying its 7M801 and 7M802
        ' columns to the event key 7K000 and owner 7K999 for entries whose 7M800 is "7K".
        oEventQuery.From.AddTable(xtbl.PJ.Table, JOIN_TYPE.LEFT_JOIN, New mdFieldmap.JoinMapEntry("7M800", "7K", "7M801", "7K000", "7M802", "7K999"))

        oEventQuery.Where.Parts.Add(New clSQLQueryNew.clConditionBetween(FieldMap.Item("B0891"), clAddress.enAddressType.enLegalEntitity, clAddress.enAddressType.enDomesticGovernmentBody))
        oEventQuery.Where.Parts.Add(New clSQLQueryNew.clConditionNotIn(FieldMap.Item("B0891"), {clAddress.enAddressType.enParticipant, clAddress.enAddressType.enLegalRepresentative}))
        oEventQuery.Where.AddSimplePart("7K800", EVENT_NAME)
        oEventQuery.Where.Parts.Add(New clSQLQueryNew.clConditionEmptyOrNull("7K67K"))
        Return oEventQuery
    End Function

    ''' <summary>
    ''' With bLimitRowsNumber set, at most 100 rows come back; otherwise the query has no row limit.
    ''' </summary>
    Public Shared Function GetAllEventRows(oDataBlock As clDataBlock, bLimitRowsNumber As Boolean) As List(Of clRowData)
        Dim oEventQuery = GetEventBaseQuery()
        If bLimitRowsNumber Then oEventQuery.MaxRecords = 100
        Return oEventQuery.GetRowDataList(oDataBlock)
    End Function

    ''' <summary>
    ''' Adds the identifier as an extra condition on the base query, so an identifier of a
    ''' non-matching or child event yields an empty list.
    ''' </summary>
    Public Shared Function GetEventRowsByID(oDataBlock As clDataBlock, oIdentifier As clRowIdentifier) As List(Of clRowData)
        Dim oEventQuery = GetEventBaseQuery()
        oEventQuery.Where.AddSimplePart(oIdentifier)
        Return oEventQuery.GetRowDataList(oDataBlock)
    End Function

    ''' <summary>
    ''' Selects request events that are still in progress. An application number (C7912) and a
    ''' basket number (7M803) must both be present, and 7K807 must be empty. RefreshBasketStatus
    ''' writes today's date into 7K807 when a basket expires, so expired orders drop out of this
    ''' list.
    ''' </summary>
    Public Shared Function GetOrderedEventRows(oDataBlock As clDataBlock) As List(Of clRowData)
        Dim oEventQuery = GetEventBaseQuery()
        oEventQuery.Where.Parts.Add(New clSQLQueryNew.clConditionNotEmpty("7M803"))
        oEventQuery.Where.Parts.Add(New clSQLQueryNew.clConditionNotEmpty("C7912"))
        oEventQuery.Where.Parts.Add(New clSQLQueryNew.clConditionEmptyOrNull("7K807"))
        Return oEventQuery.GetRowDataList(oDataBlock)
    End Function

    ''' <summary>
    ''' Narrows the base query to the given event keys with an IN clause on 7K000.
    ''' </summary>
    Public Shared Function GetDownloadedEventRows(oDataBlock As clDataBlock, colEventKeys As String()) As List(Of clRowData)
        Dim oEventQuery = GetEventBaseQuery()
        oEventQuery.Where.AddSimplePart("7K000", colEventKeys, enClause_Operator.Clause_IN)
        Return oEventQuery.GetRowDataList(oDataBlock)
    End Function

    ''' <summary>
    ''' Base file query: FI rows joined to IR and EE, filtered by EVENT_NAME on 7Q806, by the given
    ''' extension on 7Q802 and by a false 7Q809 flag. All FI fields are selected together with
    ''' C7912, 7K806, 7K807 and 7K67K, so callers can read the event's validity dates and parent key
    ''' from each file row.
    ''' </summary>
    Private Shared Function GetQueryForFiles(ByVal strFilenameExtension As String) As clSQLQueryNew
        Dim oQuery = New clSQLQueryNew(xtbl.FI.Table)
        oQuery.Fields.AddRange(xtbl.FI.Table.Fields)
        oQuery.Fields.AddRange({"C7912", "7K806", "7K807", "7K67K"})

        oQuery.From.AddTable(xtbl.IR.Table, JOIN_TYPE.INNER_JOIN)
        oQuery.From.AddTable(xtbl.EE.Table, JOIN_TYPE.INNER_JOIN)

        oQuery.Where.AddSimplePart("7Q806", EVENT_NAME)
        oQuery.Where.AddSimplePart("7Q802", strFilenameExtension)
        oQuery.Where.AddSimplePart("7Q809", False)
        Return oQuery
    End Function

    ''' <summary>
    ''' Returns PDF file rows whose event's 7K67K, the parent request event key, is in the list. An
    ''' empty list produces an IN clause with no values.
    ''' </summary>
    Public Shared Function GetFileRowsForEvents(oDataBlock As clDataBlock, colEventKeys As List(Of String)) As List(Of clRowData)
        Dim oFileQuery = GetQueryForFiles("pdf")
        oFileQuery.Where.Add(New clSQLQueryNew.clConditionIn("7K67K", colEventKeys.ToArray))
        Return oFileQuery.GetRowDataList(oDataBlock)
    End Function

    ''' <summary>
    ''' Returns PDF rows with an empty 7Q801, which GetDocumentContent reads as the archive path, so
    ''' these files are not yet stored. The newest come first by 7Q805. Rows are further limited to
    ''' files whose parent is a top-level request event that already has a 7K807 date, and also to
    ''' strEventKey when it is given. Both conditions apply to 7K67K together.
    ''' </summary>
    Public Shared Function GetUndownloadedFileRowsForEvents(oDataBlock As clDataBlock, strEventKey As String) As List(Of clRowData)
        Dim oFileQuery = GetQueryForFiles("pdf")
        oFileQuery.Sort.Add("7Q805", False)
        oFileQuery.Where.Parts.Add(New clSQLQueryNew.clConditionEmptyOrNull("7Q801"))

        If IsNotEmpty(strEventKey) Then
            oFileQuery.Where.AddSimplePart("7K67K", strEventKey)
        End If

        Dim oEventSubQuery = New clSQLQueryNew(xtbl.EE.Table)
        oEventSubQuery.Fields.Add("7K000")
        oEventSubQuery.Where.AddSimplePart("7K800", EVENT_NAME)
        oEventSubQuery.Where.Parts.Add(New clSQLQueryNew.clConditionEmptyOrNull("7K67K"))
        oEventSubQuery.Where.Parts.Add(New clSQLQueryNew.clConditionNotEmpty("7K807"))
        oFileQuery.Where.AddSimpleInPart("7K67K", oEventSubQuery)

        Return oFileQuery.GetRowDataList(oDataBlock)
    End Function

    ''' <summary>
    ''' Returns already archived PDF rows, newest 7Q805 first. The two optional dates form an
    ''' overlap test on the event validity: 7K806 must not be after the end and 7K807 must not be
    ''' before the start, and a null date on either side always passes. For example, a window from
    ''' day 10 to day 20 keeps an event valid from day 15 with no end, and drops one that ended on
    ''' day 5.
    ''' </summary>
    Public Shared Function GetDownloadedFilesRowsForEvents(oDataBlock As clDataBlock, bLimitRowsNumber As Boolean,
                                                           dStartDate? As Date, dEndDate? As Date, bOnlyPendingFiles As Boolean) As List(Of clRowData)
        Dim oFileQuery = GetQueryForFiles("pdf")
        If bLimitRowsNumber Then oFileQuery.MaxRecords = 100

        oFileQuery.Sort.Add("7Q805", False)
        oFileQuery.Where.Parts.Add(New clSQLQueryNew.clConditionNotEmpty("7Q801"))
        If dEndDate.HasValue Then
            oFileQuery.Where.AddSimplePart("7K806", dEndDate, enClause_Operator.Clause_EqualorLessorNull)
        End If
        If dStartDate.HasValue Then
            oFileQuery.Where.AddSimplePart("7K807", dStartDate, enClause_Operator.Clause_EqualorGreaterorNull)
        End If

        ' With bOnlyPendingFiles set, files are restricted to children of top-level request events
        ' linked to an address whose 7K807 is still empty, meaning events not yet closed by an
        ' expiry.
        If bOnlyPendingFiles Then
            Dim oEventSubQuery = GetMoreRecentDocumentSubQuery()
            oEventSubQuery.Where.Parts.Add(New clSQLQueryNew.clConditionEmptyOrNull("7K807"))

            oFileQuery.Where.AddSimpleInPart("7K67K", oEventSubQuery)
        End If

        Return oFileQuery.GetRowDataList(oDataBlock)
    End Function

    ''' <summary>
    ''' Selects the keys of top-level EVENT_NAME events that are linked through ER to an address
    ''' ("B0" with the AD default owner). When colAddress is given, only links to those address keys
    ''' count. Callers append further conditions before using it as an IN subquery on 7K67K.
    ''' </summary>
    Private Shared Function GetMoreRecentDocumentSubQuery(Optional colAddress As List(Of String) = Nothing) As clSQLQueryNew
        Dim oEventSubQuery = New clSQLQueryNew(xtbl.ER.Table)
        oEventSubQuery.Fields.Add("7K000")
        oEventSubQuery.From.AddTable(xtbl.EE.Table, JOIN_TYPE.INNER_JOIN)

        If colAddress IsNot Nothing Then
            oEventSubQuery.Where.Parts.Add(New clSQLQueryNew.clConditionIn("7L801", colAddress.ToArray))
        End If
        oEventSubQuery.Where.AddSimplePart("7L800", "B0")
        oEventSubQuery.Where.AddSimplePart("7L802", xtbl.AD.Table.DefaultOwner)
        oEventSubQuery.Where.AddSimplePart("7K800", EVENT_NAME)
        oEventSubQuery.Where.Parts.Add(New clSQLQueryNew.clConditionEmptyOrNull("7K67K"))

        Return oEventSubQuery
    End Function

    ''' <summary>
    ''' File query for all EVENT_NAME events, joined to ER through the event key and owner. This
    ''' lets callers group or filter the files by the linked address in 7L801.
    ''' </summary>
    Private Shared Function GetMoreRecentDocumentBaseQuery() As clSQLQueryNew
        Dim oFileQuery = New clSQLQueryNew(xtbl.FI.Table)
        oFileQuery.Fields.AddRange(xtbl.FI.Table.Fields)
        oFileQuery.Fields.AddRange({"7K806", "7K807", "7K67K"})

        oFileQuery.From.AddTable(xtbl.EE.Table, JOIN_TYPE.INNER_JOIN)
        oFileQuery.From.AddTable(xtbl.ER.Table, JOIN_TYPE.INNER_JOIN, New mdFieldmap.JoinMapEntry("7L800", "7K", "7L67K", "7K000", "7L802", "7K999"))

        oFileQuery.Where.AddSimplePart("7K800", EVENT_NAME)
        Return oFileQuery
    End Function

    ''' <summary>
    ''' Builds a map from each given address key to the highest 7Q805 value among files of its
    ''' closed request events (7K807 set) whose document validity covers today. The select list is
    ''' replaced by 7L801 plus a MAX aggregate and grouped by 7L801. Each address therefore appears
    ''' at most once, so Dictionary.Add does not meet a duplicate key. Addresses without a matching
    ''' file are absent from the result rather than mapped to a default date.
    ''' </summary>
    Public Shared Function GetMoreRecentDateOfDocument(oDataBlock As clDataBlock, colAddress As List(Of String)) As Dictionary(Of String, Date)
        Dim oEventSubQuery = GetMoreRecentDocumentSubQuery(colAddress)
        oEventSubQuery.Where.Parts.Add(New clSQLQueryNew.clConditionNotEmpty("7K807"))

        Dim oFileQuery = GetMoreRecentDocumentBaseQuery()
        oFileQuery.Where.AddSimpleInPart("7K67K", oEventSubQuery)
        oFileQuery.Fields.Clear()
        oFileQuery.Fields.Add("7L801")
        oFileQuery.Fields.Add(New clSQLQueryNew.clGroupFunctionField("7Q805", clSQLQuery.GROUPFUNC.GROUPFUNC_DOMMax, FieldMap("7Q805").RealFieldName))
        oFileQuery.GroupBy.Add("7L801")

        ' Both bounds use Date.Today, so the result depends on the day it runs. A null 7K806 or
        ' 7K807 counts as open-ended.
        oFileQuery.Where.AddSimplePart("7K806", Date.Today, enClause_Operator.Clause_EqualorLessorNull)
        oFileQuery.Where.AddSimplePart("7K807", Date.Today, enClause_Operator.Clause_EqualorGreaterorNull)

        ' The raw SQL goes straight to the data engine, so the aggregate column is read back by
        ' the real field name of 7Q805 instead of through clRowData.
        Dim oTable = oDataBlock.DataEngine.GetDataTableFromQuery(oFileQuery.GetSQL(), True, Nothing, -1)
        Dim colDatePerAddress = New Dictionary(Of String, Date)

        If oTable.Rows.Count > 0 Then
            For Each oRow As DataRow In oTable.Rows
                colDatePerAddress.Add(oRow.Item(FieldMap("7L801").RealFieldName).ToString, Date.Parse(oRow.Item(FieldMap("7Q805").RealFieldName).ToString))
            Next
        End If

        Return colDatePerAddress
    End Function

    ''' <summary>
    ''' Looks for a file of the same address whose event is still valid at or after the given
    ''' document's ValidTo. Candidates are ordered by latest 7K806, then latest 7Q805, and only the
    ''' first row is used. If that row belongs to the same event as oDocument, there is no newer
    ''' document and Nothing is returned.
    ''' </summary>
    Public Shared Function GetMoreRecentDocument(oDataBlock As clDataBlock, oDocument As clDocumentData) As clDocumentData
        Dim oEventSubQuery = GetMoreRecentDocumentSubQuery(New List(Of String) From {oDocument.AddressId})
        Dim oFileQuery = GetMoreRecentDocumentBaseQuery()
        oFileQuery.Where.AddSimpleInPart("7K67K", oEventSubQuery)
        oFileQuery.Where.AddSimplePart("7K807", oDocument.ValidTo, enClause_Operator.Clause_EqualorGreaterorNull)
        oFileQuery.Sort.Add("7K806", False)
        oFileQuery.Sort.Add("7Q805", False)

        Dim oFileRow = oFileQuery.GetFirstRowData(oDataBlock)
        If oDocument.EventId.Equals(oFileRow.FieldData("7K67K").ValueString) Then
            Return Nothing
        End If
        ' The file row does not select C7912, so the field is added before the clDocumentData row
        ' constructor reads it as DocumentId.
        oFileRow.Fields.Add(FieldMap("C7912"))
        ' Builds a minimal clLegalEntity that carries the address, company name and the file's
        ' 7K67K as event key. Application and basket numbers are zero, so the result cannot be
        ' passed on to the basket-status or download steps.
        Return New clDocumentData(oDataBlock, New clLegalEntity(oDocument.AddressId, oDocument.CompanyName, oFileRow.FieldData("7K67K").ValueString, Nothing, 0, 0, ""), oFileRow)
    End Function

    ''' <summary>
    ''' Returns PDF rows that are not yet archived (empty 7Q801) for the given parent event keys.
    ''' DownloadAllRequestedFiles groups them back by 7K67K.
    ''' </summary>
    Public Shared Function GetFileRowsForDocumentDownload(oDataBlock As clDataBlock, strEvents As String()) As List(Of clRowData)
        Dim oFileQuery = GetQueryForFiles("pdf")
        oFileQuery.Where.Parts.Add(New clSQLQueryNew.clConditionIn("7K67K", strEvents))
        oFileQuery.Where.Parts.Add(New clSQLQueryNew.clConditionEmptyOrNull("7Q801"))

        Return oFileQuery.GetRowDataList(oDataBlock)
    End Function

    ''' <summary>
    ''' Creates a new FI row with an autocounter key, tags it with the event and EVENT_NAME, and
    ''' records an interface relation from the file to the client and the register's document ID.
    ''' All changes go into oBulkSave only, so nothing is stored until the caller saves the bulk.
    ''' </summary>
    Private Function CreateFile(oBulkSave As clRowObjectsBulk,
                                oClient As mimevel.apiclient.transparenzregister.TransparenzregisterClient,
                                strEventId As String,
                                strDocumentID As String) As clFile

        Dim oNewFile = New clFile(DataBlock, DataBlock.GetNewRowWithAutocounter(xtbl.FI.Table))
        oNewFile.EventID = strEventId
        oNewFile.DMSType = EVENT_NAME
        oNewFile.SaveBulk(oBulkSave)

        clInterfaceRelation.SetRelation(DataBlock, oNewFile.Identifier, oClient, strDocumentID).SaveBulk(oBulkSave)
        Return oNewFile
    End Function

    ''' <summary>
    ''' Creates a new event and its reference to the row strAddressId in the table that TableMap
    ''' resolves from strTableID, then fills the event's name, subject, comment and dates. Nothing
    ''' is saved here; callers must SaveBulk both the reference and its Event, as RequestToView and
    ''' DocumentOrder do.
    ''' </summary>
    Public Shared Function CreateAndFillNewEventReferenceWithEvent(oDataBlock As clDataBlock,
                                                                   strAddressId As String, strTableID As String,
                                                                   strEventName As String, strEventSubject As String,
                                                                   Optional strEventComment As String = "",
                                                                   Optional oDateStart As Date? = Nothing,
                                                                   Optional oDateEnd As Date? = Nothing) As clEventReference

        Dim oEventRef = clEventReference.CreateNewEventReferenceWithEvent(oDataBlock, New clRowIdentifier(strAddressId, TableMap(strTableID)))

        oEventRef.Event.Event = strEventName
        oEventRef.Event.Subject = strEventSubject
        oEventRef.Event.Comment = strEventComment
        oEventRef.Event.DateBegin = oDateStart
        oEventRef.Event.DateEnd = oDateEnd

        Return oEventRef
    End Function

#End Region

#Region "Request Legal Information Process"

    ''' <summary>
    ''' Queries the register for each checked address and returns one clLegalEntity per unique hit,
    ''' carrying the address key, company name and Ekrn. Addresses with no usable company name
    ''' (under two characters), no hit or several hits are added to colEntitiesNotFound, which the
    ''' caller must supply non-null. When parsing the register number or court records an error
    ''' message, the method shows a hint and skips the address, putting it in neither list.
    ''' </summary>
    Public Function SearchEntities(colSearchedAddresses As List(Of clSearchedAddress), colEntitiesNotFound As List(Of clAddress)) As List(Of clLegalEntity)
        Dim colLegalEntyties As New List(Of clLegalEntity)
        For Each oSearchedAddress In colSearchedAddresses
            If oSearchedAddress.Checked Then
                If IsEmpty(oSearchedAddress.Firma) OrElse oSearchedAddress.Firma.Length < 2 Then
                    colEntitiesNotFound.Add(oSearchedAddress)
                Else
                    ' The register number is parsed before the court, so a bad number stops the
                    ' court from being parsed for that address.
                    Dim oParseRegisterNumberArgs = ExtractRegisterNumber(DataBlock, oSearchedAddress.RegisterNr)
                    If IsNotEmpty(oParseRegisterNumberArgs.ErrorMessage) Then
                        ShowHint(_TF("Fehler beim extrahieren der Registernummer : {0}", oParseRegisterNumberArgs.ErrorMessage))
                    Else
                        Dim oParseRegisterCourtArgs = ExtractRegisterCourt(DataBlock, oSearchedAddress.Registergericht)
                        If IsNotEmpty(oParseRegisterCourtArgs.ErrorMessage) Then
                            ShowHint(_TF("Fehler beim extrahieren des Registergerichts : {0}", oParseRegisterCourtArgs.ErrorMessage))
                        Else
                            oSearchedAddress.Registergericht?.Replace("Amtsgericht", "").Trim()
                            ' Only the company name, seat, parsed court and parsed number are
                            ' sent; the remaining search parameters are passed as Nothing.
                            Dim oLegalEntitiesResponse = moClient.searchEntities(oSearchedAddress.Firma, oSearchedAddress.FirmaSitz, Nothing, Nothing, Nothing, oParseRegisterCourtArgs.OutPut, Nothing, oParseRegisterNumberArgs.OutPut, Nothing, Nothing, Nothing, Nothing)

                            If oLegalEntitiesResponse Is Nothing OrElse oLegalEntitiesResponse.Length < 1 Then
                                colEntitiesNotFound.Add(oSearchedAddress)
                            ElseIf oLegalEntitiesResponse.Length > 1 Then
                                ShowHint(_TF("Die Suche nach der Rechtseinheit '{0}' hat zu keinen eindeutigen Ergebnissen im Transparenzregister geführt." & vbNewLine & vbNewLine &
                                         "Bitte überprüfen und aktualisieren Sie die gespeicherten Daten (Firmennamen, Sitz der Firma, Registergericht, Registernummer) der Rechtseinheit.", oSearchedAddress.Suchname))
                                colEntitiesNotFound.Add(oSearchedAddress)
                            Else
                                Dim oLegalEntity = New clLegalEntity
                                oLegalEntity.AddressId = oSearchedAddress.Key
                                oLegalEntity.Firma = oSearchedAddress.Firma
                                oLegalEntity.Ekrn = oLegalEntitiesResponse(0).ekrn
                                colLegalEntyties.Add(oLegalEntity)
                            End If
                        End If
                    End If
                End If
            End If
        Next

        Return colLegalEntyties
    End Function

    ''' <summary>
    ''' Sends a view request for the entity's Ekrn with scope "ALL" and the optional date range, and
    ''' stores the returned application number on the entity. Only a positive number counts as
    ''' accepted. In that case the method sets today as the inquiry date, queues a new event on the
    ''' address whose end date is the inquiry date, and links that event to the application number
    ''' through an interface relation. Nothing is persisted until the caller saves oBulkSave.
    ''' </summary>
    Public Sub RequestToView(oBulkSave As clRowObjectsBulk, oLegalEntity As clLegalEntity, oStartDate? As Date, oEndDate? As Date)
        oLegalEntity.ApplicationNumber = moClient.CreateViewRequest(New mimevel.apiclient.transparenzregister.document_request.api.document_request.post.Request(oLegalEntity.Ekrn, "ALL", oStartDate, oEndDate))

        If oLegalEntity.ApplicationNumber > 0 Then
            oLegalEntity.DocumentViewInquiryDate = Date.Today
            Dim oEventRef = CreateAndFillNewEventReferenceWithEvent(DataBlock, oLegalEntity.AddressId, "B0", EVENT_NAME, _T(""), , oLegalEntity.DocumentViewInquiryDate)

            oEventRef.SaveBulk(oBulkSave)
            oEventRef.Event.SaveBulk(oBulkSave)

            ' EventId must be set before later steps run, because DocumentOrder uses it as the
            ' parent event and the basket property owner.
            oLegalEntity.EventId = oEventRef.Event.Key
            clInterfaceRelation.SetRelation(DataBlock, oEventRef.Event.Identifier, moClient, MakeText(oLegalEntity.ApplicationNumber)).SaveBulk(oBulkSave)
        End If
    End Sub

    ''' <summary>
    ''' Polls the view request status for each checked entity, or for every entity when bAllDocumets
    ''' is set. It returns only the entities whose status parsed to PROCESSED, each with its
    ''' Documents list rebuilt from the response metadata. Entities with ApplicationNumber 0 are
    ''' skipped, with a hint only when the caller selected them explicitly. If any status call
    ''' returns Nothing, the whole method returns Nothing at once and drops the entities collected
    ''' so far.
    ''' </summary>
    Public Function RefreshViewStatus(oProgress As clProgressCallback, bAllDocumets As Boolean, colLegalEntities As List(Of clLegalEntity)) As List(Of clLegalEntity)
        Dim colChecked As New List(Of clLegalEntity)

        Dim nCurCount As Integer = 1
        For Each oLegalEntity In colLegalEntities
            If oProgress.UserTerminated Then Exit For

            If oLegalEntity.Checked OrElse bAllDocumets Then
                ' The counter advances only for entities that pass the checked filter, while the
                ' text shows ProgressMax as the total, so the caller should size the progress
                ' callback to match.
                oProgress.Increment(1, _TF("Korb {0} von {1}", nCurCount, oProgress.ProgressMax))
                nCurCount += 1

                If oLegalEntity.ApplicationNumber = 0 Then
                    If Not bAllDocumets Then ShowHint(_TF("Für {0}. " & vbNewLine & "Einsichtnahme wurde noch nicht beantragt.", oLegalEntity.Firma))
                Else
                    Dim oStatusOfApplication = moClient.GetViewRequest(oLegalEntity.ApplicationNumber)
                    If oStatusOfApplication Is Nothing Then Return Nothing

                    oLegalEntity.DocumentViewStatusInquiryDate = Date.Now
                    ' Enum.Parse matches the API status string to an enum name and throws for a
                    ' status string that is not one of the three names.
                    oLegalEntity.ApplicationStatus = CType([Enum].Parse(GetType(enLegalEntityStatus), oStatusOfApplication.status), enLegalEntityStatus)

                    If oLegalEntity.ApplicationStatus = enLegalEntityStatus.PROCESSED Then
                        Dim colDocuments As New List(Of clCheckableMetaData)
                        For Each oMetaData In oStatusOfApplication.metadata
                            colDocuments.Add(New clCheckableMetaData(oMetaData))
                        Next
                        oLegalEntity.Documents = colDocuments
                        colChecked.Add(oLegalEntity)
                    End If
                End If
            End If

        Next

        Return colChecked
    End Function

    ''' <summary>
    ''' Orders the checked documents of the entity into a basket under its application number. On a
    ''' positive basket number it marks the entity PENDING and keeps only the ordered documents. For
    ''' each document it queues a child event under the entity's event, carrying the document's
    ''' validity dates, and a PDF file row linked to the register document ID. Finally it stores the
    ''' basket number as a property on the parent event. It returns one clDocumentData per ordered
    ''' document, or Nothing when no basket was created.
    ''' </summary>
    Public Function DocumentOrder(oBulkSave As clRowObjectsBulk, oLegalEntity As clLegalEntity) As List(Of clDocumentData)
        Dim colDocumentIds As New List(Of Long)
        Dim colDocuments As New List(Of clCheckableMetaData)
        For Each oDocument In oLegalEntity.Documents
            If oDocument.Checked Then
                colDocumentIds.Add(oDocument.DocumentId)
                colDocuments.Add(oDocument)
            End If
        Next

        oLegalEntity.BasketNumber = moClient.CreateDocumentOrder(New mimevel.apiclient.transparenzregister.document_request.api.document_basket.post.Request(oLegalEntity.ApplicationNumber, colDocumentIds.ToArray))

        If oLegalEntity.BasketNumber > 0 Then
            oLegalEntity.DocumentStatus = enLegalEntityStatus.PENDING
            oLegalEntity.DocumentOrderDate = Date.Now
            ' Documents is replaced by the checked subset, so unchecked documents from the view
            ' status are no longer on the entity after a successful order.
            oLegalEntity.Documents = colDocuments

            Dim colDocumentDatas As New List(Of clDocumentData)
            For Each oDocument In colDocuments
                Dim oEventRef = CreateAndFillNewEventReferenceWithEvent(DataBlock, oLegalEntity.AddressId, "B0", EVENT_NAME, _T(""), _T(""), oDocument.ValidFrom, oDocument.ValidTo)
                oEventRef.Event.ParentEvent = oLegalEntity.EventId
                oEventRef.SaveBulk(oBulkSave)
                oEventRef.Event.SaveBulk(oBulkSave)

                ' The file is created under the child event's key, which
                ' DownloadAndArchiveDocuments later reuses for extra file types and for reading
                ' the JSON content.
                oDocument.File = CreateFile(oBulkSave, moClient, oEventRef.Event.Key, oDocument.DocumentId.ToString)
                oDocument.File.Designation = New clFileName(oDocument.FileName).FileName
                oDocument.File.FileType = "pdf"
                oDocument.File.SaveBulk(oBulkSave)

                Dim oDocumentData = New clDocumentData(oLegalEntity, oDocument)
                colDocumentDatas.Add(oDocumentData)
            Next
            ' Looks up the property ID by EVENT_NAME for "7K" rows, passing True as the last
            ' argument. The property is then set on the parent event, not on the per-document
            ' child events.
            Dim strPropertyID = clProperty.GetPropertyIDByPropertyName(DataBlock, EVENT_NAME, "7K", True)
            Dim oProperty = clProperty.SetPropertyByPropertyID(DataBlock, New clRowIdentifier(oLegalEntity.EventId, xtbl.EE.Table), strPropertyID, Nothing, Nothing, Nothing, Nothing)
            oProperty.Value = MakeText(oLegalEntity.BasketNumber)
            oProperty.SaveBulk(oBulkSave)

            Return colDocumentDatas
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Polls each basket and updates FileStatus and FileStatusInquiryDate on the document. Every
    ''' document advances the progress, but only checked documents, or all when bAllDocumets is set,
    ''' are queried. An EXPIRED basket writes today's date into 7K807 of the document's parent
    ''' event, which removes it from GetOrderedEventRows. Only expired documents are returned; for
    ''' any other status the download URLs are stored on the document. The event updates are saved
    ''' at the end of the call.
    ''' </summary>
    Public Function RefreshBasketStatus(oProgress As clProgressCallback, bAllDocumets As Boolean, colDocuments As List(Of clDocumentData)) As List(Of clDocumentData)
        Dim oBulkSave As New clRowObjectsBulk
        Dim colDocumentChecked As New List(Of clDocumentData)

        Dim nCurCount As Integer = 1
        For Each oDoc In colDocuments
            If oProgress.UserTerminated Then Exit For
            oProgress.Increment(1, _TF("Korb {0} von {1}", nCurCount, oProgress.ProgressMax))
            nCurCount += 1

            If oDoc.Checked OrElse bAllDocumets Then
                ' A BasketNumber of 0 means nothing was ordered, so the document is skipped, with
                ' a hint only when it was selected explicitly.
                If oDoc.BasketNumber = 0 Then
                    If Not bAllDocumets Then ShowHint(_TF("Für die Anfrage mit der Nummer: {0}. " & vbNewLine & "Dokumente wurden noch nicht bestellt.", oDoc.ApplicationNumber))
                Else
                    Dim oStatusOfBasket = moClient.GetDocumentBasket(oDoc.BasketNumber)

                    If oStatusOfBasket IsNot Nothing Then
                        oDoc.FileStatusInquiryDate = Date.Now
                        oDoc.FileStatus = CType([Enum].Parse(GetType(enLegalEntityStatus), oStatusOfBasket.status), enLegalEntityStatus)

                        If oDoc.FileStatus = enLegalEntityStatus.EXPIRED Then
                            Dim oEventRow = DataBlock.QueryRow(New clRowIdentifier(oDoc.EventId, xtbl.EE.Table))
                            oEventRow.SetFieldData("7K807", Date.Today)
                            oEventRow.SaveBulk(oBulkSave)
                            colDocumentChecked.Add(oDoc)
                        Else
                            oDoc.DownloadUrls = oStatusOfBasket.documentDownloadUrls
                        End If
                    End If
                End If
            End If
        Next

        oBulkSave.Save(DataBlock)
        Return colDocumentChecked
    End Function

    ''' <summary>
    ''' Downloads every file type listed in each checked document's URLs unless the document is
    ''' still PENDING, and archives the bytes. It then copies the note on other registers from the
    ''' document's JSON content into 7K805 of the parent event. All file and event changes are
    ''' queued and saved once at the end, and the processed documents are returned.
    ''' </summary>
    Public Function DownloadAndArchiveDocuments(colDocuments As List(Of clDocumentData)) As List(Of clDocumentData)
        Dim oBulkSave As New clRowObjectsBulk
        Dim colDocumentChecked As New List(Of clDocumentData)

        For Each oDoc In colDocuments
            If oDoc.Checked AndAlso oDoc.FileStatus <> enLegalEntityStatus.PENDING Then
                Dim colDocumentIdsWithFailedDownload As New List(Of Long)
                For Each strUrl In oDoc.DownloadUrls
                    If IsEmpty(strUrl) Then Continue For

                    ' The file type is the last URL path segment in lower case, so a URL ending in
                    ' "/PDF" gives "pdf" and one ending in "/json" gives "json".
                    Dim strDocFileType = strUrl.Split("/").Last.ToLower()
                    Dim arrFileContent = moClient.GetDocument(oDoc.BasketNumber, oDoc.DocumentId, strDocFileType)
                    ' A missing download is collected and reported after the loop, and the other
                    ' URLs of the same document are still processed.
                    If arrFileContent Is Nothing Then
                        colDocumentIdsWithFailedDownload.Add(oDoc.DocumentId)
                        Continue For
                    End If

                    Dim dtCurDate As Date = Date.Today
                    Dim oFile As clFile
                    Dim strFile As String
                    ' A PDF reuses the file row that DocumentOrder created. Any other type gets a
                    ' new file row under the same child event, which is how a JSON file becomes
                    ' available for GetDocumentContent.
                    If strDocFileType.Equals("pdf") Then
                        oFile = oDoc.File
                        strFile = oDoc.File.GetFileName(oDoc.FileName, strDocFileType.ToLower)
                    Else
                        oFile = CreateFile(oBulkSave, moClient, oDoc.File.EventID, oDoc.DocumentId.ToString)
                        oFile.Designation = oDoc.FileName
                        strFile = oFile.GetFileName(oDoc.FileName, strDocFileType.ToLower)
                    End If
                    ' The archive write returns a path that MakeArchivePath converts before it is
                    ' stored on the file.
                    oFile.File = MakeArchivePath(clArchiveStorage.WriteAllBytes(strFile, arrFileContent))
                    oFile.ScanDate = dtCurDate
                    oFile.SaveBulk(oBulkSave)

                Next
                If colDocumentIdsWithFailedDownload.Count > 0 Then
                    Dim strMessage = New Text.StringBuilder("Für folgende Dokumente wurden keine Dateien heruntergeladen:")
                    colDocumentIdsWithFailedDownload.ForEach(Sub(nDocumentId) strMessage.Append(vbNewLine & nDocumentId))
                    ShowHint(_TF("{0}" & vbNewLine & "Bitte versuchen Sie es noch einmal.", strMessage.ToString))
                End If

                'get other register
                Dim oEventRow = DataBlock.QueryRow(New clRowIdentifier(oDoc.EventId, xtbl.EE.Table))

                ' The JSON is looked up under the child event of the document's file, while the
                ' note is written to the parent event row in oEventRow. The note text is the
                ' hinweis, a line break, and the registers joined by a comma and line break,
                ' ending with a period.
                Dim oOtherRegister = GetOtherBeneficialOwnersRegisters(New clRowIdentifier(oDoc.File.EventID, xtbl.EE.Table))
                If oOtherRegister IsNot Nothing AndAlso oOtherRegister.register IsNot Nothing AndAlso oOtherRegister.register.Length > 0 Then
                    oEventRow.SetFieldData("7K805", $"{oOtherRegister.hinweis}{vbNewLine}{String.Join($",{vbNewLine}", oOtherRegister.register)}.")
                End If
                oEventRow.SaveBulk(oBulkSave)

                colDocumentChecked.Add(oDoc)
            End If
        Next

        oBulkSave.Save(DataBlock)
        Return colDocumentChecked
    End Function

    ''' <summary>
    ''' Batch path that needs no user input. It loads all in-progress request events and their
    ''' not-yet-archived PDF rows, rebuilds clDocumentData objects for them, refreshes every basket
    ''' status, and downloads the documents whose status is PROCESSED. It then queues one
    ''' notification per downloaded document for a fixed user group. The method returns early when
    ''' no ordered events exist.
    ''' </summary>
    Public Sub DownloadAllRequestedFiles()
        Dim colOrderedEventRows = GetOrderedEventRows(DataBlock)

        If colOrderedEventRows Is Nothing OrElse colOrderedEventRows.Count = 0 Then Return
        ' The dictionary is used only to take the event keys as an array for the file query.
        Dim arrEventKeys = colOrderedEventRows.ToDictionary(Function(row) row.FieldData("7K000").ValueString(), Function(row) row).Keys.ToArray
        Dim colFileRows = GetFileRowsForDocumentDownload(DataBlock, arrEventKeys)

        Dim colDocsByEvents = colFileRows.GroupBy(Function(rowData) rowData.FieldData("7K67K").ValueString()).
                                ToDictionary(Function(col) col.Key, Function(col) col.ToList)

        Dim colDocuments As New List(Of clDocumentData)
        For Each oRowEvent In colOrderedEventRows
            ' The row constructor reads C7912 and 7M803, so every document built below carries the
            ' application and basket numbers needed by RefreshBasketStatus.
            Dim oLegalEntity As New clLegalEntity(oRowEvent, "")
            ' Events without any pending PDF row are skipped, so they are never polled here.
            If Not colDocsByEvents.ContainsKey(oLegalEntity.EventId) Then Continue For

            For Each oRow In colDocsByEvents.Item(oLegalEntity.EventId)
                colDocuments.Add(New clDocumentData(DataBlock, oLegalEntity, oRow))
            Next
        Next

        RefreshBasketStatus(New clProgressCallback(colDocuments.Count), True, colDocuments)
        Dim colDocReady = colDocuments.FindAll(Function(oDoc) oDoc.FileStatus = enLegalEntityStatus.PROCESSED)
        ' DownloadAndArchiveDocuments only handles checked documents, so every ready document is
        ' checked first.
        colDocReady.ForEach(Sub(doc) doc.Checked = True)
        DownloadAndArchiveDocuments(colDocReady)

        Dim strUserGroup = "SysNotification-TransparencyRegisterFileDownload-Users"
        Dim oUgCheckQuery = New clSQLQueryNew(xtbl.UG.Table)
        oUgCheckQuery.Where.AddSimplePart("9A698", strUserGroup)
        ' A missing group is only logged as a warning, and the notifications below are still
        ' created for that group identifier.
        If oUgCheckQuery.GetRowDataList(DataBlock).Count = 0 Then
            LogWarning(NameOf(clTransparenzregisterService), "User group not found. Therefore, the document download notification was not received.")
        End If
        Dim oUgIdent = New clRowIdentifier(strUserGroup, xtbl.US.Table)
        Dim oBulkSave As New clRowObjectsBulk()
        colDocReady.ForEach(Sub(doc)
                                Dim oNotification = New clNotification(DataBlock) With {.Target = doc.File.Identifier, .UserIdentifier = oUgIdent, .Subject = $"Transparenzregisterauszug für {doc.CompanyName} wurde heruntergaladen",
                                                                                        .NotificationType = clDataChangeEvent_Notification.enNotificationType.enRequestedTransparencyRegisterDocumentDownloaded, .Type = decType.DOC_DownloadableDocuments, .Published = Date.Now}
                                oNotification.SaveBulk(oBulkSave)
                            End Sub)
        oBulkSave.Save(DataBlock)
    End Sub

    ''' <summary>
    ''' Returns the other-registers section of the event's archived JSON, or Nothing when no JSON
    ''' file or content is found.
    ''' </summary>
    Private Function GetOtherBeneficialOwnersRegisters(riEvent As clRowIdentifier) As clOtherRegisters
        Dim oDocJson = GetDocumentContent(DataBlock, riEvent)
        If oDocJson Is Nothing Then Return Nothing
        Return oDocJson.weitereWbsAndereRegister
    End Function

    ''' <summary>
    ''' Returns the beneficial owners listed in the event's archived JSON, or Nothing when no JSON
    ''' content is found.
    ''' </summary>
    Public Function GetBeneficialOwnersFromRegister(riEvent As clRowIdentifier) As List(Of clBeneficialOwner)
        Dim oDocJson = GetDocumentContent(DataBlock, riEvent)
        If oDocJson Is Nothing Then Return Nothing
        Return oDocJson.wirtschaftlichBerechtigte
    End Function

#End Region

#Region "Read Document Content"

    ''' <summary>
    ''' Shows an error and returns Nothing when the path does not exist in the archive. Otherwise it
    ''' decodes the stored bytes as UTF-8 and deserializes them with Newtonsoft into
    ''' clDocumentContent. Malformed JSON raises an exception, which GetDocumentContent catches.
    ''' </summary>
    Private Shared Function GetContentFromFile(strFilePath As String) As clDocumentContent
        If Not clArchiveStorage.Exists(strFilePath) Then
            ShowError(_TF("Die Datei {0} wurde nicht gefunden", strFilePath))
            Return Nothing
        End If

        Dim strJson As String = Text.Encoding.UTF8.GetString(clArchiveStorage.ReadAllBytes(strFilePath))
        Return Newtonsoft.Json.JsonConvert.DeserializeObject(Of clDocumentContent)(strJson)
    End Function

    ''' <summary>
    ''' Reads the register number as the digit run in the input. Exactly one run is required: "HRB
    ''' 12345" gives the output "12345", while several runs or none record an error message instead
    ''' of an output. Empty input returns the args unchanged and skips the event. Otherwise the same
    ''' args object goes through eAgenturEvent before it is returned, so the caller receives
    ''' whatever output or message it holds after that call.
    ''' </summary>
    Private Shared Function ExtractRegisterNumber(oDataBlock As clDataBlock, strText As String) As clParseRegisterNumberForTransparencyRegisterServiceArgs
        Dim oParseRegisterNumberArgs = New clParseRegisterNumberForTransparencyRegisterServiceArgs(strText)

        If IsEmpty(oParseRegisterNumberArgs.Input) Then
            Return oParseRegisterNumberArgs
        End If

        Dim matches = Text.RegularExpressions.Regex.Matches(oParseRegisterNumberArgs.Input, "\d+")

        If matches.Count > 0 Then
            If matches.Count > 1 Then
                oParseRegisterNumberArgs.ErrorMessage = _T("")
            Else
                oParseRegisterNumberArgs.OutPut = matches(0).Value
            End If
        Else
            oParseRegisterNumberArgs.ErrorMessage = _T("")
        End If

        DataChangeEventMgr.eAgenturEvent(oDataBlock, clDataChangeEventMgr.enAction.enParseRegisterNumberForTransparencyRegisterService, oParseRegisterNumberArgs)

        Return oParseRegisterNumberArgs
    End Function

    ''' <summary>
    ''' Strips "amtsgericht" in any letter case and trims the rest, so "Amtsgericht Köln" becomes
    ''' "Köln". Empty input returns the args without raising the event; otherwise the args pass
    ''' through eAgenturEvent before they are returned, as in ExtractRegisterNumber.
    ''' </summary>
    Private Shared Function ExtractRegisterCourt(oDataBlock As clDataBlock, strText As String) As clParseRegisterCourtForTransparencyRegisterServiceArgs
        Dim oParseRegisterCourtArgs = New clParseRegisterCourtForTransparencyRegisterServiceArgs(strText)

        If IsEmpty(oParseRegisterCourtArgs.Input) Then
            Return oParseRegisterCourtArgs
        End If

        Dim match = Text.RegularExpressions.Regex.Match(oParseRegisterCourtArgs.Input, "\d+")
        oParseRegisterCourtArgs.OutPut = oParseRegisterCourtArgs.Input.ReplaceCI("amtsgericht", "").Trim()
        DataChangeEventMgr.eAgenturEvent(oDataBlock, clDataChangeEventMgr.enAction.enParseRegisterCourtForTransparencyRegisterService, oParseRegisterCourtArgs)

        Return oParseRegisterCourtArgs
    End Function

    ''' <summary>
    ''' Finds the address for a file row in two steps. An inner query takes the 7K67K parent key of
    ''' the event joined to that file, and the outer query returns the first AD row linked through
    ''' ER to that parent event.
    ''' </summary>
    Public Shared Function GetAddressDataForFile(oDataBlock As clDataBlock, oRow As clRowData) As clRowData
        Dim oEventQuery = New clSQLQueryNew(xtbl.EE.Table)
        oEventQuery.Fields.Add("7K67K")
        oEventQuery.From.AddTable(xtbl.FI.Table, JOIN_TYPE.INNER_JOIN)
        oEventQuery.Where.AddSimplePart(oRow.Identifier)

        Dim oAddressQuery = New clSQLQueryNew(xtbl.AD.Table)
        oAddressQuery.Fields.AddRange(xtbl.AD.Table.Fields)
        oAddressQuery.From.AddTable(xtbl.ER.Table, JOIN_TYPE.INNER_JOIN)
        oAddressQuery.Where.AddSimpleInPart("7L67K", oEventQuery)

        Return oAddressQuery.GetFirstRowData(oDataBlock)
    End Function

    ''' <summary>
    ''' Finds the JSON file (7Q802 "json", 7Q809 = 0) stored under the event's key and owner,
    ''' normalizes its 7Q801 path with FixPath and deserializes the content. Any exception is shown
    ''' to the user and turned into Nothing, so callers cannot tell a missing file from a failed
    ''' read.
    ''' </summary>
    Public Shared Function GetDocumentContent(oDataBlock As clDataBlock, riEvent As clRowIdentifier) As clDocumentContent
        Try
            Dim FileQuery = New clSQLQueryNew(xtbl.FI.Table)
            FileQuery.Where.AddSimplePart("7Q67K", riEvent.Key)
            FileQuery.Where.AddSimplePart("7Q999", riEvent.Owner)
            FileQuery.Where.AddSimplePart("7Q802", "json")
            FileQuery.Where.AddSimplePart("7Q809", 0)
            Dim oRowFile = FileQuery.GetFirstRowData(oDataBlock)
            If oRowFile Is Nothing Then Return Nothing

            Dim strFilePath As String = FixPath(oRowFile.FieldData("7Q801").ValueString)
            Return GetContentFromFile(strFilePath)
        Catch ex As Exception
            ShowError(ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Loads the address linked to the event and builds a clone that holds the register's values
    ''' for company name (B0870), seat (B0872), register (B0874) and court (B0875). The register
    ''' field joins type and number with no separator, so "HRB" and 12345 give "HRB12345". The
    ''' register fields are changed only when registerdaten is present. It returns a change-request
    ''' merge conflict between the stored row and the clone, or Nothing when no address is linked.
    ''' </summary>
    Public Shared Function MergeCompanyConflict(oDataBlock As clDataBlock, oDocumentContent As clDocumentContent, strEventId As String) As clMergeConflict
        Dim oAddressQuery = New clSQLQueryNew(xtbl.AD.Table)
        oAddressQuery.Fields.AddRange(xtbl.AD.Table.Fields)
        oAddressQuery.From.AddTable(xtbl.ER.Table, JOIN_TYPE.LEFT_JOIN, New mdFieldmap.JoinMapEntry("7L800", "B0", "7L801", "B0000", "7L802", "B0999"))
        oAddressQuery.Where.AddSimplePart("7L67K", strEventId)

        Dim oAddressRowInDb = oAddressQuery.GetFirstRowData(oDataBlock)
        If oAddressRowInDb Is Nothing Then Return Nothing

        Dim oAddressRowInJson As clRowData = oAddressRowInDb.Clone
        oAddressRowInJson.SetFieldData("B0870", oDocumentContent.angabenZumAuszug.rechtseinheit)
        oAddressRowInJson.SetFieldData("B0872", oDocumentContent.angabenZumAuszug.sitz)
        If oDocumentContent.angabenZumAuszug.registerdaten IsNot Nothing Then
            Dim strRegister = $"{oDocumentContent.angabenZumAuszug.registerdaten.registerart}{oDocumentContent.angabenZumAuszug.registerdaten.registernummer}"
            oAddressRowInJson.SetFieldData("B0874", strRegister)
            oAddressRowInJson.SetFieldData("B0875", oDocumentContent.angabenZumAuszug.registerdaten.registergericht)
        End If

        Return New clMergeConflict(oDataBlock, oAddressRowInDb, oAddressRowInJson, clMergeConflict.enConflictType.enMergeForChangeRequest)
    End Function

#End Region

#Region "Beneficial Owners"

    ''' <summary>
    ''' Builds a person address row that is not stored, carrying every AD field, the key "none" and
    ''' status enReady. It serves as a template when no existing person row is given.
    ''' </summary>
    Public Shared Function GetDummyPerson() As clRowData
        Dim oDummyPerson = New clRowData(xtbl.AD.Table)
        oDummyPerson.Fields.AddRange(xtbl.AD.Table.Fields)
        oDummyPerson.Status = clRowData.enRowStatus.enReady
        oDummyPerson.Key = "none"
        oDummyPerson.SetFieldData("B0891", clAddress.enAddressType.enPerson)
        Return oDummyPerson
    End Function
#End Region

#Region "Person"

    ''' <summary>
    ''' Works on a clone or a new dummy row, so the passed person row is never changed. A Nothing
    ''' owner is filled from the blank dummy owner.
    ''' </summary>
    Public Shared Function GetBeneficialOwnerRow(oBeneficialOwner As clBeneficialOwner, Optional oPersonRow As clRowData = Nothing) As clRowData
        Dim oNewPersonRow As clRowData
        If oPersonRow Is Nothing Then
            oNewPersonRow = GetDummyPerson()
        Else
            oNewPersonRow = oPersonRow.Clone
        End If

        If oBeneficialOwner IsNot Nothing Then
            FillAddressRow(oNewPersonRow, oBeneficialOwner)
        Else
            FillAddressRow(oNewPersonRow)
        End If

        Return oNewPersonRow
    End Function

    ''' <summary>
    ''' Copies a beneficial owner's name, birth date, residence, country, nationality and economic
    ''' interest into the person row, using a blank dummy when no owner is given.
    ''' staatsangehoerigkeit must not be Nothing: one entry is stored as is, several are joined with
    ''' commas, so {"DE","AT"} becomes "DE,AT". The interest type is stored as the lookup key found
    ''' by its description, and the extent as a whole percentage via GetPercentFromString.
    ''' </summary>
    Public Shared Sub FillAddressRow(ByRef oPersonRow As clRowData, Optional oBeneficialOwner As clBeneficialOwner = Nothing)
        If oBeneficialOwner Is Nothing Then oBeneficialOwner = GetDummyBeneficialOwner()
        oPersonRow.SetFieldData("B0805", oBeneficialOwner.nachname)
        oPersonRow.SetFieldData("B0804", oBeneficialOwner.vorname)
        oPersonRow.SetFieldData("B0833", oBeneficialOwner.geburtsdatum)
        oPersonRow.SetFieldData("B0810", oBeneficialOwner.wohnort)
        oPersonRow.SetFieldData("B0808", oBeneficialOwner.wohnSitzLand)
        oPersonRow.SetFieldData("B0608", If(oBeneficialOwner.staatsangehoerigkeit.Length = 1, oBeneficialOwner.staatsangehoerigkeit(0), String.Join(",", oBeneficialOwner.staatsangehoerigkeit)))
        oPersonRow.SetFieldData("B0414", LookupList.GetKeyByDescription("KindOfShare", oBeneficialOwner.wirtschaftlichesInteresseArt))
        oPersonRow.SetFieldData("B0898", GetPercentFromString(oBeneficialOwner.wirtschaftlichesInteresseUmfang))
    End Sub

    ''' <summary>
    ''' Returns the person rows whose key (B0000) appears in B0895 of the link rows that point to
    ''' strAddressId through B06B0. These are the links CreateRol creates.
    ''' </summary>
    Public Shared Function GetBeneficialOwners(oDataBlock As clDataBlock, strAddressId As String) As List(Of clRowData)
        Dim oLinkedPersonsQuery = New clSQLQueryNew(xtbl.AD.Table)
        oLinkedPersonsQuery.Fields.Add("B0895")
        oLinkedPersonsQuery.Where.AddSimplePart("B06B0", strAddressId)
        Dim oPersonsQuery = New clSQLQueryNew(xtbl.AD.Table)
        oPersonsQuery.Where.Logic = WHERE_CLAUSE_LOGIC.LOGIC_OR
        oPersonsQuery.Where.AddSimpleInPart("B0000", oLinkedPersonsQuery)

        Return oPersonsQuery.GetRowDataList(oDataBlock)
    End Function

    ''' <summary>
    ''' Maps each 08801 value of the LD rows to its 08000 value. ToDictionary throws if two rows
    ''' share the same 08801 value.
    ''' </summary>
    Public Shared Function GetCountriesNameCodeValuePair(oDataBlock As clDataBlock) As Dictionary(Of String, String)
        'ISO Code Year: May there be problems?
        Dim oCountryCodeQuery = New clSQLQueryNew(xtbl.LD.Table)
        oCountryCodeQuery.Fields.AddRange({"08000", "08801"})
        Dim colcodes = oCountryCodeQuery.GetRowDataList(oDataBlock)
        Return colcodes.ToDictionary(Function(oRow) oRow.FieldData("08801").ValueString, Function(oRow) oRow.FieldData("08000").ValueString)
    End Function

    ''' <summary>
    ''' Address row used in the search list; the Checked flag decides which addresses SearchEntities
    ''' sends to the register.
    ''' </summary>
    Public Class clSearchedAddress
        Inherits clAddress
        Implements ICheckableNotifyRow

        Public Sub New()

        End Sub
        Public Sub New(oDataBlock As clDataBlock, oRow As clRowData)
            MyBase.New(oDataBlock, oRow)
        End Sub

        Private mbChecked As Boolean
        ''' <summary>
        ''' Changes the flag without raising PropertyChanged, for bulk updates where listeners
        ''' should not react.
        ''' </summary>
        Friend Sub SetCheckedWithoutEvent(bChecked As Boolean) Implements ICheckableNotifyRow.SetCheckedWithoutEvent
            mbChecked = bChecked
        End Sub

        Private Event CheckedChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
        Public Property Checked As Boolean Implements ICheckableNotifyRow.Checked
            Get
                Return mbChecked
            End Get
            Set(value As Boolean)
                ' Setting the same value raises no event, so listeners only see real changes.
                If mbChecked = value Then Return
                mbChecked = value
                RaiseEvent CheckedChanged(Me, New PropertyChangedEventArgs("Checked"))
            End Set
        End Property
    End Class
#End Region

    ''' <summary>
    ''' Carries one company through the view and order steps. Ekrn comes from SearchEntities,
    ''' ApplicationNumber and EventId from RequestToView, and BasketNumber with the order data from
    ''' DocumentOrder.
    ''' </summary>
    Public Class clLegalEntity
        Inherits clCheckableNotifyRow

        Public Sub New()

        End Sub

        Public Sub New(strAddressId As String, strFirma As String, strEventId As String, oDocumentViewInquiryDate As Date, nApplicationNumber As Long, nBasketNumber As Long, strOutputFormat As String)
            Me.AddressId = strAddressId
            Me.Firma = strFirma
            Me.EventId = strEventId
            Me.DocumentViewInquiryDate = oDocumentViewInquiryDate
            Me.ApplicationNumber = nApplicationNumber
            Me.BasketNumber = nBasketNumber
            Me.OutputFormat = strOutputFormat
        End Sub

        ''' <summary>
        ''' Builds an entity from a stored event row: address key from B0000, name from Coalesce
        ''' over B0890 and B0870, event key from 7K000, inquiry date from 7K806, application number
        ''' from C7912 and basket number from 7M803.
        ''' </summary>
        Public Sub New(oRow As clRowData, strOutputFormat As String)
            Me.New(oRow.FieldData("B0000").ValueString, Coalesce({oRow.FieldData("B0890").ValueString, oRow.FieldData("B0870").ValueString}),
                   oRow.FieldData("7K000").ValueString, oRow.FieldData("7K806").ValueDate, oRow.FieldData("C7912").ValueLong, oRow.FieldData("7M803").ValueLong, strOutputFormat)
        End Sub

        Public Property Ekrn As String
        Public Property Firma As String

        Public Property AddressId As String
        Public Property EventId As String

        Public Property ApplicationNumber As Long
        Public Property ApplicationStatus As enLegalEntityStatus?
        Public Property DocumentViewInquiryDate As Date?
        Public Property DocumentViewStatusInquiryDate As Date?

        Public Property BasketNumber As Long
        Public Property DocumentStatus As enLegalEntityStatus?
        Public Property DocumentOrderDate As Date?
        Public Property DocumentOrderStatusInquiryDate As Date?
        Public Property DocumentsCountSelected As Integer

        ''' <summary>
        ''' Returns 0 when Documents has not been filled yet.
        ''' </summary>
        Public ReadOnly Property DocumentsCount As Integer
            Get
                If Documents Is Nothing Then Return 0
                Return Documents.Count
            End Get
        End Property

        Public Property DocumentDownloadUrls() As String()
        Public Property OutputFormat As String

        <NoColumn>
        Public Property Documents As List(Of clCheckableMetaData)

    End Class

    ''' <summary>
    ''' One register document, either from the API metadata or from a stored file row, with the
    ''' Checked flag that decides whether it is ordered or downloaded.
    ''' </summary>
    Public Class clCheckableMetaData
        Inherits clCheckableNotifyRow

        Public Sub New()

        End Sub

        Public Sub New(oMetaData As mimevel.apiclient.transparenzregister.MetaData)
            Fill(oMetaData.documentId, oMetaData.file, oMetaData.validFrom, oMetaData.validTo, oMetaData.isCorrected)
        End Sub

        ''' <summary>
        ''' Reading a stored row takes the document ID from C7912, the file name from 7Q800 and the
        ''' validity from 7K806 and 7K807, and always sets IsCorrected to False.
        ''' </summary>
        Public Sub New(oDataBlock As clDataBlock, oRowData As clRowData)
            Fill(oRowData.FieldData("C7912").ValueLong, oRowData.FieldData("7Q800").ValueString,
                 oRowData.FieldData("7K806").ValueDateNullable, oRowData.FieldData("7K807").ValueDateNullable, False,
                 New clFile(oDataBlock, oRowData))
        End Sub
        ''' <summary>
        ''' The copy shares the same clFile object as the source instead of building a new one.
        ''' </summary>
        Public Sub New(oMetaData As clCheckableMetaData)
            Fill(oMetaData.DocumentId, oMetaData.FileName, oMetaData.ValidFrom, oMetaData.ValidTo, oMetaData.IsCorrected, oMetaData.File)
        End Sub

        ''' <summary>
        ''' The single place where all constructors assign the document fields. File stays Nothing
        ''' for API metadata until DocumentOrder sets it.
        ''' </summary>
        Private Sub Fill(strDocumentID As Long, strFileName As String, oValidFrom As Date?, oValidTo As Date?, bIsCorrected As Boolean, Optional oFile As clFile = Nothing)
            Me.DocumentId = strDocumentID
            Me.FileName = strFileName
            Me.ValidFrom = oValidFrom
            Me.ValidTo = oValidTo
            Me.IsCorrected = bIsCorrected
            Me.File = oFile
        End Sub
        Public Property DocumentId As Long
        Public Property FileName As String

        Public Property ValidFrom As Date?
        Public Property ValidTo As Date?
        Public Property IsCorrected As Boolean
        <NoColumn>
        Public Property File As clFile
    End Class

    ''' <summary>
    ''' A document together with the order data of its legal entity, as used by RefreshBasketStatus
    ''' and DownloadAndArchiveDocuments.
    ''' </summary>
    Public Class clDocumentData
        Inherits clCheckableMetaData

        Public Sub New(oLegalEntity As clLegalEntity, oMetaData As clCheckableMetaData)
            MyBase.New(oMetaData)
            Fill(oLegalEntity)
        End Sub

        Public Sub New(oDataBlock As clDataBlock, oLegalEntity As clLegalEntity, oRowData As clRowData)
            MyBase.New(oDataBlock, oRowData)
            Fill(oLegalEntity)
        End Sub

        ''' <summary>
        ''' Copies identifiers, numbers and order status from the entity at construction time, so
        ''' later changes to the entity do not reach this object.
        ''' </summary>
        Private Sub Fill(oLegalEntity As clLegalEntity)
            Me.AddressId = oLegalEntity.AddressId
            Me.CompanyName = oLegalEntity.Firma
            Me.EventId = oLegalEntity.EventId

            Me.ApplicationNumber = oLegalEntity.ApplicationNumber
            Me.BasketNumber = oLegalEntity.BasketNumber
            Me.BasketDate = oLegalEntity.DocumentOrderDate

            Me.FileStatus = oLegalEntity.DocumentStatus
            Me.FileStatusInquiryDate = oLegalEntity.DocumentOrderStatusInquiryDate
        End Sub

        Public Property AddressId As String
        Public Property CompanyName As String
        Public Property EventId As String

        Public Property ApplicationNumber As Long
        Public Property BasketNumber As Long
        Public Property BasketDate As Date?
        ''' <summary>
        ''' Reads through File, so File must be set before this is accessed.
        ''' </summary>
        Public ReadOnly Property FileType As String
            Get
                Return Me.File.FileType
            End Get
        End Property

        Public Property FileStatus As enLegalEntityStatus?
        Public Property ProcessingStatus As enLegalEntityStatus?
        Public Property FileStatusInquiryDate As Date?

        ''' <summary>
        ''' The download date is the file's ScanDate, which DownloadAndArchiveDocuments sets to the
        ''' day of archiving.
        ''' </summary>
        Public ReadOnly Property DownloadDate As Date?
            Get
                Return Me.File.ScanDate
            End Get
        End Property

        Public Property DownloadUrls() As String()
    End Class
    ''' <summary>
    ''' Shape of the register's JSON document for deserialization. The property names follow the
    ''' JSON keys, so renaming a property breaks the mapping of that value.
    ''' </summary>
    Public Class clDocumentContent
        Public Sub New()

        End Sub
        ''' <summary>
        ''' Dates in the JSON are read with the dotted day-month-year format of
        ''' clTransparencyregisterDateConverter.
        ''' </summary>
        <Newtonsoft.Json.JsonConverter(GetType(clTransparencyregisterDateConverter))> Public Property erstellungsdatum As Date?
        Public Property referenznummer As String
        Public Property ekrn As String
        Public Property berichtigt As String()
        Public Property wirdBerichtigtDurch As String
        Public Property loeschkennzeichen As Boolean
        <Newtonsoft.Json.JsonConverter(GetType(clTransparencyregisterDateConverter))> Public Property loeschdatum As Date?
        Public Property vermerkUnstimmigkeitsmeldung As String
        Public Property angabenZumAuszug As clInformationOfStatement
        Public Property gruppen As List(Of clGroup)
        Public Property wirtschaftlichBerechtigte As List(Of clBeneficialOwner)
        Public Property grundFiktiveWb As String
        Public Property weitereWbsAndereRegister As clOtherRegisters
    End Class

    ''' <summary>
    ''' The statement header of the JSON, whose name, seat and register data MergeCompanyConflict
    ''' copies into the address clone.
    ''' </summary>
    Public Class clInformationOfStatement
        Public Sub New()

        End Sub
        Public Property artDerMitteilung As String
        Public Property rechtseinheit As String
        Public Property historischeFirmennamen As String
        Public Property sitz As String
        Public Property registerdaten As clRegister
        <Newtonsoft.Json.JsonConverter(GetType(clTransparencyregisterDateConverter))> Public Property gueltigVonDatum As Date?
        Public Property gueltigVonSonstiges As String
        <Newtonsoft.Json.JsonConverter(GetType(clTransparencyregisterDateConverter))> Public Property gueltigBisDatum As Date?
        Public Property gueltigBisSonstiges As String
    End Class
    ''' <summary>
    ''' registernummer is numeric, so the JSON value must be a whole number for deserialization to
    ''' succeed.
    ''' </summary>
    Public Class clRegister
        Public Sub New()

        End Sub
        Public Property registernummer As Long
        Public Property registerart As String
        Public Property registergericht As String
    End Class

    Public Class clGroup
        Public Sub New()

        End Sub
        Public Property position As Integer
        Public Property wirtschaftlichesInteresseGruppe As String
        Public Property beschreibungGruppe As String
    End Class

    ''' <summary>
    ''' One beneficial owner as listed in the JSON, which FillAddressRow maps onto a person address
    ''' row.
    ''' </summary>
    Public Class clBeneficialOwner
        Public Sub New()

        End Sub
        Public Property position As Integer
        Public Property titel As String
        Public Property vorname As String
        Public Property nachname As String
        Public Property staatsangehoerigkeit As String()
        <Newtonsoft.Json.JsonConverter(GetType(clTransparencyregisterDateConverter))> Public Property geburtsdatum As Date?
        Public Property wohnort As String
        Public Property wohnSitzLand As String
        Public Property wirtschaftlichesInteresseArt As String
        Public Property wirtschaftlichesInteresseUmfang As String
    End Class

    ''' <summary>
    ''' The note and register list that DownloadAndArchiveDocuments writes into the parent event's
    ''' 7K805 field.
    ''' </summary>
    Public Class clOtherRegisters
        Public Sub New()

        End Sub
        Public Property hinweis As String
        Public Property register As String()
    End Class

    ''' <summary>
    ''' ISO date converter switched to a fixed pattern; the default constructor reads two-digit day,
    ''' two-digit month and four-digit year separated by dots.
    ''' </summary>
    Public Class clTransparencyregisterDateConverter
        Inherits Newtonsoft.Json.Converters.IsoDateTimeConverter

        Public Sub New()
            Me.DateTimeFormat = "dd.MM.yyyy"
        End Sub

        Public Sub New(strFormat As String)
            Me.DateTimeFormat = strFormat
        End Sub

    End Class

#Region "Getter Data"
    ''' <summary>
    ''' Blank owner with empty names and a one-element nationality array, so FillAddressRow takes
    ''' its single-entry branch instead of failing on a Nothing array.
    ''' </summary>
    Public Shared Function GetDummyBeneficialOwner() As clBeneficialOwner
        Dim oNewBO = New clBeneficialOwner
        oNewBO.nachname = ""
        oNewBO.vorname = ""
        oNewBO.staatsangehoerigkeit = {""}
        Return oNewBO
    End Function

    ''' <summary>
    ''' Creates a new person address, fills it from the owner and queues it in oBulkSave, then
    ''' queues the participant link to the legal entity. The caller saves the bulk.
    ''' </summary>
    Public Shared Sub CreatePersonAndRol(oDataBlock As clDataBlock, ByRef oBulkSave As clRowObjectsBulk, oBeneficialOwner As clBeneficialOwner, strLegalEntityKey As String)
        Dim oNewPersonRow As clRowData = clAddress.GetNewAddressRow(oDataBlock, clAddress.enAddressArt.enPerson, True)
        FillAddressRow(oNewPersonRow, oBeneficialOwner)
        oNewPersonRow.SaveBulk(oBulkSave)
        CreateRol(oDataBlock, strLegalEntityKey, oNewPersonRow, oBulkSave)
    End Sub

    ''' <summary>
    ''' Creates a participant link row for the person, pointing to the legal entity through B06B0.
    ''' It queues the row in the bulk when one is given and otherwise saves it immediately. It
    ''' always returns True.
    ''' </summary>
    Public Shared Function CreateRol(oDataBlock As clDataBlock, strLegalEntityKey As String, oPersonRow As clRowData, Optional ByRef oBulkSave As clRowObjectsBulk = Nothing) As Boolean
        Dim oNewRolRow As clRowData = clAddress.GetNewLinkAddressRow(oDataBlock, clAddress.enAddressType.enParticipant, oPersonRow)
        oNewRolRow.SetFieldData("B06B0", strLegalEntityKey)
        If oBulkSave IsNot Nothing Then
            oNewRolRow.SaveBulk(oBulkSave)
        Else
            oNewRolRow.Save(oDataBlock, Nothing, Nothing)
        End If

        Return True
    End Function

#End Region

    ''' <summary>
    ''' Returns the first run of digits as an integer, and 0 for Nothing or text without digits. For
    ''' example, "25 %" gives 25 and "12,5 %" gives 12, because only the digits before the comma are
    ''' taken.
    ''' </summary>
    Public Shared Function GetPercentFromString(strPercent As String) As Integer
        If strPercent Is Nothing Then Return 0
        Dim oReg As New Text.RegularExpressions.Regex("\d+")
        Dim matches As Text.RegularExpressions.MatchCollection = oReg.Matches(strPercent)
        If matches.Count > 0 Then
            Return MakeInt(matches.Item(0).Value)
        End If
        Return 0
    End Function

#Region "enums"
    ''' <summary>
    ''' The register's status strings are parsed by enum name, so member names must match those
    ''' strings exactly; the Description texts are the German display labels.
    ''' </summary>
    Public Enum enLegalEntityStatus
        <ComponentModel.Description("Ausstehend")>
        PENDING
        <ComponentModel.Description("Verarbeitet")>
        PROCESSED
        <ComponentModel.Description("Abgelaufen")>
        EXPIRED
    End Enum
#End Region

End Class
