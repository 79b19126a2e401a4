' Declares 25 classes of string constants, one per table key prefix, so that code can name a table
' and its fields without typing literal keys. Each class fixes a two-character TableID, and each
' field key is that ID followed by a three-character suffix, so AD.Vorname is "B0" & "804" =
' "B0804". Because the keys are Const, they count as constant expressions and are built into the
' code of any caller when it compiles. Each class also has a shared Table property that indexes
' mdGlobals.TableMap with its own TableID. Many suffixes recur across classes, while some embed
' another class's TableID, such as "6B0", which ends in AD's "B0".
Imports System.CodeDom.Compiler

Namespace xtbl
''' <summary>
''' Has the largest key set in the namespace. Its TableID "B0" is also the tail of the "6B0" suffix
''' used by AD, KV, LE, AU, SM, SP, WE and MO, and of the "3B0" suffix used by KV and AU.
''' </summary>
Public Class AD  ' eAgentur.xtbl.AD gen - Klasse enthält Konstanten für Tabellen und Felder
	''' <summary>
	''' Every key in AD begins with this value, and so does the lookup in Table. Changing it renames
	''' every field key at once. Because these are Const values, code compiled against the old value
	''' keeps that value until it is rebuilt.
	''' </summary>
	Public Const TableID As String = "B0"
	
	''' <summary>
	''' The "000" suffix is reused for ID in every class, so AD.ID is "B0000" and AM.ID is "B1000".
	''' Only the two-character prefix tells the tables apart.
	''' </summary>
	Public Const ID As String = TableID & "000"
	Public Const TypName As String = TableID & "500"
	Public Const LinkSuchname As String = TableID & "501"
	Public Const AdresseKurz As String = TableID & "502"
	Public Const VerwendungKurz As String = TableID & "503"
	Public Const UngueltigKurz As String = TableID & "504"
	''' <summary>
	''' Suffixes in this class are not declared in numeric order. "302" here, and "400" to "416"
	''' further down, sit among keys in the 5xx to 9xx range, so a member's position says nothing
	''' about where its key sorts.
	''' </summary>
	Public Const InheritanceTaxOffice As String = TableID & "302"
	Public Const FinanzamtID As String = TableID & "602"
	''' <summary>
	''' Marked Obsolete, so any reference compiles with a warning. The constant still yields
	''' "B0606", and its suffix stays taken within this class.
	''' </summary>
	<Obsolete> Public Const Sprache As String = TableID & "606"
	Public Const Staat As String = TableID & "608"
	Public Const VertragsNr As String = TableID & "620"
	''' <summary>
	''' The suffix "6B0" ends with this class's own TableID, so the full key "B06B0" contains "B0"
	''' twice. Several other classes give this same suffix the name AddressID.
	''' </summary>
	Public Const ParentID As String = TableID & "6B0"
	Public Const Produkt As String = TableID & "720"
	Public Const Anrede As String = TableID & "802"
	Public Const Titel As String = TableID & "803"
	Public Const Vorname As String = TableID & "804"
	Public Const Nachname As String = TableID & "805"
	Public Const CO As String = TableID & "806"
	Public Const Strasse As String = TableID & "807"
	Public Const Land As String = TableID & "808"
	Public Const PLZ As String = TableID & "809"
	Public Const Wohnort As String = TableID & "810"
	Public Const Funktion As String = TableID & "811"
	Public Const Briefanrede As String = TableID & "812"
	Public Const Adressfeld As String = TableID & "813"
	Public Const TelPriv1 As String = TableID & "815"
	Public Const TelPriv2 As String = TableID & "816"
	Public Const Tel1 As String = TableID & "817"
	Public Const Tel2 As String = TableID & "818"
	Public Const FaxPriv1 As String = TableID & "819"
	Public Const Fax1 As String = TableID & "820"
	Public Const EMailPriv1 As String = TableID & "821"
	Public Const EMail1 As String = TableID & "822"
	Public Const TelMobilPriv1 As String = TableID & "823"
	Public Const TelMobil1 As String = TableID & "824"
	Public Const WebPriv1 As String = TableID & "825"
	Public Const Web1 As String = TableID & "826"
	Public Const Bemerkung As String = TableID & "827"
	Public Const Familienstand As String = TableID & "828"
	Public Const Bildung As String = TableID & "829"
	Public Const Finanzamt As String = TableID & "830"
	Public Const SteuerNr As String = TableID & "831"
	Public Const SteuerID As String = TableID & "832"
	Public Const GebDat As String = TableID & "833"
	Public Const GebOrt As String = TableID & "834"
	Public Const GebLand As String = TableID & "835"
	Public Const GebName As String = TableID & "836"
	Public Const TodDat As String = TableID & "837"
	Public Const Sektor As String = TableID & "838"
	Public Const PeP As String = TableID & "839"
	Public Const PePFunktion As String = TableID & "840"
	Public Const Rechtsfaehigkeit As String = TableID & "841"
	Public Const Berufsgruppe As String = TableID & "842"
	Public Const AbwSuchname As String = TableID & "843"
	Public Const AbwAdressfeld As String = TableID & "844"
	''' <summary>
	''' GeoQuery, Breitengrad and Laengengrad take the consecutive suffixes "845", "846" and "847",
	''' which yields the keys "B0845" to "B0847".
	''' </summary>
	Public Const GeoQuery As String = TableID & "845"
	Public Const Breitengrad As String = TableID & "846"
	Public Const Laengengrad As String = TableID & "847"
	Public Const VorbriefTyp As String = TableID & "848"
	Public Const NameZusatz As String = TableID & "849"
	Public Const GwGSorgfalt As String = TableID & "850"
	Public Const Selbstauskunft As String = TableID & "851"
	''' <summary>
	''' FatcaCrsStatus is obsolete, but its neighbours StatusFatca "856" and StatusCrs "857" are
	''' not. Only references to this one produce a compiler warning.
	''' </summary>
	<Obsolete> Public Const FatcaCrsStatus As String = TableID & "852"
	Public Const FatcaCrsKlassifizierung As String = TableID & "853"
	Public Const GIIN As String = TableID & "854"
	Public Const WebGreeting As String = TableID & "855"
	Public Const StatusFatca As String = TableID & "856"
	Public Const StatusCrs As String = TableID & "857"
	Public Const PePChecked As String = TableID & "858"
	Public Const PePProgram As String = TableID & "859"
	Public Const LEI As String = TableID & "860"
	Public Const Firma As String = TableID & "870"
	Public Const FirmaZusatz As String = TableID & "871"
	Public Const FirmaSitz As String = TableID & "872"
	Public Const FirmaGruendung As String = TableID & "873"
	Public Const RegisterNr As String = TableID & "874"
	Public Const Registergericht As String = TableID & "875"
	Public Const Rechtsform As String = TableID & "876"
	Public Const UStID As String = TableID & "877"
	Public Const HREintragung As String = TableID & "878"
	Public Const HRLoeschung As String = TableID & "879"
	Public Const FirmaAufloesung As String = TableID & "880"
	Public Const ZusVornamen As String = TableID & "881"
	Public Const OptIn As String = TableID & "883"
	Public Const Betreff As String = TableID & "884"
	<Obsolete> Public Const Vorbrief As String = TableID & "885"
	Public Const AbwCO As String = TableID & "886"
	Public Const Ungueltig As String = TableID & "887"
	Public Const VersandArt As String = TableID & "888"
	Public Const VersandSperre As String = TableID & "889"
	Public Const Suchname As String = TableID & "890"
	Public Const Typ As String = TableID & "891"
	Public Const Verwendung As String = TableID & "892"
	Public Const VerwendungOption As String = TableID & "893"
	Public Const SonderFall As String = TableID & "894"
	Public Const Link As String = TableID & "895"
	Public Const Rolle As String = TableID & "896"
	Public Const CRMSyncOff As String = TableID & "897"
	Public Const AnteilProzent As String = TableID & "898"
	''' <summary>
	''' DupIgnore and IgnoreDup differ only in word order, yet they map to distinct keys: "B0899"
	''' here and "B0400" on the next line. Swapping the names silently addresses a different field.
	''' </summary>
	Public Const DupIgnore As String = TableID & "899"
	Public Const IgnoreDup As String = TableID & "400"
	''' <summary>
	''' Image and ImageType are obsolete here at "401" and "402". MO declares members with the same
	''' names at "819" and "820" without the attribute, so the warning depends on which class
	''' qualifies the name.
	''' </summary>
	<Obsolete> Public Const Image As String = TableID & "401"
	<Obsolete> Public Const ImageType As String = TableID & "402"
	Public Const WorldCheckOneCaseId As String = TableID & "403"
	Public Const MLEntryID As String = TableID & "404"
	Public Const NewsletterID As String = TableID & "405"
	Public Const RoleValidFrom As String = TableID & "406"
	Public Const RoleValidUntil As String = TableID & "407"
	''' <summary>
	''' Locale "408" sits in the 4xx block, while the obsolete Sprache uses "606". They are separate
	''' keys, and nothing in this class maps one onto the other.
	''' </summary>
	Public Const Locale As String = TableID & "408"
	Public Const DeathCity As String = TableID & "409"
	Public Const DeathCountry As String = TableID & "410"
	Public Const DeathRegistryOffice As String = TableID & "411"
	Public Const DeathRegisterNumber As String = TableID & "412"
	Public Const KindOfShare As String = TableID & "414"
	Public Const InLiquidation As String = TableID & "415"
	Public Const EconomyIdNr As String = TableID & "416"
	''' <summary>
	''' The block from "900" to "999" recurs under the same names in many classes. AD.Changed is
	''' "B0900" and AM.Changed is "B1900", differing only by prefix, so the class qualifier decides
	''' which table is meant.
	''' </summary>
	Public Const Changed As String = TableID & "900"
	Public Const ReplicationDate As String = TableID & "901"
	Public Const Created As String = TableID & "903"
	Public Const CreatedBy As String = TableID & "904"
	Public Const Modified As String = TableID & "907"
	Public Const ModifiedBy As String = TableID & "908"
	Public Const ExtID As String = TableID & "912"
	Public Const HideLog As String = TableID & "913"
	Public Const ConfigHash As String = TableID & "914"
	Public Const ConfigPath As String = TableID & "917"
	''' <summary>
	''' Search takes "930" here, as in LE, SP and WE, while KV puts Bezeichner on that same suffix.
	''' </summary>
	Public Const Search As String = TableID & "930"
	Public Const Owner As String = TableID & "999"
	''' <summary>
	''' Does no caching. Each read indexes mdGlobals.TableMap with TableID at the moment of the
	''' call, so the result follows whatever that map holds then.
	''' </summary>
	Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
		Get
			Return mdGlobals.TableMap(TableID)
		End Get
	End Property
End Class

''' <summary>
''' A small key set: ID, Name, Muster and the audit block. Like TA, it also has Version at "916".
''' </summary>
Public Class AM  ' eAgentur.xtbl.AM gen - Klasse enthält Konstanten für Tabellen und Felder
	Public Const TableID As String = "B1"
	
	Public Const ID As String = TableID & "000"
	Public Const Name As String = TableID & "800"
	Public Const Muster As String = TableID & "801"
	Public Const Changed As String = TableID & "900"
	Public Const ReplicationDate As String = TableID & "901"
	Public Const Created As String = TableID & "903"
	Public Const CreatedBy As String = TableID & "904"
	Public Const Modified As String = TableID & "907"
	Public Const ModifiedBy As String = TableID & "908"
	Public Const ConfigHash As String = TableID & "914"
	''' <summary>
	''' Version is "916" here and in TA, but FE's Version is "803". The same member name does not
	''' fix the same suffix across classes.
	''' </summary>
	Public Const Version As String = TableID & "916"
	Public Const ConfigPath As String = TableID & "917"
	Public Const Owner As String = TableID & "999"
	''' <summary>
	''' Same lookup as AD.Table, here keyed by "B1".
	''' </summary>
	Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
		Get
			Return mdGlobals.TableMap(TableID)
		End Get
	End Property
End Class

''' <summary>
''' Its AddressID "6B0" and AdditionalAddressID "3B0" both end in AD's TableID. The leading digit
''' keeps the full keys "B26B0" and "B23B0" apart.
''' </summary>
Public Class KV  ' eAgentur.xtbl.KV gen - Klasse enthält Konstanten für Tabellen und Felder
	Public Const TableID As String = "B2"
	
	Public Const ID As String = TableID & "000"
	Public Const AdditionalAddressID As String = TableID & "3B0"
	Public Const MgNr As String = TableID & "610"
	Public Const BeNr As String = TableID & "650"
	Public Const AddressID As String = TableID & "6B0"
	Public Const Inhaber As String = TableID & "800"
	''' <summary>
	''' BIC, IBAN, Bank, BLZ and KontoNr take consecutive suffixes from "801" to "805". The account
	''' holder, Inhaber, sits just before them at "800".
	''' </summary>
	Public Const BIC As String = TableID & "801"
	Public Const IBAN As String = TableID & "802"
	Public Const Bank As String = TableID & "803"
	Public Const BLZ As String = TableID & "804"
	Public Const KontoNr As String = TableID & "805"
	Public Const Land As String = TableID & "806"
	Public Const KontoArt As String = TableID & "807"
	Public Const Sperrgrund As String = TableID & "808"
	Public Const Currency As String = TableID & "809"
	''' <summary>
	''' Obsolete, so references warn at compile time. Its key "B2810" still resolves normally.
	''' </summary>
	<Obsolete> Public Const Gemeinschaftskonto As String = TableID & "810"
	Public Const CryptoData As String = TableID & "811"
	Public Const CredentialName As String = TableID & "812"
	Public Const Changed As String = TableID & "900"
	Public Const ReplicationDate As String = TableID & "901"
	Public Const Created As String = TableID & "903"
	Public Const CreatedBy As String = TableID & "904"
	Public Const Modified As String = TableID & "907"
	Public Const ModifiedBy As String = TableID & "908"
	''' <summary>
	''' Verified and VerifiedBy take "910" and "911" here and in SP. DU and TD put Approved and
	''' ApprovedBy on those same suffixes.
	''' </summary>
	Public Const Verified As String = TableID & "910"
	Public Const VerifiedBy As String = TableID & "911"
	Public Const ExtID As String = TableID & "912"
	Public Const HideLog As String = TableID & "913"
	''' <summary>
	''' Bezeichner takes "930", the suffix that AD, LE, SP and WE call Search.
	''' </summary>
	Public Const Bezeichner As String = TableID & "930"
	Public Const Owner As String = TableID & "999"
	Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
		Get
			Return mdGlobals.TableMap(TableID)
		End Get
	End Property
End Class

''' <summary>
''' Mixes keys that carry letters with the document fields in the 800 block. Keys such as "B367L"
''' cannot be parsed as numbers, so they must be compared as strings.
''' </summary>
Public Class LE  ' eAgentur.xtbl.LE gen - Klasse enthält Konstanten für Tabellen und Felder
	Public Const TableID As String = "B3"
	
	Public Const ID As String = TableID & "000"
	Public Const MgNr As String = TableID & "610"
	Public Const BeNr As String = TableID & "650"
	Public Const AddressID As String = TableID & "6B0"
	''' <summary>
	''' EreignisID is obsolete here with suffix "672", while WE's obsolete EreignisID uses "670". In
	''' both classes, the EventReferenceID on the next line shares the same suffix "67L".
	''' </summary>
	<Obsolete> Public Const EreignisID As String = TableID & "672"
	Public Const EventReferenceID As String = TableID & "67L"
	Public Const DocumentNr As String = TableID & "800"
	Public Const DocumentType As String = TableID & "801"
	''' <summary>
	''' ValidFrom is "802" here, but "800" in AU and SM and "803" in MU. Key building cannot assume
	''' one suffix per member name.
	''' </summary>
	Public Const ValidFrom As String = TableID & "802"
	Public Const ValidUntil As String = TableID & "803"
	Public Const Aussteller As String = TableID & "804"
	Public Const AusstOrt As String = TableID & "805"
	Public Const Partner As String = TableID & "806"
	Public Const AusstLand As String = TableID & "807"
	Public Const Geprueft As String = TableID & "808"
	Public Const Vorgelegt As String = TableID & "809"
	Public Const Bemerkung As String = TableID & "810"
	Public Const Vorgang As String = TableID & "811"
	''' <summary>
	''' Vorgang, VorgangURL and VorgangStatus take consecutive suffixes from "811" to "813".
	''' ChangedData "814" is a separate key from the audit field Changed "900".
	''' </summary>
	Public Const VorgangURL As String = TableID & "812"
	Public Const VorgangStatus As String = TableID & "813"
	Public Const ChangedData As String = TableID & "814"
	Public Const CaseExpiration As String = TableID & "815"
	Public Const Changed As String = TableID & "900"
	Public Const ReplicationDate As String = TableID & "901"
	Public Const Created As String = TableID & "903"
	Public Const CreatedBy As String = TableID & "904"
	Public Const Modified As String = TableID & "907"
	Public Const ModifiedBy As String = TableID & "908"
	Public Const ExtID As String = TableID & "912"
	Public Const HideLog As String = TableID & "913"
	Public Const Search As String = TableID & "930"
	Public Const Owner As String = TableID & "999"
	''' <summary>
	''' Same TableMap lookup, keyed by "B3".
	''' </summary>
	Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
		Get
			Return mdGlobals.TableMap(TableID)
		End Get
	End Property
