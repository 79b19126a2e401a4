' Maps a row of the tickets table onto typed properties, each bound to a field ID through
' FieldIDs, with the ticket number kept in the base key. Shared helpers create, update and
' re-import tickets by combining a local save (Save or a bulk save) with calls to the remote
' service through mdEService, so a local row and its remote ticket carry the same number. The
' marker helpers find and strip the ixbeRen tag text in descriptions. The two enums give the
' numeric codes stored for priority and status.
Imports System.Text.RegularExpressions
Imports System.Xml.Serialization
Imports eAgentur.Net.Tools

''' <summary>
''' Represents ticket entity in table "Tickets"
''' </summary>
<mdColumnStyle.OptInAttribute>
<TableID("9T")>
Public Class clTicket
    Inherits clRowObjectsBase

    ''' <summary>
    ''' This character is part of the marker used for ixbeRen-Tickets
    ''' </summary>
    Public Const XPRO_TICKET_MARKER As String = "*"
    ''' <summary>
    ''' "Tag" used to mark ixbeRen-Tickets
    ''' </summary>
    Public Const XPRO_TICKET_TAG As String = "ixbeRen-Ticket"
    ''' <summary>
    ''' Note displayed next to XPRO_TICKET_MARKER
    ''' </summary>
    Public Const XPRO_TICKET_HINT As String = "Diese Zeile bitte nicht entfernen!"

    ''' <summary>
    ''' The number lives in the base class's Key as text: the setter stores value.ToString() and the
    ''' getter converts back with MakeInt, so 4711 is kept as "4711".
    ''' </summary>
    <mdColumnStyle.ColumnStyleAttribute("Nr", "", 45, "")>
    Public Property TicketNr As Integer
        Get
            Return MakeInt(MyBase.Key)
        End Get
        Set(value As Integer)
            MyBase.Key = value.ToString()
        End Set
    End Property

    ''' <summary>
    ''' Field 9T800 is the column that the duplicate lookups in CreateSupportTicket and
    ''' CreateNewTicket filter on, so both compare against the exact subject text.
    ''' </summary>
    <FieldIDs(New String() {"9T800"})>
    <mdColumnStyle.ColumnStyleAttribute("Betreff", "", 500, "")>
    Public Property Subject As String

    ''' <summary>
    ''' Stored as the enStatus integer; CreateNewTicket filters 9T804 with CInt(enFixed), and
    ''' ImportTicketUpdates leaves out enFixed and enInvalid tickets when asking the service for
    ''' updates.
    ''' </summary>
    <FieldIDs(New String() {"9T804"})>
    <mdColumnStyle.ColumnStyleAttribute("Status", "", 80, "")>
    Public Property Status As enStatus

    <FieldIDs(New String() {"9T803"})>
    <mdColumnStyle.ColumnStyleAttribute("Priorität", "", 80, "")>
    Public Property Priority As enPriority

    <FieldIDs(New String() {"9T802"})>
    <mdColumnStyle.ColumnStyleAttribute("Typ", "", 80, "")>
    Public Property Typ As String

    ''' <summary>
    ''' CreateSupportTicket sets this to Date.Now, and its similar-ticket lookup compares 9T903 with
    ''' a cutoff that is also computed from Date.Now.
    ''' </summary>
    <FieldIDs(New String() {"9T903"})>
    <mdColumnStyle.ColumnStyleAttribute("Erfasst am", "", 100, "")>
    Public Property Created As Date

    <FieldIDs(New String() {"9T904"})>
    <mdColumnStyle.ColumnStyleAttribute("Erfasst von", "", 200, "")>
    Public Property CreatedBy As String

    <FieldIDs(New String() {"9T815"})>
    <mdColumnStyle.ColumnStyleAttribute("Gewünschte Fertigstellung", "", 80, "")>
    Public Property RequestedCompletion As Date?

    <FieldIDs(New String() {"9T805"})>
    Public Property Assigned As String

    <FieldIDs(New String() {"9T801"})>
    Public Property Description As String

    <FieldIDs(New String() {"9T806"})>
    Public Property StableInVersion As String

    <FieldIDs(New String() {"9T807"})>
    Public Property FixedInVersion As String

    <FieldIDs(New String() {"9T809"})>
    Public Property ReleaseNotes As String

    ''' <summary>
    ''' Holds a key of the TicketKategorie lookup list; CreateSupportTicket rejects unknown keys but
    ''' lets Nothing or an empty string through.
    ''' </summary>
    <FieldIDs(New String() {"9T810"})>
    <mdColumnStyle.ColumnStyleAttribute("Category", "", 80, "")>
    Public Property Category As String

    <FieldIDs(New String() {"9T811"})>
    <mdColumnStyle.ColumnStyleAttribute("Abrechnungsbetrag", "", 40, "")>
    Public Property BillingSum As Decimal

    <FieldIDs(New String() {"9T812"})>
    <mdColumnStyle.ColumnStyleAttribute("Stundensatz", "", 40, "")>
    Public Property HourlyRate As Decimal

    <FieldIDs(New String() {"9T813"})>
    <mdColumnStyle.ColumnStyleAttribute("Freigegeben durch", "", 80, "")>
    Public Property ApprovedBy As String

    <FieldIDs(New String() {"9T814"})>
    <mdColumnStyle.ColumnStyleAttribute("Freigabe am", "", 80, "")>
    Public Property ApprovedAt As Date

    Public Sub New()
    End Sub

    Public Sub New(oDataBlock As clDataBlock)
        MyBase.New(oDataBlock)
    End Sub

    Public Sub New(oDataBlock As clDataBlock, rd As clRowData)
        MyBase.New(oDataBlock, rd)
    End Sub

    ''' <summary>
    ''' Returns every marker match found in strDesc; strDesc must not be Nothing, because
    ''' Regex.Matches throws on a null input.
    ''' </summary>
    Public Shared Function MatchXProMarker(strDesc As String) As MatchCollection
        ' Escaping the asterisk yields the pattern \*ixbeRen-Ticket.*\*, so a match runs from the
        ' first "*ixbeRen-Ticket" to the last asterisk on the same line, since the greedy .* does
        ' not cross a line break.
        Static strRegex As String = XPRO_TICKET_MARKER.Replace(XPRO_TICKET_MARKER, $"\{XPRO_TICKET_MARKER}") & XPRO_TICKET_TAG & ".*" & XPRO_TICKET_MARKER.Replace(XPRO_TICKET_MARKER, $"\{XPRO_TICKET_MARKER}")
        ' Static locals are initialised on the first call only, so the same Regex instance is
        ' reused by every later call.
        Static res As New Regex(strRegex)

        Return res.Matches(strDesc)

    End Function

    ''' <summary>
    ''' Returns given string unchanged
    ''' </summary>
    ''' <param name="strDesc"></param>
    ''' <returns></returns>
    Public Shared Function AddXProMarker(strDesc As String) As String

        Return strDesc

    End Function

    ''' <summary>
    ''' Returns given string with ixbeRen ticket marker removed if present
    ''' </summary>
    ''' <param name="strDesc"></param>
    ''' <returns></returns>
    Public Shared Function StripXProMarker(strDesc As String) As String
        ' Only the first match is used, but Replace then removes every occurrence of that exact
        ' text; with no match the string is only trimmed. Example: "Fix login *ixbeRen-Ticket
        ' Diese Zeile bitte nicht entfernen!*" becomes "Fix login".
        Dim mc As MatchCollection = MatchXProMarker(strDesc)
        If mc.Count > 0 Then
            Return strDesc.Replace(mc(0).ToString(), "").Trim()
        Else
            Return strDesc.Trim()

        End If
    End Function

    ''' <summary>
    ''' Creates a new support ticket and returns its ticket number
    ''' </summary>
    ''' <param name="oDataBlock">Active DataBlock</param>
    ''' <param name="strBetreff">Subject</param>
    ''' <param name="strBeschreibung">Description</param>
    ''' <param name="oTimeToCheckASimilarTicketExists">Timespan calculated from now to determine a timestamp to check if a ticket already exists wirh the same "Betreff" at the most recent time stamp</param>
    ''' <returns>New Ticket's Key (Ticket number)</returns>
    Public Shared Function CreateSupportTicket(ByVal oDataBlock As clDataBlock,
                                               ByVal strBetreff As String,
                                               ByVal strBeschreibung As String,
                                               Optional oTimeToCheckASimilarTicketExists As TimeSpan? = Nothing,
                                               Optional strCategory As String = Nothing) As Integer

        Const DEFAULT_TYP As String = "S"

        ' A blank subject or description returns -1 before any ticket is built or any category is
        ' checked, so callers must treat a non-positive result as no ticket.
        If String.IsNullOrWhiteSpace(strBetreff) OrElse String.IsNullOrWhiteSpace(strBeschreibung) Then
            Return -1
        End If

        ' Ticket anlegen
        Dim oTicket As New clTicket(oDataBlock)
        oTicket.Subject = strBetreff
        oTicket.Description = strBeschreibung
        oTicket.Priority = enPriority.enNormal

        ' A non-empty category must exist as a key of the TicketKategorie list, and if that list
        ' is missing, every category fails with a MimevelException.
        If Not String.IsNullOrEmpty(strCategory) AndAlso (mdGlobals.LookupList.GetList("TicketKategorie") Is Nothing OrElse mdGlobals.LookupList.GetList("TicketKategorie").Find(Function(oEntry) oEntry.Key.Equals(strCategory)) Is Nothing) Then
            Throw New mimevel.common.Exceptions.MimevelException($"Die Ticketkategorie ""{strCategory}"" existiert nicht.")
        End If

        oTicket.Category = strCategory

        oTicket.Typ = DEFAULT_TYP
        oTicket.Created = Date.Now
        oTicket.CreatedBy = mdGlobals.User.EMail

        Dim iTicketNr As Integer = 0

        'Determine if a similar ticket already exists; if so return its ticket number.
        If oTimeToCheckASimilarTicketExists.HasValue AndAlso oTimeToCheckASimilarTicketExists.HasValue Then
            ' The duplicate check runs only for a positive span; Nothing, zero or negative spans
            ' go straight to creation.
            If oTimeToCheckASimilarTicketExists.Value.TotalSeconds > 0 Then
                Dim dteTimestamp As Date = Date.Now
                ' Example: a 10-minute span at 14:30 gives a cutoff of 14:20, and the query then
                ' looks for a ticket with the same subject created at or after 14:20.
                dteTimestamp = dteTimestamp.AddSeconds(-oTimeToCheckASimilarTicketExists.Value.TotalSeconds)
                Dim oQuery As New clSQLQueryNew(enSqlFlags.None)
                oQuery.Fields.Add("9T000")
                oQuery.From.Table = xtbl.TS.Table
                oQuery.Where.AddSimplePart("9T800", strBetreff)
                oQuery.Where.AddSimplePart("9T903", dteTimestamp, enClause_Operator.Clause_EqualorGreater)
                ' One row is enough, and any result above zero is returned as the existing ticket
                ' number instead of creating a new one.
                oQuery.MaxRecords = 1

                iTicketNr = oDataBlock.GetDataEngine.GetIntFromQuery(oQuery.GetSQL())
                If iTicketNr > 0 Then
                    Return iTicketNr
                End If
            End If
        End If

        ' The number comes from the remote service. The local row is saved under it only when it
        ' is positive, and any other value is passed back unchanged.
        iTicketNr = mdEService.AddTicket(oTicket)
        If iTicketNr > 0 Then
            oTicket.TicketNr = iTicketNr
            oTicket.Save()
        End If

        Return iTicketNr

    End Function

    ''' <summary>
    ''' Applies field updates to a clone of the ticket's row and saves only when something changed,
    ''' then sends both the old ticket and the updated one to the remote service.
    ''' </summary>
    Public Shared Sub UpdateTicket(ByVal oDataBlock As clDataBlock, ByVal oTicket As clTicket, oUpdates As IEnumerable(Of clRowData.clFieldData))
        Dim rd As clRowData = oTicket.Row.Clone()

        For Each oFld In oUpdates
            ' Only fields whose ID starts with the row's table ID are applied, such as "9T805" for
            ' a "9T" row; data for other tables gathered from a form is ignored.
            If oFld.FieldID.StartsWith(rd.TableID) Then
                rd.SetFieldData(oFld)
            End If
        Next

        Dim oUpdatedTicket As New clTicket(oDataBlock, rd)
        ' Fields.Count acts as a Boolean here, so any non-zero number of differing fields counts
        ' as a change; with no difference, neither the local save nor the remote update runs.
        If (oTicket.Row.Diff(rd)).Fields.Count Then
            oUpdatedTicket.Save()
            mdEService.UpdateTicket(oTicket, oUpdatedTicket)
        End If
    End Sub


    ''' <summary>
    ''' Re-reads every local ticket, fetches the remote state only for tickets whose status is
    ''' neither enFixed nor enInvalid, and writes the matching remote versions back in a single bulk
    ''' save.
    ''' </summary>
    Public Shared Sub ImportTicketUpdates(ByVal oDataBlock As clDataBlock)
        Dim oQuery As New clSQLQueryNew(xtbl.TS.Table)
        ' Load all tickets
        Dim colTickets As List(Of clTicket) = oQuery.GetRows(Of clTicket)(oDataBlock, Function(db, rd) New clTicket(db, rd))
        ' Fetch all tickets that are not completed
        Dim oRemoteList As List(Of clTicket) = mdEService.GetTicketList(oDataBlock, colTickets.Where(Function(x) Not x.Status.IsAnyOf(clTicket.enStatus.enFixed, clTicket.enStatus.enInvalid)).Select(Function(x) x.TicketNr))
        ' Do batch save
        Dim oLocalList As New clRowObjectsBulk
        For Each oTicket As clTicket In colTickets.ToList()
            ' Find the matching remote ticket, save to local list for save
            Dim oRemote As clTicket = oRemoteList.Find(Function(x) x.TicketNr = oTicket.TicketNr)
            If Not oRemote Is Nothing Then
                ' A local ticket with no remote entry of the same number is left as it is; a
                ' matching remote ticket is queued in oLocalList instead of being saved on its
                ' own.
                oRemote.SaveBulk(oLocalList)
            End If
        Next
        ' All queued rows are written by this one Save after the loop.
        oLocalList.Save(oDataBlock)
    End Sub

    ''' <summary>
    ''' Lower numbers mean higher priority, from 1 (sehr hoch) to 5 (sehr niedrig);
    ''' CreateSupportTicket uses enNormal, which is 3.
    ''' </summary>
    Public Enum enPriority As Integer
        <System.ComponentModel.Description("sehr hoch")>
        enHighest = 1
        <System.ComponentModel.Description("hoch")>
        enHigh = 2
        <System.ComponentModel.Description("normal")>
        enNormal = 3
        <System.ComponentModel.Description("niedrig")>
        enLow = 4
        <System.ComponentModel.Description("sehr niedrig")>
        enLowest = 5
    End Enum

    ''' <summary>
    ''' The stored values do not follow the declaration order (enInquiry is 11 while enFixed is 3),
    ''' so sorting by value gives a different order than the list below.
    ''' </summary>
    Public Enum enStatus As Integer
        <System.ComponentModel.Description("neu")>
        enNew = 0
        <System.ComponentModel.Description("angenommen")>
        enAssigned = 10
        <System.ComponentModel.Description("geplant")>
        ePlanned = 14
        <System.ComponentModel.Description("bearbeitung")>
        eWork = 1
        <System.ComponentModel.Description("bearbeiten")>
        enInProcess = 12
        <System.ComponentModel.Description("tests")>
        enTest = 19
        <System.ComponentModel.Description("rückfrage")>
        enInquiry = 11
        <System.ComponentModel.Description("erledigt")>
        enFixed = 3
        <System.ComponentModel.Description("prüfen")>
        enReview = 2
        <System.ComponentModel.Description("abgewiesen")>
        enInvalid = 30
    End Enum
End Class
