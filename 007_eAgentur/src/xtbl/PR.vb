' Field ids for table 21 as string constants, each the TableID followed by a three-character code,
' plus a Table property that fetches the entry from mdGlobals.TableMap. The codes come in ranges:
' 000–025 first, two 5xx internal fields, 6xx/7xx codes, an 8xx block from 802 to 899, and a 4xx
' block from 401 to 422. Obsolete members keep their ids, so a new field needs a code that no
' member, obsolete or not, already holds.
Namespace xtbl
''' <summary>
''' Produkte
''' </summary>
''' <remarks>
''' </remarks>
Public Class PR
#Region "Constants"
    '[agencyid],'[fieldid],'[format],'[basefield],'[type]
    Public Const TableID = "21"
    ''' <summary>
    ''' Starts the 000–025 block, in which codes 009 and 010 are unused.
    ''' </summary>
    Public Const Produktname = TableID & "000"
    Public Const NameLang = TableID & "001"
    <Obsolete> Public Const FirmaAnrede = TableID & "002"
    <Obsolete> Public Const FirmaName = TableID & "003"
    <Obsolete> Public Const FirmaStrasse = TableID & "004"
    <Obsolete> Public Const FirmaLand = TableID & "005"
    <Obsolete> Public Const FirmaPLZ = TableID & "006"
    <Obsolete> Public Const FirmaWohnort = TableID & "007"
    Public Const AllowedProv = TableID & "008"
    Public Const Bzahler = TableID & "011"
    Public Const Bank = TableID & "012"
    Public Const BLZ = TableID & "013"
    Public Const KontoNr = TableID & "014"
    Public Const Bemerkung = TableID & "015"
    <Obsolete> Public Const KontoRZ = TableID & "016"
    <Obsolete> Public Const KontoEZ = TableID & "017"
    <Obsolete> Public Const KontoAG = TableID & "018"
    <Obsolete> Public Const TextRZ = TableID & "019"
    <Obsolete> Public Const TextEZ = TableID & "020"
    <Obsolete> Public Const TextAG = TableID & "021"
    Public Const AgioPercent = TableID & "022"
    <Obsolete> Public Const AgioRZ = TableID & "023"
    <Obsolete> Public Const AgioEZ = TableID & "024"
    <Obsolete> Public Const RegExp = TableID & "025"
    'cross fields internal
    Public Const CurrencyName = TableID & "500"
    ''' <summary>
    ''' CurrencyName and OpenSolltransactions use 500 and 501, the same codes ZK uses for Inhaber
    ''' and BIC, and only the prefix separates "21500" from "19500".
    ''' </summary>
    Public Const OpenSolltransactions = TableID & "501"
    'cross fields external
    'Address
    <Obsolete> Public Const HomeCurrency = TableID & "364"

    '02
    <Obsolete> Public Const Verwalter = TableID & "3B0"
    ''' <summary>
    ''' Codes with letters ("3B0", "62A") make ids alphanumeric, so ids are compared as strings.
    ''' </summary>
    <Obsolete> Public Const FinanzamtID = TableID & "602"
    Public Const Rechtsgrundlage = TableID & "608"
    ''' <summary>
    ''' Shares "62A" with KU.Gesellschaft, giving "2162A" here and "1062A" there.
    ''' </summary>
    Public Const Gesellschaft = TableID & "62A"
    <Obsolete> Public Const Currency = TableID & "664"
    ''' <summary>
    ''' AddressID takes the shared Entry_AddressID suffix, as in AE, ID and KU, whereas SO writes
    ''' its AddressID code as the literal "6B0".
    ''' </summary>
    Public Const AddressID = TableID & Entry_AddressID
    Public Const Vertrieb = TableID & "724"
    ''' <summary>
    ''' The 8xx block runs from 802 to 899 with gaps, for example 805, 809 and 810, and it mixes
    ''' obsolete and active codes.
    ''' </summary>
    <Obsolete> Public Const Einheiten = TableID & "802"
    Public Const StornoReserve = TableID & "803"
    Public Const StornoHaftung = TableID & "804"
    <Obsolete> Public Const Intervall = TableID & "806"
    <Obsolete> Public Const SteuerNr = TableID & "807"
    Public Const DPProdukt = TableID & "816"
    Public Const DPTarif = TableID & "817"
    <Obsolete> Public Const ImportProzedur = TableID & "818"
    <Obsolete> Public Const SpecialFormUsed = TableID & "820"
    Public Const SpecialFormName = TableID & "821"
    <Obsolete> Public Const Handelsregister = TableID & "822"
    <Obsolete> Public Const JournalUntil = TableID & "823"
    Public Const VertriebBeendet = TableID & "824"
    Public Const WJBeginn = TableID & "825"
    <Obsolete> Public Const KontoPark = TableID & "827"
    <Obsolete> Public Const SEPAGlaeubigerID = TableID & "830"
    Public Const BIC = TableID & "834"
    Public Const IBAN = TableID & "835"
    <Obsolete> Public Const ZinsSatz = TableID & "836"
    <Obsolete> Public Const Website = TableID & "837"
    <Obsolete> Public Const Telefon = TableID & "838"
    <Obsolete> Public Const Telefax = TableID & "839"
    <Obsolete> Public Const EMail = TableID & "840"
    <Obsolete> Public Const GF = TableID & "841"
    <Obsolete> Public Const SollstellProzedur = TableID & "842"
    Public Const ISIN = TableID & "843"
    Public Const Gesamtvolumen = TableID & "844"
    Public Const CounterPattern = TableID & "845"
    <Obsolete> Public Const Ratierlich = TableID & "846"
    Public Const Produktklasse = TableID & "847"
    Public Const NichtSynchronisieren = TableID & "848"
    <Obsolete> Public Const Finanzamt = TableID & "850"
    Public Const Einkunftsart = TableID & "851"
    Public Const VertriebBeginn = TableID & "852"
    Public Const VertriebEnde = TableID & "853"
    Public Const Zeichnvolumen = TableID & "854"
    Public Const KuendigungAb = TableID & "855"
    <Obsolete> Public Const Kontenrahmen = TableID & "856"
    <Obsolete> Public Const Unterkonten = TableID & "857"
    Public Const BBkID = TableID & "858"
    Public Const BaFinID = TableID & "859"
    <Obsolete> Public Const LegalEntityID = TableID & "860"
    Public Const Zulassung = TableID & "861"
    Public Const LaufzeitEnde = TableID & "862"
    Public Const BBkOrganisationsForm = TableID & "863"
    Public Const BBkFondsTyp = TableID & "864"
    Public Const BBkAnlageZiel = TableID & "865"
    Public Const BBkErtragsart = TableID & "866"
    Public Const MindestHalteDauer = TableID & "867"
    Public Const Notierung = TableID & "868"
    Public Const WertGesichert = TableID & "869"
    ''' <summary>
    ''' These obsolete firm fields use the same codes as KU's firm block, so KU.FirmaZusatz is
    ''' "10871" and this one is "21871", and the two tables keep one suffix per field.
    ''' </summary>
    <Obsolete> Public Const FirmaZusatz = TableID & "871"
    <Obsolete> Public Const FirmaGruendung = TableID & "873"
    <Obsolete> Public Const RegisterNr = TableID & "874"
    <Obsolete> Public Const Registergericht = TableID & "875"
    <Obsolete> Public Const Rechtsform = TableID & "876"
    <Obsolete> Public Const UStID = TableID & "877"
    <Obsolete> Public Const HREintragung = TableID & "878"
    <Obsolete> Public Const HRLoeschung = TableID & "879"
    <Obsolete> Public Const FirmaAufloesung = TableID & "880"
    <Obsolete> Public Const BuHaMandant = TableID & "881"
    Public Const BzStNummer = TableID & "882"
    Public Const KiStaAccountId = TableID & "883"
    Public Const KiStaAccountName = TableID & "884"
    Public Const ProFundID = TableID & "885"
    Public Const AIFMDFondsStrategie = TableID & "886"
    Public Const BestellungKVG = TableID & "887"
    Public Const Produktkategorie = TableID & "888"
    <Obsolete> Public Const KontoOposVerrechnung = TableID & "889"
    Public Const Haftungsdach = TableID & "891"
    Public Const StationaryID = TableID & "892"
    Public Const KontingentSteuerung = TableID & "893"
    Public Const Merkmale = TableID & "894"
    <Obsolete> Public Const GIIN = TableID & "895"
    <Obsolete> Public Const Online = TableID & "896"
    Public Const BBkFirmenNr = TableID & "897"
    ''' <summary>
    ''' Image and ImageType are active here on 898 and 899, whereas KU's obsolete Image fields sit
    ''' on 826 and 827.
    ''' </summary>
    Public Const Image = TableID & "898"
    Public Const ImageType = TableID & "899"
    ''' <summary>
    ''' After 899 the class continues in a 4xx block from 401 to 422, listed in order without gaps.
    ''' </summary>
    Public Const SmartContractAddress = TableID & "401"
    Public Const FATCA_FilerCategory = TableID & "402"
    Public Const WebCounterPattern = TableID & "403"
    <Obsolete> Public Const ExchangeRateSource = TableID & "404"
    Public Const RegistrarProvider = TableID & "405"
    ''' <summary>
    ''' AllowedMandators ("21406") and Mandators ("21413") are separate ids in the same block.
    ''' </summary>
    Public Const AllowedMandators = TableID & "406"
    Public Const TradeLockUntil = TableID & "407"
    Public Const WebHidden = TableID & "408"
    Public Const SoftCap = TableID & "409"
    Public Const CRS_FATCA_FICategory = TableID & "410"
    Public Const WKN = TableID & "411"
    Public Const RegisterType = TableID & "412"
    Public Const Mandators = TableID & "413"
    Public Const SalesQuotaTotal = TableID & "414"
    Public Const EnforceSalesQuota = TableID & "415"
    Public Const RepurchasingType = TableID & "416"
    Public Const GeogrFocus = TableID & "417"
    Public Const PensionFocus = TableID & "418"
    Public Const ImmoFocus = TableID & "419"
    Public Const ESGType = TableID & "420"
    Public Const RepurchasingSuspensionDate = TableID & "421"
    Public Const ConfigGratuitousDepreciation = TableID & "422"

    '04
    '05
    Public Const Changed = TableID & "900"
    Public Const ReplicationDate = TableID & "901"
    Public Const Created = TableID & "903"
    Public Const CreatedBy = TableID & "904"
    Public Const Modified = TableID & "907"
    Public Const ModifiedBy = TableID & "908"
    Public Const ExtID = TableID & "912"
    ''' <summary>
    ''' ConfigHash uses the shared Tag_Config_Hash suffix. ConfigPath below is the literal "917"
    ''' rather than being built from Tag_Config_Path as in IT, SK and ST, so changing that shared
    ''' suffix does not move this id.
    ''' </summary>
    Public Const ConfigHash = TableID & Tag_Config_Hash
    ''' <summary>
    ''' ConfigIgnore ("21915") has no counterpart in IT, SK or ST.
    ''' </summary>
    Public Const ConfigIgnore = TableID & "915"
    Public Const ConfigPath = TableID & "917"
    '99
    Public Const Owner = TableID & "999"
    ''' <summary>
    ''' Resolved from mdGlobals.TableMap on every read, keyed by "21".
    ''' </summary>
    Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
        Get
            Return mdGlobals.TableMap.Item(TableID)
        End Get
    End Property
#End Region
End Class
End Namespace