End Class

''' <summary>
''' StB "3B0" and AddressID "6B0" both end with AD's TableID. This is the same pair of suffixes that
''' KV uses under the names AdditionalAddressID and AddressID.
''' </summary>
Public Class AU  ' eAgentur.xtbl.AU gen - Klasse enthält Konstanten für Tabellen und Felder
	Public Const TableID As String = "B4"
	
	Public Const ID As String = TableID & "000"
	Public Const StB As String = TableID & "3B0"
	Public Const AddressID As String = TableID & "6B0"
	Public Const ValidFrom As String = TableID & "800"
	Public Const Land As String = TableID & "802"
	Public Const Finanzamt As String = TableID & "803"
	Public Const SteuerNr As String = TableID & "804"
	Public Const StAusl As String = TableID & "805"
	Public Const UnbeschrStPfl As String = TableID & "806"
	''' <summary>
	''' StJahrVon "807" and StJahrBis "808" form a consecutive from/to pair. ValidFrom, on "800", is
	''' kept separate.
	''' </summary>
	Public Const StJahrVon As String = TableID & "807"
	Public Const StJahrBis As String = TableID & "808"
	Public Const Familienstand As String = TableID & "809"
	Public Const StErklPfl As String = TableID & "810"
	Public Const FremdStB As String = TableID & "811"
	Public Const UK_Vollmacht_64_8 As String = TableID & "830"
	Public Const UK_DocA As String = TableID & "831"
	''' <summary>
	''' The 850 to 857 block holds numbered pairs. Vorausz1 and Vorausz2 are "852" and "853", but
	''' Zahllast1 is "854", so a field's second instance is not its first plus a fixed offset across
	''' all pairs.
	''' </summary>
	Public Const ZahllastVJ As String = TableID & "850"
	Public Const VorauszVJ As String = TableID & "851"
	Public Const Vorausz1 As String = TableID & "852"
	Public Const Vorausz2 As String = TableID & "853"
	Public Const Zahllast1 As String = TableID & "854"
	Public Const Zahllast2 As String = TableID & "855"
	Public Const Kurs1 As String = TableID & "856"
	Public Const Kurs2 As String = TableID & "857"
	''' <summary>
	''' PName, PVorname and PGebDat take "870" to "872". They are distinct from AD's Nachname "805",
	''' Vorname "804" and GebDat "833" in both prefix and suffix.
	''' </summary>
	Public Const PName As String = TableID & "870"
	Public Const PVorname As String = TableID & "871"
	Public Const PGebDat As String = TableID & "872"
	Public Const Changed As String = TableID & "900"
	Public Const ReplicationDate As String = TableID & "901"
	Public Const Created As String = TableID & "903"
	Public Const CreatedBy As String = TableID & "904"
	Public Const Modified As String = TableID & "907"
	Public Const ModifiedBy As String = TableID & "908"
	''' <summary>
	''' AU has HideLog "913" but declares no ExtID "912", unlike AD, KV and LE.
	''' </summary>
	Public Const HideLog As String = TableID & "913"
	Public Const Owner As String = TableID & "999"
	Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
		Get
			Return mdGlobals.TableMap(TableID)
		End Get
	End Property
