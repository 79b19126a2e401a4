' Field ids for table 20, each the TableID followed by a three-character code, plus a Table
' property that resolves the entry from mdGlobals.TableMap. The class joins with + instead of &,
' which concatenates here only because both operands are strings, so VertragsNr is "20" + "000" =
' "20000", and both sides must stay strings. Some codes end in another table's id, as Status "622"
' ends in ST's "22".
Namespace xtbl
''' <summary>
''' Verträge
''' </summary>
''' <remarks>
''' </remarks>
Public Class VT
#Region "Constants"
    '[agencyid],'[fieldid],'[format],'[basefield],'[type]
    Public Const TableID = "20"
    Public Const VertragsNr = TableID + "000"
    ''' <summary>
    ''' ProduktName is "20003". In the 000–021 range, the codes 001, 002, 007, 011, 013 and 016–019
    ''' are unused.
    ''' </summary>
    Public Const ProduktName = TableID + "003"
    Public Const Beitrag = TableID + "004"
    Public Const Laufzeit = TableID + "005"
    Public Const VersSumme = TableID + "006"
    <Obsolete> Public Const Provision = TableID + "008"
    Public Const Beginn = TableID + "009"
    Public Const Ablauf = TableID + "010"
    Public Const Sonderzahlung = TableID + "012"
    Public Const Anzahlung = TableID + "014"
    Public Const Zahlungsfrist = TableID + "015"
    Public Const History = TableID + "020"
    Public Const DateVertrag = TableID + "021"
    ''' <summary>
    ''' ZahlStatusAusz ("20326") and ZahlStatus ("20626") share their last two characters but are
    ''' separate ids.
    ''' </summary>
    Public Const ZahlStatusAusz = TableID + "326"
    ''' <summary>
    ''' Uses the shared Entry_TA suffix, as CP.MgNr and ZK.MgNr do, so the three ids differ only in
    ''' prefix.
    ''' </summary>
    Public Const MgNr = TableID + Entry_TA
    <Obsolete> Public Const VorVertragsNr = TableID + "620"
    Public Const Status = TableID + "622"
    Public Const ZahlStatus = TableID + "626"
    Public Const Tarif = TableID + "629"
    ''' <summary>
    ''' The code "62D" contains a letter, like MarketingCode "69G" and WB "6B0".
    ''' </summary>
    Public Const Tranche = TableID + "62D"
    Public Const BeNr = TableID + "650"
    ''' <summary>
    ''' Ends in 80, the TableID of BN, like BD.BetNr.
    ''' </summary>
    Public Const BetNr = TableID + "680"
    Public Const SSKonto = TableID + "661"
    Public Const MarketingCode = TableID + "69G"
    <Obsolete> Public Const WB = TableID + "6B0"
    <Obsolete> Public Const KontoVerbindung = TableID + Entry_KontoVerbindung
    '02
    Public Const t20t10owner = TableID + "710"
    ''' <summary>
    ''' t20t10owner above ends in "10", KU's TableID.
    ''' </summary>
    Public Const t20t50owner = TableID + "750"

    '03
    Public Const DateStorno = TableID + "800"
    ''' <summary>
    ''' The 800–856 block has one gap, 846, so fields appended here would start at 857.
    ''' </summary>
    Public Const DateAnnahme = TableID + "801"
    Public Const Intervall = TableID + "806"
    Public Const ErgebnisEnde = TableID + "807"
    Public Const DateHaftungsEnde = TableID + "808"
    Public Const Agio = TableID + "809"
    Public Const Einheiten = TableID + "810"
    Public Const BeNrZusatz = TableID + "811"
    ''' <summary>
    ''' Obsolete codes in this block, such as 812 to 814 and 816, still own their ids, so a new
    ''' field must not reuse them.
    ''' </summary>
    <Obsolete> Public Const ExtVertragsNr = TableID + "812"
    <Obsolete> Public Const KontoVerbindungAuszahlung = TableID + "813"
    <Obsolete> Public Const KontoVerbindungDepot = TableID + "814"
    Public Const AgioProzent = TableID + "815"
    <Obsolete> Public Const DateSEPAMandateSigned = TableID + "816"
    Public Const ZinsSatz = TableID + "817"
    Public Const DateEingang = TableID + "818"
    Public Const VertragsBeginn = TableID + "819"
    Public Const VertragsEnde = TableID + "820"
    Public Const GeplantesEnde = TableID + "821"
    Public Const ErgebnisBeginn = TableID + "822"
    Public Const EntnahmeBeginn = TableID + "823"
    Public Const EntnahmeEnde = TableID + "824"
    Public Const WRFristEnde = TableID + "825"
    Public Const DateSEPAPrenotification = TableID + "826"
    Public Const DateKuendigung = TableID + "827"
    Public Const EndeGrund = TableID + "828"
    Public Const BetArt = TableID + "829"
    Public Const HREintrag = TableID + "830"
    Public Const Erwerbskurs = TableID + "831"
    Public Const ErwerbskursProzent = TableID + "832"
    Public Const AgioerlassVP = TableID + "833"
    Public Const AgioerlassVPProzent = TableID + "834"
    Public Const AgioerlassGS = TableID + "835"
    Public Const AgioerlassGSProzent = TableID + "836"
    Public Const ZahlungZum = TableID + "837"
    Public Const Bonus = TableID + "838"
    Public Const Stimmen = TableID + "839"
    Public Const EStG15b = TableID + "840"
    Public Const Mittelherkunft = TableID + "841"
    Public Const Haftung = TableID + "842"
    Public Const VertrZusatz = TableID + "843"
    Public Const GwGSorgfalt = TableID + "844"
    Public Const VertrNeutral = TableID + "845"
    Public Const Stueckzinsen = TableID + "847"
    Public Const EKErlass = TableID + "848"
    Public Const EKErlassProzent = TableID + "849"
    Public Const Herkunft = TableID + "850"
    Public Const ErwerbsArt = TableID + "851"
    Public Const Entgeltlichkeit = TableID + "852"
    Public Const Kaufpreis = TableID + "853"
    Public Const Verkaufspreis = TableID + "854"
    Public Const ProspectusReceived = TableID + "855"
    Public Const SalesPrice = TableID + "856"

    '04
    Public Const Online = TableID + "899"
    '05
    Public Const Changed = TableID + "900"
    ''' <summary>
    ''' Online above takes 899, just below the 900 codes that start with Changed.
    ''' </summary>
    Public Const ReplicationDate = TableID + "901"
    Public Const Created = TableID + "903"
    Public Const CreatedBy = TableID + "904"
    Public Const Modified = TableID + "907"
    Public Const ModifiedBy = TableID + "908"

    ''' <summary>
    ''' ExtID ("20912") and Search ("20930") use the same codes as in KU, ID and SO.
    ''' </summary>
    Public Const ExtID = TableID + "912"
    '06 X
    Public Const Search = TableID + "930"
    '99
    Public Const Owner = TableID + "999"
    ''' <summary>
    ''' Looks up mdGlobals.TableMap with the TableID "20" itself, not with a field id.
    ''' </summary>
    Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
        Get
            Return mdGlobals.TableMap.Item(TableID)
        End Get
    End Property
#End Region
End Class
End Namespace
