Option Explicit On
Option Strict On

Namespace xtbl
    ''' <summary>Feldnummern für Tabelle xtblAngebotsformulare</summary>
    Public Class AF
        ''' <summary>Tabellennummer <c>xtblAngebotsformulare</c></summary>
        Public Const TableID As String = "23"
        ''' <summary>Absendefirma-ID</summary>
        Public Const FirmaID As String = "23000"
        ''' <summary>Firmenname</summary>
        <Obsolete>
        Public Const FirmaName As String = "23001"
        ''' <summary>Firmenname 2</summary>
        <Obsolete>
        Public Const FirmaName2 As String = "23002"
        ''' <summary>Strasse</summary>
        <Obsolete>
        Public Const Strasse As String = "23003"
        ''' <summary>Land</summary>
        <Obsolete>
        Public Const Land As String = "23004"
        ''' <summary>PLZ</summary>
        <Obsolete>
        Public Const PLZ As String = "23005"
        ''' <summary>Wohnort</summary>
        <Obsolete>
        Public Const Wohnort As String = "23006"
        ''' <summary>Ust-Nr.</summary>
        Public Const USt As String = "23007"
        ''' <summary>Konto - Inhaber</summary>
        Public Const KontoInhaber As String = "23008"
        ''' <summary>Konto - Bank</summary>
        Public Const KontoBank As String = "23009"
        ''' <summary>Konto - BLZ</summary>
        Public Const KontoBLZ As String = "23010"
        ''' <summary>Konto - Nummer</summary>
        Public Const KontoNr As String = "23011"
        ''' <summary>UstID</summary>
        <Obsolete>
        Public Const UStID As String = "23012"
        ''' <summary>Steuernummer</summary>
        <Obsolete>
        Public Const SteuerNr As String = "23013"
        ''' <summary>Telefon</summary>
        <Obsolete>
        Public Const Telefon As String = "23014"
        ''' <summary>Telefax</summary>
        <Obsolete>
        Public Const Telefax As String = "23015"
        ''' <summary>Webseite</summary>
        <Obsolete>
        Public Const Website As String = "23016"
        ''' <summary>Mail</summary>
        <Obsolete>
        Public Const EMail As String = "23017"
        ''' <summary>Geschäftsführer</summary>
        <Obsolete>
        Public Const GF As String = "23018"
        ''' <summary>Bemerkung</summary>
        Public Const Bemerkung As String = "23019"
        ''' <summary>Initial-Anrede</summary>
        <Obsolete>
        Public Const Anrede As String = "23020"
        ''' <summary>Registergericht</summary>
        <Obsolete>
        Public Const Registergericht As String = "23021"
        ''' <summary>Handelsregister-Nr.</summary>
        <Obsolete>
        Public Const RegisterNr As String = "23022"
        ''' <summary>Provisionsprozedur</summary>
        Public Const ProvProcedure As String = "23633"
        ''' <summary>Kostenprozedur</summary>
        Public Const CostProcedure As String = "23659"
        ''' <summary>Währung</summary>
        <Obsolete>
        Public Const Currency As String = "23654"
        ''' <summary>Adresse-ID</summary>
        Public Const AddressID As String = "236B0"

        ''' <summary>Provision Konto</summary>
        Public Const KontoProv As String = "23800"
        ''' <summary>Provision Gegenkonto</summary>
        Public Const KontoProvPay As String = "23801"
        ''' <summary>Provision Überweisungstext</summary>
        Public Const DTAText As String = "23802"
        ''' <summary>Provision Konto Ausschüttung Vortrag</summary>
        Public Const KontoVortrag As String = "23803"
        ''' <summary>Provision Konto Ausschüttung Übertrag</summary>
        Public Const KontoUebertrag As String = "23804"
        ''' <summary>Provision Konto Ausschüttung Vorschuss</summary>
        Public Const KontoVorschuss As String = "23805"
        ''' <summary>Provision Konto Ausschüttung Vorschussausgleich</summary>
        Public Const KontoVorschussAusgleich As String = "23806"
        ''' <summary>Ausschüttung bei Erreichen Auszahlungsschwelle</summary>
        Public Const AuszahlungSchwelle As String = "23807"
        ''' <summary>Provision Konto Ausschüttung Abschlag</summary>
        Public Const KontoAbschlag As String = "23808"

        ''' <summary>IBAN</summary>
        Public Const IBAN As String = "23809"
        ''' <summary>BIC</summary>
        Public Const BIC As String = "23810"
        ''' <summary>Vertrieb beendet</summary>
        Public Const VertriebBeendet As String = "23811"

        ''' <summary>Finanzamt</summary>
        <Obsolete>
        Public Const Finanzamt As String = "23812"
        ''' <summary>Land, in welchem die Konto-Bank liegt</summary>
        Public Const KontoLand As String = "23813"

        ''' <summary>Änderungskennzeichen</summary>
        Public Const Changed As String = "23900"
        ''' <summary>Replikationsdatum</summary>
        Public Const ReplicationDate As String = "23901"
        ''' <summary>Angelegt am</summary>
        Public Const Created As String = "23903"
        ''' <summary>Angelegt von</summary>
        Public Const CreatedBy As String = "23904"
        ''' <summary>Geändert am</summary>
        Public Const Modified As String = "23907"
        ''' <summary>Geändert von</summary>
        Public Const ModifiedBy As String = "23908"

        ''' <summary>Config: Hash</summary>
        Public Const ConfigHash As String = "23914"

        ''' <summary>Config: Pfad</summary>
        Public Const ConfigPath As String = "23917"

        ''' <summary>Aktueller Besitzer</summary>
        Public Const Owner As String = "23999"

        ''' <summary>Gibt die Tabelle zurück, in welcher die Informationen zu diesem Feld abgerufen werden können.</summary>
        Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
            Get
                ' All codes in this class are Const, so their values are compiled into every
                ' assembly that uses them. A changed code reaches callers only after those
                ' assemblies are rebuilt. This property, by contrast, reads mdGlobals.TableMap on
                ' every access, keyed by "23", which is also the two-character prefix of every
                ' field code in AF.
                Return mdGlobals.TableMap(TableID)
            End Get
        End Property
    End Class
    ''' <summary>Feldnummern für Tabelle xtblMasterNames</summary>
    Public Class MN
        ''' <summary>Tabellennummer <c>xtblMasterNames</c></summary>
        Public Const TableID As String = "24"
        ''' <summary>ID</summary>
        Public Const ID As String = "24000"
        ''' <summary>erstelle offene Sollbuchungen</summary>
        Public Const OpenSolltransactions As String = "24500"
        ''' <summary>Heimatwährung</summary>
        Public Const HomeCurrency As String = "24364"
        ''' <summary>Währung</summary>
        Public Const Currency As String = "24664"
        ''' <summary>Kontenrahmen</summary>
        Public Const AccountChart As String = "24800"
        ''' <summary>Unterkonten</summary>
        Public Const SubAccounts As String = "24801"
        ''' <summary>Konto für geparkte Buchungen</summary>
        Public Const ParkAccount As String = "24802"
        ''' <summary>Konto für offene Posten (ausgleichsfähig)</summary>
        Public Const OposClearingAccount As String = "24803"
        ''' <summary>
        ''' Continues the run that AccountChart opens at 24800, without gaps up to 24811.
        ''' </summary>
        Public Const JournalUntil As String = "24804"
        Public Const RegExp As String = "24805"
        Public Const DebitProc As String = "24806"
        Public Const SepaCreditorID As String = "24807"
        Public Const ImportProc As String = "24808"
        Public Const ExchangeRateSource As String = "24809"
        Public Const AccountingClient As String = "24810"
        Public Const CurrencyAdjustmentAccount As String = "24811"
        ''' <summary>
        ''' Same 899 suffix as WL.AdditionalTokenSeed (45899), directly below that shared 9xx block.
        ''' </summary>
        Public Const Hidden As String = "24899"
        ''' <summary>Replikationsdatum</summary>
        Public Const ReplicationDate As String = "24901"
        ''' <summary>Angelegt von</summary>
        Public Const CreatedBy As String = "24904"
        ''' <summary>Geändert am</summary>
        Public Const Modified As String = "24907"
        ''' <summary>Geändert von</summary>
        Public Const ModifiedBy As String = "24908"
        ''' <summary>Config: Hash</summary>
        Public Const ConfigHash As String = "24914"
        ''' <summary>Config: Pfad</summary>
        Public Const ConfigPath As String = "24917"
        ''' <summary>Aktueller Besitzer</summary>
        Public Const Owner As String = "24999"
        ''' <summary>Angelegt am</summary>
        Public Const Created As String = "24903"
        ''' <summary>Änderungskennzeichen</summary>
        Public Const Changed As String = "24900"
        ''' <summary>Gibt die Tabelle zurück, in welcher die Informationen zu diesem Feld abgerufen werden können.</summary>
        Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
            Get
                ' Keyed by "24". The bookkeeping fields above are declared out of numeric order,
                ' which does not matter because each constant carries its own value.
                Return mdGlobals.TableMap(TableID)
            End Get
        End Property
    End Class
    ''' <summary>Feldnummern für Tabelle xtblVertriebsgruppen</summary>
    Public Class VG
        ''' <summary>Tabellennummer <c>xtblVertriebsgruppen</c></summary>
        Public Const TableID As String = "25"
        ''' <summary>ID</summary>
        Public Const ID As String = "25000"

        ''' <summary>Replikationsdatum</summary>
        Public Const ReplicationDate As String = "25901"
        ''' <summary>Angelegt von</summary>
        Public Const CreatedBy As String = "25904"
        ''' <summary>Geändert am</summary>
        Public Const Modified As String = "25907"
        ''' <summary>Geändert von</summary>
        Public Const ModifiedBy As String = "25908"

        ''' <summary>Aktueller Besitzer</summary>
        Public Const Owner As String = "25999"
        ''' <summary>Angelegt am</summary>
        Public Const Created As String = "25903"
        ''' <summary>Änderungskennzeichen</summary>
        Public Const Changed As String = "25900"
        ''' <summary>Gibt die Tabelle zurück, in welcher die Informationen zu diesem Feld abgerufen werden können.</summary>
        Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
            Get
                ' VG declares only its ID and bookkeeping fields, yet Table still resolves a full
                ' entry through "25".
                Return mdGlobals.TableMap(TableID)
            End Get
        End Property
    End Class
    ''' <summary>Feldnummern für Tabelle xtblZahlarten</summary>
    Public Class ZS
        ''' <summary>Tabellennummer <c>xtblZahlarten</c></summary>
        Public Const TableID As String = "26"
        ''' <summary>Status</summary>
        Public Const Status As String = "26000"
        ''' <summary>Zahlart für Auszahlung</summary>
        Public Const Auszahlung As String = "26800"
        ''' <summary>Zahlart für Einzahlung</summary>
        Public Const Einzahlung As String = "26801"
        ''' <summary>Änderungskennzeichen</summary>
        Public Const Changed As String = "26900"
        ''' <summary>Replikationsdatum</summary>
        Public Const ReplicationDate As String = "26901"
        ''' <summary>Angelegt am</summary>
        Public Const Created As String = "26903"
        ''' <summary>Angelegt von</summary>
        Public Const CreatedBy As String = "26904"
        ''' <summary>Geändert am</summary>
        Public Const Modified As String = "26907"
        ''' <summary>Geändert von</summary>
        Public Const ModifiedBy As String = "26908"
        ''' <summary>Config: Hash</summary>
        Public Const ConfigHash As String = "26914"
        ''' <summary>Config: Pfad</summary>
        Public Const ConfigPath As String = "26917"
        ''' <summary>Aktueller Besitzer</summary>
        Public Const Owner As String = "26999"
        ''' <summary>Gibt die Tabelle zurück, in welcher die Informationen zu diesem Feld abgerufen werden können.</summary>
        Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
            Get
                ' ZS has no ID constant. Its 000 suffix is Status, just as 000 is Typname in PT
                ' and KS, Kuerzel in TF and GS, and Right in FR.
                Return mdGlobals.TableMap(TableID)
            End Get
        End Property
    End Class
    ''' <summary>Feldnummern für Tabelle xtblProduktdokumente</summary>
    Public Class PD
        ''' <summary>Tabellennummer <c>xtblProduktdokumente</c></summary>
        Public Const TableID As String = "27"
        ''' <summary>ID</summary>
        Public Const ID As String = "27000"
        ''' <summary>Datei</summary>
        Public Const Datei As String = "27007"
        ''' <summary>Produktname</summary>
        Public Const Produktname As String = "27621"
        ''' <summary>Dokumenttyp</summary>
        Public Const DocumentType As String = "27656"
        ''' <summary>
        ''' Shares suffix 756 with VD.t56Owner (28756).
        ''' </summary>
        Public Const t56Owner As String = "27756"
        ''' <summary>Dokument-Nr.</summary>
        Public Const DocumentNr As String = "27800"
        ''' <summary>Document Data (PDF content as BASE64)</summary>
        Public Const DocumentData As String = "27802"
        ''' <summary>Document data type</summary>
        Public Const DocumentDataType As String = "27803"
        ''' <summary>Subject of the document</summary>
        Public Const Subject As String = "27804"
        ''' <summary>Internal key for assigning</summary>
        Public Const InternalKey As String = "27807"
        ''' <summary>Invalidated</summary>
        Public Const Invalidated As String = "27808"
        ''' <summary>Document Date</summary>
        Public Const DocumentDate As String = "27809"
        ''' <summary>Transaktion</summary>
        Public Const Transaction As String = "27812"
        ''' <summary>Änderungskennzeichen</summary>
        Public Const Changed As String = "27900"
        ''' <summary>Replikationsdatum</summary>
        Public Const ReplicationDate As String = "27901"
        ''' <summary>Angelegt am</summary>
        Public Const Created As String = "27903"
        ''' <summary>Angelegt von</summary>
        Public Const CreatedBy As String = "27904"
        ''' <summary>Geändert am</summary>
        Public Const Modified As String = "27907"
        ''' <summary>Geändert von</summary>
        Public Const ModifiedBy As String = "27908"
        ''' <summary>Aktueller Besitzer</summary>
        Public Const Owner As String = "27999"
        ''' <summary>Gibt die Tabelle zurück, in welcher die Informationen zu diesem Feld abgerufen werden können.</summary>
        Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
            Get
                ' PD and VD share the document layout: 007, 656, 756, 800, 802 to 804, 807 to 809
                ' and 812 are the same fields in both.
                Return mdGlobals.TableMap(TableID)
            End Get
        End Property
    End Class
    ''' <summary>Feldnummern für Tabelle xtblVerträgeDokumente</summary>
    Public Class VD
        ''' <summary>Tabellennummer <c>xtblVerträgeDokumente</c></summary>
        Public Const TableID As String = "28"
        ''' <summary>ID</summary>
        Public Const ID As String = "28000"
        ''' <summary>Datei</summary>
        Public Const Datei As String = "28007"
        ''' <summary>Vertrags-Nr.</summary>
        Public Const VertragsNr As String = "28620"
        ''' <summary>Dokumenttyp</summary>
        Public Const DocumentType As String = "28656"
        ''' <summary>
        ''' Suffix 680 recurs in DR.BetNr (2E680) and HI.Holding (2F680).
        ''' </summary>
        Public Const BetNr As String = "28680"
        ''' <summary>
        ''' Same 756 suffix as PD.t56Owner (27756).
        ''' </summary>
        Public Const t56Owner As String = "28756"
        ''' <summary>Dokument-Nr.</summary>
        Public Const DocumentNr As String = "28800"
        ''' <summary>Document Data (PDF content as BASE64)</summary>
        Public Const DocumentData As String = "28802"
        ''' <summary>Document data type</summary>
        Public Const DocumentDataType As String = "28803"
        ''' <summary>Subject of the document</summary>
        Public Const Subject As String = "28804"
        ''' <summary>Internal key for assigning</summary>
        Public Const InternalKey As String = "28807"
        ''' <summary>Invalidated</summary>
        Public Const Invalidated As String = "28808"
        ''' <summary>Document Date</summary>
        Public Const DocumentDate As String = "28809"
        ''' <summary>Transaktion</summary>
        Public Const Transaction As String = "28812"
        ''' <summary>Änderungskennzeichen</summary>
        Public Const Changed As String = "28900"
        ''' <summary>Replikationsdatum</summary>
        Public Const ReplicationDate As String = "28901"
        ''' <summary>Angelegt am</summary>
        Public Const Created As String = "28903"
        ''' <summary>Angelegt von</summary>
        Public Const CreatedBy As String = "28904"
        ''' <summary>Geändert am</summary>
        Public Const Modified As String = "28907"
        ''' <summary>Geändert von</summary>
        Public Const ModifiedBy As String = "28908"
        ''' <summary>Aktueller Besitzer</summary>
        Public Const Owner As String = "28999"
        ''' <summary>Gibt die Tabelle zurück, in welcher die Informationen zu diesem Feld abgerufen werden können.</summary>
        Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
            Get
                ' Keyed by "28". Apart from VertragsNr (620) and BetNr (680), VD's document fields
                ' use the same suffixes as PD.
                Return mdGlobals.TableMap(TableID)
            End Get
        End Property
    End Class
    ''' <summary>Feldnummern für Tabelle xtblTAFondsdaten</summary>
    Public Class TF
        ''' <summary>Tabellennummer <c>xtblTAFondsdaten</c></summary>
        Public Const TableID As String = "29"
        ''' <summary>Gesellschaftskürzel</summary>
        Public Const Kuerzel As String = "29000"
        ''' <summary>
        ''' Codes may end in a letter, as here, so field codes are strings throughout and cannot be
        ''' parsed as numbers. HaftungSaldo differs from StimmbasisSaldo (2966C) only in the third
        ''' character.
        ''' </summary>
        Public Const HaftungSaldo As String = "2936C"
        ''' <summary>Beteiligungs-Nr.</summary>
        Public Const BeNr As String = "29650"
        ''' <summary>Fondskonto</summary>
        Public Const SSKonto As String = "29661"
        Public Const StimmbasisSaldo As String = "2966C"
        Public Const AnteilsArt As String = "2968C"
        ''' <summary>
        ''' Differs from StimmbasisSaldo (2966C) only in the last character. A match on the first
        ''' four characters cannot tell the two apart.
        ''' </summary>
        Public Const Zahlplan As String = "2966P"

        ''' <summary>Vertrieb</summary>
        Public Const Vertrieb As String = "29724"
        ''' <summary>Name komplett</summary>
        Public Const NameLang As String = "29800"
        ''' <summary>Einheiten</summary>
        Public Const Einheiten As String = "29802"
        ''' <summary>Produktkatalog</summary>
        Public Const DPProdukt As String = "29803"
        ''' <summary>Tarifkatalog</summary>
        Public Const DPTarif As String = "29804"
        ''' <summary>Vertrieb beendet</summary>
        Public Const VertriebBeendet As String = "29805"
        ''' <summary>Zins Satz</summary>
        Public Const ZinsSatz As String = "29806"
        ''' <summary>Gesamtvolumen</summary>
        Public Const Gesamtvolumen As String = "29807"
        ''' <summary>Agio Prozent</summary>
        Public Const AgioProzent As String = "29808"
        ''' <summary>Bemerkung</summary>
        Public Const Bemerkung As String = "29809"
        ''' <summary>Ratierliche ZS</summary>
        Public Const Ratierlich As String = "29810"
        ''' <summary>Intervall</summary>
        Public Const Intervall As String = "29811"
        ''' <summary>Stimmen pro Einheit</summary>
        Public Const StimmbasisPro As String = "29812"
        ''' <summary>Stimmrundung auf</summary>
        Public Const StimmbasisRundung As String = "29813"
        ''' <summary>Mindest-ZS</summary>
        Public Const MindestZS As String = "29814"
        ''' <summary>ZS teilbar</summary>
        Public Const ZSTeilung As String = "29815"
        ''' <summary>Agio-Prozent</summary>
        Public Const HKProzent As String = "29816"
        ''' <summary>Laufzeit</summary>
        Public Const Laufzeit As String = "29817"
        Public Const HKRundung As String = "29818"
        Public Const HKRundungAuf As String = "29819"
        Public Const HKKurs As String = "29820"
        Public Const BetArt As String = "29821"
        Public Const Merkmale As String = "29822"
        Public Const MaxZS As String = "29823"
        Public Const Online As String = "29824"
        Public Const OnlineSell As String = "29825"
        Public Const PZIDSell As String = "29827"
        Public Const PZIDExperience As String = "29829"


        Public Const ZielKundengruppe As String = "29830"
        Public Const ZielKenntnisseErfahrungen As String = "29831"
        Public Const ZielErfahrungenWP As String = "29832"
        Public Const ZielAnlageziele As String = "29833"
        Public Const ZielAnlagehorizont As String = "29834"
        Public Const ZielVerlustfaehigkeit As String = "29835"
        Public Const ZielRisikoklasse As String = "29836"

        Public Const Anteilspreis As String = "29837"

        Public Const DepotRequired As String = "29838"
        Public Const WalletRequired As String = "29839"

        Public Const DepotProviders As String = "29840"
        Public Const WalletProviders As String = "29841"
        Public Const Paymentmethods As String = "29842"
        Public Const DefaultShare As String = "29843"
        Public Const OnlineVisible As String = "29844"

        Public Const AccruedInterestFrom As String = "29845"
        Public Const AccruedInterestInterval As String = "29846"
        Public Const AccruedInterestCalcMode As String = "29847"


        ''' <summary>
        ''' The only PZID code in the 6xx form, and it carries a letter. PZIDSell (29827) and
        ''' PZIDExperience (29829) sit in the 8xx run.
        ''' </summary>
        Public Const PZIDSignup As String = "296A0"
        ''' <summary>Änderungskennzeichen</summary>
        Public Const Changed As String = "29900"
        ''' <summary>Replikationsdatum</summary>
        Public Const ReplicationDate As String = "29901"
        ''' <summary>Angelegt am</summary>
        Public Const Created As String = "29903"
        ''' <summary>Angelegt von</summary>
        Public Const CreatedBy As String = "29904"
        ''' <summary>Geändert am</summary>
        Public Const Modified As String = "29907"
        ''' <summary>Geändert von</summary>
        Public Const ModifiedBy As String = "29908"
        ''' <summary>Config: Hash</summary>
        Public Const ConfigHash As String = "29914"
        ''' <summary>Config: Pfad</summary>
        Public Const ConfigPath As String = "29917"
        ''' <summary>Aktueller Besitzer</summary>
        Public Const Owner As String = "29999"
        ''' <summary>Gibt die Tabelle zurück, in welcher die Informationen zu diesem Feld abgerufen werden können.</summary>
        Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
            Get
                ' Keyed by "29", the last purely numeric ID before the lettered IDs "2A" to "2I".
                Return mdGlobals.TableMap(TableID)
            End Get
        End Property
    End Class
    ''' <summary>Feldnummern für Tabelle xtblTAGeschäftsstellen</summary>
    Public Class GS
        ''' <summary>Tabellennummer <c>xtblTAGeschäftsstellen</c></summary>
        Public Const TableID As String = "2A"
        ''' <summary>Kürzel</summary>
        Public Const Kuerzel As String = "2A000"
        ''' <summary>Adresse-ID</summary>
        Public Const AddressID As String = "2A6B0"
        ''' <summary>Name</summary>
        <Obsolete>
        Public Const Name As String = "2A800"
        ''' <summary>BBk Id</summary>
        Public Const BBkID As String = "2A801"
        ''' <summary>BaFin Id</summary>
        Public Const BaFinID As String = "2A802"
        ''' <summary>LegalEntityID</summary>
        <Obsolete>
        Public Const LegalEntityID As String = "2A803"
        ''' <summary>Bundesbank-Firmennummer</summary>
        Public Const BBkFirmenNr As String = "2A804"
        ''' <summary>FATCA Filer Kategorie</summary>
        Public Const FATCA_FilerCategory As String = "2A805"
        ''' <summary>GIIN</summary>
        <Obsolete>
        Public Const GIIN As String = "2A806"
        ''' <summary>FSAK-Registrierungsnummer</summary>
        Public Const FSAK_RegistrationNr As String = "2A807"
        ''' <summary>BIC</summary>
        Public Const BIC As String = "2A808"
        ''' <summary>*Gehalten von</summary>
        Public Const AllowedMandators As String = "2A809"
        ''' <summary>Änderungskennzeichen</summary>
        Public Const Changed As String = "2A900"
        ''' <summary>Replikationsdatum</summary>
        Public Const ReplicationDate As String = "2A901"
        ''' <summary>Angelegt am</summary>
        Public Const Created As String = "2A903"
        ''' <summary>Angelegt von</summary>
        Public Const CreatedBy As String = "2A904"
        ''' <summary>Geändert am</summary>
        Public Const Modified As String = "2A907"
        ''' <summary>Geändert von</summary>
        Public Const ModifiedBy As String = "2A908"
        ''' <summary>Config: Hash</summary>
        Public Const ConfigHash As String = "2A914"
        ''' <summary>Config: Ignore</summary>
        Public Const ConfigIgnore As String = "2A915"
        ''' <summary>Config: Pfad</summary>
        Public Const ConfigPath As String = "2A917"
        ''' <summary>Aktueller Besitzer</summary>
        Public Const Owner As String = "2A999"
        ''' <summary>Gibt die Tabelle zurück, in welcher die Informationen zu diesem Feld abgerufen werden können.</summary>
        Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
            Get
                ' Key "2A" contains a letter, so table IDs cannot be parsed or compared as
                ' integers. Ordinal string order still puts "29" before "2A", since digits sort
                ' before uppercase letters.
                Return mdGlobals.TableMap(TableID)
            End Get
        End Property
    End Class
    ''' <summary>Feldnummern für Tabelle xtblWechselprovisionen</summary>
    Public Class WP
        ''' <summary>Tabellennummer <c>xtblWechselprovisionen</c></summary>
        Public Const TableID As String = "2B"
        ''' <summary>ID</summary>
        Public Const ID As String = "2B000"
        ''' <summary>Beginn</summary>
        Public Const Beginn As String = "2B800"
        ''' <summary>Ende</summary>
        Public Const Ende As String = "2B801"
        ''' <summary>Änderungskennzeichen</summary>
        Public Const Changed As String = "2B900"
        ''' <summary>Replikationsdatum</summary>
        Public Const ReplicationDate As String = "2B901"
        ''' <summary>Angelegt am</summary>
        Public Const Created As String = "2B903"
        ''' <summary>Angelegt von</summary>
        Public Const CreatedBy As String = "2B904"
        ''' <summary>Geändert am</summary>
        Public Const Modified As String = "2B907"
        ''' <summary>Geändert von</summary>
        Public Const ModifiedBy As String = "2B908"
        ''' <summary>Aktueller Besitzer</summary>
        Public Const Owner As String = "2B999"
        ''' <summary>Gibt die Tabelle zurück, in welcher die Informationen zu diesem Feld abgerufen werden können.</summary>
        Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
            Get
                ' Keyed by "2B".
                Return mdGlobals.TableMap(TableID)
            End Get
        End Property
    End Class
    ''' <summary>Feldnummern für Tabelle xtblPartnerinformationen</summary>
    Public Class PI
        ''' <summary>Tabellennummer <c>xtblPartnerinformationen</c></summary>
        Public Const TableID As String = "2C"
        ''' <summary>ID</summary>
        Public Const ID As String = "2C000"
        ''' <summary>
        ''' Suffix 629 is the one PS, DP, KO and OI also use for their tariff field.
        ''' </summary>
        Public Const Tariff As String = "2C629"
        ''' <summary>Typ</summary>
        Public Const Type As String = "2C800"
        ''' <summary>Gruppe</summary>
        Public Const Group As String = "2C801"
        ''' <summary>Wert</summary>
        Public Const Value As String = "2C802"
        ''' <summary>Name</summary>
        Public Const Name As String = "2C803"
        ''' <summary>Änderungskennzeichen</summary>
        Public Const Changed As String = "2C900"
        ''' <summary>Replikationsdatum</summary>
        Public Const ReplicationDate As String = "2C901"
        ''' <summary>Angelegt am</summary>
        Public Const Created As String = "2C903"
        ''' <summary>Angelegt von</summary>
        Public Const CreatedBy As String = "2C904"
        ''' <summary>Config: Hash</summary>
        Public Const ConfigHash As String = "2C914"
        ''' <summary>Config: Version</summary>
        Public Const Version As String = "2C916"
        ''' <summary>Config: Pfad</summary>
        Public Const ConfigPath As String = "2C917"
        ''' <summary>Aktueller Besitzer</summary>
        Public Const Owner As String = "2C999"
        ''' <summary>Gibt die Tabelle zurück, in welcher die Informationen zu diesem Feld abgerufen werden können.</summary>
        Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
            Get
                ' Keyed by "2C". Version at 916 occurs only in PI, HA, IN, FR and FM.
                Return mdGlobals.TableMap(TableID)
            End Get
        End Property
    End Class
    ''' <summary>Feldnummern für Tabelle xtblTitlecodes</summary>
    Public Class TC
        ''' <summary>Tabellennummer <c>xtblTitlecodes</c></summary>
        Public Const TableID As String = "2D"
        ''' <summary>ID</summary>
        Public Const ID As String = "2D000"
        ''' <summary>Typ</summary>
        Public Const Typ As String = "2D800"

        ''' <summary>
        ''' Same name as TF.Gesamtvolumen but suffix 801 rather than 807.
        ''' </summary>
        Public Const Gesamtvolumen As String = "2D801"

        ''' <summary>Platzierung von</summary>
        Public Const PlatzierungVon As String = "2D802"
        ''' <summary>bis</summary>
        Public Const PlatzierungBis As String = "2D803"

        ''' <summary>Tarifliste</summary>
        Public Const Tarife As String = "2D804"
        ''' <summary>Änderungskennzeichen</summary>
        Public Const Changed As String = "2D900"
        ''' <summary>Replikationsdatum</summary>
        Public Const ReplicationDate As String = "2D901"
        ''' <summary>Angelegt am</summary>
        Public Const Created As String = "2D903"
        ''' <summary>Angelegt von</summary>
        Public Const CreatedBy As String = "2D904"
        ''' <summary>Geändert am</summary>
        Public Const Modified As String = "2D907"
        ''' <summary>Geändert von</summary>
        Public Const ModifiedBy As String = "2D908"
        ''' <summary>Config: Hash</summary>
        Public Const ConfigHash As String = "2D914"
        ''' <summary>Config: Pfad</summary>
        Public Const ConfigPath As String = "2D917"
        ''' <summary>Aktueller Besitzer</summary>
        Public Const Owner As String = "2D999"
        ''' <summary>Gibt die Tabelle zurück, in welcher die Informationen zu diesem Feld abgerufen werden können.</summary>
        Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
            Get
                ' Keyed by "2D".
                Return mdGlobals.TableMap(TableID)
            End Get
        End Property
    End Class
    ''' <summary>Feldnummern für Tabelle xtblTADirektzahlungen</summary>
    Public Class DR
        ''' <summary>Tabellennummer <c>xtblTADirektzahlungen</c></summary>
        Public Const TableID As String = "2E"
        ''' <summary>ID</summary>
        Public Const ID As String = "2E000"
        ''' <summary>Vertrags-Nr.</summary>
        Public Const VertragsNr As String = "2E620"
        ''' <summary>
        ''' Same 680 suffix as VD.BetNr (28680).
        ''' </summary>
        Public Const BetNr As String = "2E680"
        ''' <summary>*Adresse ID Ausschüttung</summary>
        Public Const AddressIDAuschuettung As String = "2E3B0"
        ''' <summary>*Adresse ID Erlös</summary>
        Public Const AddressIDErloes As String = "2E6B0"
        ''' <summary>*Konto Ausschüttung</summary>
        Public Const KontoAuschuettung As String = "2E3B2"
        ''' <summary>*Konto Erlös</summary>
        Public Const KontoErloes As String = "2E6B2"
        ''' <summary>Verkäufe</summary>
        Public Const Vertrieb As String = "2E724"
        ''' <summary>Art</summary>
        Public Const Art As String = "2E800"
        ''' <summary>gültig ab</summary>
        Public Const ValidFrom As String = "2E801"
        ''' <summary>bis</summary>
        Public Const ValidUntil As String = "2E802"
        ''' <summary>Mitteilung</summary>
        Public Const Mitteilung As String = "2E803"
        ''' <summary>Geplantes Ende</summary>
        Public Const GeplantesEnde As String = "2E804"
        ''' <summary>Depotübertragung</summary>
        Public Const DepotUebertragung As String = "2E805"
        ''' <summary>Bemerkung</summary>
        Public Const Bemerkung As String = "2E806"
        ''' <summary>Betrag</summary>
        Public Const Betrag As String = "2E807"
        ''' <summary>Vorgang</summary>
        Public Const Vorgang As String = "2E808"
        ''' <summary>Bearbeiter</summary>
        Public Const Bearbeiter As String = "2E809"
        ''' <summary>Adresse-ID</summary>
        Public Const AddressID As String = "2E810"
        ''' <summary>*Abtretung Ausschüttung</summary>
        Public Const AbtretungAusschuettung As String = "2E811"
        ''' <summary>*Abtretung Veräußerung</summary>
        Public Const AbtretungVeraeusserung As String = "2E812"
        ''' <summary>*Abtretung Vermögenswerte</summary>
        Public Const AbtretungVermoegenswerte As String = "2E813"
        ''' <summary>*Abtretung Steuerliche Werte</summary>
        Public Const AbtretungSteuerlicheWerte As String = "2E814"
        ''' <summary>*Öffentlicher Satz</summary>
        Public Const [Public] As String = "2E815"
        ''' <summary>*Adressinhaber, falls öffentlicher Satz</summary>
        Public Const AddressPublic As String = "2E816"
        ''' <summary>Änderungskennzeichen</summary>
        Public Const Changed As String = "2E900"
        ''' <summary>Replikationsdatum</summary>
        Public Const ReplicationDate As String = "2E901"
        ''' <summary>Angelegt am</summary>
        Public Const Created As String = "2E903"
        ''' <summary>Angelegt von</summary>
        Public Const CreatedBy As String = "2E904"
        ''' <summary>Geändert am</summary>
        Public Const Modified As String = "2E907"
        ''' <summary>Geändert von</summary>
        Public Const ModifiedBy As String = "2E908"
        ''' <summary>
        ''' Suffix 930 appears only here and in KO.Search (39930) among the tables in this file.
        ''' </summary>
        Public Const Search As String = "2E930"

        ''' <summary>Aktueller Besitzer</summary>
        Public Const Owner As String = "2E999"

        ''' <summary>Gibt die Tabelle zurück, in welcher die Informationen zu diesem Feld abgerufen werden können.</summary>
        Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
            Get
                ' Keyed by "2E". DR is the only table here with both 3xx and 6xx forms for address
                ' and account fields.
                Return mdGlobals.TableMap(TableID)
            End Get
        End Property

    End Class
    ''' <summary>Feldnummern für Tabelle xtblHolding</summary>
    Public Class HI
        ''' <summary>Tabellennummer <c>xtblHolding</c></summary>
        Public Const TableID As String = "2F"
        ''' <summary>ID</summary>
        Public Const ID As String = "2F000"
        ''' <summary>Adresse-ID</summary>
        Public Const AddressID As String = "2F6B0"
        ''' <summary>Person-Nr.</summary>
        Public Const Customer As String = "2F610"
        ''' <summary>Vertrags-Nr.</summary>
        Public Const Contract As String = "2F620"
        ''' <summary>Mandant-Nr.</summary>
        Public Const Agent As String = "2F650"
        ''' <summary>Produkt</summary>
        Public Const Product As String = "2F621"
        ''' <summary>Land</summary>
        Public Const Country As String = "2F608"
        ''' <summary>Holding</summary>
        Public Const Holding As String = "2F680"
        ''' <summary>Type</summary>
        Public Const Type As String = "2F62G"
        ''' <summary>Bemerkung</summary>
        Public Const Comment As String = "2F800"
        ''' <summary>Änderungskennzeichen</summary>
        Public Const Changed As String = "2F900"
        ''' <summary>Replikationsdatum</summary>
        Public Const ReplicationDate As String = "2F901"
        ''' <summary>Angelegt am</summary>
        Public Const Created As String = "2F903"
        ''' <summary>Angelegt von</summary>
        Public Const CreatedBy As String = "2F904"
        ''' <summary>Aktueller Besitzer</summary>
        Public Const Owner As String = "2F999"
        ''' <summary>Gibt die Tabelle zurück, in welcher die Informationen zu diesem Feld abgerufen werden können.</summary>
        Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
            Get
                ' Type (2F62G) ends in 2G, which is HA.TableID. The other 6xx fields of HI use the
                ' 608, 610, 620, 621, 650 and 6B0 suffixes seen in other tables.
                Return mdGlobals.TableMap(TableID)
            End Get
        End Property
    End Class
    ''' <summary>Feldnummern für Tabelle xtblAktionen</summary>
    Public Class HA
        ''' <summary>Tabellennummer <c>xtblAktionen</c></summary>
        Public Const TableID As String = "2G"
        ''' <summary>ID</summary>
        Public Const ID As String = "2G000"
        ''' <summary>Elevated User</summary>
        Public Const ElevatedUser As String = "2G698"
        ''' <summary>Name</summary>
        Public Const Name As String = "2G800"
        ''' <summary>Kommentar</summary>
        Public Const Comment As String = "2G801"
        ''' <summary>Parameter</summary>
        Public Const Actions As String = "2G802"
        ''' <summary>Tabellen-ID</summary>
        Public Const Table_ID As String = "2G803"
        ''' <summary>Elevated: Kann bearbeitete Objekte überschreiben</summary>
        Public Const ElevatedOverride As String = "2G804"
        ''' <summary>Elevated: Kann bereits vorhandene Objekte bearbeiten</summary>
        Public Const ElevatedEditOnly As String = "2G805"
        ''' <summary>Priorität</summary>
        Public Const Priority As String = "2G806"
        ''' <summary>Farbe als Hex-Code</summary>
        Public Const ColorHexCode As String = "2G807"
        ''' <summary>Änderungskennzeichen</summary>
        Public Const Changed As String = "2G900"
        ''' <summary>Replikationsdatum</summary>
        Public Const ReplicationDate As String = "2G901"
        ''' <summary>Angelegt am</summary>
        Public Const Created As String = "2G903"
        ''' <summary>Angelegt von</summary>
        Public Const CreatedBy As String = "2G904"
        ''' <summary>Config: Hash</summary>
        Public Const ConfigHash As String = "2G914"
        ''' <summary>Config: Version</summary>
        Public Const Version As String = "2G916"
        ''' <summary>Config: Pfad</summary>
        Public Const ConfigPath As String = "2G917"
        ''' <summary>Aktueller Besitzer</summary>
        Public Const Owner As String = "2G999"
        ''' <summary>Gibt die Tabelle zurück, in welcher die Informationen zu diesem Feld abgerufen werden können.</summary>
        Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
            Get
                ' Keyed by "2G", the value that HI.Type ends in.
                Return mdGlobals.TableMap(TableID)
            End Get
        End Property
    End Class
    ''' <summary>Feldnummern für Tabelle xtblOffers</summary>
    Public Class [OF]
        ''' <summary>Tabellennummer <c>xtblOffers</c></summary>
        Public Const TableID As String = "2H"
        ''' <summary>ID</summary>
        Public Const ID As String = "2H000"
        ''' <summary>Person-Nr.</summary>
        Public Const CustomerId As String = "2H610"
        ''' <summary>Mandant-Nr.</summary>
        Public Const CarerId As String = "2H650"
        ''' <summary>gültig ab</summary>
        Public Const ValidFrom As String = "2H800"
        ''' <summary>bis</summary>
        Public Const ValidUntil As String = "2H801"
        ''' <summary>akzeptiert</summary>
        Public Const Accepted As String = "2H802"
        ''' <summary>Änderungskennzeichen</summary>
        Public Const Changed As String = "2H900"
        ''' <summary>Replikationsdatum</summary>
        Public Const ReplicationDate As String = "2H901"
        ''' <summary>Angelegt am</summary>
        Public Const Created As String = "2H903"
        ''' <summary>Angelegt von</summary>
        Public Const CreatedBy As String = "2H904"
        ''' <summary>Aktueller Besitzer</summary>
        Public Const Owner As String = "2H999"
        ''' <summary>Gibt die Tabelle zurück, in welcher die Informationen zu diesem Feld abgerufen werden können.</summary>
        Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
            Get
                ' The class name is bracketed because Of is a Visual Basic keyword. The key "2H"
                ' is the ending of OI.Offer.
                Return mdGlobals.TableMap(TableID)
            End Get
        End Property
    End Class
    ''' <summary>Feldnummern für Tabelle xtblOfferItems</summary>
    Public Class OI
        ''' <summary>Tabellennummer <c>xtblOfferItems</c></summary>
        Public Const TableID As String = "2I"
        ''' <summary>ID</summary>
        Public Const ID As String = "2I000"
        ''' <summary>Produkt</summary>
        Public Const ProductId As String = "2I621"
        ''' <summary>Tarif</summary>
        Public Const TariffId As String = "2I629"
        ''' <summary>Vertrags-Nr.</summary>
        Public Const ContractId As String = "2I620"
        ''' <summary>Angebot</summary>
        Public Const Offer As String = "2I62H"
        ''' <summary>Kosten</summary>
        Public Const Costs As String = "2I800"
        ''' <summary>Preis</summary>
        Public Const Price As String = "2I801"
        ''' <summary>Menge</summary>
        Public Const Amount As String = "2I802"
        ''' <summary>Zitat</summary>
        Public Const Quote As String = "2I803"
        ''' <summary>Änderungskennzeichen</summary>
        Public Const Changed As String = "2I900"
        ''' <summary>Replikationsdatum</summary>
        Public Const ReplicationDate As String = "2I901"
        ''' <summary>Angelegt am</summary>
        Public Const Created As String = "2I903"
        ''' <summary>Angelegt von</summary>
        Public Const CreatedBy As String = "2I904"
        ''' <summary>Aktueller Besitzer</summary>
        Public Const Owner As String = "2I999"
        ''' <summary>Gibt die Tabelle zurück, in welcher die Informationen zu diesem Feld abgerufen werden können.</summary>
        Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
            Get
                ' The Offer code 2I62H ends in 2H, which is [OF].TableID, the same way ProductId,
                ' TariffId and ContractId end in 621, 629 and 620 like the product, tariff and
                ' contract fields of other tables.
                Return mdGlobals.TableMap(TableID)
            End Get
        End Property
    End Class
    ''' <summary>Feldnummern für Tabelle xtblProvisionen</summary>
    Public Class PV
        ''' <summary>Tabellennummer <c>xtblProvisionen</c></summary>
        Public Const TableID As String = "30"
        ''' <summary>ID</summary>
        Public Const ProvisionsID As String = "30000"

        ''' <summary>
        ''' Equal field names do not mean equal suffixes across the commission tables. CalcValue is
        ''' 30003 here, 31800 in PS, 32011 in PU, 34011 in PB and 36800 in DP, so one table's code
        ''' cannot be built from another's by swapping the two-character prefix.
        ''' </summary>
        Public Const CalcValue As String = "30003"
        Public Const CalcUnit As String = "30005"
        ''' <summary>
        ''' PayValue and Payunit sit at 007 and 008 here. PU uses 800 and 005, and PS and DP use 804
        ''' and 805.
        ''' </summary>
        Public Const PayValue As String = "30007"
        Public Const Payunit As String = "30008"
        ''' <summary>Stopp Go/NoGo</summary>
        Public Const Go As String = "30009"

        ''' <summary>
        ''' Lies in the same low range as the Calc, Pay and Storno fields of PV, which none of the
        ''' other commission tables use for their own Reihenfolge-like data.
        ''' </summary>
        Public Const Reihenfolge As String = "30010"

        ''' <summary>
        ''' StornoValue and StornoUnit are 012 and 013 here, against 806 and 807 in PS and DP.
        ''' </summary>
        Public Const StornoValue As String = "30012"
        Public Const StornoUnit As String = "30013"


        ''' <summary>Name der Provision</summary>
        Public Const Name As String = "30500"
        ''' <summary>Steuerpflichtig</summary>
        Public Const VAT As String = "30808"
        ''' <summary>Vertrags-Nr.</summary>
        Public Const VertragsNr As String = "30620"
        ''' <summary>Zahlfirma</summary>
        Public Const Zahlfirma As String = "30623"
        ''' <summary>Vorgänger Provision in Staffelfolge</summary>
        Public Const PreviousID As String = "30630"
        ''' <summary>Rabattgruppe beim Tarif</summary>
        Public Const T31ID As String = "30631"
        ''' <summary>Provisionstyp</summary>
        Public Const ProvType As String = "30633"
        ''' <summary>Rabattgruppe auf PLZ-Ebene</summary>
        Public Const T36ID As String = "30636"
        ''' <summary>
        ''' Suffix 650 is also BeNr in TF, PS, PU, PB, KO and KH.
        ''' </summary>
        Public Const BeNr As String = "30650"
        ''' <summary>
        ''' Suffix 720 recurs in PU (32720) and PB (34720), named t32t20owner and t34t20owner. Each
        ''' name embeds its own table's ID, 30 here.
        ''' </summary>
        Public Const t30t20owner As String = "30720"

        ''' <summary>Änderungskennzeichen</summary>
        Public Const Changed As String = "30900"
        ''' <summary>Replikationsdatum</summary>
        Public Const ReplicationDate As String = "30901"
        ''' <summary>Angelegt am</summary>
        Public Const Created As String = "30903"
        ''' <summary>Angelegt von</summary>
        Public Const CreatedBy As String = "30904"
        ''' <summary>Geändert am</summary>
        Public Const Modified As String = "30907"
        ''' <summary>Geändert von</summary>
        Public Const ModifiedBy As String = "30908"

        ''' <summary>Aktueller Besitzer</summary>
        Public Const Owner As String = "30999"
        ''' <summary>Gibt die Tabelle zurück, in welcher die Informationen zu diesem Feld abgerufen werden können.</summary>
        Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
            Get
                ' Keyed by "30", the ending of PU.ProvisionsID and PB.ProvisionsID (x630).
                Return mdGlobals.TableMap(TableID)
            End Get
        End Property
    End Class
    ''' <summary>Feldnummern für Tabelle xtblProvStaffeln</summary>
    Public Class PS
        ''' <summary>Tabellennummer <c>xtblProvStaffeln</c></summary>
        Public Const TableID As String = "31"
        ''' <summary>ID</summary>
        Public Const ID As String = "31000"
        ''' <summary>Name der Provisions-Staffel</summary>
        Public Const Name As String = "31500"
        ''' <summary>Kontoinhaber</summary>
        Public Const Inhaber As String = "31501"
        ''' <summary>BIC</summary>
        Public Const BIC As String = "31502"
        ''' <summary>IBAN</summary>
        Public Const IBAN As String = "31503"
        ''' <summary>Kreditinstitut</summary>
        Public Const Bank As String = "31504"
        ''' <summary>Bankleitzahl</summary>
        Public Const BLZ As String = "31505"
        ''' <summary>Kontonummer</summary>
        Public Const KontoNr As String = "31506"
        ''' <summary>
        ''' Differs from BeNr (31650) only in the third character, 3 instead of 6. The same pairing
        ''' appears in MN (24364/24664) and in DR (2E3B0/2E6B0, 2E3B2/2E6B2).
        ''' </summary>
        Public Const AbwBeNr As String = "31350"
        Public Const Produkt As String = "31621"
        Public Const ZahlFirma As String = "31623"
        Public Const Tarif As String = "31629"
        ''' <summary>
        ''' The trailing 33 equals PT.TableID. Suffix 633 also carries ProvType in PV, PU, PB and
        ''' DP, and ProvProcedure in AF.
        ''' </summary>
        Public Const ProvType As String = "31633"
        ''' <summary>Beteiligungs-Nr.</summary>
        Public Const BeNr As String = "31650"
        Public Const StrukturBeNr As String = "31651"
        ''' <summary>
        ''' Shares suffix 664 with MN.Currency (24664). AF.Currency uses 654.
        ''' </summary>
        Public Const Currency As String = "31664"
        ''' <summary>
        ''' Shares suffix 6B2 with DR.KontoErloes (2E6B2).
        ''' </summary>
        Public Const KontoVerbindung As String = "316B2"
        ''' <summary>Berechnungswert</summary>
        Public Const CalcValue As String = "31800"
        ''' <summary>Berechnung/Einheit</summary>
        Public Const CalcUnit As String = "31801"
        ''' <summary>
        ''' PS and DP give CalcValue through FixProv the same suffixes, 800 to 808 (31800/36800 up
        ''' to 31808/36808). Code that maps fields between the two by swapping the prefix depends on
        ''' both layouts staying identical.
        ''' </summary>
        Public Const ValidFrom As String = "31802"
        Public Const ValidUntil As String = "31803"
        ''' <summary>Auszahlungsbetrag</summary>
        Public Const PayValue As String = "31804"
        ''' <summary>Auszahlung Einheit</summary>
        Public Const PayUnit As String = "31805"
        ''' <summary>Stornobetrag</summary>
        Public Const StornoValue As String = "31806"
        ''' <summary>Stornierung pro Einheit</summary>
        Public Const StornoUnit As String = "31807"
        ''' <summary>
        ''' Last of the 800 to 808 run shared with DP (36808).
        ''' </summary>
        Public Const FixProv As String = "31808"
        ''' <summary>Änderungskennzeichen</summary>
        Public Const Changed As String = "31900"
        ''' <summary>Replikationsdatum</summary>
        Public Const ReplicationDate As String = "31901"
        ''' <summary>Angelegt am</summary>
        Public Const Created As String = "31903"
        ''' <summary>Angelegt von</summary>
        Public Const CreatedBy As String = "31904"
        ''' <summary>Geändert am</summary>
        Public Const Modified As String = "31907"
        ''' <summary>Geändert von</summary>
        Public Const ModifiedBy As String = "31908"

        ''' <summary>Aktueller Besitzer</summary>
        Public Const Owner As String = "31999"
        ''' <summary>Gibt die Tabelle zurück, in welcher die Informationen zu diesem Feld abgerufen werden können.</summary>
        Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
            Get
                ' Keyed by "31", the ending of PV.T31ID (30631).
                Return mdGlobals.TableMap(TableID)
            End Get
        End Property
    End Class
    ''' <summary>Feldnummern für Tabelle xtblProvUmsatz</summary>
    Public Class PU
        ''' <summary>Tabellennummer <c>xtblProvUmsatz</c></summary>
        Public Const TableID As String = "32"
        ''' <summary>ID</summary>
        Public Const ID As String = "32000"

        ''' <summary>
        ''' PU and PB agree on these suffixes, but PV places the same names at 003, 005, 007 and 008
        ''' with a different meaning for each position.
        ''' </summary>
        Public Const Paydate As String = "32003"
        Public Const PayUnit As String = "32005"
        Public Const Type As String = "32010"
        Public Const CalcValue As String = "32011"
        Public Const CalcUnit As String = "32012"

        ''' <summary>Mandant-Nr.</summary>
        Public Const MgNr As String = "32610"
        ''' <summary>Vertrags-Nr.</summary>
        Public Const VertragsNr As String = "32620"
        ''' <summary>Zahlfirma</summary>
        Public Const Zahlfirma As String = "32623"
        ''' <summary>Provision-ID</summary>
        Public Const ProvisionsID As String = "32630"
        ''' <summary>Baustein-ID</summary>
        Public Const ProvBausteinID As String = "32631"
        ''' <summary>Provisionstyp</summary>
        Public Const ProvType As String = "32633"
        ''' <summary>Beteiligungs-Nr.</summary>
        Public Const BeNr As String = "32650"
        ''' <summary>Buchungsdaten-ID</summary>
        Public Const BuchungsdatenID As String = "32660"
        ''' <summary>
        ''' Same 720 suffix as PV.t30t20owner and PB.t34t20owner. Only the embedded table ID in the
        ''' name differs.
        ''' </summary>
        Public Const t32t20owner As String = "32720"

        ''' <summary>Auszahlungsbetrag</summary>
        Public Const PayValue As String = "32800"
        ''' <summary>OK</summary>
        Public Const OK As String = "32801"
        ''' <summary>Quell-BenNr</summary>
        Public Const QuellBeNr As String = "32802"
        ''' <summary>Bewertung der Information</summary>
        Public Const Bewertung As String = "32803"
        ''' <summary>Info/Relevanz</summary>
        Public Const Info As String = "32804"
        ''' <summary>Änderungskennzeichen</summary>
        Public Const Changed As String = "32900"
        ''' <summary>Replikationsdatum</summary>
        Public Const ReplicationDate As String = "32901"
        ''' <summary>Angelegt am</summary>
        Public Const Created As String = "32903"
        ''' <summary>Angelegt von</summary>
        Public Const CreatedBy As String = "32904"
        ''' <summary>
        ''' Modified and ModifiedBy use 907 and 908 as elsewhere. PI, HI, HA, [OF] and OI declare
        ''' neither field.
        ''' </summary>
        Public Const Modified As String = "32907"
        Public Const ModifiedBy As String = "32908"

        ''' <summary>Aktueller Besitzer</summary>
        Public Const Owner As String = "32999"
        ''' <summary>Gibt die Tabelle zurück, in welcher die Informationen zu diesem Feld abgerufen werden können.</summary>
        Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
            Get
                ' Keyed by "32".
                Return mdGlobals.TableMap(TableID)
            End Get
        End Property
    End Class
    ''' <summary>Feldnummern für Tabelle xtblProvArten</summary>
    Public Class PT
        ''' <summary>Tabellennummer <c>xtblProvArten</c></summary>
        Public Const TableID As String = "33"
        ''' <summary>Typname</summary>
        Public Const Typname As String = "33000"
        ''' <summary>Bearbeitungsprozedur</summary>
        Public Const Prozedur As String = "33001"
        ''' <summary>öffentlich für Berater</summary>
        Public Const [Public] As String = "33800"
        Public Const AutoUpdate As String = "33801"
        ''' <summary>Änderungskennzeichen</summary>
        Public Const Changed As String = "33900"
        ''' <summary>Replikationsdatum</summary>
        Public Const ReplicationDate As String = "33901"
        ''' <summary>Angelegt am</summary>
        Public Const Created As String = "33903"
        ''' <summary>Angelegt von</summary>
        Public Const CreatedBy As String = "33904"
        ''' <summary>Geändert am</summary>
        Public Const Modified As String = "33907"
        ''' <summary>Geändert von</summary>
        Public Const ModifiedBy As String = "33908"
        ''' <summary>Config: Hash</summary>
        Public Const ConfigHash As String = "33914"
        ''' <summary>Config: Pfad</summary>
        Public Const ConfigPath As String = "33917"
        ''' <summary>Aktueller Besitzer</summary>
        Public Const Owner As String = "33999"
        ''' <summary>Gibt die Tabelle zurück, in welcher die Informationen zu diesem Feld abgerufen werden können.</summary>
        Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
            Get
                ' Keyed by "33", the ending of every ProvType code and of AF.ProvProcedure.
                Return mdGlobals.TableMap(TableID)
            End Get
        End Property
    End Class
    ''' <summary>Feldnummern für Tabelle xtblProvBuchungen</summary>
    Public Class PB
        ''' <summary>Tabellennummer <c>xtblProvBuchungen</c></summary>
        Public Const TableID As String = "34"
        ''' <summary>ID</summary>
        Public Const ID As String = "34000"

        ''' <summary>
        ''' PayDate, PayUnit, CalcValue and CalcUnit mirror PU's suffixes 003, 005, 011 and 012.
        ''' Type is the exception, see below.
        ''' </summary>
        Public Const PayDate As String = "34003"
        Public Const PayUnit As String = "34005"
        ''' <summary>
        ''' Type is 34009 here but 32010 in PU. Paydate, PayUnit, CalcValue and CalcUnit keep the
        ''' same suffixes in both tables (003, 005, 011, 012), so PU and PB cannot be mapped
        ''' one-to-one by suffix.
        ''' </summary>
        Public Const Type As String = "34009"
        Public Const CalcValue As String = "34011"
        Public Const CalcUnit As String = "34012"

        Public Const SearchAgent As String = "34500"
        ''' <summary>
        ''' Tarif sits in the 5xx range here. PS, DP, KO, PI and OI keep their tariff fields at
        ''' suffix 629.
        ''' </summary>
        Public Const Tarif As String = "34501"
        Public Const SearchCustomer As String = "34502"

        Public Const ProvTransactionID As String = "34360"
        ''' <summary>Mandant-Nr.</summary>
        Public Const MgNr As String = "34610"
        ''' <summary>Vertrags-Nr.</summary>
        Public Const VertragsNr As String = "34620"
        ''' <summary>
        ''' Suffix 623 is the Zahlfirma field in PV, PS, PU and DP as well.
        ''' </summary>
        Public Const ZahlFirma As String = "34623"
        ''' <summary>Provision/Stufe</summary>
        Public Const ProvisionsID As String = "34630"
        ''' <summary>Provisions-Baustein für den Staffeltyp</summary>
        Public Const ProvBausteinID As String = "34631"
        ''' <summary>Provisionstyp</summary>
        Public Const ProvType As String = "34633"
        ''' <summary>
        ''' PreviousID ends in 634 here but in 630 in PV (30630), where 30 is PV's own TableID.
        ''' </summary>
        Public Const PreviousID As String = "34634"
        ''' <summary>Beteiligungs-Nr.</summary>
        Public Const BeNr As String = "34650"
        ''' <summary>
        ''' Obsolete without a message, so any reference still compiles and only raises a warning.
        ''' The value 34651 stays defined in this class.
        ''' </summary>
        <Obsolete>
        Public Const t51id As String = "34651"
        ''' <summary>Buchungsdaten-ID</summary>
        Public Const BuchungsdatenID As String = "34660"
        ''' <summary>Transaktion</summary>
        Public Const Transaction As String = "3466A"
        ''' <summary>
        ''' Same 720 suffix as in PV and PU, with 34, this table's ID, in the name.
        ''' </summary>
        Public Const t34t20owner As String = "34720"

        ''' <summary>Auszahlungsbetrag</summary>
        Public Const PayValue As String = "34800"
        ''' <summary>Quell-BenNr</summary>
        Public Const QuellBeNr As String = "34802"
        ''' <summary>Bewertung der Information</summary>
        Public Const Bewertung As String = "34803"
        ''' <summary>Info/Relevanz</summary>
        Public Const Info As String = "34804"
        ''' <summary>Änderungskennzeichen</summary>
        Public Const Changed As String = "34900"
        ''' <summary>Replikationsdatum</summary>
        Public Const ReplicationDate As String = "34901"
        ''' <summary>Angelegt am</summary>
        Public Const Created As String = "34903"
        ''' <summary>Angelegt von</summary>
        Public Const CreatedBy As String = "34904"
        ''' <summary>Geändert am</summary>
        Public Const Modified As String = "34907"
        ''' <summary>Geändert von</summary>
        Public Const ModifiedBy As String = "34908"

        ''' <summary>Aktueller Besitzer</summary>
        Public Const Owner As String = "34999"
        ''' <summary>Gibt die Tabelle zurück, in welcher die Informationen zu diesem Feld abgerufen werden können.</summary>
        Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
            Get
                ' Keyed by "34".
                Return mdGlobals.TableMap(TableID)
            End Get
        End Property
    End Class
    ''' <summary>Feldnummern für Tabelle xtblKA</summary>
    Public Class KA
        ''' <summary>Tabellennummer <c>xtblKA</c></summary>
        Public Const TableID As String = "35"
        ''' <summary>ID</summary>
        Public Const ID As String = "35000"
        ''' <summary>Kommentar/Beschreibung</summary>
        Public Const Description As String = "35001"
        ''' <summary>Vorwarnwert</summary>
        Public Const Threshold1 As String = "35800"
        ''' <summary>Abschaltwert</summary>
        Public Const Threshold2 As String = "35801"
        ''' <summary>Änderungskennzeichen</summary>
        Public Const Changed As String = "35900"
        ''' <summary>Replikationsdatum</summary>
        Public Const ReplicationDate As String = "35901"
        ''' <summary>Angelegt am</summary>
        Public Const Created As String = "35903"
        ''' <summary>Angelegt von</summary>
        Public Const CreatedBy As String = "35904"
        ''' <summary>
        ''' Same 907 and 908 pair as the other tables that track modification.
        ''' </summary>
        Public Const Modified As String = "35907"
        Public Const ModifiedBy As String = "35908"

        ''' <summary>Aktueller Besitzer</summary>
        Public Const Owner As String = "35999"
        ''' <summary>Gibt die Tabelle zurück, in welcher die Informationen zu diesem Feld abgerufen werden können.</summary>
        Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
            Get
                ' Keyed by "35", the ending of DP.KarriereStufe and KH.Karriere.
                Return mdGlobals.TableMap(TableID)
            End Get
        End Property
    End Class
    ''' <summary>Feldnummern für Tabelle xtblProvDatenpool</summary>
    Public Class DP
        ''' <summary>Tabellennummer <c>xtblProvDatenpool</c></summary>
        Public Const TableID As String = "36"
        ''' <summary>ID</summary>
        Public Const ID As String = "36000"
        ''' <summary>Produkt</summary>
        Public Const Produkt As String = "36621"
        ''' <summary>Zahlfirma</summary>
        Public Const ZahlFirma As String = "36623"
        ''' <summary>Tarif</summary>
        Public Const Tarif As String = "36629"
        ''' <summary>Provisionstyp</summary>
        Public Const ProvType As String = "36633"
        ''' <summary>Karriere-Stufe</summary>
        Public Const KarriereStufe As String = "36635"
        ''' <summary>Provisionsbetrag</summary>
        Public Const CalcValue As String = "36800"
        ''' <summary>Provision/Einheit</summary>
        Public Const CalcUnit As String = "36801"
        ''' <summary>gültig von</summary>
        Public Const ValidFrom As String = "36802"
        ''' <summary>gültig bis</summary>
        Public Const ValidUntil As String = "36803"
        ''' <summary>Vermittlung pauschal</summary>
        Public Const PayValue As String = "36804"
        ''' <summary>Stornierung Einheit</summary>
        Public Const PayUnit As String = "36805"
        ''' <summary>Stornobetrag</summary>
        Public Const StornoValue As String = "36806"
        ''' <summary>Stornierung pro Einheit</summary>
        Public Const StornoUnit As String = "36807"
        ''' <summary>
        ''' Mirrors PS.FixProv (31808). It closes the 800 to 808 run the two tables share.
        ''' </summary>
        Public Const FixProv As String = "36808"
        ''' <summary>Änderungskennzeichen</summary>
        Public Const Changed As String = "36900"
        ''' <summary>Replikationsdatum</summary>
        Public Const ReplicationDate As String = "36901"
        ''' <summary>Angelegt am</summary>
        Public Const Created As String = "36903"
        ''' <summary>Angelegt von</summary>
        Public Const CreatedBy As String = "36904"
        ''' <summary>Geändert am</summary>
        Public Const Modified As String = "36907"
        ''' <summary>Geändert von</summary>
        Public Const ModifiedBy As String = "36908"
        ''' <summary>Aktueller Besitzer</summary>
        Public Const Owner As String = "36999"
        ''' <summary>Gibt die Tabelle zurück, in welcher die Informationen zu diesem Feld abgerufen werden können.</summary>
        Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
            Get
                ' Keyed by "36", the ending of PV.T36ID (30636).
                Return mdGlobals.TableMap(TableID)
            End Get
        End Property
    End Class
    ''' <summary>Feldnummern für Tabelle xtblKS</summary>
    Public Class KS
        ''' <summary>Tabellennummer <c>xtblKS</c></summary>
        Public Const TableID As String = "37"
        ''' <summary>Typname</summary>
        Public Const Typname As String = "37000"
        ''' <summary>Bearbeitungsprozedur</summary>
        Public Const Prozedur As String = "37001"
        ''' <summary>Änderungskennzeichen</summary>
        Public Const Changed As String = "37900"
        ''' <summary>Replikationsdatum</summary>
        Public Const ReplicationDate As String = "37901"
        ''' <summary>Angelegt am</summary>
        Public Const Created As String = "37903"
        ''' <summary>Angelegt von</summary>
        Public Const CreatedBy As String = "37904"
        ''' <summary>Geändert am</summary>
        Public Const Modified As String = "37907"
        ''' <summary>Geändert von</summary>
        Public Const ModifiedBy As String = "37908"
        ''' <summary>Aktueller Besitzer</summary>
        Public Const Owner As String = "37999"
        ''' <summary>Gibt die Tabelle zurück, in welcher die Informationen zu diesem Feld abgerufen werden können.</summary>
        Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
            Get
                ' Keyed by "37". KS has the same 000 and 001 pair (Typname, Prozedur) as PT.
                Return mdGlobals.TableMap(TableID)
            End Get
        End Property
    End Class
    ''' <summary>Feldnummern für Tabelle xtblKarriereStufen</summary>
    Public Class KH
        ''' <summary>Tabellennummer <c>xtblKarriereStufen</c></summary>
        Public Const TableID As String = "38"
        ''' <summary>ID</summary>
        Public Const ID As String = "38000"
        ''' <summary>Beteiligungs-Nr.</summary>
        Public Const BeNr As String = "38650"
        ''' <summary>Karriere-Stufe</summary>
        Public Const Karriere As String = "38635"
        ''' <summary>
        ''' Same name as PS.StrukturBeNr but a different suffix, 800 here and 651 there.
        ''' </summary>
        Public Const StrukturBeNr As String = "38800"
        ''' <summary>gültig von</summary>
        Public Const ValidFrom As String = "38801"
        ''' <summary>gültig bis</summary>
        Public Const ValidUntil As String = "38802"
        ''' <summary>Änderungskennzeichen</summary>
        Public Const Changed As String = "38900"
        ''' <summary>Replikationsdatum</summary>
        Public Const ReplicationDate As String = "38901"
        ''' <summary>Angelegt am</summary>
        Public Const Created As String = "38903"
        ''' <summary>Angelegt von</summary>
        Public Const CreatedBy As String = "38904"
        ''' <summary>Geändert am</summary>
        Public Const Modified As String = "38907"
        ''' <summary>Geändert von</summary>
        Public Const ModifiedBy As String = "38908"
        ''' <summary>Aktueller Besitzer</summary>
        Public Const Owner As String = "38999"
        ''' <summary>Gibt die Tabelle zurück, in welcher die Informationen zu diesem Feld abgerufen werden können.</summary>
        Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
            Get
                ' Karriere (38635) ends in 35, which is KA.TableID, as DP.KarriereStufe (36635)
                ' does. StrukturBeNr here is 38800, whereas PS uses 31651 for its field of the
                ' same name.
                Return mdGlobals.TableMap(TableID)
            End Get
        End Property
    End Class
    ''' <summary>Feldnummern für Tabelle xtblKontingente</summary>
    Public Class KO
        ''' <summary>Tabellennummer <c>xtblKontingente</c></summary>
        Public Const TableID As String = "39"
        ''' <summary>ID</summary>
        Public Const ID As String = "39000"
        ''' <summary>Reservierte Einheiten</summary>
        Public Const SummeReserviert As String = "39500"
        ''' <summary>In Bearbeitung/Ausgenutzt</summary>
        Public Const SummeAusgenutzt As String = "39501"
        ''' <summary>Produkt</summary>
        Public Const Produkt As String = "39621"
        ''' <summary>Tarif</summary>
        Public Const Tariff As String = "39629"
        ''' <summary>Beteiligungs-Nr.</summary>
        Public Const BeNr As String = "39650"
        ''' <summary>Summe/Anzahl</summary>
        Public Const Summe As String = "39800"
        ''' <summary>Anzahl Antrag</summary>
        Public Const SummeAntrag As String = "39801"
        ''' <summary>gültig ab</summary>
        Public Const ValidFrom As String = "39802"
        ''' <summary>bis</summary>
        Public Const ValidUntil As String = "39803"
        ''' <summary>Priorität</summary>
        Public Const Priority As String = "39804"
        Public Const EnforceSalesQuota As String = "39805"
        ''' <summary>Änderungskennzeichen</summary>
        Public Const Changed As String = "39900"
        ''' <summary>Replikationsdatum</summary>
        Public Const ReplicationDate As String = "39901"
        ''' <summary>Angelegt am</summary>
        Public Const Created As String = "39903"
        ''' <summary>Angelegt von</summary>
        Public Const CreatedBy As String = "39904"
        ''' <summary>
        ''' Suffix 907, matching ModifiedBy at 908 below.
        ''' </summary>
        Public Const Modified As String = "39907"
        ''' <summary>Geändert von</summary>
        Public Const ModifiedBy As String = "39908"
        ''' <summary>
        ''' Same 930 suffix as DR.Search (2E930).
        ''' </summary>
        Public Const Search As String = "39930"

        ''' <summary>Aktueller Besitzer</summary>
        Public Const Owner As String = "39999"
        ''' <summary>Gibt die Tabelle zurück, in welcher die Informationen zu diesem Feld abgerufen werden können.</summary>
        Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
            Get
                ' Keyed by "39".
                Return mdGlobals.TableMap(TableID)
            End Get
        End Property
    End Class

    ''' <summary>Feldnummern für Tabelle xtblUserLogins</summary>
    Public Class UL
        ''' <summary>Tabellennummer <c>xtblUserLogins</c></summary>
        Public Const TableID As String = "44"
        ''' <summary>ID</summary>
        Public Const ID As String = "44000"

        ''' <summary>
        ''' The last two characters, 45, equal WL.TableID. Nothing but this string ties the value to
        ''' WL, so renumbering WL would leave it unchanged.
        ''' </summary>
        Public Const WebLoginID As String = "44645"

        Public Const PortalDomain As String = "44803"
        Public Const Type As String = "44804"
        Public Const Details As String = "44805"
        Public Const IPAddress As String = "44806"

        ''' <summary>Änderungskennzeichen</summary>
        Public Const Changed As String = "44900"
        ''' <summary>Replikationsdatum</summary>
        Public Const ReplicationDate As String = "44901"
        ''' <summary>Angelegt am</summary>
        Public Const Created As String = "44903"
        ''' <summary>Angelegt von</summary>
        Public Const CreatedBy As String = "44904"
        ''' <summary>Geändert am</summary>
        Public Const Modified As String = "44907"
        ''' <summary>Geändert von</summary>
        Public Const ModifiedBy As String = "44908"

        ''' <summary>Aktueller Besitzer</summary>
        Public Const Owner As String = "44999"
        ''' <summary>Gibt die Tabelle zurück, in welcher die Informationen zu diesem Feld abgerufen werden können.</summary>
        Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
            Get
                ' Keyed by "44".
                Return mdGlobals.TableMap(TableID)
            End Get
        End Property
    End Class

    ''' <summary>Feldnummern für Tabelle xtblWebLogins</summary>
    Public Class WL
        ''' <summary>Tabellennummer <c>xtblWebLogins</c></summary>
        Public Const TableID As String = "45"
        ''' <summary>ID</summary>
        Public Const ID As String = "45000"
        ''' <summary>
        ''' Suffix 6B0 is the one AF, GS and HI use for AddressID (236B0, 2A6B0, 2F6B0).
        ''' </summary>
        Public Const AddressId As String = "456B0"

        ''' <summary>Sprache</summary>
        <Obsolete>
        Public Const Language As String = "45606"
        ''' <summary>
        ''' PortalDomain is 45801 here but 44803 in UL, so the two tables do not share this suffix.
        ''' </summary>
        Public Const PortalDomain As String = "45801"
        ''' <summary>Mail-Adresse</summary>
        <Obsolete>
        Public Const EMailAddress As String = "45802"
        ''' <summary>Ziel-Tabelle</summary>
        Public Const TargetTable As String = "45803"
        ''' <summary>Login-Name</summary>
        Public Const LoginName As String = "45804"
        ''' <summary>Kennwort</summary>
        Public Const Password As String = "45805"
        ''' <summary>Ziel-Schlüssel</summary>
        Public Const TargetKey As String = "45807"
        ''' <summary>Gesperrt</summary>
        Public Const WebGesperrt As String = "45808"
        Public Const ForceChangePassword As String = "45809"
        Public Const ImpersonationFor As String = "45810"
        Public Const TwoFactorAuthMethod As String = "45811"
        Public Const TwoFactorAuthParameter As String = "45812"
        Public Const TwoFactorAuthLogin As String = "45813"
        Public Const TwoFactorAuthFunctions As String = "45814"
        Public Const ActivationRequired As String = "45815"
        Public Const Guest As String = "45816"
        Public Const AdminAccount As String = "45817"

        ''' <summary>
        ''' Suffix 899, as for MN.Hidden (24899), sits just below the 900 block that every table in
        ''' this file uses for Changed, ReplicationDate, Created, CreatedBy and Owner.
        ''' </summary>
        Public Const AdditionalTokenSeed As String = "45899" 'Geheim

        ''' <summary>Änderungskennzeichen</summary>
        Public Const Changed As String = "45900"
        ''' <summary>Replikationsdatum</summary>
        Public Const ReplicationDate As String = "45901"
        ''' <summary>Angelegt am</summary>
        Public Const Created As String = "45903"
        ''' <summary>Angelegt von</summary>
        Public Const CreatedBy As String = "45904"
        ''' <summary>Geändert am</summary>
        Public Const Modified As String = "45907"
        ''' <summary>Geändert von</summary>
        Public Const ModifiedBy As String = "45908"

        ''' <summary>Aktueller Besitzer</summary>
        Public Const Owner As String = "45999"
        ''' <summary>Gibt die Tabelle zurück, in welcher die Informationen zu diesem Feld abgerufen werden können.</summary>
        Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
            Get
                ' Keyed by "45", the ending of UL.WebLoginID.
                Return mdGlobals.TableMap(TableID)
            End Get
        End Property
    End Class

    ''' <summary>Feldnummern für Tabelle xtblInfotexte</summary>
    Public Class [IN]
        ''' <summary>Tabellennummer <c>xtblInfotexte</c></summary>
        Public Const TableID As String = "46"
        ''' <summary>Kurzbezeichnung</summary>
        Public Const ID As String = "46000"
        ''' <summary>Sprache</summary>
        Public Const Language As String = "46100"
        ''' <summary>Textinhalt</summary>
        Public Const Text As String = "46800"
        Public Const Description As String = "46801"
        ''' <summary>Änderungskennzeichen</summary>
        Public Const Changed As String = "46900"
        ''' <summary>
        ''' 901 is the ReplicationDate suffix in every table of this file, as 900, 903, 904 and 999
        ''' are for Changed, Created, CreatedBy and Owner.
        ''' </summary>
        Public Const ReplicationDate As String = "46901"
        ''' <summary>Angelegt am</summary>
        Public Const Created As String = "46903"
        ''' <summary>Angelegt von</summary>
        Public Const CreatedBy As String = "46904"

        ''' <summary>
        ''' Suffix 907 and 908 as in the other tables that carry modification fields.
        ''' </summary>
        Public Const Modified As String = "46907"
        Public Const ModifiedBy As String = "46908"
        ''' <summary>Config: Hash</summary>
        Public Const ConfigHash As String = "46914"
        ''' <summary>Config: Version</summary>
        Public Const Version As String = "46916"
        ''' <summary>Config: Pfad</summary>
        Public Const ConfigPath As String = "46917"

        ''' <summary>Aktueller Besitzer</summary>
        Public Const Owner As String = "46999"
        ''' <summary>Gibt die Tabelle zurück, in welcher die Informationen zu diesem Feld abgerufen werden können.</summary>
        Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
            Get
                ' The class name is bracketed because In is a Visual Basic keyword. Its entry is
                ' keyed by "46".
                Return mdGlobals.TableMap(TableID)
            End Get
        End Property
    End Class

    ''' <summary>Feldnummern für Tabelle xtblAdminFunktionen</summary>
    Public Class FR
        ''' <summary>Tabellennummer <c>xtblAdminFunktionen</c></summary>
        Public Const TableID As String = "47"
        ''' <summary>Kurzbezeichnung</summary>
        Public Const Right As String = "47000"
        ''' <summary>Describtion</summary>
        Public Const Description As String = "47800"
        ''' <summary>ActionFlags</summary>
        Public Const ActionFlags As String = "47801"
        ''' <summary>DefaultActionFlags</summary>
        Public Const DefaultActionFlags As String = "47802"
        ''' <summary>PortalType</summary>
        Public Const PortalType As String = "47803"

        Public Const Active As String = "47804"

        'Config
        ''' <summary>Config: Hash</summary>
        Public Const ConfigHash As String = "47914"
        ''' <summary>Config: Version</summary>
        Public Const Version As String = "47916"
        ''' <summary>Config: Pfad</summary>
        Public Const ConfigPath As String = "47917"

        'Datenbanksystemfelder

        ''' <summary>Änderungskennzeichen</summary>
        Public Const Changed As String = "47900"
        ''' <summary>
        ''' Same 901 suffix as every other table here.
        ''' </summary>
        Public Const ReplicationDate As String = "47901"
        ''' <summary>Angelegt am</summary>
        Public Const Created As String = "47903"
        ''' <summary>Angelegt von</summary>
        Public Const CreatedBy As String = "47904"
        ''' <summary>
        ''' Same 907 and 908 pair as in FM below.
        ''' </summary>
        Public Const Modified As String = "47907"
        Public Const ModifiedBy As String = "47908"

        ''' <summary>Aktueller Besitzer</summary>
        Public Const Owner As String = "47999"
        ''' <summary>Gibt die Tabelle zurück, in welcher die Informationen zu diesem Feld abgerufen werden können.</summary>
        Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
            Get
                ' Keyed by "47", the ending of FM.Right.
                Return mdGlobals.TableMap(TableID)
            End Get
        End Property
    End Class

    ''' <summary>Feldnummern für Tabelle xtblAdminFunktionen</summary>
    Public Class FM
        ''' <summary>Tabellennummer <c>xtblAdminFunktionen</c></summary>
        Public Const TableID As String = "48"
        ''' <summary>Kurzbezeichnung</summary>
        Public Const ID As String = "48000"
        ''' <summary>
        ''' TargetTable and TargetKey are 48800 and 48801 here but 45803 and 45807 in WL.
        ''' </summary>
        Public Const TargetTable As String = "48800"
        Public Const TargetKey As String = "48801"
        ''' <summary>
        ''' ActionFlags is 48803 here and 47801 in FR.
        ''' </summary>
        Public Const ActionFlags As String = "48803"
        ''' <summary>
        ''' Ends in 47, which is FR.TableID, and shares the name Right with FR's key field, 47000.
        ''' It is declared after 48803 although it sorts before it. Declaration order has no effect
        ''' on constant values.
        ''' </summary>
        Public Const Right As String = "48647"

        'Config
        ''' <summary>Config: Hash</summary>
        Public Const ConfigHash As String = "48914"
        ''' <summary>Config: Version</summary>
        Public Const Version As String = "48916"
        ''' <summary>Config: Pfad</summary>
        Public Const ConfigPath As String = "48917"

        'Datenbanksystemfelder

        ''' <summary>Änderungskennzeichen</summary>
        Public Const Changed As String = "48900"
        ''' <summary>
        ''' Same 901 suffix as every other table here.
        ''' </summary>
        Public Const ReplicationDate As String = "48901"
        ''' <summary>Angelegt am</summary>
        Public Const Created As String = "48903"
        ''' <summary>Angelegt von</summary>
        Public Const CreatedBy As String = "48904"
        ''' <summary>
        ''' Same 907 and 908 pair as in FR above.
        ''' </summary>
        Public Const Modified As String = "48907"
        Public Const ModifiedBy As String = "48908"

        ''' <summary>Aktueller Besitzer</summary>
        Public Const Owner As String = "48999"
        ''' <summary>Gibt die Tabelle zurück, in welcher die Informationen zu diesem Feld abgerufen werden können.</summary>
        Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
            Get
                ' Keyed by "48", which is also the prefix of every FM field code.
                Return mdGlobals.TableMap(TableID)
            End Get
        End Property
    End Class
End Namespace