End Class

''' <summary>
''' Holds two value and unit pairs on separate ranges: VValue and VUnit at "500" and "501", and
''' CalcValue and CalcUnit at "806" and "807".
''' </summary>
Public Class SM  ' eAgentur.xtbl.SM gen - Klasse enthält Konstanten für Tabellen und Felder
	Public Const TableID As String = "B5"
	
	Public Const ID As String = TableID & "000"
	Public Const VValue As String = TableID & "500"
	Public Const VUnit As String = TableID & "501"
	Public Const MgNr As String = TableID & "610"
	Public Const AddressID As String = TableID & "6B0"
	''' <summary>
	''' Product uses "621" here, as do MO.Product and DU.Produkt. AD's Produkt is "720", so the name
	''' does not pin down the suffix.
	''' </summary>
	Public Const Product As String = TableID & "621"
	Public Const ValidFrom As String = TableID & "800"
	Public Const ValidUntil As String = TableID & "801"
	Public Const Typ As String = TableID & "802"
	''' <summary>
	''' KiStSatz, KiStOrg and KiStFehler occupy "803" to "805", between Typ "802" and CalcValue
	''' "806".
	''' </summary>
	Public Const KiStSatz As String = TableID & "803"
	Public Const KiStOrg As String = TableID & "804"
	Public Const KiStFehler As String = TableID & "805"
	Public Const CalcValue As String = TableID & "806"
	Public Const CalcUnit As String = TableID & "807"
	Public Const Changed As String = TableID & "900"
	Public Const ReplicationDate As String = TableID & "901"
	Public Const Created As String = TableID & "903"
	Public Const CreatedBy As String = TableID & "904"
	Public Const Modified As String = TableID & "907"
	Public Const ModifiedBy As String = TableID & "908"
	Public Const Owner As String = TableID & "999"
	Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
		Get
			Return mdGlobals.TableMap(TableID)
		End Get
	End Property
