' Builds XML query documents for KiStAM lookups, exports the same queued queries as CSV files, and
' parses the XML answer files that come back. Each query is validated and turned into a
' verf:Anfrage element by one of the Add methods, then kept in a shared list. From that list,
' CreateVerfahren wraps all queries in one KISTA_KM element inside the base class envelope, and
' CreateKiStamCSVs writes them out as CSV. ParseElma5XmlResponseDocuments and
' ParseElma5KistamXmlResult go the other way: they read answer files into clKiStAMResponseDocument
' objects, with one clKiStAMResult per answer record.
Imports System.ComponentModel
Imports System.Globalization
Imports System.Text
Imports mimevel.common
Imports <xmlns:elan="http://www.itzbund.de/elan/elemente">
Namespace Global.eAgentur.Meldewesen

Public Class clElmaKiStAM
    Inherits clElmaKiStAMEnvelope

    ''' <summary>
    ''' Holds one parsed answer record. ErrorCode stays 0 unless the answer carries a ReturnCode.
    ''' Kirchensteuersatz is 0 for a NullKiStAM answer and null when no rate was read.
    ''' GrundFuerFehlendenSteuersatz holds either the text for the return code or the message of an
    ''' error that covers the whole file.
    ''' </summary>
    Public Class clKiStAMResult
        Public SubRequestId As String
        Public OrdBegriff As String
        Public ErrorCode As Integer
        Public GrundFuerFehlendenSteuersatz As String
        Public IdNr As String
        Friend Geburtsdatum As String
        Public Kirchensteuersatz As Decimal?
        Public IdDerSteuererhebendenOrganisation As String
    End Class

    ''' <summary>
    ''' Used in both directions. For incoming answers it carries the file name and raw XML, and
    ''' ParseError is set when a file is skipped. For outgoing CSV exports it carries the generated
    ''' name and contents.
    ''' </summary>
    Public Class clContentsWithName
        Public FileName As String
        Public FilePath As String
        Public Contents As String
        Public ParseError As String
    End Class


    ''' <summary>
    ''' The numeric value becomes the digit in the xsi:type of the query, so KiStAm produces
    ''' "verf:AnfrageArt2". Only IdNr queries get the Rechtsgrund attribute, and only IdNr queries
    ''' get no Regel or Anlass child.
    ''' </summary>
    Public Enum enAbfrageart
        IdNr = 1
        KiStAm = 2
        IdNrMitKiStAm = 3
    End Enum

    ''' <summary>
    ''' The values are bit flags, so IdNrUndKirchensteuer (3) is IdNr (1) or Kirchensteuer (2). The
    ''' parser tests the answer type number bit by bit in the same way.
    ''' </summary>
    <Flags>
    Public Enum enAntwortArt
        IdNr = 1
        Kirchensteuer = 2
        IdNrUndKirchensteuer = 3
    End Enum

    Public Enum enGrund
        Kapitalaertraege = 1
        BegruendungGeschaeftsbeziehung = 2
        Kundenwunsch = 3
    End Enum

    ''' <summary>
    ''' The parser does not read these descriptions. It keeps its own text table keyed by the
    ''' two-digit return code string, and that table also covers codes 08 and 20, which have no
    ''' member here.
    ''' </summary>
    Public Enum enKiStAMReturnCode
        <Description("Kein Fehler")> NoError = 0
        <Description("Keine IdNr. ermittelt; Anfrage beim Leistungsempfänger erforderlich")> NoIdNumberFoundAskCustomer = 1
        <Description("IdNr. ist nicht im Bestand (Es wird empfohlen, erneut eine Anfrage mit Anfrageart 1 (unter Angabe der Personendaten) zu stellen oder die Person nach ihrer IdNr zu befragen.")>
        IdNumberDoesNotExist = 2
        <Description("IdNr. wurde stillgelegt (In Einzelfällen kann es vorkommen, dass einer Person mehr als eine IdNr zugeordnet worden ist. In diesen Fällen erfolgt eine Stilllegung der zu Unrecht vergebenen IdNr. Es wird in diesem Fall empfohlen, erneut eine Anfrage mit Anfrageart 1 (unter Angabe der Personendaten) zu stellen.)")>
        IdNumberSuspended = 3
        <Description("Die Berechtigung zum Abruf wurde nicht bestätigt (Die Identität der abgefragten Person wurde nicht bestätigt Es wird empfohlen, die IdNr und die Personendaten zu überprüfen und ggf. erneut eine Anfrage mit Anfrageart 1 (unter Angabe der Personendaten) zu stellen")>
        IdentificationError = 4
        <Description("Regelanfrage ist zu diesem Zeitpunkt nicht zulässig (Regelanfrage ist zu diesem Zeitpunkt nicht zulässig. Die Regelanfrage darf nur zwischen dem 01.09 und 31.10 des laufenden Jahres gestellt werden.")>
        RequestNotAllowedNow = 5
        <Description("Die Bearbeitung der Anfrage verzögert sich. Nicht nochmal anfragen, Antwort kommt später")>
        RequestPending = 6
        <Description("Anfragedatum ist nicht zulässig (Das Anfragedatum wird gegen das Eingangsdatum der Anfrage geprüft. Bei der Anlassanfrage muss das Anfragedatum in der Vergangenheit liegen. Zusätzlich darf dieses Datum maximal vier Wochen vor dem Eingangsdatum liegen. Bei einer Regelanfrage muss das Datum der 31.8. des laufenden Jahres sein. Im Fehlerfall muss die Anfrage dann mit entsprechend korrigiertem Anfragedatum erneut gestellt werden.")>
        InvalidRequestDate = 7
        <Description("Keine im Produktivsystem zulässige IdNr")> InvalidReturnCode = 99
    End Enum

    Protected Shared ElmaNamespace As XNamespace = "http://www.itzbund.de/elan"
    Protected Shared xmlns_elan = "http://www.itzbund.de/elan"
    Protected Shared StdNamespace As XNamespace = "http://www.itzbund.de/kista/std/02.00"
    Protected Shared xmlns_verf As XNamespace = "http://www.itzbund.de/kista/km/02.00"
    Protected Shared XsiNamespace As XNamespace = "http://www.w3.org/2001/XMLSchema-instance"

    ''' <summary>
    ''' Both properties default to Nothing, and nothing in this class reads them.
    ''' </summary>
    Public Property DienstleisterZulassungsnummer As String = Nothing
    Public Property DienstleisterZulassungsname As String = Nothing

    ''' <summary>
    ''' All arguments are passed straight to the base class. The query-side fields used below, such
    ''' as mstrKiStAvDL_Zulassungsnummer and mstrRequestingCompany_KiStaZulassungsnummer, are
    ''' reached from there.
    ''' </summary>
    Public Sub New(strELMADL_AccountID As String, strELMADL_BZStNr As String, strKiStAvDL_Zulassungsnummer As String, strKiStAvDL_Zulassungsname As String, ELMADL_PemFile() As Byte, ELMADL_PemFilePassword As String, bUseElsterLogin As Boolean, strRequestingCompany_KiStaZulassungsnummer As String, strRequestingCompany_KiStaZulassungsname As String, strDateiID As String, bUseTestSystem As Boolean, oSocks5Info As clELMA.clSocks5Config)
        MyBase.New(strELMADL_AccountID, strELMADL_BZStNr, strKiStAvDL_Zulassungsnummer, strKiStAvDL_Zulassungsname, ELMADL_PemFile, ELMADL_PemFilePassword, bUseElsterLogin, strRequestingCompany_KiStaZulassungsnummer, strRequestingCompany_KiStaZulassungsname, strDateiID, bUseTestSystem, oSocks5Info)
    End Sub

    ''' <summary>
    ''' This is the query queue shared by the Add methods, CreateVerfahren, NumRequests and
    ''' CreateKiStamCSVs. Nothing in this class removes entries, so every later export includes
    ''' every query added so far.
    ''' </summary>
    Dim mlstAnfragen As New List(Of XElement)

    Public ReadOnly Property NumRequests As Integer
        Get
            Return mlstAnfragen.Count()
        End Get
    End Property

    ''' <summary>
    ''' Takes a snapshot of the queue as an array and passes it through CreateKiStAKm2Verfahren. The
    ''' result is then wrapped by CreateElma2Envelope, so the validation in that method runs each
    ''' time the envelope is built.
    ''' </summary>
    Protected Overrides Function CreateVerfahren() As XDocument
        Return CreateElma2Envelope(CreateKiStAKm2Verfahren(RequestID, mlstAnfragen.ToArray()))
    End Function

    ''' <summary>
    ''' Validates RequestID and the service provider's approval number and name before building
    ''' anything. A list of more than 50000 queries is rejected with ELMAException. Each call writes
    ''' a new UUID, so building twice gives two documents with different UUIDs.
    ''' </summary>
    Protected Function CreateKiStAKm2Verfahren(RequestID As String, ByVal anfragen() As XElement) As XElement
        MustMatch(RequestID, ".{1,40}", "RequestID muss 1-40 Zeichen lang sein")
        MustMatch(mstrKiStAvDL_Zulassungsnummer, "\d{11}", "KiStA Zulassungsnummer muss 11 Ziffern lang sein")
        MustMatch(mstrKiStAvDL_Zulassungsname, ".{0,255}", "KiStA Zulassungsname darf maximal 255 Zeichen lang sein")

        If anfragen.Length > 50000 Then Throw New ELMAException("In einer Anfrage dürfen maximal 50000 Datensätze enthalten sein")
        Return <verf:KISTA_KM xmlns:verf="http://www.itzbund.de/kista/km/02.00" UUID=<%= Guid.NewGuid().ToString() %> OrdBegriff=<%= RequestID %>>
                   <%= CreateKiStAKMAnfragenderEntries() %>
                   <%= anfragen %>
               </verf:KISTA_KM>
    End Function


    ''' <summary>
    ''' Decides which requester elements go first in the document. If the requesting company has no
    ''' approval number, or its number equals the service provider's, only Anfragender is written.
    ''' Otherwise Anfragender_DL for the service provider comes first, followed by Anfragender.
    ''' </summary>
    Private Function CreateKiStAKMAnfragenderEntries() As IEnumerable(Of XElement)

        If String.IsNullOrEmpty(mstrRequestingCompany_KiStaZulassungsnummer) OrElse mstrKiStAvDL_Zulassungsnummer = mstrRequestingCompany_KiStaZulassungsnummer Then
            Return {
                   <verf:Anfragender xmlns:verf="http://www.itzbund.de/kista/km/02.00" Zulassungsnummer=<%= mstrRequestingCompany_KiStaZulassungsnummer %> Name=<%= mstrRequestingCompany_KiStaZulassungsname %>>
                   </verf:Anfragender>
               }
        Else
            Return {
                CreateKiStAKMAnfragenderEntry(xmlns_verf.GetName("Anfragender_DL"), mstrKiStAvDL_Zulassungsnummer, mstrKiStAvDL_Zulassungsname),
                   <verf:Anfragender xmlns:verf="http://www.itzbund.de/kista/km/02.00" Zulassungsnummer=<%= mstrRequestingCompany_KiStaZulassungsnummer %> Name=<%= mstrRequestingCompany_KiStaZulassungsname %>>
                   </verf:Anfragender>
        }
        End If
    End Function

    ''' <summary>
    ''' Returns Nothing when the number is empty. LINQ to XML ignores Nothing content, so in that
    ''' case the Anfragender_DL element simply disappears from the array it is placed in.
    ''' </summary>
    Protected Shared Function CreateKiStAKMAnfragenderEntry(NodeType As XName, strKistaZulassungsnummer As String, strKistaZulassungName As String)
        If String.IsNullOrEmpty(strKistaZulassungsnummer) Then Return Nothing
        Return New XElement(NodeType, New XAttribute("Zulassungsnummer", strKistaZulassungsnummer),
                            New XAttribute("Name", strKistaZulassungName))
    End Function

    ''' <summary>
    ''' Validates and queues a query that is keyed by tax ID and date of birth. Any validation
    ''' failure throws before anything is added, so the queue never holds a half-built entry.
    ''' </summary>
    Public Sub AddKiStAMRequest(Anfrageart As enAbfrageart, Grund As enGrund, anlassAnfrage As Boolean, strSubRequestID As String, SteuerId As String, Geburtsdatum As Date)
        mlstAnfragen.Add(CreateAnfrageBySteuerId(Anfrageart, Grund, anlassAnfrage, strSubRequestID, SteuerId, Geburtsdatum))
    End Sub
    ''' <summary>
    ''' Queues a query that is keyed by personal and address data. As with the ID variant, the
    ''' element is added only after CreateAnfrageByPerson has finished all of its checks.
    ''' </summary>
    Public Sub AddKiStAMRequestByPerson(Anfrageart As enAbfrageart, Grund As enGrund, anlassAnfrage As Boolean, strSubRequestID As String, Titel As String, Vorname As String, Nachname As String, Namenszusatz As String, Geburtsdatum As Date, Strasse As String, Hausnummer As String, HausnummerZusatz As String, plz As String, Ort As String, StaatISOKuerzel As String, AdressErg As String)
        mlstAnfragen.Add(CreateAnfrageByPerson(Anfrageart, Grund, anlassAnfrage, strSubRequestID, Titel, Vorname, Nachname, Namenszusatz, Geburtsdatum, Strasse, Hausnummer, HausnummerZusatz, plz, Ort, StaatISOKuerzel, AdressErg))
    End Sub

    ''' <summary>
    ''' The tax ID must be 11 digits and the sub-request ID 1 to 40 characters. The sub-request ID
    ''' becomes KdOrdBegriff, and the parser later copies it back into OrdBegriff, which lets
    ''' answers be matched to queries.
    ''' </summary>
    Protected Function CreateAnfrageBySteuerId(eAnfrageart As enAbfrageart, eGrund As enGrund, anlassAnfrage As Boolean, strSubRequestID As String, strSteuerId As String, dGeburtsdatum As Date) As XElement
        MustMatch(strSteuerId, "\d{11}", "SteuerId muss exakt 11 Ziffern enthalten")
        MustMatch(strSubRequestID, ".{1,40}", "SubRequestID muss 1-40 Zeichen lang sein")

        ' The enum value is appended to the type name. For example, enAbfrageart.IdNrMitKiStAm (3)
        ' gives "AnfrageArt3", which is written as xsi:type "verf:AnfrageArt3".
        Dim mstrAnfrageart = "AnfrageArt" & CInt(eAnfrageart)
        Dim xeAnfrage As XElement =
            <verf:Anfrage <%= New XAttribute(xsi + "type", "verf:" & mstrAnfrageart) %>
                xmlns:verf="http://www.itzbund.de/kista/km/02.00"
                UUID=<%= Guid.NewGuid().ToString() %>
                KdOrdBegriff=<%= strSubRequestID %>>
                <%= CrateAnlassNode(eAnfrageart, eGrund, anlassAnfrage) %>
                <%= CreateIdNrNode(eAnfrageart, strSteuerId, dGeburtsdatum) %>
            </verf:Anfrage>
        Return xeAnfrage
    End Function

    ''' <summary>
    ''' IdNrAngabe is produced only for the KiStAm query type with a non-empty tax ID. For any other
    ''' type this returns Nothing, and the query then has no IdNrAngabe child.
    ''' </summary>
    Private Function CreateIdNrNode(eAnfrageart As enAbfrageart, strSteuerId As String, dGeburtsdatum As Date) As XElement
        If eAnfrageart = enAbfrageart.KiStAm AndAlso IsNotEmpty(strSteuerId) Then
            Return <verf:IdNrAngabe xmlns:verf="http://www.itzbund.de/kista/km/02.00" IdNr=<%= strSteuerId %> GebDt=<%= ToIsoDateString(dGeburtsdatum) %>>
                   </verf:IdNrAngabe>
        End If
        Return Nothing
    End Function

    Public Function CreateAnfrageByPerson(eAnfrageart As enAbfrageart, eGrund As enGrund, anlassAnfrage As Boolean, strSubRequestID As String, Titel As String, Vorname As String, Nachname As String, Namenszusatz As String, Geburtsdatum As Date, Strasse As String, Hausnummer As String, HausnummerZusatz As String, plz As String, Ort As String, StaatISOKuerzel As String, AdressErg As String) As XElement
        ' An empty country code defaults to "DE". This default decides which of the domestic or
        ' foreign postal code and house number rules apply below.
        If String.IsNullOrEmpty(StaatISOKuerzel) Then StaatISOKuerzel = "DE"
        MustMatch(StaatISOKuerzel, "[A-Z]{2}", "StaatISOKuerzel muss exakt zwei Großbuchsten enthalten")
        ' Namen dürfen auch aus nur 1 Buchstaben bestehen!
        MustMatch(Nachname, "..+", "Nachname darf nicht leer sein")
        ' The place name gets the same non-empty check as the surname. Its length and allowed
        ' characters are checked again after LimitLength further down.
        MustMatch(Ort, "..+", "Ort darf nicht leer sein")
        MustMatch(strSubRequestID, ".{1,40}", "SubRequestID muss 1-40 Zeichen lang sein")

        ' These are the first length checks by country. For DE the postal code must be 5
        ' characters and the house number 1 to 5. Foreign postal codes must be at least 4
        ' characters, with a further 1 to 12 check.
        If StaatISOKuerzel = "DE" Then
            MustMatch(plz, ".{5}", "Postleitzahl muss 5 Zeichen lang sein")
            MustMatch(Hausnummer, ".{1,5}", "Hausnummer muss 1-5 Zeichen lang sein")
        Else
            MustMatch(plz, ".{4,}", "Auslands-Postleitzahl muss 5 Zeichen lang sein")
            MustMatch(Hausnummer, ".{1,5}", "Auslands-Hausnummer muss 1-5 Zeichen lang sein")
            MustMatch(plz, ".{1,12}", "Auslands-PLZ muss 1-12 Zeichen lang sein")
        End If

        ' Each name and address field goes through LimitLength first and is then checked for
        ' allowed characters within length bounds. The bounds passed to both calls are the same,
        ' except for Namenszusatz, where they differ.
        Nachname = LimitLength("Nachname", Nachname, 1, 45)
        MustMatchNameType(Nachname, 1, 45, "Nachname")
        Vorname = LimitLength("Vorname", Vorname, 1, 35)
        MustMatchNameType(Vorname, 1, 35, "Vorname")
        Namenszusatz = LimitLength("Namenszusatz", Namenszusatz, 0, 20)
        MustMatchNameType(Namenszusatz, 0, 45, "Namenszusatz")
        Ort = LimitLength("Ort", Ort, 1, 72)
        MustMatchNameType(Ort, 1, 72, "Ort")
        Strasse = LimitLength("Straße", Strasse, 1, 72)
        MustMatchNameType(Strasse, 1, 72, "Strasse")

        ' Rechtsgrund is fixed to "KA". The returned element attaches it only when the query type
        ' is IdNr.
        Dim mstrAnfrageart = "AnfrageArt" & CInt(eAnfrageart)
        Dim mstrRechtsgrund = "KA"

        If StaatISOKuerzel = "DE" Then
            If Not String.IsNullOrEmpty(AdressErg) Then
                Throw New ELMAException("In Deutschland muss AdressErg leer sein")
            End If
            ' German postal codes must be five digits that do not start with "00". For example,
            ' "01067" and "99998" pass, while "00123" fails.
            MustMatch(plz, "((0[1-9][0-9]{3})|([1-9][0-9]{4}))", "Ungültige Postleitzahl für Deutschland")
        Else
            If String.IsNullOrEmpty(AdressErg) Then
                Throw New ELMAException("Bei Auslandsaddressen muss AdressErg befüllt sein")
            End If

            ' Foreign postal codes are cut to 1 to 12 characters and then checked against a
            ' character class that rejects control characters, line separators, tabs and line
            ' breaks.
            plz = LimitLength("PLZ", plz, 1, 12)
            MustMatch(plz, "([^\n\r\t\p{C}\p{Zl}])", "Ungültige Postleitzahl für Auslandsadressen")
        End If
        ' Fields built with CreateXElem sit in the std namespace under Person and Adresse. Ort and
        ' Plz are written as direct k: elements, and the CSV export later reads all of them back
        ' from these same names.
        Return <verf:Anfrage <%= New XAttribute(xsi + "type", "verf:" & mstrAnfrageart) %>
                   xmlns:verf="http://www.itzbund.de/kista/km/02.00"
                   xmlns:k="http://www.itzbund.de/kista/std/02.00"
                   UUID=<%= Guid.NewGuid().ToString() %>
                   <%= If(eAnfrageart = enAbfrageart.IdNr, New XAttribute("Rechtsgrund", mstrRechtsgrund), Nothing) %>
                   KdOrdBegriff=<%= strSubRequestID %>>
                   <%= CrateAnlassNode(eAnfrageart, eGrund, anlassAnfrage) %>
                   <verf:PersAngabe>
                       <verf:Person>
                           <%= CreateXElem(StdNamespace, "NName", Nachname) %>
                           <%= CreateXElem(StdNamespace, "VName", Vorname) %>
                           <%= CreateXElem(StdNamespace, "NamZu", Namenszusatz) %>
                           <%= CreateXElem(StdNamespace, "GebDt", ToIsoDateString(Geburtsdatum)) %>
                       </verf:Person>
                       <verf:Adresse>
                           <%= New XAttribute(xsi + "type", "k:InlandsAdresse") %>
                           <%= CreateXElem(StdNamespace, "Str", Strasse) %>
                           <%= CreateXElem(StdNamespace, "HausNr", Hausnummer) %>
                           <%= CreateXElem(StdNamespace, "HausNrZu", HausnummerZusatz) %>
                           <k:Ort><%= Ort %></k:Ort>
                           <k:Plz><%= plz %></k:Plz>
                       </verf:Adresse>
                   </verf:PersAngabe>
               </verf:Anfrage>
    End Function
    ''' <summary>
    ''' A Regel element dated 31 August of the current year is used when anlassAnfrage is False. An
    ''' Anlass element dated yesterday, carrying the numeric reason, is used when it is True. For
    ''' the IdNr query type both cases return Nothing, so no date element is written.
    ''' </summary>
    Public Function CrateAnlassNode(Anfrageart As enAbfrageart, Grund As enGrund, anlassAnfrage As Boolean) As XElement
        Dim AnlassDatum As String
        If Not anlassAnfrage Then
            ' The CSV export falls back to this same 31 August date when a query has no Anlass
            ' element.
            AnlassDatum = $"{Now.Year}-08-31"
            If Anfrageart <> enAbfrageart.IdNr Then
                Return <verf:Regel xmlns:verf="http://www.itzbund.de/kista/km/02.00" Datum=<%= AnlassDatum %>>
                       </verf:Regel>
            End If
        Else
            ' The date is yesterday relative to the local clock at the moment the query is built,
            ' not when it is sent. It is written through ToIsoDateString, and IsoDateToGermanDate
            ' later parses it as yyyy-MM-dd.
            Dim YesterDay = ToIsoDateString(Now.AddDays(-1))
            If Anfrageart <> enAbfrageart.IdNr Then
                Return <verf:Anlass xmlns:verf="http://www.itzbund.de/kista/km/02.00" Datum=<%= YesterDay %> Grund=<%= CInt(Grund).ToString() %>>
                       </verf:Anlass>
            End If
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Files whose name does not end in .xml (ignoring case) get a ParseError and are left out of
    ''' the result. Malformed XML is not caught here, because XDocument.Parse throws and stops the
    ''' whole batch.
    ''' </summary>
    Public Function ParseElma5XmlResponseDocuments(oResponseDocuments As List(Of clContentsWithName)) As List(Of clKiStAMResponseDocument)

        Dim lstResult As New List(Of clKiStAMResponseDocument)

        For Each oFile In oResponseDocuments

            If Not oFile.FileName.EndsWith(".xml", StringComparison.CurrentCultureIgnoreCase) Then
                oFile.ParseError = "Invalid file suffix (expected .xml)"
                Continue For
            End If

            Dim LoadedDoc As XDocument = XDocument.Parse(oFile.Contents)

            lstResult.Add(ParseElma5KistamXmlResult(LoadedDoc, oFile.FileName))

        Next

        Return lstResult

    End Function


    ''' <summary>
    ''' Reads the reference ID, account ID and data type from the ELMAHeader. The First calls throw
    ''' if the ELMA root or the header is missing. A document whose data type is "Feedback" is
    ''' returned at once, without any results.
    ''' </summary>
    Public Shared Function ParseElma5KistamXmlResult(resultXml As XDocument, dateiname As String) As clKiStAMResponseDocument
        Dim xeElma5 As XElement = resultXml.Elements(XName.Get("ELMA", cstr_XSDRootNamespace)).First
        Dim noElmaHeader As XElement = xeElma5.<elan:ELMAHeader>.First
        Dim subjectChannel As XElement = noElmaHeader.<elan:Transportweg>.<elan:Datenart>.First()
        Dim elmaMsgId As String = noElmaHeader.<elan:Identifizierung>.<elan:BezugsID>.Value
        Dim benutzerkontoId As String = noElmaHeader.<elan:BenutzerkontoID>.Value

        Dim oKiStAMResponseDocument As New clKiStAMResponseDocument(elmaMsgId, benutzerkontoId, dateiname)

        If noElmaHeader.<elan:Transportweg>.<elan:Datenart>.Value = "Feedback" Then
            Return oKiStAMResponseDocument
        End If

        ' A missing elmaVersion gives Nothing, so the first comparison is not True and only
        ' verfVersion is checked. A major version above 2 in either attribute triggers the
        ' one-time warning, but parsing still continues.
        Dim elmaVersion As Double? = ParseDoubleInvariant(xeElma5.@elmaVersion)

        If (elmaVersion > 2) OrElse (Version.Parse(xeElma5.@verfVersion).Major > 2) Then
            ShowResponseVersionWarning(xeElma5.@elmaVersion)
        End If


        Dim KistaRoot = xeElma5.Elements(xmlns_verf.GetName("KISTARoot"))
        ' Looks for an error element that covers the whole file anywhere under the answer element.
        ' If one is found, the document gets exactly one result that carries its message, and no
        ' individual answers are read.
        Dim nodeKifoDatensatzUebergreifenderFehler = KistaRoot.Elements(xmlns_verf.GetName("KISTA_KM_ANTW")).Descendants(xmlns_verf.GetName("DatensatzUebergreifenderFehler"))

        ' es liegt evtl ein datensatzübergreifender fehler vor
        If nodeKifoDatensatzUebergreifenderFehler.Count > 0 Then
            ' prüfen, ob datensatzübergreifenderFehler vorliegt
            Dim oKiStAMResult As New clKiStAMResult()
            oKiStAMResult.GrundFuerFehlendenSteuersatz = nodeKifoDatensatzUebergreifenderFehler.@Nachricht
            oKiStAMResponseDocument.Error = nodeKifoDatensatzUebergreifenderFehler.@Nachricht
            oKiStAMResponseDocument.Add(oKiStAMResult)
            Return oKiStAMResponseDocument
        End If

        ' Produces one clKiStAMResult per Antwort element, in document order. SubRequestId comes
        ' from the answer's UUID and OrdBegriff from KdOrdBegriff.
        For Each nodeKISTA_Response In KistaRoot.Elements(xmlns_verf.GetName("KISTA_KM_ANTW")).Descendants(xmlns_verf.GetName("Antwort"))

            Dim oKiStAMResult As New clKiStAMResult() With {
                .SubRequestId = nodeKISTA_Response.@UUID,
                .OrdBegriff = nodeKISTA_Response.@KdOrdBegriff
            }

            ' Takes the part of xsi:type after the colon, drops its first ten characters and
            ' parses the rest as the answer type number. The result must be an integer, or
            ' Integer.Parse throws.
            Dim numType As Integer = Integer.Parse(nodeKISTA_Response.Attribute(xsi + "type").Value.Split(":"c)(1).Substring(10))

            ' Bit 1 of the answer type means the IdNr element is read. Bit 2 means a return code
            ' or a rate is read, so type 3 reads both.
            If (numType And 1) <> 0 Then
                oKiStAMResult.IdNr = nodeKISTA_Response.Elements(xmlns_verf.GetName("IdNr")).Value
            End If

            If (numType And 2) <> 0 Then
                Dim stReturnCode = nodeKISTA_Response.Elements(xmlns_verf.GetName("ReturnCode")).Value

                ' A non-empty ReturnCode means no rate was delivered. The IdNr and date of birth
                ' are then taken from IdNrAngabe, and this overwrites any IdNr set from bit 1.
                If Not String.IsNullOrEmpty(stReturnCode) Then

                    ' KiStA-Abruf. aktueller IdNr-Satz liegt vor
                    oKiStAMResult.IdNr = nodeKISTA_Response.Elements(xmlns_verf.GetName("IdNrAngabe")).@IdNr

                    ' KiStA-Abruf. aktueller IdNr-Satz wurde geliefert
                    oKiStAMResult.Geburtsdatum = nodeKISTA_Response.Elements(xmlns_verf.GetName("IdNrAngabe")).@GebDt
                    ' Converts the code string to a number, so "01" is stored as ErrorCode 1. The
                    ' text lookup below still matches on the padded two-digit string, and codes
                    ' not listed leave the reason text empty.
                    oKiStAMResult.ErrorCode = CType(stReturnCode, Integer)

                    Select Case stReturnCode
                        Case "01"
                            oKiStAMResult.GrundFuerFehlendenSteuersatz = "Keine IdNr. ermittelt; Anfrage beim Leistungsempfänger erforderlich"
                        Case "02"
                            oKiStAMResult.GrundFuerFehlendenSteuersatz = "IdNr. ist nicht im Bestand"
                        Case "03"
                            oKiStAMResult.GrundFuerFehlendenSteuersatz = "IdNr. wurde stillgelegt"
                        Case "04"
                            oKiStAMResult.GrundFuerFehlendenSteuersatz = "Die Berechtigung zum Abruf wurde nicht bestätigt"
                        Case "06"
                            oKiStAMResult.GrundFuerFehlendenSteuersatz = " Die Bearbeitung der Anfrage verzögert sich"
                        Case "07"
                            oKiStAMResult.GrundFuerFehlendenSteuersatz = "Anfragedatum ist nicht zulässig"
                        Case "08"
                            oKiStAMResult.GrundFuerFehlendenSteuersatz = "08 = Angegebener Rechtsgrund bei Anfrage Art 1 nicht zulässig"
                        Case "20"
                            oKiStAMResult.GrundFuerFehlendenSteuersatz = "Keine Berechtigung für die Anfrageart"
                        Case "99"
                            oKiStAMResult.GrundFuerFehlendenSteuersatz = "Keine im Produktivsystem zulässige IdNr"
                    End Select
                Else
                    ' Single throws unless there is exactly one KiStAM element, so an answer with
                    ' neither a rate nor a return code stops parsing of the whole file.
                    Dim nodeKiStAM As XElement = nodeKISTA_Response.Elements(xmlns_verf.GetName("KiStAM")).Single()

                    If CStr(nodeKiStAM.Attribute(XsiNamespace + "type")) = "verf:NullKiStAM" Then
                        ' Null-Kirchensteuer
                        oKiStAMResult.Kirchensteuersatz = 0
                        oKiStAMResult.IdDerSteuererhebendenOrganisation = Nothing
                    Else
                        ' The rate is parsed with the invariant culture, so "8" or "9.0" is read
                        ' the same whatever the local culture is. A missing KiStSatz attribute
                        ' leaves the rate null.
                        oKiStAMResult.Kirchensteuersatz = ParseDoubleInvariant(nodeKiStAM.@KiStSatz)
                        oKiStAMResult.IdDerSteuererhebendenOrganisation = nodeKiStAM.@stOeId
                    End If
                End If
            End If


            oKiStAMResponseDocument.Add(oKiStAMResult)

        Next

        Return oKiStAMResponseDocument

    End Function

    ''' <summary>
    ''' The Static flag belongs to this Shared method, so the message box appears at most once per
    ''' process, no matter how many files report an unknown version.
    ''' </summary>
    Private Shared Sub ShowResponseVersionWarning(strVersion As String)
        Static bShown As Boolean = False
        If Not bShown Then
            MsgBox($"Die Version {strVersion} der KiStA-Antwort ist unbekannt. Kontaktieren Sie bitte den mimevelSupport")
            bShown = True
        End If
    End Sub
    ''' <summary>
    ''' Each CSV header has two version lines followed by the column titles. Every data line must
    ''' supply the fields in this column order.
    ''' </summary>
    Shared gmstrKiStamByIdNrAnfrageCSVHeader As String = "#v1.1
#ve1.1.1
Ordnungskriterium,Anfragedatum *,Grund der Anfrage,Identifikationsnummer *,Geburtsdatum *"
    ''' <summary>
    ''' This header ends with a comma because ToCsvText puts a delimiter after every field,
    ''' including the last one.
    ''' </summary>
    Shared gmstrKiStamAnfrageByPersonCSVHeader As String = "#v1.1
#ve1.1.1
Ordnungskriterium,Anfragedatum *,Grund der Anfrage,Titel,Name *,Vorname,Namensvorsatz,Namenszusatz,Geburtsdatum *,Adressart *,Auslandsadressergaenzung,Strasse,Hausnummer,Zusatz,Postleitzahl,Ort *,Staat,"

    ''' <summary>
    ''' Query type 2 rows go to the ID CSV. All other rows go to the person CSV. Each group becomes
    ''' files with suffix "-KiStAM" or "-KiStAKom", and a group with no rows produces no file.
    ''' </summary>
    Public Function CreateKiStamCSVs() As clContentsWithName()

        Dim resultFiles As New List(Of clContentsWithName)
        Dim byIdNrCSVLines As New List(Of String)
        Dim byNameCSVLines As New List(Of String)

        ' create CSV file for requests by SteurId/Date of Birth
        For Each xeRequest In mlstAnfragen
            Dim line As New StringBuilder
            ' Recovers the query type digit by stripping the type prefix. For example,
            ' "verf:AnfrageArt2" becomes "2".
            Dim anfrageart = xeRequest.Attribute(XsiNamespace + "type").Value.Replace("verf:AnfrageArt", "")
            Dim xeAnlass = xeRequest.Descendants(xmlns_verf.GetName("Anlass")).FirstOrDefault
            Dim anlassGrund = If(xeAnlass Is Nothing, Nothing, xeAnlass.@Grund)
            Dim anlassDate = If(xeAnlass Is Nothing, Nothing, xeAnlass.@Datum)

            ' A query without an Anlass element gets the 31 August date of the current year, which
            ' matches the Regel date that CrateAnlassNode writes.
            If String.IsNullOrEmpty(anlassDate) Then anlassDate = $"{Date.Now.Year.ToString()}-08-31"
            AppendToCsv(line, xeRequest.@KdOrdBegriff)
            AppendToCsv(line, IsoDateToGermanDate(anlassDate))                           'Anfragedatum
            If xeAnlass Is Nothing Then
                AppendToCsv(line, "")
            Else
                ' When an Anlass is present, type "1" is treated as "3" from here on. That decides
                ' the branch below, so such rows go to the person CSV.
                If anfrageart = "1" Then
                    anfrageart = "3"
                End If
                AppendToCsv(line, anlassGrund)    'Grund für die Anfrage
            End If

            If anfrageart = "2" Then
                'Nach ID Nr. anfragen
                Dim xeIDnrAngabe = xeRequest.Descendants(xmlns_verf.GetName("IdNrAngabe"))
                AppendToCsv(line, xeIDnrAngabe.@IdNr)
                AppendToCsv(line, IsoDateToGermanDate(xeIDnrAngabe.@GebDt))
                byIdNrCSVLines.Add(line.ToString())
            Else
                'Nach Personendaten anfragen

                Dim xePersAngabe = xeRequest.Descendants(xmlns_verf.GetName("PersAngabe")).FirstOrDefault
                Dim xePerson = xePersAngabe.Descendants(xmlns_verf.GetName("Person")).FirstOrDefault
                Dim xeAdresse = xePersAngabe.Descendants(xmlns_verf.GetName("Adresse")).FirstOrDefault
                Dim xeAuslandsAdresse = xePersAngabe.Descendants(xmlns_verf.GetName("AuslandsAdresse")).FirstOrDefault

                ' This empty field fills the Titel column. The two empty fields further down fill
                ' Namensvorsatz and Auslandsadressergaenzung, so the columns stay in line with the
                ' header.
                AppendToCsv(line, "")
                AppendToCsv(line, xePerson.Descendants(StdNamespace.GetName("NName")))
                AppendToCsv(line, xePerson.Descendants(StdNamespace.GetName("VName")))

                AppendToCsv(line, "")

                AppendToCsv(line, xePerson.Descendants(StdNamespace.GetName("NamZu")))
                AppendToCsv(line, IsoDateToGermanDate(Text(xePerson.Descendants(StdNamespace.GetName("GebDt")))))

                ' The address type is taken from which address element is present, Adresse or
                ' AuslandsAdresse. The street, house number, suffix, postal code and place columns
                ' below are read from that same element.
                AppendToCsv(line, If(xeAdresse Is Nothing, "AUSLAND", "INLAND"))
                AppendToCsv(line, "")

                AppendToCsv(line, If(xeAdresse Is Nothing, xeAuslandsAdresse, xeAdresse).Descendants(StdNamespace.GetName("Str")))
                AppendToCsv(line, If(xeAdresse Is Nothing, xeAuslandsAdresse, xeAdresse).Descendants(StdNamespace.GetName("HausNr")))
                AppendToCsv(line, If(xeAdresse Is Nothing, xeAuslandsAdresse, xeAdresse).Descendants(StdNamespace.GetName("HausNrZu")))
                AppendToCsv(line, If(xeAdresse Is Nothing, xeAuslandsAdresse, xeAdresse).Descendants(StdNamespace.GetName("Plz")))
                AppendToCsv(line, If(xeAdresse Is Nothing, xeAuslandsAdresse, xeAdresse).Descendants(StdNamespace.GetName("Ort")))
                ' Staat is written only for foreign addresses, and domestic rows leave the column
                ' empty.
                AppendToCsv(line, If(xeAdresse IsNot Nothing, "", Text(xeAuslandsAdresse.Descendants(StdNamespace.GetName("Staat")))))
                byNameCSVLines.Add(line.ToString())
            End If
        Next

        AddCsvFilesToResultFromList(resultFiles, gmstrKiStamByIdNrAnfrageCSVHeader, byIdNrCSVLines, "-KiStAM")
        AddCsvFilesToResultFromList(resultFiles, gmstrKiStamAnfrageByPersonCSVHeader, byNameCSVLines, "-KiStAKom")

        Return resultFiles.ToArray()

    End Function
    ''' <summary>
    ''' Null becomes an empty field. A value containing a quote has its quotes doubled and is
    ''' wrapped in quotes, and one containing only the delimiter is wrapped. For example, ab"c
    ''' becomes "ab""c", and every field ends with the delimiter.
    ''' </summary>
    Private Shared Function ToCsvText(strText As String) As String
        If String.IsNullOrEmpty(strText) Then strText = ""
        If strText.Contains("""") Then
            strText = """" + strText.Replace("""", """""") + """"
        ElseIf strText.Contains(csvDelimiter) Then
            strText = """" + strText + """"
        End If
        Return strText.ToString() + csvDelimiter
    End Function
    Const csvDelimiter As Char = ","c
    Const strQuote = """"
    ''' <summary>
    ''' Returns the value of the first element, or an empty string when the sequence is Nothing or
    ''' empty. This lets missing optional elements turn into empty CSV fields.
    ''' </summary>
    Private Shared Function Text(xmlElem As IEnumerable(Of XElement)) As String
        If xmlElem Is Nothing Then Return ""
        Dim fe As XElement = xmlElem.FirstOrDefault
        If fe Is Nothing Then Return ""
        Return fe.Value
    End Function
    Private Shared Sub AppendToCsv(csv As StringBuilder, txt As String)
        csv.Append(ToCsvText(txt))
    End Sub

    Private Shared Sub AppendToCsv(csv As StringBuilder, xmlElem As IEnumerable(Of XElement))
        csv.Append(ToCsvText(Text(xmlElem)))
    End Sub

    ''' <summary>
    ''' Converts yyyy-MM-dd into dd.MM.yyyy. Any other input format, or Nothing, makes ParseExact
    ''' throw.
    ''' </summary>
    Private Shared Function IsoDateToGermanDate(strIsoDate As String) As String
        Return Date.ParseExact(strIsoDate, "yyyy-MM-dd", CultureInfo.InvariantCulture).ToString("dd.MM.yyyy", CultureInfo.GetCultureInfo("de"))
    End Function

    ''' <summary>
    ''' Splits the rows into files of at most 1000 data lines, each starting with the header. For
    ''' example, 2500 rows give Teil_1 and Teil_2 with 1000 rows each and Teil_3 with 500. The
    ''' builder is reset and given the header again after each file.
    ''' </summary>
    Private Sub AddCsvFilesToResultFromList(resultFiles As List(Of clContentsWithName), csvHeader As String, list As List(Of String), fileType As String)
        If list.Count = 0 Then Return
        ' The capacity is only a starting size for the builder, so an estimate that is too low or
        ' too high does not change the output.
        Dim oBuilder As New StringBuilder(list.Select(Function(x) x.Length).Sum() + resultFiles.Count * 2 + csvHeader.Length + 1024)
        oBuilder.AppendLine(csvHeader)
        Dim nFileCounter As Integer = 1
        For i = 0 To list.Count - 1
            oBuilder.AppendLine(list(i))
            If (i Mod 1000 = 999) OrElse (i = list.Count - 1) Then
                Dim ofile As New clContentsWithName With {.FileName = CreateFileName(fileType + "_Teil_" + nFileCounter.ToString(), "csv"), .Contents = oBuilder.ToString()}
                resultFiles.Add(ofile)
                nFileCounter += 1
                oBuilder.Length = 0
                oBuilder.AppendLine(csvHeader)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Nothing stays Nothing, which lets a missing attribute mean that no value is present. Other
    ''' input is parsed with the invariant culture and throws if it is not a valid number.
    ''' </summary>
    Private Shared Function ParseDoubleInvariant(strDbl As String) As Double?
        If strDbl Is Nothing Then Return Nothing
        Return Double.Parse(strDbl, NumberFormatInfo.InvariantInfo)
    End Function

    ''' <summary>
    ''' Builds a pattern from the bounds that allows letters, punctuation, space separators and
    ''' decimal digits. For example, bounds 1 and 35 give the quantifier {1,35}. The error message
    ''' includes the field name and the rejected text.
    ''' </summary>
    Private Sub MustMatchNameType(strText As String, nMin As Integer, nMax As Integer, strFeldname As String)
        MustMatch(strText, "[\p{L}\p{P}\p{Zs}\p{Nd}]{" & CStr(nMin) & "," & CStr(nMax) & "}",
                  strFeldname & " " & strText & " enthält mindestens ein ungültiges Zeichen. Erlaubt sind nur Buchstaben, Satzzeichen, Leerzeichen, Ziffern")
    End Sub
End Class
End Namespace
