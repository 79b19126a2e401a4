' Screens people and companies against sanction and PEP lists through two backends and records the
' outcome on address rows. One backend is a JSON service reached by HTTP POST through
' GetCheckMLAnswer. The other is the WorldCheckOne API, reached through the single shared
' clWorldCheckOne instance, which links each address to a case via interface relations. QueryList
' screens one person, while CheckAllPeople sends address rows in batches to CheckPeople, which
' sorts them into matches and false negatives. ProcessMatches and ProcessFalseNegatives then
' handle those rows by dialog or by starting a process, and CreatePepCheckEvent archives which
' lists were checked.
Imports mimevel.common.Exceptions
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports mimevel.apiclient
Imports System.Net
Imports System.IO
Imports mimevel.apiclient.worldcheckone
Imports mimevel.apiclient.worldcheckone.[case].auditEvent
Imports mimevel.apiclient.worldcheckone.reference
Imports System.Text
Imports System.Threading
Imports System.ComponentModel


Public Class clMoneyLaundering
    ''' <summary>
    ''' Added as the "LICENCE" property to every request body in GetCheckMLAnswer, so callers never
    ''' set it themselves.
    ''' </summary>
    Public Const CheckMLLicence As String = "CHECKML-LICENCE-PLACEHOLDER"
    ''' <summary>
    ''' Endpoint for every POST that GetHttpWebRequest builds; all CheckML requests (search, full
    ''' entries, bulk) go to this one address.
    ''' </summary>
    Public Const BaseAddress As String = "https://checkml.example/checkml/redirect"
    ''' <summary>
    ''' Batch threshold for CheckAllPeople: a batch is flushed when it holds more than this many
    ''' persons. With 24, the 25th added row makes the count 25 &gt; 24, so each full bulk request
    ''' carries 25 persons.
    ''' </summary>
    Public Const nCheckAdress As Integer = 24
    ''' <summary>
    ''' One instance shared by every method of the outer class. It is built when the type
    ''' initialises and reads the WorldCheckOne web settings at that point. Its HasToSleep flag is
    ''' switched around batch runs.
    ''' </summary>
    Private Shared mWorldCheckOne As New clWorldCheckOne()

    ''' <summary>
    ''' Negative values mean no hit (-1 is written to B0859 as "no list", -2 is tested in
    ''' CheckPeople). 0 to 6 are sanction sources and 1000 upward are PEP sources. The Description
    ''' texts are what ToString, PossibleEntriesString and the archived event show; GetPepQuelle
    ''' maps service integers onto these values.
    ''' </summary>
    Public Enum enMLType
        <Description("Keine Pep persönlich festgestellt")> enNoPepPersonallyNoticed = -2
        <Description("In keiner Liste enthalten")> enNoList = -1
        <Description("Sanktionsliste EU/EZB")> enSanctionEU = 0
        <Description("Sanktionsliste US/OFAC/SDN")> enSanctionUS = 1
        <Description("Sanktionsliste UK/HMTreasury")> enSanctionUK = 2
        <Description("Sanktionsliste SECO Schweiz")> enSanctionSeco = 3
        <Description("Person sanktioniert - persönlich festgestellt")> enSanctionPersonallyNotice = 4
        <Description("Sanktionsliste UN")> enSanctionUN = 5
        <Description("Sanktionsliste WorldCheckOne (Powered by Refinitiv World-Check)")> enSanctionWorldCheckOne = 6
        <Description("Persönlichkeit Wikipedia")> enWikiPep = 1000
        <Description("Politiker (EveryPolitican)")> enEveryPolitican = 1001
        <Description("Politiker (AbgeordnetenWatch.de)")> enAbgeordnetenWatch = 1002
        <Description("Pep persönlich festgestellt")> enPepPersonallyNotice = 1003
        <Description("Pep World Check One (Powered by Refinitiv World-Check)")> enWorldCheckOne = 1004
    End Enum

    ''' <summary>
    ''' Row object for one list hit. The TableID attribute names its table and each property's
    ''' FieldID attribute names its field; Links, Link and EntryJson carry no FieldID.
    ''' </summary>
    <TableID("09")>
    Public Class clMLEntry
        Inherits clRowObjectsBase

        ''' <summary>
        ''' Links must exist before ParseEntryJson or GetWorldCheckProfile call Links.Add, so both
        ''' constructors used for new entries create it.
        ''' </summary>
        Public Sub New()
            Links = New List(Of String)
        End Sub

        Public Sub New(DataBlock As clDataBlock)
            MyBase.New(DataBlock)
            Links = New List(Of String)
        End Sub

        ''' <summary>
        ''' Unlike the two constructors above, this one and the next do not set Links. That is why
        ''' Link guards against Nothing before reading it.
        ''' </summary>
        Public Sub New(DataBlock As clDataBlock, oRI As clRowIdentifier)
            MyBase.New(DataBlock, oRI)
        End Sub

        Public Sub New(DataBlock As clDataBlock, oRow As clRowData)
            MyBase.New(DataBlock, oRow)
        End Sub

        ''' <summary>
        ''' A new entry starts with status "New"; the row objects base decides when this is called.
        ''' </summary>
        Public Overrides Sub SetDefaults()
            EntryStatus = "New"
        End Sub

        <FieldID("09800")> Public Property EntityID As String

        <FieldID("09801")> Public Property EntryType As String

        <FieldID("09803")> Public Property OrgType As String

        <FieldID("09802")> Public Property EntryStatus As String

        <FieldID("09804")> Public Property LegalBasis As String
        <FieldID("09805")> Public Property RegDate As Date?

        <FieldID("09807")> Public Property PDFLink As String

        <FieldID("09808")> Public Property Program As String

        <FieldID("09809")> Public Property Remark As String

        <FieldID("09810")> Public Property Country As String

        <FieldID("09811")> Public Property Lastname As String

        <FieldID("09812")> Public Property Firstname As String

        <FieldID("09813")> Public Property Middlename As String

        <FieldID("09814")> Public Property Wholename As String

        <FieldID("09815")> Public Property Gender As String

        <FieldID("09816")> Public Property Title As String

        <FieldID("09817")> Public Property Position As String

        <FieldID("09818")> Public Property Language As String

        <FieldID("09819")> Public Property StreetNr As String

        <FieldID("09820")> Public Property Street As String

        <FieldID("09821")> Public Property Zip As String

        <FieldID("09822")> Public Property City As String

        <FieldID("09823")> Public Property Other As String

        <FieldID("09824")> Public Property BirthDate As String

        <FieldID("09825")> Public Property BirthPlace As String

        <FieldID("09827")> Public Property Company As String

        <FieldID("09826")> Public Property PassportNumber As String

        ''' <summary>
        ''' Set from the service's PE_Type through GetPepQuelle, or from the WorldCheckOne
        ''' source/category ("PEP" gives enWorldCheckOne, anything else enSanctionWorldCheckOne). If
        ''' neither sets it, it keeps the enum default 0, enSanctionEU.
        ''' </summary>
        <FieldID("09828")> Public Property Type As enMLType

        ''' <summary>
        ''' Gives the first collected link, or "" when Links is Nothing or empty, so callers can
        ''' show a single link without checks.
        ''' </summary>
        Public ReadOnly Property Link As String
            Get
                If Links IsNot Nothing AndAlso Links.Count > 0 Then
                    Return Links.First
                Else
                    Return ""
                End If
            End Get
        End Property
        ''' <summary>
        ''' Filled from PE_Link for service entries, and with every non-empty weblink uri for
        ''' WorldCheckOne entries.
        ''' </summary>
        Public Property Links As List(Of String)
        ''' <summary>
        ''' Raw JSON of the entry, indented, kept for display of the full record.
        ''' </summary>
        Public Property EntryJson As String

        ''' <summary>
        ''' Builds "&lt;type description&gt;: &lt;Key&gt; &lt;fields&gt;", where only non-empty
        ''' fields are joined by ", ". For example, an enSanctionUN entry with Key "7", Lastname "X"
        ''' and City "Y" gives "Sanktionsliste UN: 7 X, Y".
        ''' </summary>
        Public Overrides Function ToString() As String
            Return mdTools.GetDescription(Type) & ": " & Key & " " & String.Join(", ", {Lastname, Firstname, Middlename, Wholename, Company, BirthDate, BirthPlace, City, Position, PDFLink}.Where(Function(f) mdTools.IsNotEmpty(f)).ToArray)
        End Function
    End Class

    ''' <summary>
    ''' Member names match the "PE_" keys that ParseEntryJson reads from service entries.
    ''' </summary>
    Public Enum PeFields
        PE_ID
        PE_EntityID
        PE_EntryType
        PE_EntryStatus
        PE_OrgType
        PE_LegalBasis
        PE_RegDate
        PE_DelDate
        PE_PDFLink
        PE_Program
        PE_Remark
        PE_Country
        PE_Lastname
        PE_Firstname
        PE_Middlename
        PE_Wholename
        PE_Gender
        PE_Title
        PE_Position
        PE_Language
        PE_StreetNr
        PE_Street
        PE_Zip
        PE_City
        PE_co
        PE_BirthDate
        PE_BirthPlace
        PE_PassportNumber
        PE_Company
        PE_Type
        PE_Changed
        PE_ReplicationDate
        PE_Created
        PE_CreatedBy
        PE_Owner
        PE_Link
    End Enum


    ''' <summary>
    ''' colMatches holds address rows that had hits needing review. colFalseNegatives holds rows
    ''' that carry PEP data although nothing was found. CheckPeople fills both lists in place.
    ''' </summary>
    Public Class clMoneyLaunderingResult
        Public colMatches As New List(Of clRowData)
        Public colFalseNegatives As New List(Of clRowData)
    End Class

    ''' <summary>
    ''' CaseSystemID is filled only on the WorldCheckOne path; for service-only checks it stays
    ''' Nothing.
    ''' </summary>
    Public Class clQueryListResult
        Public Property colResult As New List(Of clMLEntry)
        Public Property CaseSystemID As String
    End Class

    ''' <summary>
    ''' Screens one person or company. CheckML results are collected first, then WorldCheckOne
    ''' results go straight into the result, then the CheckML results are filtered by arrCheckLists
    ''' and appended. Finally an archive event is optionally written. strAddressId becomes the
    ''' WorldCheckOne case ID and strCaseId is treated as an existing case system ID.
    ''' </summary>
    Public Shared Function QueryList(oDataBlock As clDataBlock, strNachname As String, strVorname As String, strFirma As String, dGebDat As Date?, strAddressId As String, strCaseId As String, Optional arrCheckLists As enMLType() = Nothing, Optional bCreatePepCheckEvent As Boolean = True, Optional strZusVornamen As String = Nothing) As clQueryListResult
        Dim arrChecklists_ As enMLType() = arrCheckLists
        Dim oResult As New clQueryListResult
        Dim colTmp As New List(Of clMLEntry)
        ' With OnlyWorldCheckResults set, the CheckML service is not queried at all.
        If Not mWorldCheckOne.OnlyWorldCheckResults Then
            colTmp.AddRange(PepCheckSinglePerson(strVorname, strNachname, strFirma, dGebDat, arrChecklists_, strZusVornamen))
            ' A second company-only search runs when a person part (name or birth date) was also
            ' given, because the first search then combined person and company. When only a
            ' company was given, the first search already covered it. strNachname and strVorname
            ' must not be Nothing here, since their Length is read.
            If strFirma IsNot Nothing Then
                If strNachname.Length > 0 OrElse strVorname.Length > 0 OrElse dGebDat.HasValue Then
                    If strFirma.Length > 0 Then
                        colTmp.AddRange(PepCheckSinglePerson("", "", strFirma, Nothing, arrChecklists_))
                    End If
                End If
            End If
        End If
        If WorldCheckOneAvailable() Then
            If mWorldCheckOne.OnlyWorldCheckResults Then
                colTmp.Clear()
            End If
            ' WorldCheckOne cases are keyed by the address ID. Without one, the user sees an error
            ' and the method goes on with the CheckML results only.
            If String.IsNullOrEmpty(mdTypes.MakeText(strAddressId)) Then
                mdTools.ShowError(mdGlobals._T("Die Worldcheckoneapi kann ohne AdressId nicht genutzt werden"))
            Else
                ' The argument order is deliberate: strAddressId fills the case ID parameter and
                ' strCaseId fills the case system ID parameter. An empty strCaseId therefore makes
                ' CheckSinglePerson create a new case.
                mWorldCheckOne.CheckSinglePerson(oResult, strNachname, strVorname, strFirma, dGebDat, strAddressId, strCaseId, strZusVornamen)
            End If
        End If
        ' The list filter applies only to the CheckML entries in colTmp. WorldCheckOne entries
        ' were added unfiltered above, so they come first in colResult.
        If arrChecklists_ IsNot Nothing AndAlso arrChecklists_.Length > 0 Then
            oResult.colResult.AddRange(From oEntry In colTmp Where arrChecklists_.Contains(oEntry.Type))
        Else
            oResult.colResult.AddRange(colTmp)
        End If
        If bCreatePepCheckEvent Then
            ' When the caller names no lists, the event records CheckMLDefaultLists as the checked
            ' lists.
            CreatePepCheckEvent(oDataBlock, strAddressId, If(arrChecklists_ Is Nothing, CheckMLDefaultLists, arrChecklists_), oResult.colResult)
        End If
        Return oResult
    End Function

    ''' <summary>
    ''' Short form without address or case ID. If WorldCheckOne is available, its step shows the "no
    ''' address ID" error and only CheckML results are returned.
    ''' </summary>
    Public Shared Function QueryList(oDataBlock As clDataBlock, strNachname As String, strVorname As String, strFirma As String, dGebDat As Date?, Optional arrCheckLists As enMLType() = Nothing, Optional strZusVornamen As String = Nothing) As IEnumerable(Of clMLEntry)
        Return QueryList(oDataBlock, strNachname, strVorname, strFirma, dGebDat, Nothing, Nothing, arrCheckLists, True, strZusVornamen).colResult
    End Function

    ''' <summary>
    ''' Defaults: collect PEP matches, keep false negatives, and do not add rows marked "no PEP
    ''' personally noticed" (-2).
    ''' </summary>
    Public Shared Function CheckAllPeople(oDataBlock As clDataBlock, oIDs As IEnumerable(Of clRowIdentifier), Optional oProgress As clProgressCallback = Nothing, Optional arrCheckLists As enMLType() = Nothing) As clMoneyLaunderingResult
        Return CheckAllPeople(oDataBlock, oIDs, True, False, False, oProgress, arrCheckLists)
    End Function

    ''' <summary>
    ''' Lists written into the PepCheck event when QueryList or CheckPeople get no explicit lists.
    ''' Their descriptions are joined line by line in CreatePepCheckEvent.
    ''' </summary>
    Private Shared marrCheckMLDefaultLists As enMLType() = {enMLType.enSanctionEU,
                                                           enMLType.enSanctionUS,
                                                           enMLType.enSanctionUN,
                                                           enMLType.enSanctionSeco,
                                                           enMLType.enSanctionUN,
                                                           enMLType.enWikiPep,
                                                           enMLType.enAbgeordnetenWatch}

    ''' <summary>
    ''' The two WorldCheckOne types, exposed to callers in the same assembly through the property
    ''' below.
    ''' </summary>
    Private Shared marrWorldCheckOneDefaultLists As enMLType() = {enMLType.enSanctionWorldCheckOne,
                                                                  enMLType.enWorldCheckOne}

    Friend Shared ReadOnly Property CheckMLDefaultLists As enMLType()
        Get
            Return marrCheckMLDefaultLists
        End Get
    End Property

    Friend Shared ReadOnly Property WorldCheckOneDefaultLists As enMLType()
        Get
            Return marrWorldCheckOneDefaultLists
        End Get
    End Property

    ''' <summary>
    ''' Kept so old custom form code still compiles: ListNeedsUpdate always answers False and
    ''' UpdateAll does nothing.
    ''' </summary>
    <Obsolete("Don't use this method. It is only in old customformcode")>
    Public Shared Function ListNeedsUpdate(oDatablock As clDataBlock) As Boolean
        Return False
    End Function

    <Obsolete("Don't use this method. It is only in old customformcode")>
    Public Shared Sub UpdateAll(oDataBlock As clDataBlock, oProgress As clProgressCallback)
        Return
    End Sub

    ''' <summary>
    ''' Maps an integer from the service onto a defined enMLType, comparing it with every enum value
    ''' in turn. For example, 1002 gives enAbgeordnetenWatch, while 7 or 999 match nothing and give
    ''' enNoList.
    ''' </summary>
    Public Shared Function GetPepQuelle(type As Integer) As enMLType
        For Each i As Integer In [Enum].GetValues(GetType(enMLType))
            If type = i Then
                Return i
            End If
        Next
        Return enMLType.enNoList
    End Function

    ''' <summary>
    ''' Two-step CheckML lookup: a search request returns an array of objects with an "ID", and
    ''' GetFullMLEntries then fetches and parses the full records. Any exception is shown to the
    ''' user and yields whatever was collected, usually nothing; the list filter is applied in every
    ''' case.
    ''' </summary>
    Public Shared Function PepCheckSinglePerson(strVorname As String, strNachname As String, strFirma As String, dGeburtstag As Date?, Optional arrCheckLists As enMLType() = Nothing, Optional strZusVornamen As String = Nothing) As List(Of clMLEntry)
        Dim arrCheckLists_ As enMLType() = arrCheckLists
        Dim RueckgabeEntries = New List(Of clMLEntry)
        ' With no name, company or birth date there is nothing to search for, so no request is
        ' sent.
        If String.IsNullOrEmpty(strVorname) AndAlso String.IsNullOrEmpty(strNachname) AndAlso String.IsNullOrEmpty(strFirma) AndAlso Not dGeburtstag.HasValue Then
            Return RueckgabeEntries
        End If

        Dim jsonAnswer As String

        Try
            ' Empty inputs are sent as "" and the birth date as dd.MM.yyyy, for example
            ' 05.03.1980. A date equal to Nothing (the default Date value) is also sent as "".
            jsonAnswer = GetCheckMLAnswer(New JObject From {{"LASTNAME", If(mdTools.IsEmpty(strNachname), "", strNachname)}, {"FIRSTNAME", If(mdTools.IsEmpty(strVorname), "", strVorname)}, {"COMPANY", If(mdTools.IsEmpty(strFirma), "", strFirma)}, {"BIRTHDATE", If(dGeburtstag.HasValue AndAlso dGeburtstag.Value <> Nothing, dGeburtstag.Value.ToString("dd.MM.yyyy"), "")}, {"MIDDLENAME", If(mdTools.IsEmpty(strZusVornamen), "", strZusVornamen)}})
            Dim oList As New List(Of String)
            ' An empty answer, one starting with a space, or "[]" means no hits, so
            ' RueckgabeEntries stays empty.
            If CheckJSONResponse(jsonAnswer) Then
                Dim oMLEntry As New clMLEntry
                Dim oJArray = CType(JsonConvert.DeserializeObject(jsonAnswer), JArray)
                For Each item As JObject In oJArray
                    oList.Add(item.GetValue("ID"))
                Next
                RueckgabeEntries = GetFullMLEntries(oList)
            End If
        Catch ex As Exception
            mdTools.ShowError(ex)
        End Try
        ' With lists given, only entries whose Type is in arrCheckLists are returned; otherwise
        ' everything found.
        If arrCheckLists_ IsNot Nothing AndAlso arrCheckLists_.Length > 0 Then
            Return RueckgabeEntries.Where(Function(oEntry) arrCheckLists_.Contains(oEntry.Type)).ToList()
        Else
            Return RueckgabeEntries
        End If
    End Function

    ''' <summary>
    ''' Fetches full records for many IDs in one request shaped
    ''' {"FULLENTRIES":[{"FULLENTRY":id},...]} and parses each returned object with ParseEntryJson.
    ''' An empty ID list returns at once without a request, and errors are shown and yield the
    ''' entries parsed so far.
    ''' </summary>
    Private Shared Function GetFullMLEntries(colEntryIDs As List(Of String)) As List(Of clMLEntry)
        Dim oMLEntries = New List(Of clMLEntry)
        If colEntryIDs.Count = 0 Then Return oMLEntries
        Dim jsonAnswer As String
        Dim oJson As New JObject
        Dim oJArrayMain As New JArray
        Try
            For Each entry In colEntryIDs
                Dim jSingleEntry As New JObject
                jSingleEntry.Add("FULLENTRY", entry)
                oJArrayMain.Add(jSingleEntry)
            Next
            oJson.Add("FULLENTRIES", oJArrayMain)
            jsonAnswer = GetCheckMLAnswer(oJson)
            If CheckJSONResponse(jsonAnswer) Then
                Dim oJArray = CType(JsonConvert.DeserializeObject(jsonAnswer), JArray)
                For Each item As JObject In oJArray
                    oMLEntries.Add(ParseEntryJson(item.ToString))
                Next
            End If
        Catch ex As Exception
            mdTools.ShowError(ex)
        End Try
        Return oMLEntries
    End Function

    ''' <summary>
    ''' Screens many address rows. For each row a JSON person is built from B0805, B0804, B0870,
    ''' B0833 and B0881 under the keys the service expects, and rows are sent in batches to
    ''' CheckPeople. The batch arrays and lstRows are kept in step so CheckPeople can map the n-th
    ''' answer to the n-th row.
    ''' </summary>
    Public Shared Function CheckAllPeople(oDataBlock As clDataBlock, oIDs As IEnumerable(Of clRowIdentifier), bCheckPeps As Boolean, bSkipFalseNegatives As Boolean, bTestNoPepPersonallyNoticed As Boolean, Optional oProgress As clProgressCallback = Nothing, Optional arrCheckLists As enMLType() = Nothing) As clMoneyLaunderingResult
        Dim lstRows As New List(Of clRowIdentifier)
        Dim arrPersons As New JArray
        Dim oResult As New clMoneyLaunderingResult
        Try
            ' HasToSleep is raised for the whole run and lowered again in Finally, so it is reset
            ' even when a batch throws.
            If mWorldCheckOne.IsAvailable() Then
                mWorldCheckOne.HasToSleep = True
            End If
            For Each oRI In oIDs
                ' Cancelling stops collecting further rows. Rows already collected are still sent
                ' by the remainder flush after the loop.
                If oProgress IsNot Nothing AndAlso oProgress.UserTerminated Then
                    Exit For
                End If
                ' Only address rows may be screened. With a progress callback the run ends quietly
                ' with the results so far. Without one the exception is caught by the Catch below,
                ' shown as a "Fehler beim Worldcheck" error, and the partial result is returned.
                If oRI.Table IsNot AD.Table Then
                    If oProgress IsNot Nothing Then
                        oProgress.Message = mdGlobals._TF("Fehler: Für CheckML müssen Adressen selektiert werden. Gefunden wurde stattdessen {0}", oRI.Table.FriendlyName)
                        oProgress.Terminate()
                        Return oResult
                    Else
                        Throw New MimevelException(mdGlobals._TF("Fehler: Für CheckML müssen Adressen selektiert werden. Gefunden wurde stattdessen {0}", oRI.Table.FriendlyName))
                    End If
                End If
                Dim oRow As clRowData = oDataBlock.QueryRow(oRI)
                Dim jPerson As New JObject
                jPerson.Add("LASTNAME", If(mdTools.IsEmpty(oRow.FieldData("B0805").ValueString), "", oRow.FieldData("B0805").ValueString))
                jPerson.Add("FIRSTNAME", If(mdTools.IsEmpty(oRow.FieldData("B0804").ValueString), "", oRow.FieldData("B0804").ValueString))
                jPerson.Add("COMPANY", If(mdTools.IsEmpty(oRow.FieldData("B0870").ValueString), "", oRow.FieldData("B0870").ValueString))
                jPerson.Add("BIRTHDATE", If(oRow.FieldData("B0833").ValueDateNullable.HasValue, oRow.FieldData("B0833").ValueDate.ToString("dd.MM.yyyy"), ""))
                jPerson.Add("MIDDLENAME", If(mdTools.IsEmpty(oRow.FieldData("B0881").ValueString), "", oRow.FieldData("B0881").ValueString))

                arrPersons.Add(jPerson)
                lstRows.Add(oRI)
                ' Flush when the batch exceeds nCheckAdress, then start fresh collections, because
                ' CheckPeople indexes lstRows by answer position.
                If arrPersons.Count > nCheckAdress Then
                    CheckPeople(oDataBlock, arrPersons, lstRows, oProgress, oResult.colMatches, oResult.colFalseNegatives, bCheckPeps, bSkipFalseNegatives, bTestNoPepPersonallyNoticed, arrCheckLists)
                    arrPersons = New JArray
                    lstRows = New List(Of clRowIdentifier)
                End If

            Next
            ' Sends the last, partial batch, for example 10 rows when 60 were given (25 + 25 +
            ' 10).
            If arrPersons.Count > 0 Then
                CheckPeople(oDataBlock, arrPersons, lstRows, oProgress, oResult.colMatches, oResult.colFalseNegatives, bCheckPeps, bSkipFalseNegatives, bTestNoPepPersonallyNoticed, arrCheckLists)
            End If
            If oProgress IsNot Nothing Then
                ' Forces the bar to its maximum while the message reports how many rows were
                ' actually counted.
                oProgress.SetProgress(oProgress.ProgressMax, mdGlobals._TF("Es wurden {0} von {1} Adressen geprüft.", oProgress.Progress, oProgress.ProgressMax))
            End If
        Catch ex As Exception
            mdTools.ShowError(ex, mdGlobals._T("Fehler beim Worldcheck"))
        Finally
            If mWorldCheckOne.IsAvailable() Then
                mWorldCheckOne.HasToSleep = False
            End If
        End Try
        Return oResult
    End Function

    ''' <summary>
    ''' Works through the rows CheckPeople reported as matches. When bStartProcess is set, a process
    ''' ID is required before anything runs. The first exception ends the loop and is shown; the
    ''' rows already handled stay saved.
    ''' </summary>
    Public Shared Sub ProcessMatches(oDataBlock As clDataBlock, colMatches As List(Of clRowData), bStartProcess As Boolean, strProoveProcessId As String, Optional arrCheckLists As enMLType() = Nothing, Optional bCreatePepCheckEvent As Boolean = True)
        If bStartProcess Then
            If mdTools.IsEmpty(strProoveProcessId) Then
                Throw New MimevelException("Kein Prozess zum Starten für die Pep-Überprüfung angegeben")
            End If
        End If
        If mWorldCheckOne.IsAvailable() Then
            mWorldCheckOne.HasToSleep = True
        End If
        Try
            For Each oRow In colMatches
                ProcessSingleMatch(oDataBlock, oRow, bStartProcess, strProoveProcessId, arrCheckLists, bCreatePepCheckEvent)
            Next
        Catch ex As Exception
            mdTools.ShowError(ex, mdGlobals._T("Fehler beim Worldcheck"))
        Finally
            If mWorldCheckOne.IsAvailable() Then
                mWorldCheckOne.HasToSleep = False
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Interactive check of one address: no process is started and the default lists and event
    ''' setting apply.
    ''' </summary>
    Public Shared Sub CheckSingleAddressForMatch(oDataBlock As clDataBlock, oRow As clRowData)
        ProcessSingleMatch(oDataBlock, oRow, False, "")
    End Sub
    ''' <summary>
    ''' Runs a fresh QueryList for the row, using its key as address ID and B0403 as the stored case
    ''' system ID. Nothing happens when there are no hits. With hits it either starts the review
    ''' process or lets the user pick an entry, whose values are written back to the PEP fields.
    ''' </summary>
    Private Shared Sub ProcessSingleMatch(oDataBlock As clDataBlock, oRow As clRowData, bStartProcess As Boolean, strProoveProcessId As String, Optional arrCheckLists As enMLType() = Nothing, Optional bCreatePepCheckEvent As Boolean = True)
        Dim oResult = QueryList(oDataBlock, oRow.FieldData("B0805").ValueString, oRow.FieldData("B0804").ValueString, oRow.FieldData("B0870").ValueString, oRow.FieldData("B0833").ValueDateNullable, oRow.Key, oRow.FieldData("B0403").ValueString, arrCheckLists, bCreatePepCheckEvent)
        Dim entryResult As frmPepSelection.clPepResult = Nothing
        If oResult.colResult.Count > 0 Then
            If bStartProcess Then
                ' The process is started for the address row with the label "PeP Überprüfung"; the
                ' row itself is not changed here.
                clProcess.StartProcess(oDataBlock, strProoveProcessId, oRow.Identifier, Nothing, Nothing, Nothing, Nothing, "PeP Überprüfung", "")
            Else

                ' The address form is shown at the top-left of the screen beside the selection
                ' dialog so the user can compare both. It is disposed once the dialog returns.
                Dim frmPepSelection As New frmPepSelection(oResult.colResult, oDataBlock)
                Dim ufrmCustomFormDialog = New frmCustomFormDialog(oDataBlock, "Adresse_Einzeladresse", mdGlobals._T("Adresse zur Pep-Prüfung"), "", False, False, Nothing, False, False)
                ufrmCustomFormDialog.ShowAndFill(oRow.Identifier, False, Nothing, Nothing)
                ufrmCustomFormDialog.DesktopLocation = New System.Drawing.Point(0, 0)
                ufrmCustomFormDialog.BringToFront()
                entryResult = frmPepSelection.RunDialog(DateTime.Today)
                ufrmCustomFormDialog.Dispose()
                If entryResult IsNot Nothing Then
                    oRow.SetFieldData("B0839", entryResult.Pep)
                    oRow.SetFieldData("B0859", entryResult.PepProgram)
                    oRow.SetFieldData("B0858", entryResult.PepChecked)
                    oRow.SetFieldData("B0840", entryResult.PepFunktion)
                    ' A GwgSorgfalt of 0 is stored as an empty field instead of the number 0.
                    If entryResult.GwgSorgfalt = 0 Then
                        oRow.SetFieldData("B0850", Nothing)
                    Else
                        oRow.SetFieldData("B0850", entryResult.GwgSorgfalt)
                    End If
                    oRow.SetFieldData("B0404", entryResult.PepEntityID)
                Else
                    mdTools.ShowInfo(mdGlobals._T("Es wurde kein Eintrag gespeichert"))
                End If
                ' The row is saved whether or not an entry was chosen; without a choice, only the
                ' info message is shown first.
                oRow.Save(oDataBlock)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Handles rows that carry PEP data but had no hit. Either a review process is started for each
    ''' row, or, after the user agrees in a task dialog, each row is shown and may be reset.
    ''' HasToSleep is toggled around the work just as in ProcessMatches.
    ''' </summary>
    Public Shared Sub ProcessFalseNegatives(oDataBlock As clDataBlock, colFalseNegatives As List(Of clRowData), bStartProcess As Boolean, strProoveProcessId As String)
        If bStartProcess Then
            If mdTools.IsEmpty(strProoveProcessId) Then
                Throw New MimevelException("Kein Prozess zum Starten für die Pep-Überprüfung angegeben")
            End If
        End If
        If mWorldCheckOne.IsAvailable() Then
            mWorldCheckOne.HasToSleep = True
        End If
        Try
            If colFalseNegatives.Count > 0 Then
                If bStartProcess Then
                    For Each oRow In colFalseNegatives
                        clProcess.StartProcess(oDataBlock, strProoveProcessId, oRow.Identifier, Nothing, Nothing, Nothing, "Es wurde kein Treffer in der Pep-Datenbank gefunden, obwohl PeP-Daten bei der Person gesetzt sind.", "PeP Überprüfung", "")
                    Next
                Else
                    ' Only when this dialog returns 1000 are the rows walked through one by one;
                    ' any other answer keeps all existing data.
                    If mdTools.ShowInfo(Form.ActiveForm, mdGlobals._T("Keine Pep Einträge bei Datensätzen mit Pep Status gefunden"), mdGlobals._T("Es wurden bei Personen mit vorhandenem Pep Status keine Einträge in der Pep-Datenbank gefunden. Sollen diese noch durchgesehen werden, oder sollen die vorhandenen Einträge beibehalten werden ?"), Nothing, Nothing, {mdGlobals._T("Überprüfung beginnen"), mdGlobals._T("Vorhandene Daten beibehalten")}, garveLin.Net.Tools.TaskDialog.TaskDialogIcon.Information) = 1000 Then
                        For Each oRow In colFalseNegatives
                            Dim ufrmCustomFormDialog = New frmCustomFormDialog(oDataBlock, "Adresse_Einzeladresse", mdGlobals._T("Adresse zur Pep-Prüfung"), "", False, False, Nothing, False, False)
                            ufrmCustomFormDialog.ShowAndFill(oRow.Identifier, False, Nothing, Nothing)
                            ufrmCustomFormDialog.DesktopLocation = New System.Drawing.Point(0, 0)
                            ufrmCustomFormDialog.BringToFront()
                            ' The dialog lists the stored PEP values; the program value in B0859
                            ' is shown through its enMLType description. A result of 1000 resets
                            ' the row to "keine", enNoList (-1), today's check date and empty
                            ' function and care fields, then saves; otherwise the row is left as
                            ' it is.
                            If mdTools.ShowInfo(Form.ActiveForm, mdGlobals._T("Pep Daten neu setzen"), mdGlobals._TF("Bei dieser Person wurden folgende Daten gefunden:" & vbNewLine & "Pep: {0}" & vbNewLine & "Pep Programm: {1}" & vbNewLine & "Pep Funktion: {2}" & vbNewLine & "Gwg Sorgfalt: {3}", oRow.FieldData("B0839").ValueString, mdTools.GetDescription(CType(oRow.FieldData("B0859").Value, enMLType)), oRow.FieldData("B0840").ValueString, mdGlobals.LookupList.GetDescription("B0850", oRow.FieldData("B0850").ValueString)), Nothing, Nothing, {mdGlobals._T("Person ist keine Pep mehr"), mdGlobals._T("Pep-Daten beibehalten")}, garveLin.Net.Tools.TaskDialog.TaskDialogIcon.Information) = 1000 Then
                                oRow.SetFieldData("B0839", "keine")
                                oRow.SetFieldData("B0859", -1)
                                oRow.SetFieldData("B0858", DateTime.Today)
                                oRow.SetFieldData("B0840", "")
                                oRow.SetFieldData("B0850", Nothing)
                                oRow.Save(oDataBlock)
                            End If
                            ufrmCustomFormDialog.Dispose()
                        Next
                    End If
                End If
            End If
        Catch ex As Exception
            mdTools.ShowError(ex, mdGlobals._T("Fehler beim Worldcheck"))
        Finally
            If mWorldCheckOne.IsAvailable() Then
                mWorldCheckOne.HasToSleep = False
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Sends one bulk request {"BULKSEARCH": count, "REQUESTS": persons} and reads an answer array
    ''' in request order. nCurrent picks the matching row from colRequestedIDs, so every path
    ''' through the loop body must advance it once, including each Continue For. WorldCheckOne hits
    ''' are added per row when available, then the row is classified into matches, false negatives
    ''' or an automatic "keine" result.
    ''' </summary>
    Public Shared Sub CheckPeople(oDataBlock As clDataBlock, arrJPersons As JArray, colRequestedIDs As List(Of clRowIdentifier), oProgress As clProgressCallback, ByRef colMatches As List(Of clRowData), ByRef colFalseNegatives As List(Of clRowData), bCheckPeps As Boolean, bSkipFalseNegatives As Boolean, bTestNoPepPersonallyNoticed As Boolean, arrCheckLists As enMLType())

        Dim bulkResult = GetCheckMLAnswer(New JObject From {
            {"BULKSEARCH",
             arrJPersons.Count()},
            {"REQUESTS",
             arrJPersons}})

        If CheckJSONResponse(bulkResult) Then
            Dim oJArray As JArray = CType(JsonConvert.DeserializeObject(bulkResult), JArray)
            Dim nCurrent As Integer = 0
            For Each nCurrentResult As JObject In oJArray
                If oProgress IsNot Nothing Then
                    ' Progress moves by one per answered row, on top of what earlier batches
                    ' counted.
                    oProgress.SetProgress(oProgress.Progress + 1, mdGlobals._TF("Es wurden {0} von {1} Adressen geprüft.", oProgress.Progress + 1, oProgress.ProgressMax))
                End If
                Dim nMatches As Integer = 0


                Dim oRI As clRowIdentifier = colRequestedIDs(nCurrent)
                Dim arrSelectedEntries As New List(Of String)
                ' In WorldCheckOne-only mode the CheckML IDs are ignored and the list starts
                ' empty.
                If Not mWorldCheckOne.OnlyWorldCheckResults Then
                    arrSelectedEntries = CType(nCurrentResult.GetValue("mlEntryIds"), JArray).ToObject(Of List(Of String))
                End If

                Dim colSelectedFullEntries As New List(Of clMLEntry)

                ' With a list filter, full records are needed to know each entry's Type, so
                ' nMatches counts only the filtered hits. Without a filter, the service's own
                ' "matches" count is used, and full records are fetched only when PEP events are
                ' created, since the event text needs them.
                If arrCheckLists IsNot Nothing AndAlso arrCheckLists.Length > 0 AndAlso arrSelectedEntries.Count > 0 Then

                    For Each oEntry In GetFullMLEntries(arrSelectedEntries)
                        If oEntry.Type.IsAnyOf(arrCheckLists) Then
                            nMatches += 1
                            colSelectedFullEntries.Add(oEntry)
                        End If
                    Next
                Else
                    If mdGlobals.Settings.DBProps.CreatePepEventOnCheck.Value Then
                        For Each oEntry In GetFullMLEntries(arrSelectedEntries)
                            colSelectedFullEntries.Add(oEntry)
                        Next
                    End If
                    nMatches = Integer.Parse(nCurrentResult.GetValue("matches").ToString)
                End If

                Dim oRow = oDataBlock.QueryRow(oRI)
                ' The WorldCheckOne hits are added to the same count and ID list as the CheckML
                ' hits for this row.
                If WorldCheckOneAvailable() Then


                    Dim strLastname As String = oRow.FieldData("B0805").ValueString
                    Dim strFirstname As String = oRow.FieldData("B0804").ValueString
                    Dim strCompany As String = oRow.FieldData("B0870").ValueString
                    Dim strMiddleName As String = oRow.FieldData("B0881").ValueString
                    Dim dGebDat As Date? = oRow.FieldData("B0833").ValueDateNullable
                    Try

                        Dim colResults As New List(Of clMLEntry)

                        ' With no case system ID stored in B0403, a case is created. A timeout is
                        ' retried up to 10 times, 2.5 seconds apart, so at most about 25 seconds
                        ' of waiting per row. The new ID is then saved on the row so later runs
                        ' reuse the case.
                        If mdTools.IsEmpty(oRow.FieldData("B0403").ValueString) Then
                            Dim caseResult As clQueryListResult = Nothing
                            Dim nRetries As Integer = 0
                            Do
                                Try
                                    ' True for bOnlyDummy: entries carry only the reference ID and
                                    ' type, with no profile request per hit.
                                    caseResult = mWorldCheckOne.CreateCaseWithResults(oRow.Key, strLastname, strFirstname, strCompany, dGebDat, True, strMiddleName)
                                Catch ex_timeout As WorldCheckOneTimeOutException
                                    nRetries += 1
                                    Thread.Sleep(2500)
                                End Try
                            Loop While nRetries < 10 AndAlso caseResult Is Nothing
                            oRow.SetFieldData(New clRowData.clFieldData("B0403", caseResult.CaseSystemID))
                            oRow.Save(oDataBlock)
                            colResults = caseResult.colResult
                        Else
                            ' An existing case is re-screened. If its screening stays stale, the
                            ' case is updated and the results are read once more.
                            Try
                                colResults = mWorldCheckOne.GetScreeningResult(oRow.FieldData("B0403").ValueString, oRow.Key, strLastname, strFirstname, strCompany, dGebDat, True, strMiddleName)
                            Catch ex_update As WorldCheckOneNeedsUpdateException
                                mWorldCheckOne.UpdateCase(oRow.FieldData("B0403").ValueString, oRow.Key, strLastname, strFirstname, strCompany, dGebDat)
                                colResults = mWorldCheckOne.GetScreeningResult(oRow.FieldData("B0403").ValueString, oRow.Key, strLastname, strFirstname, strCompany, dGebDat, True, strMiddleName)
                            End Try
                        End If
                        ' With a filter, only matching hits count and only their keys are added to
                        ' arrSelectedEntries, not to the event list. Without a filter, every hit
                        ' counts and also goes into the event list.
                        If arrCheckLists IsNot Nothing AndAlso arrCheckLists.Length > 0 Then
                            nMatches += colResults.Where(Function(oEntry) oEntry.Type.IsAnyOf(arrCheckLists)).Count
                            colResults.Where(Function(oEntry) oEntry.Type.IsAnyOf(arrCheckLists)).ToList.ForEach(Sub(oEntry)
                                                                                                                    arrSelectedEntries.Add(oEntry.Key)
                                                                                                                End Sub)
                        Else
                            nMatches += colResults.Count()
                            colResults.ForEach(Sub(oEntry)
                                                   arrSelectedEntries.Add(oEntry.Key)
                                                   colSelectedFullEntries.Add(oEntry)
                                               End Sub)
                        End If
                    Catch ex As Exception
                        mdLogger.LogException("WorldCheckOneError", ex)
                    End Try
                End If

                ' One archive event per row, listing the checked lists and the full entries
                ' collected above.
                CreatePepCheckEvent(oDataBlock, oRI.Key, If((arrCheckLists Is Nothing), CheckMLDefaultLists, arrCheckLists), colSelectedFullEntries)

                ' Hit handling. If the stored entity ID (B0404) is among the hits, the PEP status
                ' is already known, and the row is reported only when bCheckPeps is set. Rows
                ' marked -2 ("no PEP personally noticed") are reported only when
                ' bTestNoPepPersonallyNoticed is set; all other rows with hits are reported.
                If nMatches > 0 Then
                    If Not mdTools.IsEmpty(oRow.FieldData("B0404").ValueString) Then
                        If arrSelectedEntries.Contains(oRow.FieldData("B0404").ValueString) Then
                            If bCheckPeps Then
                                colMatches.Add(oRow)
                            End If
                            nCurrent += 1
                            Continue For
                        End If
                    End If
                    If oRow.FieldData("B0859").ValueInteger = -2 Then
                        If bTestNoPepPersonallyNoticed Then
                            colMatches.Add(oRow)
                        End If
                    Else
                        colMatches.Add(oRow)
                    End If

                Else
                    ' No hit. A row whose PEP field is "keine", "unbekannt" or empty and whose
                    ' program is -1 or empty is stamped as checked with no list and saved. A row
                    ' carrying PEP data despite no hit becomes a false negative unless
                    ' bSkipFalseNegatives is set.
                    If oRow.FieldData("B0839").ValueString = "keine" OrElse oRow.FieldData("B0839").ValueString = "unbekannt" OrElse oRow.FieldData("B0839").Empty Then
                        If oRow.FieldData("B0859").ValueInteger = -1 OrElse oRow.FieldData("B0859").Empty Then
                            oRow.SetFieldData("B0839", "keine")
                            oRow.SetFieldData("B0859", enMLType.enNoList)
                            oRow.SetFieldData("B0858", DateTime.Today)
                            oRow.Save(oDataBlock)
                            nCurrent += 1
                            Continue For
                        End If
                    End If
                    If Not bSkipFalseNegatives Then
                        colFalseNegatives.Add(oRow)
                    End If
                End If
                nCurrent += 1
            Next
        End If
    End Sub

    ''' <summary>
    ''' Every CheckML call is a JSON POST with the process's default credentials; the request object
    ''' itself comes from mdEService.
    ''' </summary>
    Private Shared Function GetHttpWebRequest() As HttpWebRequest
        Dim request As HttpWebRequest = mdEService.CreateHttpWebRequest(BaseAddress)

        request.Credentials = CredentialCache.DefaultCredentials
        request.Method = "POST"
        request.ContentType = "application/json"
        Return request
    End Function

    ''' <summary>
    ''' Sends one request and returns the raw answer text. The licence is added to the caller's
    ''' JObject itself, and JObject.Add throws when the key already exists, so a request object must
    ''' not be sent twice.
    ''' </summary>
    Private Shared Function GetCheckMLAnswer(oJRequest As JObject) As String

        oJRequest.Add("LICENCE", CheckMLLicence)

        Dim request As HttpWebRequest = GetHttpWebRequest()

        ' The body is UTF-8 JSON, and ContentLength must be set from the byte count before the
        ' request stream is opened.
        Dim byteArray As Byte() = Text.Encoding.UTF8.GetBytes(JsonConvert.SerializeObject(oJRequest))

        request.ContentLength = byteArray.Length

        Using reqstream As Stream = request.GetRequestStream()
            reqstream.Write(byteArray, 0, byteArray.Length)
            reqstream.Close()
        End Using

        ' GetResponse throws a WebException for HTTP error statuses. PepCheckSinglePerson and
        ' GetFullMLEntries catch it, while in CheckPeople it reaches the Catch of CheckAllPeople
        ' and ends the run.
        Dim response As WebResponse = request.GetResponse()

        Dim reader As New StreamReader(response.GetResponseStream, Encoding.UTF8)

        Dim strAnswer As String = reader.ReadToEnd()

        Return strAnswer

    End Function

    ''' <summary>
    ''' Decides whether an answer holds hits: "" or "[]" give False, and so does any answer starting
    ''' with a space. For example, "[{...}]" gives True.
    ''' </summary>
    Private Shared Function CheckJSONResponse(strResponse As String) As Boolean
        If strResponse.StartsWith(CChar(" ")) OrElse strResponse.Length = 0 OrElse strResponse.StartsWith("[]") Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Cases are archived only for a non-empty system ID; an empty one is simply ignored.
    ''' </summary>
    Public Shared Sub ArchiveCase(strSystemCaseId As String)
        If mdTools.IsEmpty(strSystemCaseId) Then
            Return
        End If
        mWorldCheckOne.ArchiveCase(strSystemCaseId)
    End Sub

    Public Shared Function WorldCheckOneAvailable() As Boolean
        Return mWorldCheckOne.IsAvailable()
    End Function

    Public Shared Function OnlyWorldCheckResults() As Boolean
        Return mWorldCheckOne.OnlyWorldCheckResults()
    End Function

    ''' <summary>
    ''' Uses the detail form from the WorldCheckOne settings. When none is set, the debug flag
    ''' CHECKML_SHOW_DETAIL_FORM falls back to "CheckML_Details", otherwise the result stays empty.
    ''' </summary>
    Public Shared Function DetailCustomForm() As String
        Dim strResult As String = mWorldCheckOne.DetailCustomForm
        If mdTools.IsEmpty(strResult) AndAlso mdTools.IsDebugFlagTrue("CHECKML_SHOW_DETAIL_FORM") Then
            strResult = "CheckML_Details"
        End If
        Return strResult
    End Function

    ''' <summary>
    ''' Turns one JSON record into a clMLEntry. Records with "PE_ID" come from the CheckML service;
    ''' records with "entityId" are WorldCheckOne profiles mapped like GetWorldCheckProfile does.
    ''' Any other shape yields an entry whose Position says the JSON could not be parsed.
    ''' </summary>
    Public Shared Function ParseEntryJson(strJson As String) As clMLEntry
        Dim jPrepare = Newtonsoft.Json.Linq.JObject.Parse(strJson)
        Dim oEntry As New clMLEntry
        oEntry.EntryJson = jPrepare.ToString(Formatting.Indented)
        If jPrepare.ContainsKey("PE_ID") Then
            oEntry.Key = jPrepare.GetValue("PE_ID")
            oEntry.EntityID = jPrepare.GetValue("PE_EntityID")
            oEntry.EntryType = jPrepare.GetValue("PE_EntryType")
            oEntry.EntryStatus = jPrepare.GetValue("PE_EntryStatus")
            oEntry.OrgType = jPrepare.GetValue("PE_OrgType")
            oEntry.LegalBasis = jPrepare.GetValue("PE_LegalBasis")
            oEntry.RegDate = mdTypes.MakeDate(jPrepare.GetValue("PE_RegDate"))
            oEntry.PDFLink = jPrepare.GetValue("PE_PDFLink")
            oEntry.Program = jPrepare.GetValue("PE_Program")
            oEntry.Remark = jPrepare.GetValue("PE_Remark")
            oEntry.Country = jPrepare.GetValue("PE_Country")
            oEntry.Lastname = jPrepare.GetValue("PE_Lastname")
            oEntry.Firstname = jPrepare.GetValue("PE_Firstname")
            oEntry.Middlename = jPrepare.GetValue("PE_Middlename")
            oEntry.Wholename = jPrepare.GetValue("PE_Wholename")
            oEntry.Gender = jPrepare.GetValue("PE_Gender")
            oEntry.Title = jPrepare.GetValue("PE_Title")
            oEntry.Position = jPrepare.GetValue("PE_Position")
            oEntry.Language = jPrepare.GetValue("PE_Language")
            oEntry.StreetNr = jPrepare.GetValue("PE_StreetNr")
            oEntry.Street = jPrepare.GetValue("PE_Street")
            oEntry.Zip = jPrepare.GetValue("PE_Zip")
            oEntry.City = jPrepare.GetValue("PE_City")
            oEntry.Other = jPrepare.GetValue("PE_co")
            oEntry.BirthDate = jPrepare.GetValue("PE_BirthDate")
            oEntry.BirthPlace = jPrepare.GetValue("PE_BirthPlace")
            oEntry.PassportNumber = jPrepare.GetValue("PE_PassportNumber")
            oEntry.Company = jPrepare.GetValue("PE_Company")
            ' An unknown PE_Type number becomes enNoList through GetPepQuelle.
            oEntry.Type = GetPepQuelle(jPrepare.GetValue("PE_Type"))
            oEntry.Links.Add(jPrepare.GetValue("PE_Link"))
        ElseIf jPrepare.ContainsKey("entityId") Then
            oEntry.Key = jPrepare.GetValue("entityId")
            oEntry.EntryType = jPrepare.GetValue("category")
            oEntry.RegDate = mdTypes.MakeDate(jPrepare.GetValue("creationDate"))
            ' PDFLink is the first weblink's uri, so this branch expects a non-empty "weblinks"
            ' array.
            oEntry.PDFLink = CType(CType(jPrepare.GetValue("weblinks"), Newtonsoft.Json.Linq.JArray).First, Newtonsoft.Json.Linq.JObject).GetValue("uri")


            ' The last REPORTS detail becomes Program and the last BIOGRAPHY detail becomes
            ' Position, if several occur.
            Dim arrDetails As JArray = CType(jPrepare.GetValue("details"), JArray)
            For Each oDetailEntry As JObject In arrDetails
                If mdTypes.MakeText(oDetailEntry.GetValue("detailType")).Equals("REPORTS") Then
                    oEntry.Program = mdTypes.MakeText(oDetailEntry.GetValue("text"))
                ElseIf mdTypes.MakeText(oDetailEntry.GetValue("detailType")).Equals("BIOGRAPHY") Then
                    oEntry.Position = mdTypes.MakeText(oDetailEntry.GetValue("text"))
                End If
            Next
            ' Country comes from "LOCATION" links; with several such links, the last one wins.
            Dim arrCountryLinks As JArray = CType(jPrepare.GetValue("countryLinks"), JArray)
            For Each oCountryLink As JObject In arrCountryLinks
                If mdTypes.MakeText(oCountryLink.GetValue("type")).Equals("LOCATION") Then
                    oEntry.Country = mdTypes.MakeText(CType(oCountryLink.GetValue("country"), JObject).GetValue("name"))
                End If
            Next

            ' A PRIMARY name sets the name fields, even after an earlier name filled Wholename.
            ' Any name fills Wholename only while it is still empty, and Language is taken from
            ' the first name that carries a language code.
            Dim arrNames As JArray = CType(jPrepare.GetValue("names"), JArray)
            For Each oName As JObject In arrNames
                If mdTypes.MakeText(oName.GetValue("type")).Equals("PRIMARY") Then
                    oEntry.Lastname = CType(oName.GetValue("lastName"), String)
                    oEntry.Firstname = CType(oName.GetValue("givenName"), String)
                    oEntry.Wholename = CType(oName.GetValue("fullName"), String)
                    oEntry.Title = CType(oName.GetValue("prefix"), String)
                    If oName.GetValue("languageCode").HasValues AndAlso mdTools.IsEmpty(oEntry.Language) Then
                        oEntry.Language = mdTypes.MakeText(CType(oName.GetValue("languageCode"), JObject).GetValue("name"))
                    End If
                End If
                If mdTools.IsEmpty(oEntry.Wholename) Then
                    oEntry.Wholename = CType(oName.GetValue("fullName"), String)
                End If
                If oName.GetValue("languageCode").HasValues AndAlso mdTools.IsEmpty(oEntry.Language) Then
                    oEntry.Language = mdTypes.MakeText(CType(oName.GetValue("languageCode"), JObject).GetValue("name"))
                End If
            Next

            oEntry.Gender = CType(jPrepare.GetValue("gender"), String)


            ' Only the first address is mapped.
            Dim arrAddresses As JArray = CType(jPrepare.GetValue("addresses"), JArray)
            If arrAddresses.Count > 0 Then
                Dim oEntriesAddresses As JObject = CType(arrAddresses.First, JObject)
                oEntry.Street = CType(oEntriesAddresses.GetValue("street"), String)
                oEntry.Zip = CType(oEntriesAddresses.GetValue("postCode"), String)
                oEntry.City = CType(oEntriesAddresses.GetValue("city"), String)
            End If

            ' For a BIRTH event the date is taken when not null, and the birthplace is the event
            ' city or, failing that, its region.
            Dim arrEvents As JArray = CType(jPrepare.GetValue("events"), JArray)
            If arrEvents IsNot Nothing Then
                For Each oEventEntry As JObject In arrEvents
                    If mdTypes.MakeText(oEventEntry.GetValue("type")).Equals("BIRTH") Then
                        Dim dObj = CType(oEventEntry.GetValue("fullDate"), JValue)
                        If dObj.Value IsNot Nothing Then
                            oEntry.BirthDate = mdTypes.MakeText(dObj)
                        End If
                        If oEventEntry.GetValue("address").HasValues Then
                            Dim oAdress = CType(oEventEntry.GetValue("address"), JObject)
                            If oAdress.GetValue("city").HasValues Then
                                oEntry.BirthPlace = mdTypes.MakeText(oAdress.GetValue("city"))
                            ElseIf oAdress.GetValue("region").HasValues Then
                                oEntry.BirthPlace = mdTypes.MakeText(oAdress.GetValue("region"))
                            End If
                        End If
                    End If
                Next
            End If
            ' Every non-empty weblink uri is collected. A malformed link is logged with its JSON
            ' and skipped, so the other links are kept.
            Dim arrWebLinks As JArray = CType(jPrepare.GetValue("weblinks"), JArray)
            If arrWebLinks IsNot Nothing Then
                For Each oEventEntry As JObject In arrWebLinks
                    Try
                        If mdTools.IsNotEmpty(oEventEntry.GetValue("uri").Value(Of String)()) Then
                            oEntry.Links.Add(oEventEntry.GetValue("uri").Value(Of String)())
                        End If
                    Catch ex As Exception
                        mdLogger.LogException("Error Getting WorldCheckOne uri of Json:" & oEventEntry.ToString(), ex)
                    End Try
                Next
            End If

            ' For organisations the whole name doubles as company name, so ToString and
            ' PossibleEntriesString show it as "Firma".
            If oEntry.EntryType.ContainsCI("ORGANISATION".ToLower) Then
                oEntry.Company = oEntry.Wholename
            End If
            ' The first source's type name decides the list: "PEP" gives the PEP type and anything
            ' else the sanction type. Without sources Type keeps its default.
            Dim arrSources As JArray = CType(jPrepare("sources"), JArray)

            If arrSources IsNot Nothing AndAlso arrSources.Count > 0 Then
                Dim sName As String = mdTypes.MakeText(CType(arrSources.First("type"), JObject).GetValue("name").Value(Of String)())
                If sName.Equals("PEP") Then
                    oEntry.Type = enMLType.enWorldCheckOne
                Else
                    oEntry.Type = enMLType.enSanctionWorldCheckOne
                End If
            End If
        Else
            oEntry.Position = "JSON konnte nicht geparst werden (Unbekanntes JSON Format)"
        End If
        Return oEntry
    End Function

    ''' <summary>
    ''' Writes an archive record of a check on the address, only when the DB setting is on, an
    ''' address ID is given and at least one list was checked. If a report is configured, it is run
    ''' as a PDF export archived for the address and its archive entry is reused; otherwise a plain
    ''' archive entry is created. The subject, description, date and event type are set in both
    ''' cases.
    ''' </summary>
    Private Shared Sub CreatePepCheckEvent(oDataBlock As clDataBlock, strAddressID As String, CheckedLists As enMLType(), lstPossibleEntries As List(Of clMLEntry))
        If mdGlobals.Settings.DBProps.CreatePepEventOnCheck.Value AndAlso Not mdTools.IsEmpty(strAddressID) AndAlso
           CheckedLists IsNot Nothing AndAlso Not CheckedLists.Length = 0 Then


            Dim strCorrespondentId As String = mdGlobals.Settings.DBProps.PepCheckReport.Value

            Dim oArchiveAddress As New clRowIdentifier(strAddressID, AD.Table)
            ' The checked lists appear one description per line, for example "Sanktionsliste
            ' EU/EZB" then "Sanktionsliste UN".
            Dim strPepCheckedLists As String = String.Join(Constants.vbNewLine,
                                                           CheckedLists.Select(Function(oType) mdTools.GetDescription(oType)).ToArray)
            Dim strPossibleEntries = PossibleEntriesString(lstPossibleEntries)
            Dim oArchive As clArchiveManager
            If mdTools.IsNotEmpty(strCorrespondentId) Then

                Dim oPrintJob As New clPrintJob(oDataBlock, New clRowIdentifier(strCorrespondentId, RE.Table)) With {
                            .ArchiveReport = True,
                            .Recipient = oArchiveAddress}
                ' The report template receives the list text and the found entries through these
                ' two fill values.
                oPrintJob.AdditionalFillValues.Add("pep_checked_lists", strPepCheckedLists)
                oPrintJob.AdditionalFillValues.Add("pep_found_entries", strPossibleEntries)
                oPrintJob.Output = "Datei: PDF Export"
                oPrintJob.LoadAndRunReport()
                ' ShowFile is cleared before PrintReport, so the PDF is archived without being
                ' opened.
                oPrintJob.ShowFile = False

                oPrintJob.PrintReport()
                oArchive = oPrintJob.Archive
            Else
                oArchive = New clArchiveManager(oDataBlock, oArchiveAddress)
            End If
            oArchive.WebPublic = False
            oArchive.Subject = "Geldwäsche Prüfung"
            ' The "Gefunden Einträge" section is appended only when at least one entry text
            ' exists.
            oArchive.Description = "Überprüfte Listen: " & Constants.vbNewLine & strPepCheckedLists & If(mdTools.IsNotEmpty(strPossibleEntries), Constants.vbNewLine & Constants.vbNewLine & "Gefunden Einträge:" & Constants.vbNewLine & strPossibleEntries, "")
            oArchive.StartDate = Date.Today
            oArchive.EventType = "PepCheck"
            oArchive.Archive()
        End If
    End Sub

    ''' <summary>
    ''' One block per entry: an "ID … (Liste …)" line, then company, first name, last name, position
    ''' and program lines where not empty, followed by a blank line. An empty list gives "".
    ''' </summary>
    Private Shared Function PossibleEntriesString(lstPossibleEntries As List(Of clMLEntry)) As String
        Dim str As New StringBuilder
        For Each entry As clMLEntry In lstPossibleEntries
            str.AppendFormat("ID: {0} (Liste: {1})", entry.Key, mdTools.GetDescription(entry.Type))
            str.AppendLine()
            If mdTools.IsNotEmpty(entry.Company) Then
                str.AppendFormat("Firma: {0}", entry.Company)
                str.AppendLine()
            End If
            If mdTools.IsNotEmpty(entry.Firstname) Then
                str.AppendFormat("Vorname: {0}", entry.Firstname)
                str.AppendLine()
            End If
            If mdTools.IsNotEmpty(entry.Lastname) Then
                str.AppendFormat("Nachname: {0}", entry.Lastname)
                str.AppendLine()
            End If
            If mdTools.IsNotEmpty(entry.Position) Then
                str.AppendFormat("Position: {0}", entry.Position)
                str.AppendLine()
            End If
            If mdTools.IsNotEmpty(entry.Program) Then
                str.AppendFormat("Programm: {0}", entry.Program)
                str.AppendLine()
            End If
            str.AppendLine()
        Next
        Return str.ToString()
    End Function


    ''' <summary>
    ''' Thrown when a WorldCheckOne call times out. CheckPeople retries case creation on it, and
    ''' CreateScreeningRequestWithResults rethrows it unchanged instead of wrapping it.
    ''' </summary>
    Public Class WorldCheckOneTimeOutException
        Inherits Exception

        Sub New(strMessage As String)
            MyBase.New(strMessage)
        End Sub

        ''' <summary>
        ''' Builds the message "Counts" followed by the retry count given as text.
        ''' </summary>
        Sub New(nRetries As String, ex As Exception)
            MyBase.New("Counts" & nRetries, ex)
        End Sub

    End Class

    ''' <summary>
    ''' Thrown by GetScreeningResult when the case screening is still stale after a rescreen
    ''' request; callers respond by updating the case and reading the results again.
    ''' </summary>
    Public Class WorldCheckOneNeedsUpdateException
        Inherits Exception

        Sub New(strMessage As String)
            MyBase.New(strMessage)
        End Sub

    End Class

    ''' <summary>
    ''' Wraps the WorldCheckOne REST client. Settings come from the "WorldCheckOne" web setting, and
    ''' each address is linked to its case through a clInterfaceRelation whose TargetID is the
    ''' address key and whose ExtID is the case system ID. Cases are created or updated, screened,
    ''' checked for current screening via audit events, and their results are mapped to clMLEntry
    ''' objects.
    ''' </summary>
    Public Class clWorldCheckOne

        ''' <summary>
        ''' Ordered by value, so GetMLEntries can keep results whose strength is at least the
        ''' configured threshold.
        ''' </summary>
        Private Enum enMATCH_STRENGTH
            WEAK = 0
            MEDIUM = 1
            STRONG = 2
            EXACT = 3
        End Enum

        ''' <summary>
        ''' Sent by name as the case entityType; this class itself only chooses INDIVIDUAL or
        ''' ORGANISATION.
        ''' </summary>
        Public Enum enENTITY_TYPE
            INDIVIDUAL = 0
            ORGANISATION = 1
            VESSEL = 2
            UNSPECIFIED = 3
        End Enum

        ''' <summary>
        ''' Every call here passes New enPROVIDER_TYPE(0) {}, a one-element array holding the
        ''' default WATCHLIST, which CaseJson sends as ["WATCHLIST"].
        ''' </summary>
        Public Enum enPROVIDER_TYPE
            WATCHLIST = 0
            PASSPORT_CHECK = 1
            CLIENT_WATCHLIST = 2
        End Enum

        ''' <summary>
        ''' Nothing means WorldCheckOne is not configured; IsAvailable and OnlyWorldCheckResults
        ''' both check this first.
        ''' </summary>
        Private mSettings As clSettings.clWebSetting = Nothing
        Private moClient As WorldCheckOneClient = Nothing
        Private Property screeningListId As String
        Private Property matchStrength As enMATCH_STRENGTH
        Private mDetailCustomForm As String

        Public ReadOnly Property DetailCustomForm As String
            Get
                Return mDetailCustomForm
            End Get
        End Property

        Public Property HasToSleep As Boolean = False

        ''' <summary>
        ''' Loads the settings only when web server settings exist at construction. Only in that
        ''' case does it also subscribe to "Settings" notifications, which reload everything on each
        ''' change.
        ''' </summary>
        Public Sub New()

            If String.IsNullOrEmpty(mdGlobals.Settings.DBProps.WebServerSettings.StringValue) Then
                mSettings = Nothing
            Else
                mSettings = clSettings.clWebSettings.GetWebSetting("WorldCheckOne", mdGlobals.Settings.UID)
                clNotificationBroker.Register("Settings", Sub(notificationKey, notificationType, payload)
                                                              If String.IsNullOrEmpty(mdGlobals.Settings.DBProps.WebServerSettings.StringValue) Then
                                                                  mSettings = Nothing
                                                              Else
                                                                  mSettings = clSettings.clWebSettings.GetWebSetting("WorldCheckOne", mdGlobals.Settings.UID)
                                                                  LoadSettings()
                                                              End If
                                                          End Sub)
                LoadSettings()
            End If
        End Sub

        ''' <summary>
        ''' An empty setting means WEAK, the lowest threshold, so every result strength passes;
        ''' other text is resolved through mdTools.GetEnumFromDescription.
        ''' </summary>
        Private Function GetMatchStrength(strStrength As String) As enMATCH_STRENGTH
            If mdTools.IsEmpty(strStrength) Then
                Return enMATCH_STRENGTH.WEAK
            Else
                Return CInt(mdTools.GetEnumFromDescription(GetType(enMATCH_STRENGTH), strStrength))
            End If

        End Function

        ''' <summary>
        ''' Reads the screening list (group) ID, the match threshold, the detail form and the REST
        ''' client, only while available. With "skip" set, moClient is never created.
        ''' </summary>
        Private Sub LoadSettings()
            If IsAvailable() Then
                screeningListId = mdTypes.MakeText(mSettings.GetSetting("Screening List ID"))
                matchStrength = GetMatchStrength(mdTypes.MakeText(mSettings.GetSetting("Match Strength")))
                mDetailCustomForm = mdTypes.MakeText(mSettings.GetSetting("DetailCustomform"))
                moClient = mdRestClients.GetRestClient(Of WorldCheckOneClient)(mSettings)
            End If
        End Sub

        ''' <summary>
        ''' Available means configured and the "skip" setting not true.
        ''' </summary>
        Public Function IsAvailable() As Boolean
            Return mSettings IsNot Nothing AndAlso Not mdTypes.MakeBool(mSettings.GetSetting("skip"))
        End Function

        Public Function OnlyWorldCheckResults() As Boolean
            If mSettings Is Nothing Then
                Return False
            End If
            Return mdTypes.MakeBool(mSettings.GetSetting("OnlyWorldCheckResults"))
        End Function


        ''' <summary>
        ''' Round-trips the client's typed answer through JSON to return a JArray, as getGroup does
        ''' with a JObject.
        ''' </summary>
        Public Function getGroups() As JArray
            Return JArray.Parse(JsonConvert.SerializeObject(moClient.GetGroups(), Formatting.Indented))
        End Function

        Public Function getGroup(strGroupId As String) As JObject
            Return JObject.Parse(JsonConvert.SerializeObject(moClient.GetGroup(strGroupId), Formatting.Indented))
        End Function

        Public Function getCaseTemplate(strGroupId As String) As mimevel.apiclient.worldcheckone.[case].template.[get].Response
            ' Called with screeningListId as group ID to find the template's DATE_OF_BIRTH
            ' secondary field.
            Return moClient.GetCaseTemplate(strGroupId)
        End Function

        Public Function CaseIdAvailable(strCaseId As String) As Boolean
            Return moClient.IsCaseIdAvailable(strCaseId)
        End Function

        Public Function GetSystemCaseID(strCaseId As String) As String
            Return moClient.GetCaseSystemId(strCaseId).caseSystemId
        End Function

        ''' <summary>
        ''' Same as CreateScreeningRequestWithResults but returns only the case system ID.
        ''' </summary>
        Private Function CreateScreeningRequest(oRelation As clInterfaceRelation, entityType As enENTITY_TYPE, providerTypes As enPROVIDER_TYPE(), strName As String, dGebDat As Date?) As String
            Dim searchResult As clQueryListResult = CreateScreeningRequestWithResults(oRelation, entityType, providerTypes, strName, dGebDat)
            Return searchResult.CaseSystemID
        End Function

        ''' <summary>
        ''' Adds the case to ongoing screening and expects status 204. An
        ''' OPERATION_NOT_SUPPORTED_ON_ARCHIVED_CASE error unarchives the case and retries once by
        ''' recursion. Any other API error leaves answerCode at 0, which raises the exception below.
        ''' </summary>
        Private Sub EnableOngoinScreeningForCase(oRelation As clInterfaceRelation)
            Dim answerCode As Integer
            Try
                answerCode = moClient.AddCaseToOngoingScreening(oRelation.ExtID, oRelation)
            Catch e As APIClientException
                For Each oError In moClient.GetErrors(e)
                    If oError.error.Equals("OPERATION_NOT_SUPPORTED_ON_ARCHIVED_CASE") Then
                        Try
                            UnArchiveCase(oRelation.ExtID)
                            EnableOngoinScreeningForCase(oRelation)
                            answerCode = 204
                        Catch ex As Exception
                            Throw
                        End Try
                    End If
                Next

            End Try
            If answerCode <> 204 Then
                Throw New MimevelException("Der Case " & oRelation.ExtID & " konnte nicht zum ongoingScreening hinzugefügt werden.")
            End If
        End Sub

        Private Sub RemoveCaseFromOngoingScreening(strCaseSystemId As String)
            RemoveCaseFromOngoingScreening(GetRelationForExtId(strCaseSystemId))
        End Sub

        ''' <summary>
        ''' The removal also succeeds only on status 204.
        ''' </summary>
        Private Sub RemoveCaseFromOngoingScreening(oRelation As clInterfaceRelation)
            If moClient.RemoveCaseFromOngoingScreening(oRelation.ExtID, oRelation) <> 204 Then
                Throw New MimevelException("Der Case " & oRelation.ExtID & " konnte nicht vom ongoingScreening entfernt werden.")
            End If
        End Sub

        Public Sub RequestInitialScreeningForCase(strSystemCaseId As String)
            RequestInitialScreeningForCase(GetRelationForExtId(strSystemCaseId))
        End Sub

        ''' <summary>
        ''' A new screening request is accepted only on status 201.
        ''' </summary>
        Public Sub RequestInitialScreeningForCase(oRelation As clInterfaceRelation)
            If moClient.CreateScreeningRequest(oRelation.ExtID, oRelation) <> 201 Then
                Throw New MimevelException("Der Case " & oRelation.ExtID & " konnte nicht erneut gescreent werden.")
            End If
        End Sub

        ''' <summary>
        ''' strCaseId is the address key and strCaseSystemId the stored case ID. Without a stored ID
        ''' a new case is created with full profiles. With one, the case is screened, and a stale
        ''' screening leads to a case update and a second read.
        ''' </summary>
        Public Sub CheckSinglePerson(ByRef oResult As clQueryListResult, strNachname As String, strVorname As String, strFirma As String, dGebDat As Date?, strCaseId As String, strCaseSystemId As String, Optional strZusVornamen As String = Nothing)
            If mdTools.IsEmpty(strCaseSystemId) Then
                Dim searchResult As clQueryListResult = CreateCaseWithResults(strCaseId, strNachname, strVorname, strFirma, dGebDat, , strZusVornamen)
                oResult.CaseSystemID = searchResult.CaseSystemID
                oResult.colResult.AddRange(searchResult.colResult)
            Else
                oResult.CaseSystemID = strCaseSystemId
                Try
                    oResult.colResult.AddRange(GetScreeningResult(oResult.CaseSystemID, strCaseId, Entitytype(strNachname, strVorname, strFirma), New enPROVIDER_TYPE(0) {}, ScreeningName(strNachname, strVorname, strFirma, strZusVornamen), dGebDat))
                Catch ex As WorldCheckOneNeedsUpdateException
                    UpdateCase(strCaseSystemId, strCaseId, strNachname, strVorname, strFirma, dGebDat, strZusVornamen)
                    oResult.colResult.AddRange(GetScreeningResult(oResult.CaseSystemID, strCaseId, Entitytype(strNachname, strVorname, strFirma), New enPROVIDER_TYPE(0) {}, ScreeningName(strNachname, strVorname, strFirma, strZusVornamen), dGebDat))
                End Try
            End If
        End Sub

        ''' <summary>
        ''' Companies are screened as ORGANISATION under the company name, people as INDIVIDUAL
        ''' under the name built by ScreeningName. The relation is looked up without an expected
        ''' case ID, so no mismatch check takes place.
        ''' </summary>
        Public Function CreateCase(strCaseId As String, strNachname As String, strVorname As String, strFirma As String, dGebDat As Date?, Optional strZusVornamen As String = Nothing) As String
            If Not mdTools.IsEmpty(strFirma) Then
                Return CreateScreeningRequest(GetOrSetRelation(Nothing, strCaseId), enENTITY_TYPE.ORGANISATION, New enPROVIDER_TYPE(0) {}, strFirma, dGebDat)
            Else
                Return CreateScreeningRequest(GetOrSetRelation(Nothing, strCaseId), enENTITY_TYPE.INDIVIDUAL, New enPROVIDER_TYPE(0) {}, ScreeningName(strNachname, strVorname, strFirma, strZusVornamen), dGebDat)
            End If
        End Function

        ''' <summary>
        ''' Like CreateCase but returns the hits; bOnlyDummy skips the profile request per hit.
        ''' </summary>
        Public Function CreateCaseWithResults(strCaseId As String, strNachname As String, strVorname As String, strFirma As String, dGebDat As Date?, Optional bOnlyDummy As Boolean = False, Optional strZusVornamen As String = Nothing) As clQueryListResult
            If Not mdTools.IsEmpty(strFirma) Then
                Return CreateScreeningRequestWithResults(GetOrSetRelation(Nothing, strCaseId), enENTITY_TYPE.ORGANISATION, New enPROVIDER_TYPE(0) {}, strFirma, dGebDat, bOnlyDummy)
            Else
                Return CreateScreeningRequestWithResults(GetOrSetRelation(Nothing, strCaseId), enENTITY_TYPE.INDIVIDUAL, New enPROVIDER_TYPE(0) {}, ScreeningName(strNachname, strVorname, strFirma, strZusVornamen), dGebDat, bOnlyDummy)
            End If
        End Function

        ''' <summary>
        ''' Looks up the relation, checking it against strCaseSystemId, then updates the case and
        ''' returns the relation's case system ID.
        ''' </summary>
        Public Function UpdateCase(strCaseSystemId As String, strCaseId As String, strNachname As String, strVorname As String, strFirma As String, dGebDat As Date?, Optional strZusVornamen As String = Nothing) As String
            Return UpdateCase(GetOrSetRelation(strCaseSystemId, strCaseId), strNachname, strVorname, strFirma, dGebDat, strZusVornamen)
        End Function

        Public Function UpdateCase(oRelation As clInterfaceRelation, strNachname As String, strVorname As String, strFirma As String, dGebDat As Date?, Optional strZusVornamen As String = Nothing) As String
            If Not mdTools.IsEmpty(strFirma) Then
                UpdateCase(oRelation, enENTITY_TYPE.ORGANISATION, New enPROVIDER_TYPE(0) {}, strFirma, dGebDat)
            Else
                UpdateCase(oRelation, enENTITY_TYPE.INDIVIDUAL, New enPROVIDER_TYPE(0) {}, ScreeningName(strNachname, strVorname, strFirma, strZusVornamen), dGebDat)
            End If
            Return oRelation.ExtID
        End Function

        ''' <summary>
        ''' Sends the case again (name, entity type, birth date) under the address key. An archived
        ''' case is unarchived and the update repeated. The relation's Submitted time is then set
        ''' and saved.
        ''' </summary>
        Private Sub UpdateCase(oRelation As clInterfaceRelation, entityType As enENTITY_TYPE, providerTypes As enPROVIDER_TYPE(), strName As String, dGebDat As Date?)
            Try
                moClient.UpdateCase(oRelation.ExtID, oRelation, CaseJson(oRelation.TargetID, entityType, providerTypes, strName, dGebDat))
            Catch e As APIClientException
                For Each oError In moClient.GetErrors(e)
                    If oError.error.Equals("OPERATION_NOT_SUPPORTED_ON_ARCHIVED_CASE") Then
                        Try
                            UnArchiveCase(oRelation.ExtID)
                            UpdateCase(oRelation, entityType, providerTypes, strName, dGebDat)
                        Catch ex As Exception
                            Throw
                        End Try
                    End If
                Next
            End Try
            oRelation.Submitted = Date.Now
            oRelation.Save()
        End Sub

        ''' <summary>
        ''' The single-argument overloads below look up the relation by case system ID, or use a
        ''' logging dummy relation when none exists.
        ''' </summary>
        Public Sub DeleteCase(strCaseSystemId As String)
            DeleteCase(strCaseSystemId, GetRelationForExtId(strCaseSystemId))
        End Sub

        Public Sub DeleteCase(strCaseSystemId As String, oRelation As clInterfaceRelation)
            moClient.DeleteCase(strCaseSystemId, oRelation)
        End Sub

        Public Function GetCase(strCaseSystemId As String) As String
            Return GetCase(strCaseSystemId, GetRelationForExtId(strCaseSystemId))
        End Function

        Public Function GetCase(strCaseSystemId As String, oRelation As clInterfaceRelation) As String
            Return JsonConvert.SerializeObject(moClient.GetCase(strCaseSystemId, oRelation), Formatting.Indented)
        End Function

        Public Sub ArchiveCase(strCaseSystemId As String)
            ArchiveCase(strCaseSystemId, GetRelationForExtId(strCaseSystemId))
        End Sub

        Public Sub ArchiveCase(strCaseSystemId As String, oRelation As clInterfaceRelation)
            moClient.ArchiveCase(strCaseSystemId, oRelation)
        End Sub

        Public Sub UnArchiveCase(strCaseSystemId As String)
            UnArchiveCase(strCaseSystemId, GetRelationForExtId(strCaseSystemId))
        End Sub

        Public Sub UnArchiveCase(strCaseSystemId As String, oRelation As clInterfaceRelation)
            moClient.UnArchiveCase(strCaseSystemId, oRelation)
        End Sub

        Public Function GetOngoingScreeningUpdates(dSince As Date, Optional nPage As Integer = 1, Optional nItemsPerPage As Integer = 100) As String
            Return JsonConvert.SerializeObject(GetOngoingScreeningUpdateObject(dSince, nPage, nItemsPerPage), Formatting.Indented)
        End Function

        ''' <summary>
        ''' Asks for cases updated since dSince, newest first, one page at a time; for example, page
        ''' 1 with 100 items per page.
        ''' </summary>
        Public Function GetOngoingScreeningUpdateObject(dSince As Date, Optional nPage As Integer = 1, Optional nItemsPerPage As Integer = 100) As mimevel.apiclient.worldcheckone.[case].ongoingScreening.post.Response
            Dim query As New mimevel.apiclient.worldcheckone.[case].ongoingScreening.post.Request
            query.query = "updateDate>='" & dSince.ToString("yyyy-MM-dd'T'hh:mm:ssZ") & "'"
            Dim sort As New mimevel.apiclient.worldcheckone.[case].ongoingScreening.post.Sort
            sort.columnName = "updateDate"
            sort.order = "DESCENDING"
            query.sort = New mimevel.apiclient.worldcheckone.[case].ongoingScreening.post.Sort() {sort}
            query.pagination = New mimevel.apiclient.worldcheckone.[case].ongoingScreening.post.Pagination()
            query.pagination.currentPage = nPage
            query.pagination.itemsPerPage = nItemsPerPage
            Return moClient.GetOngoingScreeningUpdates(query)
        End Function

        ''' <summary>
        ''' Derives the entity type and the screening name, then screens through the relation for
        ''' the address.
        ''' </summary>
        Public Function GetScreeningResult(strSystemCaseId As String, strCaseId As String, strLastName As String, strFirstName As String, strFirma As String, dGebDat As Date?, Optional bOnlyDummy As Boolean = False, Optional strMiddleName As String = Nothing) As List(Of clMLEntry)
            Return GetScreeningResult(strSystemCaseId, strCaseId, Entitytype(strLastName, strFirma, strFirma), New enPROVIDER_TYPE(0) {}, ScreeningName(strLastName, strFirstName, strFirma, strMiddleName), dGebDat, bOnlyDummy)
        End Function

        Public Function GetScreeningResult(strSystemCaseId As String, strCaseId As String, entityType As enENTITY_TYPE, providerTypes As enPROVIDER_TYPE(), strName As String, dGebDat As Date?, Optional bOnlyDummy As Boolean = False) As List(Of clMLEntry)
            Return GetScreeningResult(GetOrSetRelation(strSystemCaseId, strCaseId), entityType, providerTypes, strName, dGebDat, bOnlyDummy)
        End Function

        ''' <summary>
        ''' Reads the case, and if its name or birth date differs from the given data, updates it.
        ''' It then reads the case results and confirms through audit events that the latest
        ''' screening follows the latest edit. If not, it waits up to five one-second polls,
        ''' requests a rescreen and polls five more times, and finally throws
        ''' WorldCheckOneNeedsUpdateException.
        ''' </summary>
        Public Function GetScreeningResult(oRelation As clInterfaceRelation, entityType As enENTITY_TYPE, providerTypes As enPROVIDER_TYPE(), strName As String, dGebDat As Date?, Optional bOnlyDummy As Boolean = False) As List(Of clMLEntry)
            Dim oCase As JObject = JObject.Parse(GetCase(oRelation.ExtID, oRelation))
            Dim bUpdateCase As Boolean = False

            If strName <> mdTypes.MakeText(oCase.GetValue("name")) Then
                bUpdateCase = True
            End If
            ' Static, so the birth date field type is looked up in the template once per instance.
            ' "undefined" records that the template has no such field, so the lookup is not
            ' repeated.
            Static strBirthdateFieldTypeId As String = Nothing
            If entityType.Equals(enENTITY_TYPE.INDIVIDUAL) Then
                If mdTools.IsEmpty(strBirthdateFieldTypeId) Then
                    For Each oEntry In getCaseTemplate(screeningListId).secondaryFieldsByProvider.watchlist.secondaryFieldsByEntity.individual
                        If oEntry.label.Equals("DATE_OF_BIRTH") Then
                            strBirthdateFieldTypeId = oEntry.typeId
                            Exit For
                        End If
                    Next
                    If mdTools.IsEmpty(strBirthdateFieldTypeId) Then
                        strBirthdateFieldTypeId = "undefined"
                    End If
                End If
                If strBirthdateFieldTypeId <> "undefined" Then
                    Dim arrSecondaryFields As JArray = CType(oCase.GetValue("secondaryFields"), JArray)
                    ' With a birth date, only the first DATE_OF_BIRTH field is compared and a
                    ' different date forces an update. Without one, any stored birth date field
                    ' forces an update that drops it.
                    If dGebDat.HasValue Then
                        For Each oSecondaryField As JObject In arrSecondaryFields
                            If mdTypes.MakeText(oSecondaryField.GetValue("typeId")).Equals(strBirthdateFieldTypeId) Then
                                Dim dateString As Date = CType(oSecondaryField.GetValue("dateTimeValue"), Date)
                                If dGebDat.Value = dateString Then
                                    Exit For
                                Else
                                    bUpdateCase = True
                                    Exit For
                                End If
                            End If
                        Next
                    Else
                        For Each oSecondaryField As JObject In arrSecondaryFields
                            If mdTypes.MakeText(oSecondaryField.GetValue("typeId")).Equals(strBirthdateFieldTypeId) Then
                                bUpdateCase = True
                                Exit For
                            End If

                        Next
                    End If
                End If

            End If

            If bUpdateCase Then
                UpdateCase(oRelation, entityType, providerTypes, strName, dGebDat)
            End If
            Dim oResults As mimevel.apiclient.worldcheckone.[case].Result() = moClient.GetCaseResults(oRelation.ExtID, oRelation)
            ' An empty name falls back to the case's stored name, so the submitted-term filter and
            ' ScreenOkay still have a name to compare.
            If mdTools.IsEmpty(strName) Then
                strName = mdTypes.MakeText(oCase.GetValue("name"))
            End If
            ' True means the screening is current for this name.
            Dim bCheckScreenagain As Boolean = False

            If Not bCheckScreenagain Then
                bCheckScreenagain = ScreenOkay(oRelation, strName)
            End If
            Dim counter As Integer = 5
            While bCheckScreenagain = False AndAlso counter > 0
                Thread.Sleep(1000)
                bCheckScreenagain = ScreenOkay(oRelation, strName)
                counter -= 1
            End While
            If Not bCheckScreenagain Then
                moClient.CreateScreeningRequest(oRelation.ExtID, oRelation)
                counter = 5
                While bCheckScreenagain = False AndAlso counter > 0
                    Thread.Sleep(1000)
                    bCheckScreenagain = ScreenOkay(oRelation, strName)
                    counter -= 1
                End While
                If Not bCheckScreenagain Then
                    Throw New WorldCheckOneNeedsUpdateException(mdGlobals._TF("Der Screenstatus vom Case {0} ({1}) ist nicht aktuell", oRelation.TargetID, oRelation.ExtID))
                End If
            End If

            ' Only results submitted under strName and at or above the threshold are returned.
            Return GetMLEntries(oResults, strName, oRelation, False)
        End Function

        Public Function GetOngoingScreeningUpdatesJson(dSince As Date) As String
            Return GetOngoingScreeningUpdates(dSince, 1, 100)
        End Function

        ''' <summary>
        ''' Requires a screening list ID and a non-blank name. If the address key is already used as
        ''' a case ID, the existing case is updated and screened; any failure there other than a
        ''' timeout is reported as "CaseId already taken". Otherwise a case is created, its system
        ''' ID stored on a new relation or checked against the existing one, ongoing screening is
        ''' enabled, and the creation response's results are mapped.
        ''' </summary>
        Private Function CreateScreeningRequestWithResults(oRelation As clInterfaceRelation, entityType As enENTITY_TYPE, providerTypes As enPROVIDER_TYPE(), strName As String, dGebDat As Date?, Optional bOnlyDummy As Boolean = False) As clQueryListResult
            If mdTools.IsEmpty(screeningListId) Then
                Throw New MimevelException("Keine ScreeningList Id in den Webserver-Einstellungen für die WorldCheckOne-Api hinterlegt.")
            End If
            If mdTools.IsEmpty(mdTypes.MakeText(strName).Trim) Then
                Throw New MimevelException(mdGlobals._TF("Für die CaseId {0} kann kein Case bei der WorldCheckOne-API erstellt werden, da der Name leer ist.", oRelation.TargetID))
            End If
            Dim retVal As New clQueryListResult
            If Not CaseIdAvailable(oRelation.TargetID) Then
                Try
                    Dim strCaseSystemId As String = GetSystemCaseID(oRelation.TargetID)
                    UpdateCase(oRelation, entityType, providerTypes, strName, dGebDat)
                    retVal.CaseSystemID = strCaseSystemId
                    retVal.colResult.AddRange(GetScreeningResult(strCaseSystemId, oRelation.TargetID, entityType, providerTypes, strName, dGebDat, bOnlyDummy))
                    Return retVal
                Catch ex As Exception
                    If TypeOf ex Is WorldCheckOneTimeOutException Then
                        Throw
                    Else
                        Throw New MimevelException("Die CaseId " & oRelation.TargetID & " ist in der ScreeningList schon vergeben.")
                    End If
                End Try
            Else
                Dim oJResponse As mimevel.apiclient.worldcheckone.[case].post.Response = moClient.CreateCase(oRelation, CaseJson(oRelation.TargetID, entityType, providerTypes, strName, dGebDat))
                Dim strCaseSystemId As String = GetSystemCaseID(oRelation.TargetID)
                If mdTools.IsEmpty(oRelation.ExtID) Then
                    oRelation.ExtID = strCaseSystemId
                    oRelation.Submitted = Date.Now
                    oRelation.SubmittedId = oRelation.TargetID
                    oRelation.Save()
                Else
                    If Not strCaseSystemId.Equals(oRelation.ExtID) Then
                        Throw New MimevelException(mdGlobals._T("Wrong Systemcaseid in relation"))
                    End If
                End If
                Dim arrResults As mimevel.apiclient.worldcheckone.[case].Result() = oJResponse.results
                EnableOngoinScreeningForCase(oRelation)
                retVal.CaseSystemID = strCaseSystemId
                retVal.colResult.AddRange(GetMLEntries(arrResults, strName, oRelation, bOnlyDummy))
                Return retVal
            End If
        End Function

        ''' <summary>
        ''' Builds the case payload: group, entity type, provider types, address key as caseId, and
        ''' name. For individuals with a birth date it adds the template's DATE_OF_BIRTH field as
        ''' yyyy-MM-dd, for example 1980-03-05. No custom fields are sent.
        ''' </summary>
        Private Function CaseJson(strCaseId As String, entityType As enENTITY_TYPE, providerTypes As enPROVIDER_TYPE(), strName As String, dGebDat As Date?) As mimevel.apiclient.worldcheckone.[case].put.Request
            Dim oPut As New mimevel.apiclient.worldcheckone.[case].put.Request
            oPut.groupId = screeningListId
            oPut.entityType = entityType.ToString
            oPut.providerTypes = providerTypes.Select(Function(oType) oType.ToString()).ToArray
            oPut.caseId = strCaseId
            oPut.name = strName
            Dim arrSecondaryFields As New List(Of mimevel.apiclient.worldcheckone.[case].post.SecondaryField)
            Dim arrCustomFields As New List(Of mimevel.apiclient.worldcheckone.[case].post.CustomField)
            If entityType.Equals(enENTITY_TYPE.INDIVIDUAL) AndAlso dGebDat.HasValue Then
                For Each oEntry In getCaseTemplate(screeningListId).secondaryFieldsByProvider.watchlist.secondaryFieldsByEntity.individual
                    If oEntry.label.Equals("DATE_OF_BIRTH") Then
                        Dim oField As New mimevel.apiclient.worldcheckone.[case].post.SecondaryField
                        oField.typeId = oEntry.typeId
                        oField.dateTimeValue = dGebDat.Value.ToString("yyyy-MM-dd")
                        arrSecondaryFields.Add(oField)
                    End If
                Next
            End If
            oPut.secondaryFields = arrSecondaryFields.ToArray
            oPut.customFields = arrCustomFields.ToArray
            Return oPut
        End Function

        ''' <summary>
        ''' A company name wins. Otherwise first, middle and last names are joined with spaces,
        ''' skipping empty first or middle names: first "A", middle "B", last "C" gives "A B C", and
        ''' with no first name "B C".
        ''' </summary>
        Private Function ScreeningName(strNachname As String, strVorname As String, strFirma As String, strMiddleName As String) As String
            If Not mdTools.IsEmpty(strFirma) Then
                Return strFirma
            Else
                If mdTools.IsEmpty(strVorname) Then
                    Return If(mdTools.IsEmpty(strMiddleName), "", strMiddleName & " ") & strNachname
                Else
                    Return strVorname & " " & If(mdTools.IsEmpty(strMiddleName), "", strMiddleName & " ") & strNachname
                End If

            End If
        End Function

        ''' <summary>
        ''' Any company name makes the entity an ORGANISATION; the name arguments do not affect the
        ''' result.
        ''' </summary>
        Private Function Entitytype(strNachname As String, strvorname As String, strFirma As String) As enENTITY_TYPE
            If Not mdTools.IsEmpty(strFirma) Then
                Return enENTITY_TYPE.ORGANISATION
            Else
                Return enENTITY_TYPE.INDIVIDUAL
            End If
        End Function

        ''' <summary>
        ''' Skips results whose submitted term differs from strSubmittedTerm (when it is given) and
        ''' results below the threshold. For example, with MEDIUM configured, WEAK is dropped and
        ''' STRONG kept. The first category decides PEP or sanction type, and bOnlyDummy decides
        ''' whether the profile is fetched.
        ''' </summary>
        Private Function GetMLEntries(arrResults As mimevel.apiclient.worldcheckone.[case].Result(), strSubmittedTerm As String, oRelation As clInterfaceRelation, Optional bOnlyDummy As Boolean = False) As List(Of clMLEntry)
            Dim arrRet As New List(Of clMLEntry)
            For Each oResult As mimevel.apiclient.worldcheckone.[case].Result In arrResults
                Dim nMatchStrength As enMATCH_STRENGTH = GetMatchStrength(oResult.matchStrength)
                Dim strSubmittedResultTerm As String = mdTypes.MakeText(oResult.submittedTerm)
                If Not mdTools.IsEmpty(strSubmittedTerm) AndAlso Not strSubmittedTerm.Equals(strSubmittedResultTerm) Then
                    Continue For
                End If
                If nMatchStrength >= matchStrength Then
                    Dim oMLEntry As New clMLEntry
                    oMLEntry.Key = oResult.referenceId
                    If mdTypes.MakeText(oResult.categories.First).Equals("PEP") Then
                        oMLEntry.Type = enMLType.enWorldCheckOne
                    Else
                        oMLEntry.Type = enMLType.enSanctionWorldCheckOne
                    End If
                    If bOnlyDummy Then
                        arrRet.Add(oMLEntry)
                    Else
                        arrRet.Add(GetWorldCheckProfile(oMLEntry))
                    End If
                End If
            Next

            Return arrRet
        End Function

        ''' <summary>
        ''' Fills the entry from the reference profile with the same rules as the entityId branch of
        ''' ParseEntryJson. If the profile call throws an APIClientException, the error is logged
        ''' and the entry keeps its reference ID and type, with a note in Position.
        ''' </summary>
        Private Function GetWorldCheckProfile(ByRef oMLEntry As clMLEntry) As clMLEntry
            Try
                Dim oProfile As mimevel.apiclient.worldcheckone.reference.profile.[get].Response = moClient.GetProfile(oMLEntry.Key)
                oMLEntry.EntryJson = JsonConvert.SerializeObject(oProfile, Formatting.Indented)
                ' From here on the key is the profile's entityId instead of the result's
                ' referenceId.
                oMLEntry.Key = oProfile.entityId
                oMLEntry.EntryType = oProfile.category
                oMLEntry.RegDate = oProfile.creationDate
                oMLEntry.PDFLink = oProfile.weblinks.First.uri

                For Each oDetail As mimevel.apiclient.worldcheckone.reference.profile.[get].Detail In oProfile.details
                    If oDetail.detailType.Equals("REPORTS") Then
                        oMLEntry.Program = oDetail.text
                    ElseIf oDetail.detailType.Equals("BIOGRAPHY") Then
                        oMLEntry.Position = oDetail.text
                    End If
                Next
                For Each oCountryLink As mimevel.apiclient.worldcheckone.reference.profile.[get].CountryLink In oProfile.countryLinks
                    If oCountryLink.type.Equals("LOCATION") Then
                        oMLEntry.Country = oCountryLink.country.name
                    End If
                Next

                For Each oName As mimevel.apiclient.worldcheckone.reference.profile.[get].Name In oProfile.names
                    If oName.type.Equals("PRIMARY") Then
                        oMLEntry.Lastname = oName.lastName
                        oMLEntry.Firstname = oName.givenName
                        oMLEntry.Wholename = oName.fullName
                        oMLEntry.Title = oName.prefix
                        If oName.languageCode IsNot Nothing AndAlso mdTools.IsEmpty(oMLEntry.Language) Then
                            oMLEntry.Language = oName.languageCode.name
                        End If
                    End If
                    If mdTools.IsEmpty(oMLEntry.Wholename) Then
                        oMLEntry.Wholename = oName.fullName
                    End If
                    If oName.languageCode IsNot Nothing AndAlso mdTools.IsEmpty(oMLEntry.Language) Then
                        oMLEntry.Language = oName.languageCode.name
                    End If
                Next
                oMLEntry.Gender = oProfile.gender

                ' Only the first address is taken.
                If oProfile.addresses IsNot Nothing Then
                    oMLEntry.Street = oProfile.addresses.First.street
                    oMLEntry.Zip = oProfile.addresses.First.postCode
                    oMLEntry.City = oProfile.addresses.First.city
                End If

                If oProfile.events IsNot Nothing Then
                    For Each oEventEntry As mimevel.apiclient.worldcheckone.reference.profile.[get].Event In oProfile.events
                        If oEventEntry.type.Equals("BIRTH") Then
                            If mdTools.IsNotEmpty(oEventEntry.fullDate) Then
                                oMLEntry.BirthDate = oEventEntry.fullDate
                            End If
                            If oEventEntry.address IsNot Nothing Then
                                If mdTools.IsNotEmpty(oEventEntry.address.city) Then
                                    oMLEntry.BirthPlace = oEventEntry.address.city
                                ElseIf mdTools.IsNotEmpty(oEventEntry.address.region) Then
                                    oMLEntry.BirthPlace = oEventEntry.address.region
                                End If

                            End If
                        End If

                    Next
                End If

                If oProfile.weblinks IsNot Nothing Then
                    For Each oWebLink As mimevel.apiclient.worldcheckone.reference.profile.[get].WebLink In oProfile.weblinks
                        Try
                            If mdTools.IsNotEmpty(oWebLink.uri) Then
                                oMLEntry.Links.Add(oWebLink.uri)
                            End If
                        Catch ex As Exception
                            mdLogger.LogException("Error Getting WorldCheckOne uri of Json:" & Newtonsoft.Json.JsonConvert.SerializeObject(oWebLink, Newtonsoft.Json.Formatting.Indented), ex)
                        End Try
                    Next
                End If


                If oMLEntry.EntryType.ContainsCI("ORGANISATION") Then
                    oMLEntry.Company = oMLEntry.Wholename
                End If
                If oProfile.sources IsNot Nothing AndAlso oProfile.sources.Length > 0 Then
                    Dim sName As String = oProfile.sources.First.type.name
                    If sName.Equals("PEP") Then
                        oMLEntry.Type = enMLType.enWorldCheckOne
                    Else
                        oMLEntry.Type = enMLType.enSanctionWorldCheckOne
                    End If
                End If

            Catch ex As APIClientException
                mdLogger.LogError("WorldCheckOneAPI:GetProfile", String.Format("Profile for Entry {0} is empty", oMLEntry.Key))
                oMLEntry.Position = "Details können nicht abgerufen werden"
            End Try
            Return oMLEntry
        End Function

        ''' <summary>
        ''' Reads all audit events since 2000-01-01 and finds the latest SCREENED_CASE date and the
        ''' latest EDITED_CASE or NEW_CASE date with its case name. It is true only when that name
        ''' equals strNameToCheck and the screening is later. For example, edited at 10:00 as "A"
        ''' and screened at 10:01 gives true for "A" and false for "B".
        ''' </summary>
        Private Function ScreenOkay(oRelation As clInterfaceRelation, strNameToCheck As String) As Boolean
            Dim startDate = New DateTime(2000, 1, 1)

            Dim answer As mimevel.apiclient.worldcheckone.[case].auditEvent.post.Response = moClient.QueryAuditEvents(oRelation.ExtID, oRelation, startDate)
            Dim dScreen As DateTime = DateTime.MinValue
            Dim dEdit As DateTime = DateTime.MinValue
            Dim strNameCase As String = ""
            If answer.results IsNot Nothing Then
                For Each oResult As mimevel.apiclient.worldcheckone.[case].auditEvent.post.Result In answer.results
                    If oResult.actionType.Equals("SCREENED_CASE") Then
                        Dim dUpdate As Date = oResult.eventDate
                        If dUpdate > dScreen Then
                            dScreen = dUpdate
                        End If
                    ElseIf oResult.actionType.Equals("EDITED_CASE") Then
                        Dim dUpdate As Date = oResult.eventDate

                        If (dUpdate > dEdit) Then
                            dEdit = dUpdate
                            strNameCase = oResult.details.caseName
                        End If
                    ElseIf oResult.actionType.Equals("NEW_CASE") Then
                        Dim dUpdate As Date = oResult.eventDate

                        If dUpdate > dEdit Then
                            dEdit = dUpdate
                            strNameCase = oResult.details.caseName
                        End If
                    End If
                Next
            End If
            If Not strNameToCheck = strNameCase Then
                Return False
            Else
                Return dScreen > dEdit
            End If
        End Function

        ''' <summary>
        ''' Finds the relation for a case system ID. When none exists, a dummy relation from the
        ''' interface log (created once and kept in a Static) carries the ID, so client calls can
        ''' still log against it.
        ''' </summary>
        Private Function GetRelationForExtId(strCaseSystemId As String) As clInterfaceRelation
            Static oInterfacelog As clInterfaceLog
            If oInterfacelog Is Nothing Then
                oInterfacelog = New clInterfaceLog(mdGlobals.SessionInfo.DataBlock)
            End If

            Dim oRelation As clInterfaceRelation = clInterfaceRelation.GetRelationForExtId(SessionInfo.DataBlock, strCaseSystemId, moClient, "B0")
            If oRelation Is Nothing Then
                oRelation = CType(oInterfacelog.GetDummyRelationForLogging(Of mimevel.interfaces.IInterfaceRelation)(moClient), clInterfaceRelation)
                oRelation.ExtID = strCaseSystemId
            End If
            Return oRelation
        End Function

        ''' <summary>
        ''' Gets the relation for the address key, creating it with strCaseSystemId when missing. If
        ''' a system ID is given and the relation holds a different one, an exception stops the call
        ''' before any case is touched.
        ''' </summary>
        Private Function GetOrSetRelation(strCaseSystemId As String, strCaseID As String) As clInterfaceRelation
            Dim oRelation As clInterfaceRelation = clInterfaceRelation.GetRelation(SessionInfo.DataBlock, New clRowIdentifier(strCaseID, AD.Table), moClient)
            If oRelation Is Nothing Then
                oRelation = clInterfaceRelation.SetRelation(SessionInfo.DataBlock, New clRowIdentifier(strCaseID, AD.Table), moClient, strCaseSystemId)
            End If
            If mdTools.IsNotEmpty(strCaseSystemId) AndAlso Not oRelation.ExtID.Equals(strCaseSystemId) Then
                Throw New MimevelException(mdGlobals._TF("CaseSystem ID {0} in IR Data does not match with methodarg ExtID", oRelation.ExtID, strCaseSystemId))
            End If
            Return oRelation
        End Function

    End Class

End Class