End Class

''' <summary>
''' Its keys run from "800" to "812" under the prefix "B9". Suchname here is "809", while AD's
''' Suchname is "890", so "B9809" and "B0890" differ in both parts.
''' </summary>
Public Class TA  ' eAgentur.xtbl.TA gen - Klasse enthält Konstanten für Tabellen und Felder
	Public Const TableID As String = "B9"
	
	Public Const ID As String = TableID & "000"
	Public Const Name As String = TableID & "800"
	''' <summary>
	''' RechtsFaehigkeit differs only in case from AD.Rechtsfaehigkeit. VB names ignore case, so
	''' only the class qualifier selects "B9801" rather than "B0841".
	''' </summary>
	Public Const RechtsFaehigkeit As String = TableID & "801"
	Public Const AnzMitglieder As String = TableID & "802"
	Public Const QuellAdressTypen As String = TableID & "803"
	Public Const ZielAdressTypen As String = TableID & "804"
	Public Const Art As String = TableID & "805"
	Public Const Teilhaber As String = TableID & "806"
	Public Const Suchname As String = TableID & "809"
	''' <summary>
	''' AdresseFuerBeteiligung, AdresseFuerVertrag and AdresseAllgemein take "810", "811" and "812".
	''' They are plain fields of this table, not "6B0"-style suffixes.
	''' </summary>
	Public Const AdresseFuerBeteiligung As String = TableID & "810"
	Public Const AdresseFuerVertrag As String = TableID & "811"
	Public Const AdresseAllgemein As String = TableID & "812"
	Public Const Changed As String = TableID & "900"
	Public Const ReplicationDate As String = TableID & "901"
	Public Const Created As String = TableID & "903"
	Public Const CreatedBy As String = TableID & "904"
	Public Const Modified As String = TableID & "907"
	Public Const ModifiedBy As String = TableID & "908"
	Public Const ConfigHash As String = TableID & "914"
	Public Const Version As String = TableID & "916"
	Public Const ConfigPath As String = TableID & "917"
	Public Const Owner As String = TableID & "999"
	Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
		Get
			Return mdGlobals.TableMap(TableID)
		End Get
	End Property
End Class

''' <summary>
''' A short key set with Typ, Version, GueltigBis, Counter and Number. Its TableID "C0" reappears as
''' the tail of FD's "6C0" suffix.
''' </summary>
Public Class FE  ' eAgentur.xtbl.FE gen - Klasse enthält Konstanten für Tabellen und Felder
	Public Const TableID As String = "C0"
	
	Public Const ID As String = TableID & "000"
	Public Const Typ As String = TableID & "802"
	''' <summary>
	''' Version here is "803", unlike the "916" used by AM and TA.
	''' </summary>
	Public Const Version As String = TableID & "803"
	Public Const GueltigBis As String = TableID & "804"
	Public Const Counter As String = TableID & "805"
	Public Const Number As String = TableID & "806"
	Public Const Changed As String = TableID & "900"
	Public Const ReplicationDate As String = TableID & "901"
	Public Const Created As String = TableID & "903"
	Public Const CreatedBy As String = TableID & "904"
	Public Const Owner As String = TableID & "999"
	Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
		Get
			Return mdGlobals.TableMap(TableID)
		End Get
	End Property
End Class

''' <summary>
''' FremderfassungsID "6C0" ends in FE's TableID, which gives the key "C16C0". Apart from that, FD
''' keeps only three field keys and a short audit block.
''' </summary>
Public Class FD  ' eAgentur.xtbl.FD gen - Klasse enthält Konstanten für Tabellen und Felder
	Public Const TableID As String = "C1"
	
	Public Const ID As String = TableID & "000"
	Public Const FremderfassungsID As String = TableID & "6C0"
	Public Const Feld As String = TableID & "800"
	''' <summary>
	''' Feld "800" and FieldID "801" are separate keys despite their similar names.
	''' </summary>
	Public Const FieldID As String = TableID & "801"
	Public Const Wert As String = TableID & "802"
	Public Const Changed As String = TableID & "900"
	Public Const ReplicationDate As String = TableID & "901"
	Public Const Owner As String = TableID & "999"
	Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
		Get
			Return mdGlobals.TableMap(TableID)
		End Get
	End Property
End Class

''' <summary>
''' TargetID, TargetTable and TargetOwner at "800" to "802" mirror ConcernID, ConcernTable and
''' ConcernOwner at "805" to "807". The result is two parallel triples offset by five.
''' </summary>
Public Class LK  ' eAgentur.xtbl.LK gen - Klasse enthält Konstanten für Tabellen und Felder
	Public Const TableID As String = "C4"
	
	Public Const ID As String = TableID & "000"
	Public Const TargetID As String = TableID & "800"
	Public Const TargetTable As String = TableID & "801"
	Public Const TargetOwner As String = TableID & "802"
	Public Const TargetZusatzID As String = TableID & "803"
	Public Const Comment As String = TableID & "804"
	Public Const ConcernID As String = TableID & "805"
	Public Const ConcernTable As String = TableID & "806"
	Public Const ConcernOwner As String = TableID & "807"
	''' <summary>
	''' Type is a VB keyword, so the brackets let it be declared as a member name. The same escaping
	''' appears later for [Error], [Interface] and [Date].
	''' </summary>
	Public Const [Type] As String = TableID & "808"
	Public Const Seqnb As String = TableID & "809"
	Public Const Changed As String = TableID & "900"
	''' <summary>
	''' Spelled Replicationdate here and in several later classes. Since VB ignores case,
	''' LK.ReplicationDate refers to this same constant "C4901".
	''' </summary>
	Public Const Replicationdate As String = TableID & "901"
	Public Const Owner As String = TableID & "999"
	Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
		Get
			Return mdGlobals.TableMap(TableID)
		End Get
	End Property
End Class

