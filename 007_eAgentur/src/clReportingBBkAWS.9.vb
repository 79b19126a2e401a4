' Carries one detail row of the enclosing reporting class as a flat set of properties, each a
' plain get/set over a private backing field and tagged with a FieldID code. It also holds a
' shared helper that turns a keyword and a text value into a namespaced XElement. The row object
' does no validation, derivation or cross-checking: every amount, flag, name and date is whatever
' the caller last assigned. ElementOrNothing returns Nothing for empty or "0" text, and LINQ to
' XML ignores Nothing when it is added as content, so optional values can be passed straight into
' a parent element's construction.
Imports eAgentur.Net.Tools
Imports System.Xml.Serialization
Imports mimevel
Imports mimevel.crypto
Imports System.IO.Compression
Imports System.Xml.Linq


Partial Public Class clReportingBBkAWS
    Inherits clReportingBBk

    Partial Public Class clBBkAWS_Details
        Inherits clRowObjectsBase

        ''' <summary>
        ''' The backing fields hold the whole state of one row and nothing here initialises them.
        ''' Strings start as Nothing, Decimal and Integer fields as 0, Boolean fields as False and
        ''' the date as Date.MinValue until the matching property is set.
        ''' </summary>
        Private _AbgangInterneFNr As String
        Private _AbgangName As String
        Private _Abgangsgrund As String
        Private _AbgangSitz As String
        Private _AbgangWirtschaftszweig As String
        ''' <summary>
        ''' Amounts and shares are plain Decimal values with no rounding, scale or range applied. A
        ''' share of 0 and a share that was never assigned look the same to any reader.
        ''' </summary>
        Private _Anteil As Decimal
        Private _Beschaeftigte As Integer
        ''' <summary>
        ''' Date is a value type, so this field can never be Nothing. A caller that needs to know
        ''' whether a balance date was supplied has to compare against Date.MinValue.
        ''' </summary>
        Private _Bilanzstichtag As Date
        Private _FirmaInterneFNr As String
        Private _FirmaLand As String
        Private _FirmaLandOwner As String
        Private _FirmaName As String
        ''' <summary>
        ''' For every Boolean field, False is both the default and a possible explicit answer, so
        ''' "not set" cannot be told apart from "set to False".
        ''' </summary>
        Private _FirmaSelbststaendig As Boolean
        Private _FirmaSitz As String
        Private _FirmaWirtschaftszweig As String
        Private _KaeuferInterneFNr As String
        Private _KaeuferName As String
        Private _KaeuferSitz As String
        Private _KaeuferWirtschaftszweig As String
        Private _LfdNummer As Integer
        Private _Meldeart As String
        Private _Mittelbar As Boolean
        Private _NeuMeldungGrund As String
        ''' <summary>
        ''' Each P-numbered position is stored on its own. No field here is computed from another,
        ''' even where a name mentions a second position.
        ''' </summary>
        Private _P08_AusstehendeEinlagen As Decimal
        Private _P09_MelderAnteilP08 As Decimal
        Private _P10_UmbFirmaAnteilP08 As Decimal
        Private _P11_Sachanlagen As Decimal
        Private _P12_Finanzanlagen As Decimal
        Private _P13_AnteileBeteiligungen As Decimal
        Private _P15_MelderAnteilP50 As Decimal
        Private _P16_UmbFirmaAnteilP49 As Decimal
        Private _P17_Umlaufvermögen As Decimal
        Private _P19_MelderAnteilP52 As Decimal
        Private _P20_UmbFirmaAnteilP51 As Decimal
        Private _P21_UebrigeAktiva As Decimal
        Private _P22_NichtEKgedeckterFehlbetrag As Decimal
        Private _P23_Kommanditkapital As Decimal
        Private _P24_MelderAnteilP23 As Decimal
        Private _P25_UmbFirmaAnteilP23 As Decimal
        Private _P29_Kaptialruecklagen As Decimal
        Private _P30_Gewinnruecklagen As Decimal
        Private _P31_GewinnVerlustVortrag As Decimal
        Private _P32_JahresUeberschussFehlbetrag As Decimal
        Private _P33_Verbindlichkeiten As Decimal
        Private _P35_VeAusland As Decimal
        Private _P36_UmbFirmaAnteilP35 As Decimal
        Private _P37_VeInland As Decimal
        Private _P38_MelderAnteilP37 As Decimal
        Private _P39_UebrigePassiva As Decimal
        Private _P40_Bilanzsumme As Decimal
        Private _P47_Boersenwert As Decimal
        Private _P48_AoErgebnis As Decimal
        Private _P49_AusleihungenAusland As Decimal
        Private _P50_AusleihungenInland As Decimal
        Private _P51_FoAusland As Decimal
        Private _P52_FoInland As Decimal
        Private _P53_K3_EkVeraenderungen As Decimal
        Private _P54_MelderAnteilP13 As Decimal
        Private _P55_UmbFirmaAnteilP13 As Decimal
        Private _P56_TangibleAssets As Decimal
        Private _P57_PersonnelExpenses As Decimal
        Private _UmbFirmaInterneFNr As String
        Private _UmbFirmaName As String
        Private _UmbFirmaSitz As String
        Private _UmbFirmaWirtschaftszweig As String
        Private _Umsatz As Decimal
        Private _Unmittelbar As Boolean
        Private _UnmittelbarBsNotiert As Boolean
        Private _Waehrung As String
        ''' <summary>
        ''' The Abgang-prefixed strings and this flag are independent fields. Setting IstAbgang does
        ''' not require or clear those strings, and filling them does not set the flag.
        ''' </summary>
        Private _IstAbgang As Boolean
        Private _ISINBet As String
        Private _Vorabausschuettung As String
        Private _Rechnungslegung As String
        Private _Erlaeuterung As String
        Private _Rechtsform As String
        ''' <summary>
        ''' This is the last backing field. Its property carries a FieldID code far outside the
        ''' Q41xx/Q42xx range used by the rest of the class.
        ''' </summary>
        Private _NationaleBilanz As Boolean


        ''' <summary>
        ''' Every property follows the same pattern: the getter returns the backing field and the
        ''' setter stores the value as given, with no trimming, null check or format check. The
        ''' FieldID code on the attribute is the only per-property metadata in the class.
        ''' </summary>
        <FieldID("Q4124")>
        Public Property AbgangInterneFNr As String
            Get
                Return _AbgangInterneFNr
            End Get
            Set(value As String)
                _AbgangInterneFNr = value
            End Set
        End Property

        <FieldID("Q4125")>
        Public Property AbgangName As String
            Get
                Return _AbgangName
            End Get
            Set(value As String)
                _AbgangName = value
            End Set
        End Property

        <FieldID("Q4126")>
        Public Property Abgangsgrund As String
            Get
                Return _Abgangsgrund
            End Get
            Set(value As String)
                _Abgangsgrund = value
            End Set
        End Property

        <FieldID("Q4127")>
        Public Property AbgangSitz As String
            Get
                Return _AbgangSitz
            End Get
            Set(value As String)
                _AbgangSitz = value
            End Set
        End Property

        <FieldID("Q4128")>
        Public Property AbgangWirtschaftszweig As String
            Get
                Return _AbgangWirtschaftszweig
            End Get
            Set(value As String)
                _AbgangWirtschaftszweig = value
            End Set
        End Property

        ''' <summary>
        ''' Anteil is stored exactly as assigned. Negative values or values above any expected
        ''' maximum are accepted because the setter does not check them.
        ''' </summary>
        <FieldID("Q4129")>
        Public Property Anteil As Decimal
            Get
                Return _Anteil
            End Get
            Set(value As Decimal)
                _Anteil = value
            End Set
        End Property

        ''' <summary>
        ''' Beschaeftigte is an Integer, so fractional head counts cannot be held. Negative numbers
        ''' are accepted unchanged.
        ''' </summary>
        <FieldID("Q4130")>
        Public Property Beschaeftigte As Integer
            Get
                Return _Beschaeftigte
            End Get
            Set(value As Integer)
                _Beschaeftigte = value
            End Set
        End Property

        ''' <summary>
        ''' The full Date, including any time part, is kept. Whatever later formats it decides
        ''' whether the time is dropped.
        ''' </summary>
        <FieldID("Q4131")>
        Public Property Bilanzstichtag As Date
            Get
                Return _Bilanzstichtag
            End Get
            Set(value As Date)
                _Bilanzstichtag = value
            End Set
        End Property

        <FieldID("Q4132")>
        Public Property FirmaInterneFNr As String
            Get
                Return _FirmaInterneFNr
            End Get
            Set(value As String)
                _FirmaInterneFNr = value
            End Set
        End Property

        <FieldID("Q4133")>
        Public Property FirmaLand As String
            Get
                Return _FirmaLand
            End Get
            Set(value As String)
                _FirmaLand = value
            End Set
        End Property

        <FieldID("Q4134")>
        Public Property FirmaLandOwner As String
            Get
                Return _FirmaLandOwner
            End Get
            Set(value As String)
                _FirmaLandOwner = value
            End Set
        End Property

        <FieldID("Q4135")>
        Public Property FirmaName As String
            Get
                Return _FirmaName
            End Get
            Set(value As String)
                _FirmaName = value
            End Set
        End Property

        ''' <summary>
        ''' FirmaSelbststaendig is a standalone flag. It is not derived from the ownership or share
        ''' fields of the same row.
        ''' </summary>
        <FieldID("Q4136")>
        Public Property FirmaSelbststaendig As Boolean
            Get
                Return _FirmaSelbststaendig
            End Get
            Set(value As Boolean)
                _FirmaSelbststaendig = value
            End Set
        End Property

        <FieldID("Q4137")>
        Public Property FirmaSitz As String
            Get
                Return _FirmaSitz
            End Get
            Set(value As String)
                _FirmaSitz = value
            End Set
        End Property

        <FieldID("Q4138")>
        Public Property FirmaWirtschaftszweig As String
            Get
                Return _FirmaWirtschaftszweig
            End Get
            Set(value As String)
                _FirmaWirtschaftszweig = value
            End Set
        End Property

        <FieldID("Q4139")>
        Public Property KaeuferInterneFNr As String
            Get
                Return _KaeuferInterneFNr
            End Get
            Set(value As String)
                _KaeuferInterneFNr = value
            End Set
        End Property

        <FieldID("Q4140")>
        Public Property KaeuferName As String
            Get
                Return _KaeuferName
            End Get
            Set(value As String)
                _KaeuferName = value
            End Set
        End Property

        <FieldID("Q4141")>
        Public Property KaeuferSitz As String
            Get
                Return _KaeuferSitz
            End Get
            Set(value As String)
                _KaeuferSitz = value
            End Set
        End Property

        <FieldID("Q4142")>
        Public Property KaeuferWirtschaftszweig As String
            Get
                Return _KaeuferWirtschaftszweig
            End Get
            Set(value As String)
                _KaeuferWirtschaftszweig = value
            End Set
        End Property

        ''' <summary>
        ''' LfdNummer defaults to 0. This class enforces no uniqueness or sequence across rows, so
        ''' any numbering must be assigned by the code that creates the rows.
        ''' </summary>
        <FieldID("Q4143")>
        Public Property LfdNummer As Integer
            Get
                Return _LfdNummer
            End Get
            Set(value As Integer)
                _LfdNummer = value
            End Set
        End Property

        <FieldID("Q4144")>
        Public Property Meldeart As String
            Get
                Return _Meldeart
            End Get
            Set(value As String)
                _Meldeart = value
            End Set
        End Property

        ''' <summary>
        ''' Mittelbar and Unmittelbar are two separate booleans. Neither setter touches the other,
        ''' so a row can carry both as True or both as False at once.
        ''' </summary>
        <FieldID("Q4145")>
        Public Property Mittelbar As Boolean
            Get
                Return _Mittelbar
            End Get
            Set(value As Boolean)
                _Mittelbar = value
            End Set
        End Property

        <FieldID("Q4146")>
        Public Property NeuMeldungGrund As String
            Get
                Return _NeuMeldungGrund
            End Get
            Set(value As String)
                _NeuMeldungGrund = value
            End Set
        End Property

        <FieldID("Q4147")>
        Public Property P08_AusstehendeEinlagen As Decimal
            Get
                Return _P08_AusstehendeEinlagen
            End Get
            Set(value As Decimal)
                _P08_AusstehendeEinlagen = value
            End Set
        End Property

        ''' <summary>
        ''' P09_MelderAnteilP08 is not limited by P08_AusstehendeEinlagen. For example, P08 = 100
        ''' and P09 = 150 are both stored without complaint.
        ''' </summary>
        <FieldID("Q4148")>
        Public Property P09_MelderAnteilP08 As Decimal
            Get
                Return _P09_MelderAnteilP08
            End Get
            Set(value As Decimal)
                _P09_MelderAnteilP08 = value
            End Set
        End Property

        <FieldID("Q4149")>
        Public Property P10_UmbFirmaAnteilP08 As Decimal
            Get
                Return _P10_UmbFirmaAnteilP08
            End Get
            Set(value As Decimal)
                _P10_UmbFirmaAnteilP08 = value
            End Set
        End Property

        <FieldID("Q4150")>
        Public Property P11_Sachanlagen As Decimal
            Get
                Return _P11_Sachanlagen
            End Get
            Set(value As Decimal)
                _P11_Sachanlagen = value
            End Set
        End Property

        <FieldID("Q4151")>
        Public Property P12_Finanzanlagen As Decimal
            Get
                Return _P12_Finanzanlagen
            End Get
            Set(value As Decimal)
                _P12_Finanzanlagen = value
            End Set
        End Property

        <FieldID("Q4152")>
        Public Property P13_AnteileBeteiligungen As Decimal
            Get
                Return _P13_AnteileBeteiligungen
            End Get
            Set(value As Decimal)
                _P13_AnteileBeteiligungen = value
            End Set
        End Property

        ''' <summary>
        ''' P15_MelderAnteilP50 refers by name to a position whose property appears further down.
        ''' The two are unrelated fields, and setting one never changes the other.
        ''' </summary>
        <FieldID("Q4153")>
        Public Property P15_MelderAnteilP50 As Decimal
            Get
                Return _P15_MelderAnteilP50
            End Get
            Set(value As Decimal)
                _P15_MelderAnteilP50 = value
            End Set
        End Property

        <FieldID("Q4154")>
        Public Property P16_UmbFirmaAnteilP49 As Decimal
            Get
                Return _P16_UmbFirmaAnteilP49
            End Get
            Set(value As Decimal)
                _P16_UmbFirmaAnteilP49 = value
            End Set
        End Property

        <FieldID("Q4155")>
        Public Property P17_Umlaufvermögen As Decimal
            Get
                Return _P17_Umlaufvermögen
            End Get
            Set(value As Decimal)
                _P17_Umlaufvermögen = value
            End Set
        End Property

        <FieldID("Q4156")>
        Public Property P19_MelderAnteilP52 As Decimal
            Get
                Return _P19_MelderAnteilP52
            End Get
            Set(value As Decimal)
                _P19_MelderAnteilP52 = value
            End Set
        End Property

        <FieldID("Q4157")>
        Public Property P20_UmbFirmaAnteilP51 As Decimal
            Get
                Return _P20_UmbFirmaAnteilP51
            End Get
            Set(value As Decimal)
                _P20_UmbFirmaAnteilP51 = value
            End Set
        End Property

        <FieldID("Q4158")>
        Public Property P21_UebrigeAktiva As Decimal
            Get
                Return _P21_UebrigeAktiva
            End Get
            Set(value As Decimal)
                _P21_UebrigeAktiva = value
            End Set
        End Property

        <FieldID("Q4159")>
        Public Property P22_NichtEKgedeckterFehlbetrag As Decimal
            Get
                Return _P22_NichtEKgedeckterFehlbetrag
            End Get
            Set(value As Decimal)
                _P22_NichtEKgedeckterFehlbetrag = value
            End Set
        End Property

        <FieldID("Q4160")>
        Public Property P23_Kommanditkapital As Decimal
            Get
                Return _P23_Kommanditkapital
            End Get
            Set(value As Decimal)
                _P23_Kommanditkapital = value
            End Set
        End Property

        ''' <summary>
        ''' P24_MelderAnteilP23 and P25_UmbFirmaAnteilP23 are held independently of
        ''' P23_Kommanditkapital. Their sum is not checked against it.
        ''' </summary>
        <FieldID("Q4161")>
        Public Property P24_MelderAnteilP23 As Decimal
            Get
                Return _P24_MelderAnteilP23
            End Get
            Set(value As Decimal)
                _P24_MelderAnteilP23 = value
            End Set
        End Property

        <FieldID("Q4162")>
        Public Property P25_UmbFirmaAnteilP23 As Decimal
            Get
                Return _P25_UmbFirmaAnteilP23
            End Get
            Set(value As Decimal)
                _P25_UmbFirmaAnteilP23 = value
            End Set
        End Property

        <FieldID("Q4163")>
        Public Property P29_Kaptialruecklagen As Decimal
            Get
                Return _P29_Kaptialruecklagen
            End Get
            Set(value As Decimal)
                _P29_Kaptialruecklagen = value
            End Set
        End Property

        <FieldID("Q4164")>
        Public Property P30_Gewinnruecklagen As Decimal
            Get
                Return _P30_Gewinnruecklagen
            End Get
            Set(value As Decimal)
                _P30_Gewinnruecklagen = value
            End Set
        End Property

        <FieldID("Q4165")>
        Public Property P31_GewinnVerlustVortrag As Decimal
            Get
                Return _P31_GewinnVerlustVortrag
            End Get
            Set(value As Decimal)
                _P31_GewinnVerlustVortrag = value
            End Set
        End Property

        <FieldID("Q4166")>
        Public Property P32_JahresUeberschussFehlbetrag As Decimal
            Get
                Return _P32_JahresUeberschussFehlbetrag
            End Get
            Set(value As Decimal)
                _P32_JahresUeberschussFehlbetrag = value
            End Set
        End Property

        <FieldID("Q4167")>
        Public Property P33_Verbindlichkeiten As Decimal
            Get
                Return _P33_Verbindlichkeiten
            End Get
            Set(value As Decimal)
                _P33_Verbindlichkeiten = value
            End Set
        End Property

        <FieldID("Q4168")>
        Public Property P35_VeAusland As Decimal
            Get
                Return _P35_VeAusland
            End Get
            Set(value As Decimal)
                _P35_VeAusland = value
            End Set
        End Property

        <FieldID("Q4169")>
        Public Property P36_UmbFirmaAnteilP35 As Decimal
            Get
                Return _P36_UmbFirmaAnteilP35
            End Get
            Set(value As Decimal)
                _P36_UmbFirmaAnteilP35 = value
            End Set
        End Property

        <FieldID("Q4170")>
        Public Property P37_VeInland As Decimal
            Get
                Return _P37_VeInland
            End Get
            Set(value As Decimal)
                _P37_VeInland = value
            End Set
        End Property

        <FieldID("Q4171")>
        Public Property P38_MelderAnteilP37 As Decimal
            Get
                Return _P38_MelderAnteilP37
            End Get
            Set(value As Decimal)
                _P38_MelderAnteilP37 = value
            End Set
        End Property

        <FieldID("Q4172")>
        Public Property P39_UebrigePassiva As Decimal
            Get
                Return _P39_UebrigePassiva
            End Get
            Set(value As Decimal)
                _P39_UebrigePassiva = value
            End Set
        End Property

        ''' <summary>
        ''' P40_Bilanzsumme is stored as given rather than summed from the other positions. A row
        ''' whose positions do not add up to it is still accepted.
        ''' </summary>
        <FieldID("Q4173")>
        Public Property P40_Bilanzsumme As Decimal
            Get
                Return _P40_Bilanzsumme
            End Get
            Set(value As Decimal)
                _P40_Bilanzsumme = value
            End Set
        End Property

        <FieldID("Q4174")>
        Public Property P47_Boersenwert As Decimal
            Get
                Return _P47_Boersenwert
            End Get
            Set(value As Decimal)
                _P47_Boersenwert = value
            End Set
        End Property

        <FieldID("Q4175")>
        Public Property P48_AoErgebnis As Decimal
            Get
                Return _P48_AoErgebnis
            End Get
            Set(value As Decimal)
                _P48_AoErgebnis = value
            End Set
        End Property

        <FieldID("Q4176")>
        Public Property P49_AusleihungenAusland As Decimal
            Get
                Return _P49_AusleihungenAusland
            End Get
            Set(value As Decimal)
                _P49_AusleihungenAusland = value
            End Set
        End Property

        <FieldID("Q4177")>
        Public Property P50_AusleihungenInland As Decimal
            Get
                Return _P50_AusleihungenInland
            End Get
            Set(value As Decimal)
                _P50_AusleihungenInland = value
            End Set
        End Property

        <FieldID("Q4178")>
        Public Property P51_FoAusland As Decimal
            Get
                Return _P51_FoAusland
            End Get
            Set(value As Decimal)
                _P51_FoAusland = value
            End Set
        End Property

        <FieldID("Q4179")>
        Public Property P52_FoInland As Decimal
            Get
                Return _P52_FoInland
            End Get
            Set(value As Decimal)
                _P52_FoInland = value
            End Set
        End Property

        <FieldID("Q4180")>
        Public Property P53_K3_EkVeraenderungen As Decimal
            Get
                Return _P53_K3_EkVeraenderungen
            End Get
            Set(value As Decimal)
                _P53_K3_EkVeraenderungen = value
            End Set
        End Property

        ''' <summary>
        ''' P54 and P55 reference P13_AnteileBeteiligungen only by name. As with the other share
        ''' fields, no relation to P13 is enforced.
        ''' </summary>
        <FieldID("Q4181")>
        Public Property P54_MelderAnteilP13 As Decimal
            Get
                Return _P54_MelderAnteilP13
            End Get
            Set(value As Decimal)
                _P54_MelderAnteilP13 = value
            End Set
        End Property

        <FieldID("Q4182")>
        Public Property P55_UmbFirmaAnteilP13 As Decimal
            Get
                Return _P55_UmbFirmaAnteilP13
            End Get
            Set(value As Decimal)
                _P55_UmbFirmaAnteilP13 = value
            End Set
        End Property

        ''' <summary>
        ''' The FieldID codes do not follow property order. P56 and P57 use Q4214 and Q4215 even
        ''' though they sit between Q4182 and Q4183, so do not assume a code can be computed from a
        ''' property's position.
        ''' </summary>
        <FieldID("Q4214")>
        Public Property P56_TangibleAssets As Decimal
            Get
                Return _P56_TangibleAssets
            End Get
            Set(value As Decimal)
                _P56_TangibleAssets = value
            End Set
        End Property

        ''' <summary>
        ''' P57_PersonnelExpenses follows the same pass-through pattern. Its value is not tied to
        ''' Beschaeftigte or any other field.
        ''' </summary>
        <FieldID("Q4215")>
        Public Property P57_PersonnelExpenses As Decimal
            Get
                Return _P57_PersonnelExpenses
            End Get
            Set(value As Decimal)
                _P57_PersonnelExpenses = value
            End Set
        End Property

        <FieldID("Q4183")>
        Public Property UmbFirmaInterneFNr As String
            Get
                Return _UmbFirmaInterneFNr
            End Get
            Set(value As String)
                _UmbFirmaInterneFNr = value
            End Set
        End Property

        <FieldID("Q4184")>
        Public Property UmbFirmaName As String
            Get
                Return _UmbFirmaName
            End Get
            Set(value As String)
                _UmbFirmaName = value
            End Set
        End Property

        <FieldID("Q4185")>
        Public Property UmbFirmaSitz As String
            Get
                Return _UmbFirmaSitz
            End Get
            Set(value As String)
                _UmbFirmaSitz = value
            End Set
        End Property

        <FieldID("Q4186")>
        Public Property UmbFirmaWirtschaftszweig As String
            Get
                Return _UmbFirmaWirtschaftszweig
            End Get
            Set(value As String)
                _UmbFirmaWirtschaftszweig = value
            End Set
        End Property

        ''' <summary>
        ''' Umsatz is a Decimal like the balance positions. It is not converted using Waehrung.
        ''' </summary>
        <FieldID("Q4187")>
        Public Property Umsatz As Decimal
            Get
                Return _Umsatz
            End Get
            Set(value As Decimal)
                _Umsatz = value
            End Set
        End Property

        ''' <summary>
        ''' Unmittelbar and UnmittelbarBsNotiert are independent. Setting UnmittelbarBsNotiert to
        ''' True does not force Unmittelbar to True.
        ''' </summary>
        <FieldID("Q4188")>
        Public Property Unmittelbar As Boolean
            Get
                Return _Unmittelbar
            End Get
            Set(value As Boolean)
                _Unmittelbar = value
            End Set
        End Property

        <FieldID("Q4189")>
        Public Property UnmittelbarBsNotiert As Boolean
            Get
                Return _UnmittelbarBsNotiert
            End Get
            Set(value As Boolean)
                _UnmittelbarBsNotiert = value
            End Set
        End Property

        ''' <summary>
        ''' Waehrung is a free string and is not validated against any code list. The amounts in the
        ''' row carry no currency of their own and are read in whatever currency this field names.
        ''' </summary>
        <FieldID("Q4191")>
        Public Property Waehrung As String
            Get
                Return _Waehrung
            End Get
            Set(value As String)
                _Waehrung = value
            End Set
        End Property

        ''' <summary>
        ''' Q4190 and Q4192 are not used by any property in this class, so the codes around here are
        ''' not contiguous.
        ''' </summary>
        <FieldID("Q4193")>
        Public Property IstAbgang As Boolean
            Get
                Return _IstAbgang
            End Get
            Set(value As Boolean)
                _IstAbgang = value
            End Set
        End Property

        ''' <summary>
        ''' ISINBet is stored as-is, with no length, character or checksum check.
        ''' </summary>
        <FieldID("Q4194")>
        Public Property ISINBet As String
            Get
                Return _ISINBet
            End Get
            Set(value As String)
                _ISINBet = value
            End Set
        End Property

        ''' <summary>
        ''' Vorabausschuettung is a String, not a Boolean, so any text the caller supplies is kept,
        ''' including Nothing and the empty string.
        ''' </summary>
        <FieldID("Q4196")>
        Public Property Vorabausschuettung As String
            Get
                Return _Vorabausschuettung
            End Get
            Set(value As String)
                _Vorabausschuettung = value
            End Set
        End Property

        <FieldID("Q4197")>
        Public Property Rechnungslegung As String
            Get
                Return _Rechnungslegung
            End Get
            Set(value As String)
                _Rechnungslegung = value
            End Set
        End Property

        <FieldID("Q4198")>
        Public Property Erlaeuterung As String
            Get
                Return _Erlaeuterung
            End Get
            Set(value As String)
                _Erlaeuterung = value
            End Set
        End Property

        <FieldID("Q4199")>
        Public Property Rechtsform As String
            Get
                Return _Rechtsform
            End Get
            Set(value As String)
                _Rechtsform = value
            End Set
        End Property

        ''' <summary>
        ''' NationaleBilanz is the last flag in the row and, like the others, defaults to False when
        ''' never assigned.
        ''' </summary>
        <FieldID("Q4804")>
        Public Property NationaleBilanz As Boolean
            Get
                Return _NationaleBilanz
            End Get
            Set(value As Boolean)
                _NationaleBilanz = value
            End Set
        End Property


        ''' <summary>
        ''' Builds one XML element from a keyword and its text, or returns Nothing when there is
        ''' nothing to write. Being Friend Shared, it needs no row instance and is callable anywhere
        ''' in the assembly. Because LINQ to XML skips Nothing content, callers can nest the result
        ''' directly inside a parent XElement without a separate emptiness check.
        ''' </summary>
        Friend Shared Function ElementOrNothing(keyword As String, value As String) As XElement
            ' Nothing, "" and exactly "0" all produce no element. The comparison is a plain string
            ' match, so "0.00", "0,00", " 0" and "00" still produce elements. A Decimal such as
            ' 0.00D keeps its scale when formatted and is therefore written, while 0D formats as
            ' "0" and is dropped.
            If String.IsNullOrEmpty(value) OrElse value = "0" Then Return Nothing

            ' The namespace depends on the keyword's prefix, so it is chosen per call rather than
            ' held in a shared field.
            Dim ns As XNamespace
            Dim element As XElement

            ' Namespace setzen und ggf. Prefix entfernen
            If keyword.StartsWithCI("bbk:") Then
                ns = "http://www.bundesbank.de/xmw/2003-01-01"
                ' Split on ':' and Last keep only the text after the final colon. For example,
                ' "bbk:Wert" becomes local name "Wert", and "bbk:a:b" becomes "b".
                element = New XElement(ns + keyword.Split(":"c).Last())
            Else
                ' Without the bbk: prefix the whole keyword becomes the local name. It must
                ' therefore contain no colon, because XName does not accept a colon in a local
                ' name.
                ns = "http://www.bundesbank.de/xmw/direk/2021-01-01"
                element = New XElement(ns + keyword)
            End If

            ' Adding the string creates a single text node. Characters such as & or < are escaped
            ' when the element is serialised, and the value is not trimmed.
            element.Add(value)
            ' Any element returned here always has non-empty text, because empty and "0" values
            ' were already turned into Nothing by the first check.
            Return element
        End Function

    End Class

End Class