''' <summary>
''' Its TableID "C5" is the tail of IL's Spooler suffix "6C5". Its own AddressID "6B0" ends in AD's
''' TableID.
''' </summary>
Public Class SP  ' eAgentur.xtbl.SP gen - Klasse enthält Konstanten für Tabellen und Felder
	Public Const TableID As String = "C5"
	
	Public Const ID As String = TableID & "000"
	Public Const AddressID As String = TableID & "6B0"
	Public Const Providertyp As String = TableID & "800"
	Public Const Startdatum As String = TableID & "801"
	Public Const BatchID As String = TableID & "802"
	Public Const JobID As String = TableID & "803"
	Public Const JobStatus As String = TableID & "804"
	Public Const QuellobjektID As String = TableID & "805"
	''' <summary>
	''' DocumentData, DocumentDataType and DocumentPath take "806" to "808". DU also has a
	''' DocumentPath, but at "801".
	''' </summary>
	Public Const DocumentData As String = TableID & "806"
	Public Const DocumentDataType As String = TableID & "807"
	Public Const DocumentPath As String = TableID & "808"
	Public Const AdditionalInfos As String = TableID & "809"
	Public Const ZusatzID As String = TableID & "810"
	Public Const History As String = TableID & "811"
	Public Const Message As String = TableID & "812"
	Public Const PrintJob As String = TableID & "813"
	Public Const Sender As String = TableID & "814"
	Public Const LetterReason As String = TableID & "816"
	Public Const Trials As String = TableID & "817"
	Public Const DueDate As String = TableID & "818"
	Public Const Changed As String = TableID & "900"
	Public Const Replicationdate As String = TableID & "901"
	Public Const Created As String = TableID & "903"
	Public Const CreatedBy As String = TableID & "904"
	Public Const Modified As String = TableID & "907"
	Public Const ModifiedBy As String = TableID & "908"
	''' <summary>
	''' Verified and VerifiedBy use "910" and "911", as in KV.
	''' </summary>
	Public Const Verified As String = TableID & "910"
	Public Const VerifiedBy As String = TableID & "911"
	Public Const Search As String = TableID & "930"
	Public Const Owner As String = TableID & "999"
	Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
		Get
			Return mdGlobals.TableMap(TableID)
		End Get
	End Property
End Class

''' <summary>
''' ParentID "6C6" ends in DU's own TableID, so its key "C66C6" contains the prefix twice.
''' MeldungsID "6Q0" and MeldungsKopfID "6Q3" have the same shape: a 6 followed by two characters.
''' </summary>
Public Class DU  ' eAgentur.xtbl.DU gen - Klasse enthält Konstanten für Tabellen und Felder
	Public Const TableID As String = "C6"
	
	Public Const ID As String = TableID & "000"
	Public Const MeldungsTyp As String = TableID & "500"
	Public Const Produkt As String = TableID & "621"
	Public Const Report As String = TableID & "690"
	Public Const MeldungsID As String = TableID & "6Q0"
	Public Const MeldungsKopfID As String = TableID & "6Q3"
	Public Const ParentID As String = TableID & "6C6"
	Public Const [Type] As String = TableID & "800"
	Public Const DocumentPath As String = TableID & "801"
	Public Const History As String = TableID & "802"
	''' <summary>
	''' Error is a VB keyword, so it is escaped with brackets to become a field name. Its key is
	''' "C6803".
	''' </summary>
	Public Const [Error] As String = TableID & "803"
	''' <summary>
	''' Submitted and SubmittedBy are "804" and "805", and Invalidated and InvalidatedBy are "806"
	''' and "807". Each action keeps its timestamp and user keys adjacent.
	''' </summary>
	Public Const Submitted As String = TableID & "804"
	Public Const SubmittedBy As String = TableID & "805"
	Public Const Invalidated As String = TableID & "806"
	Public Const InvalidatedBy As String = TableID & "807"
	Public Const SubmissionType As String = TableID & "808"
	Public Const Changed As String = TableID & "900"
	Public Const Replicationdate As String = TableID & "901"
	Public Const Created As String = TableID & "903"
	Public Const CreatedBy As String = TableID & "904"
	Public Const Modified As String = TableID & "907"
	Public Const ModifiedBy As String = TableID & "908"
	''' <summary>
	''' Approved and ApprovedBy reuse "910" and "911", the suffixes that KV and SP name Verified and
	''' VerifiedBy.
	''' </summary>
	Public Const Approved As String = TableID & "910"
	Public Const ApprovedBy As String = TableID & "911"
	Public Const Owner As String = TableID & "999"
	Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
		Get
			Return mdGlobals.TableMap(TableID)
		End Get
	End Property
End Class

''' <summary>
''' Its TableID "C7" is the tail of IL's Relation suffix "6C7". Its Target triple uses "800" to
''' "802", as LK's does.
''' </summary>
Public Class IR  ' eAgentur.xtbl.IR gen - Klasse enthält Konstanten für Tabellen und Felder
	Public Const TableID As String = "C7"
	
	Public Const ID As String = TableID & "000"
	Public Const TargetID As String = TableID & "800"
	Public Const TargetTable As String = TableID & "801"
	Public Const TargetOwner As String = TableID & "802"
	''' <summary>
	''' Interface is a VB keyword, so the brackets make it usable as a member name with the key
	''' "C7803".
	''' </summary>
	Public Const [Interface] As String = TableID & "803"
	Public Const InterfacePartner As String = TableID & "804"
	''' <summary>
	''' SubmittedId "805" and Submitted "806" are distinct keys. DU also has a member named
	''' Submitted, but at "804".
	''' </summary>
	Public Const SubmittedId As String = TableID & "805"
	Public Const Submitted As String = TableID & "806"
	Public Const Imported As String = TableID & "807"
	Public Const Changed As String = TableID & "900"
	Public Const Replicationdate As String = TableID & "901"
	Public Const Created As String = TableID & "903"
	Public Const CreatedBy As String = TableID & "904"
	Public Const ExtID As String = TableID & "912"
	Public Const Owner As String = TableID & "999"
	Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
		Get
			Return mdGlobals.TableMap(TableID)
		End Get
	End Property
End Class

''' <summary>
''' Spooler "6C5" and Relation "6C7" end in the TableIDs of SP and IR, so their keys "C86C5" and
''' "C86C7" embed those prefixes.
''' </summary>
Public Class IL  ' eAgentur.xtbl.IL gen - Klasse enthält Konstanten für Tabellen und Felder
	Public Const TableID As String = "C8"
	
	Public Const ID As String = TableID & "000"
	Public Const Spooler As String = TableID & "6C5"
	Public Const Relation As String = TableID & "6C7"
	''' <summary>
	''' RequestURL through ResponseHeader occupy every suffix from "800" to "808", with no gaps.
	''' </summary>
	Public Const RequestURL As String = TableID & "800"
	Public Const Payload As String = TableID & "801"
	Public Const ResponseCode As String = TableID & "802"
	Public Const Response As String = TableID & "803"
	Public Const Caller As String = TableID & "804"
	Public Const Method As String = TableID & "805"
	Public Const Header As String = TableID & "806"
	Public Const RequestTime As String = TableID & "807"
	Public Const ResponseHeader As String = TableID & "808"
	Public Const Changed As String = TableID & "900"
	Public Const Replicationdate As String = TableID & "901"
	Public Const Created As String = TableID & "903"
	Public Const CreatedBy As String = TableID & "904"
	Public Const Owner As String = TableID & "999"
	Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
		Get
			Return mdGlobals.TableMap(TableID)
		End Get
	End Property
End Class

''' <summary>
''' Carries several suffixes that end in other classes' TableIDs: "6G1" ends in WA's, "6B0" and
''' "7B0" in AD's, and "6G0" in its own. "62B", "66A" and "67L" follow the same three-character
''' form.
''' </summary>
Public Class WE  ' eAgentur.xtbl.WE gen - Klasse enthält Konstanten für Tabellen und Felder
	Public Const TableID As String = "G0"
	
	Public Const ID As String = TableID & "000"
	Public Const WertArtCategory As String = TableID & "500"
	Public Const WertArtBezeichnung As String = TableID & "501"
	Public Const Booked As String = TableID & "502"
	Public Const VertragsNr As String = TableID & "620"
	Public Const WirtschaftsPeriode As String = TableID & "62B"
	Public Const Transaction As String = TableID & "66A"
	''' <summary>
	''' Obsolete, with suffix "670". Its replacement EventReferenceID "67L" is shared with LE.
	''' </summary>
	<Obsolete> Public Const EreignisID As String = TableID & "670"
	Public Const EventReferenceID As String = TableID & "67L"
	Public Const BetNr As String = TableID & "680"
	Public Const AddressID As String = TableID & "6B0"
	Public Const ParentID As String = TableID & "6G0"
	Public Const WertArt As String = TableID & "6G1"
	''' <summary>
	''' Vertrieb "7B0" also ends in "B0", but its leading digit differs. The keys "G07B0" and
	''' "G06B0" differ only in that one character.
	''' </summary>
	Public Const Vertrieb As String = TableID & "7B0"
	Public Const BuchungsText As String = TableID & "800"
	Public Const BuchungsSumme As String = TableID & "801"
	Public Const BuchungsDatum As String = TableID & "802"
	Public Const BelegNr As String = TableID & "803"
	Public Const Bewertung As String = TableID & "804"
	Public Const Veraltet As String = TableID & "805"
	Public Const Bemerkung As String = TableID & "806"
	''' <summary>
	''' The Bewertung keys are spread over "804", "807", "808" and "812". Anything that processes
	''' them together must list each key and cannot rely on a range.
	''' </summary>
	Public Const BewertungStartDatum As String = TableID & "807"
	Public Const BewertungProzent As String = TableID & "808"
	Public Const KorrekturSumme As String = TableID & "809"
	Public Const Anlass As String = TableID & "810"
	Public Const WertArtZusatz As String = TableID & "811"
	Public Const BewertungEndeDatum As String = TableID & "812"
	Public Const Changed As String = TableID & "900"
	Public Const ReplicationDate As String = TableID & "901"
	Public Const Created As String = TableID & "903"
	Public Const CreatedBy As String = TableID & "904"
	Public Const Modified As String = TableID & "907"
	Public Const ModifiedBy As String = TableID & "908"
	Public Const ExtID As String = TableID & "912"
	Public Const Search As String = TableID & "930"
	Public Const Owner As String = TableID & "999"
	Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
		Get
			Return mdGlobals.TableMap(TableID)
		End Get
	End Property
End Class

''' <summary>
''' ParentID "6G1" ends in WA's own TableID. WE and VV use this same suffix under the name WertArt,
''' so WA.ParentID is "G16G1" and WE.WertArt is "G06G1".
''' </summary>
Public Class WA  ' eAgentur.xtbl.WA gen - Klasse enthält Konstanten für Tabellen und Felder
	Public Const TableID As String = "G1"
	
	Public Const ID As String = TableID & "000"
	Public Const ParentID As String = TableID & "6G1"
	Public Const Prozedur As String = TableID & "662"
	Public Const Bezeichnung As String = TableID & "800"
	Public Const Waehrung As String = TableID & "801"
	Public Const Category As String = TableID & "802"
	Public Const Bemerkung As String = TableID & "803"
	''' <summary>
	''' Multiplikator is "804" here but "802" in VV, so the same name maps to different suffixes in
	''' different tables.
	''' </summary>
	Public Const Multiplikator As String = TableID & "804"
	Public Const Sort As String = TableID & "805"
	Public Const Changed As String = TableID & "900"
	Public Const ReplicationDate As String = TableID & "901"
	Public Const Created As String = TableID & "903"
	Public Const CreatedBy As String = TableID & "904"
	Public Const Modified As String = TableID & "907"
	Public Const ModifiedBy As String = TableID & "908"
	Public Const ConfigHash As String = TableID & "914"
	Public Const ConfigPath As String = TableID & "917"
	Public Const Owner As String = TableID & "999"
	Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
		Get
			Return mdGlobals.TableMap(TableID)
		End Get
	End Property
End Class

''' <summary>
''' WertArt "6G1" and WertArt2 "3G1" both end in WA's TableID. The leading digit tells them apart,
''' as with the "6B0" and "3B0" pairs in KV and AU.
''' </summary>
Public Class VV  ' eAgentur.xtbl.VV gen - Klasse enthält Konstanten für Tabellen und Felder
	Public Const TableID As String = "G2"
	
	Public Const ID As String = TableID & "000"
	Public Const ProvType As String = TableID & "633"
	''' <summary>
	''' Gegenkonto2 is "361", while Gegenkonto is "800". The numbered name is neither adjacent to
	''' nor derived from the unnumbered one.
	''' </summary>
	Public Const Gegenkonto2 As String = TableID & "361"
	Public Const Konto As String = TableID & "661"
	Public Const UebertrArt As String = TableID & "66U"
	Public Const WertArt2 As String = TableID & "3G1"
	Public Const WertArt As String = TableID & "6G1"
	''' <summary>
	''' ZahlungsPlan "66P", UebertrArt "66U" and ShareType "68C" contain letters, so these keys must
	''' be handled as strings, never as numbers.
	''' </summary>
	Public Const ZahlungsPlan As String = TableID & "66P"
	Public Const ShareType As String = TableID & "68C"
	Public Const Gegenkonto As String = TableID & "800"
	Public Const BuchungsText As String = TableID & "801"
	Public Const Multiplikator As String = TableID & "802"
	Public Const VAT As String = TableID & "803"
	Public Const Aggregate As String = TableID & "804"
	Public Const UebergBeleg As String = TableID & "805"
	Public Const UebergValuta As String = TableID & "806"
	Public Const Ausbuchen As String = TableID & "807"
	Public Const FWFuellen As String = TableID & "808"
	Public Const BookIn As String = TableID & "809"
	Public Const Changed As String = TableID & "900"
	Public Const ReplicationDate As String = TableID & "901"
	Public Const Created As String = TableID & "903"
	Public Const CreatedBy As String = TableID & "904"
	Public Const Modified As String = TableID & "907"
	Public Const ModifiedBy As String = TableID & "908"
	Public Const ConfigHash As String = TableID & "914"
	Public Const ConfigPath As String = TableID & "917"
	Public Const Owner As String = TableID & "999"
	Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
		Get
			Return mdGlobals.TableMap(TableID)
		End Get
	End Property
End Class

''' <summary>
''' Keys a record that links through "6B0", "621", "608", "664", "698" and "724". Of all these
''' classes, only MO declares ConfigIgnore "915".
''' </summary>
Public Class MO  ' eAgentur.xtbl.MO gen - Klasse enthält Konstanten für Tabellen und Felder
	Public Const TableID As String = "H0"
	
	Public Const ID As String = TableID & "000"
	Public Const Status As String = TableID & "500"
	Public Const AddressID As String = TableID & "6B0"
	Public Const Product As String = TableID & "621"
	''' <summary>
	''' LegalBasis uses "608", the suffix that AD gives to Staat. The full keys "H0608" and "B0608"
	''' still differ by prefix.
	''' </summary>
	Public Const LegalBasis As String = TableID & "608"
	Public Const Currency As String = TableID & "664"
	Public Const Responsible As String = TableID & "698"
	Public Const Vertrieb As String = TableID & "724"
	Public Const Designation As String = TableID & "801"
	Public Const BBkID As String = TableID & "802"
	Public Const BaFinID As String = TableID & "803"
	''' <summary>
	''' LegalEntityID and GIIN are obsolete here, so references warn. AD.GIIN "854" carries no such
	''' attribute.
	''' </summary>
	<Obsolete> Public Const LegalEntityID As String = TableID & "804"
	Public Const Registration As String = TableID & "805"
	Public Const OrganizationalForm As String = TableID & "806"
	Public Const BBkFundtype As String = TableID & "807"
	Public Const BBkInvestmentObjective As String = TableID & "808"
	Public Const BBkIncomeType As String = TableID & "809"
	Public Const MinHoldingPeriod As String = TableID & "810"
	Public Const Notation As String = TableID & "811"
	Public Const ValueGuaranteed As String = TableID & "812"
	Public Const BzStNumber As String = TableID & "813"
	<Obsolete> Public Const GIIN As String = TableID & "814"
	Public Const BBkCompanyNr As String = TableID & "815"
	Public Const EndOfTerm As String = TableID & "816"
	Public Const [Type] As String = TableID & "817"
	Public Const Category As String = TableID & "818"
	''' <summary>
	''' Image and ImageType at "819" and "820" are not obsolete here, unlike AD's Image and
	''' ImageType at "401" and "402".
	''' </summary>
	Public Const Image As String = TableID & "819"
	Public Const ImageType As String = TableID & "820"
	Public Const AccountingClient As String = TableID & "821"
	Public Const BBkAssetType As String = TableID & "822"
	Public Const UsageType As String = TableID & "823"
	Public Const Comment As String = TableID & "824"
	Public Const DontSynchronize As String = TableID & "825"
	Public Const Changed As String = TableID & "900"
	Public Const Replicationdate As String = TableID & "901"
	Public Const Created As String = TableID & "903"
	Public Const CreatedBy As String = TableID & "904"
	Public Const Modified As String = TableID & "907"
	Public Const ModifiedBy As String = TableID & "908"
	Public Const ExtID As String = TableID & "912"
	Public Const ConfigHash As String = TableID & "914"
	Public Const ConfigIgnore As String = TableID & "915"
	Public Const ConfigPath As String = TableID & "917"
	Public Const Owner As String = TableID & "999"
	Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
		Get
			Return mdGlobals.TableMap(TableID)
		End Get
	End Property
End Class

''' <summary>
''' MandatorID "6H0" ends in MO's TableID "H0". AgreementID "6J1" follows the same
''' 6-plus-two-character form.
''' </summary>
Public Class MU  ' eAgentur.xtbl.MU gen - Klasse enthält Konstanten für Tabellen und Felder
	Public Const TableID As String = "H1"
	
	Public Const ID As String = TableID & "000"
	''' <summary>
	''' ShareBegin and ShareEnd at "500" and "501" form one range pair, and ValidFrom and ValidUntil
	''' at "803" and "804" form a second, separate pair.
	''' </summary>
	Public Const ShareBegin As String = TableID & "500"
	Public Const ShareEnd As String = TableID & "501"
	Public Const MandatorID As String = TableID & "6H0"
	Public Const AgreementID As String = TableID & "6J1"
	Public Const Share As String = TableID & "801"
	Public Const Unit As String = TableID & "802"
	Public Const ValidFrom As String = TableID & "803"
	Public Const ValidUntil As String = TableID & "804"
	Public Const [Type] As String = TableID & "805"
	''' <summary>
	''' TotalShare "806" is a separate key from Share "801". They are not derived from each other
	''' here.
	''' </summary>
	Public Const TotalShare As String = TableID & "806"
	Public Const Comment As String = TableID & "807"
	Public Const Reason As String = TableID & "808"
	Public Const Changed As String = TableID & "900"
	Public Const Replicationdate As String = TableID & "901"
	Public Const Created As String = TableID & "903"
	Public Const CreatedBy As String = TableID & "904"
	Public Const Modified As String = TableID & "907"
	Public Const ModifiedBy As String = TableID & "908"
	Public Const ConfigHash As String = TableID & "914"
	Public Const ConfigPath As String = TableID & "917"
	Public Const Owner As String = TableID & "999"
	Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
		Get
			Return mdGlobals.TableMap(TableID)
		End Get
	End Property
End Class

''' <summary>
''' Has one value key, Value "802", with two unit keys: Unit "801" and Unit2 "805". Designation and
''' Source complete the field set.
''' </summary>
Public Class DF  ' eAgentur.xtbl.DF gen - Klasse enthält Konstanten für Tabellen und Felder
	Public Const TableID As String = "H2"
	
	Public Const ID As String = TableID & "000"
	Public Const Designation As String = TableID & "800"
	Public Const Unit As String = TableID & "801"
	Public Const Value As String = TableID & "802"
	''' <summary>
	''' Date is both a VB keyword and a type name, so the brackets are needed to declare it as a
	''' member.
	''' </summary>
	Public Const [Date] As String = TableID & "803"
	Public Const Source As String = TableID & "804"
	Public Const Unit2 As String = TableID & "805"
	Public Const Changed As String = TableID & "900"
	Public Const Replicationdate As String = TableID & "901"
	Public Const Created As String = TableID & "903"
	Public Const CreatedBy As String = TableID & "904"
	Public Const Modified As String = TableID & "907"
	Public Const ModifiedBy As String = TableID & "908"
	Public Const Owner As String = TableID & "999"
	Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
		Get
			Return mdGlobals.TableMap(TableID)
		End Get
	End Property
End Class

''' <summary>
''' Holds two parallel code triples. The first, Code, AlternativeCode and CodeType, uses "500",
''' "800" and "801". The second, Code2, AlternativeCode2 and CodeType2, uses "501", "808" and "809".
''' Only Code2 sits one above its counterpart.
''' </summary>
Public Class DM  ' eAgentur.xtbl.DM gen - Klasse enthält Konstanten für Tabellen und Felder
	Public Const TableID As String = "H3"
	
	Public Const ID As String = TableID & "000"
	Public Const Code As String = TableID & "500"
	Public Const AlternativeCode As String = TableID & "800"
	Public Const CodeType As String = TableID & "801"
	''' <summary>
	''' Declared out of suffix order, between "801" and "808", so its place in the list does not
	''' reflect its key "H3501".
	''' </summary>
	Public Const Code2 As String = TableID & "501"
	Public Const AlternativeCode2 As String = TableID & "808"
	Public Const CodeType2 As String = TableID & "809"
	Public Const TypePerson As String = TableID & "802"
	Public Const TypeEntity As String = TableID & "803"
	Public Const Authority As String = TableID & "804"
	Public Const AssetValue As String = TableID & "805"
	Public Const StructurePosition As String = TableID & "806"
	Public Const Branch As String = TableID & "807"
	Public Const Changed As String = TableID & "900"
	Public Const Replicationdate As String = TableID & "901"
	Public Const Created As String = TableID & "903"
	Public Const CreatedBy As String = TableID & "904"
	Public Const Modified As String = TableID & "907"
	Public Const ModifiedBy As String = TableID & "908"
	Public Const Owner As String = TableID & "999"
	Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
		Get
			Return mdGlobals.TableMap(TableID)
		End Get
	End Property
End Class

''' <summary>
''' TargetTable, TargetID and TargetOwner take "813", "814" and "815" here. LK and IR use "801",
''' "800" and "802", so no shared offset produces these keys.
''' </summary>
Public Class TE  ' eAgentur.xtbl.TE gen - Klasse enthält Konstanten für Tabellen und Felder
	Public Const TableID As String = "I0"
	
	Public Const ID As String = TableID & "000"
	''' <summary>
	''' ReportingType "6Q2" has the 6-plus-two-character form. Vertrieb "724" uses the same suffix
	''' as in MO and TI.
	''' </summary>
	Public Const ReportingType As String = TableID & "6Q2"
	Public Const Vertrieb As String = TableID & "724"
	Public Const ValuesUpdated As String = TableID & "500"
	Public Const StructureUpdated As String = TableID & "501"
	Public Const Name As String = TableID & "800"
	Public Const [Type] As String = TableID & "801"
	Public Const Source As String = TableID & "802"
	Public Const Interval As String = TableID & "803"
	Public Const PeriodCount As String = TableID & "804"
	''' <summary>
	''' Reason "805", Reasons "806" and Reason2 "808" are three distinct keys despite their similar
	''' names.
	''' </summary>
	Public Const Reason As String = TableID & "805"
	Public Const Reasons As String = TableID & "806"
	Public Const AutoUpdate As String = TableID & "807"
	Public Const Reason2 As String = TableID & "808"
	Public Const LevelCount As String = TableID & "809"
	Public Const Level As String = TableID & "810"
	Public Const QuelleQuery As String = TableID & "811"
	Public Const Comment As String = TableID & "812"
	Public Const TargetTable As String = TableID & "813"
	Public Const TargetID As String = TableID & "814"
	Public Const TargetOwner As String = TableID & "815"
	Public Const TargetType As String = TableID & "816"
	Public Const Scenario As String = TableID & "817"
	Public Const DataSource As String = TableID & "818"
	Public Const Active As String = TableID & "819"
	Public Const Changed As String = TableID & "900"
	Public Const ReplicationDate As String = TableID & "901"
	Public Const Created As String = TableID & "903"
	Public Const CreatedBy As String = TableID & "904"
	Public Const Modified As String = TableID & "907"
	Public Const ModifiedBy As String = TableID & "908"
	Public Const Owner As String = TableID & "999"
	Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
		Get
			Return mdGlobals.TableMap(TableID)
		End Get
	End Property
End Class

''' <summary>
''' TimeseriesID "6I0" ends in TE's TableID, and TimeseriesItemID "6I2" ends in TI's. The matching
''' Owner keys swap the leading 6 for a 7, which gives "I17I0" and "I17I2".
''' </summary>
Public Class TU  ' eAgentur.xtbl.TU gen - Klasse enthält Konstanten für Tabellen und Felder
	Public Const TableID As String = "I1"
	
	Public Const ID As String = TableID & "000"
	Public Const TimeseriesID As String = TableID & "6I0"
	Public Const TimeseriesItemID As String = TableID & "6I2"
	Public Const TimeSeriesOwner As String = TableID & "7I0"
	Public Const TimeSeriesItemOwner As String = TableID & "7I2"
	Public Const Sort As String = TableID & "800"
	Public Const Changed As String = TableID & "900"
	Public Const ReplicationDate As String = TableID & "901"
	Public Const Created As String = TableID & "903"
	Public Const CreatedBy As String = TableID & "904"
	Public Const Modified As String = TableID & "907"
	Public Const ModifiedBy As String = TableID & "908"
	Public Const Owner As String = TableID & "999"
	Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
		Get
			Return mdGlobals.TableMap(TableID)
		End Get
	End Property
End Class

''' <summary>
''' StructureItem "6I2" ends in TI's own TableID. ItemType "6I4" and RiskID "6R7" share the
''' 6-plus-two-character form.
''' </summary>
Public Class TI  ' eAgentur.xtbl.TI gen - Klasse enthält Konstanten für Tabellen und Felder
	Public Const TableID As String = "I2"
	
	Public Const ID As String = TableID & "000"
	Public Const StructureItem As String = TableID & "6I2"
	Public Const ItemType As String = TableID & "6I4"
	Public Const RiskID As String = TableID & "6R7"
	Public Const Vertrieb As String = TableID & "724"
	Public Const Name As String = TableID & "800"
	Public Const Comment As String = TableID & "801"
	Public Const Calculation As String = TableID & "802"
	Public Const Style As String = TableID & "803"
	Public Const Unit As String = TableID & "804"
	Public Const Constantly As String = TableID & "805"
	Public Const DataSource As String = TableID & "806"
	Public Const DataParameter As String = TableID & "807"
	Public Const AdditionalName As String = TableID & "808"
	Public Const Precision As String = TableID & "809"
	Public Const Allocation As String = TableID & "810"
	Public Const [Type] As String = TableID & "811"
	Public Const Reason As String = TableID & "812"
	''' <summary>
	''' DataKey is "813" here but "805" in TD, so the same name gives different suffixes in
	''' different tables.
	''' </summary>
	Public Const DataKey As String = TableID & "813"
	Public Const Changed As String = TableID & "900"
	Public Const ReplicationDate As String = TableID & "901"
	Public Const Created As String = TableID & "903"
	Public Const CreatedBy As String = TableID & "904"
	Public Const Modified As String = TableID & "907"
	Public Const ModifiedBy As String = TableID & "908"
	Public Const Owner As String = TableID & "999"
	Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
		Get
			Return mdGlobals.TableMap(TableID)
		End Get
	End Property
End Class

''' <summary>
''' Value, Date and Unit at "801" to "803" are matched by a separate group, FCValue, FCUnit, FCRate
''' and FCDate, at "811" to "814". Transaction "66A" uses the same suffix as in WE.
''' </summary>
Public Class TD  ' eAgentur.xtbl.TD gen - Klasse enthält Konstanten für Tabellen und Felder
	Public Const TableID As String = "I3"
	
	Public Const ID As String = TableID & "000"
	Public Const Transaction As String = TableID & "66A"
	Public Const Text As String = TableID & "800"
	Public Const Value As String = TableID & "801"
	Public Const [Date] As String = TableID & "802"
	Public Const Unit As String = TableID & "803"
	Public Const Reason As String = TableID & "804"
	Public Const DataKey As String = TableID & "805"
	Public Const Comment As String = TableID & "806"
	Public Const JournalDate As String = TableID & "807"
	Public Const JournalUser As String = TableID & "808"
	Public Const [Type] As String = TableID & "809"
	''' <summary>
	''' ContraAccountDataKey "810" is a separate key from DataKey "805". Neither is derived from the
	''' other.
	''' </summary>
	Public Const ContraAccountDataKey As String = TableID & "810"
	Public Const FCValue As String = TableID & "811"
	Public Const FCUnit As String = TableID & "812"
	Public Const FCRate As String = TableID & "813"
	Public Const FCDate As String = TableID & "814"
	Public Const Changed As String = TableID & "900"
	Public Const ReplicationDate As String = TableID & "901"
	Public Const Created As String = TableID & "903"
	Public Const CreatedBy As String = TableID & "904"
	Public Const Modified As String = TableID & "907"
	Public Const ModifiedBy As String = TableID & "908"
	''' <summary>
	''' Approved and ApprovedBy reuse "910" and "911", as in DU.
	''' </summary>
	Public Const Approved As String = TableID & "910"
	Public Const ApprovedBy As String = TableID & "911"
	Public Const ExtID As String = TableID & "912"
	Public Const Owner As String = TableID & "999"
	''' <summary>
	''' Same uncached TableMap lookup as the other classes, keyed by "I3".
	''' </summary>
	Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
		Get
			Return mdGlobals.TableMap(TableID)
		End Get
	End Property
End Class


End Namespace
