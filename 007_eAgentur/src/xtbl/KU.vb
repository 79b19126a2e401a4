' Field ids for table 10, each the TableID followed by a three-character code, with the Table
' property resolving the table entry from mdGlobals.TableMap by that prefix. Several codes in
' other classes end in "10", such as AE.MgNr "15610" and VT.t20t10owner "20710". Most members here
' are obsolete but keep their ids, so code using them still builds with a warning, and their codes
' stay taken.
Namespace xtbl
''' <summary>
'''         KU Kunden
''' </summary>
''' <remarks>
''' </remarks>
Public Class KU
#Region "Constants"
    '[agencyid],'[fieldid],'[format],'[basefield],'[type]
    Public Const TableID = "10"
    '00
    Public Const MgNr = TableID & "000"
    ''' <summary>
    ''' Codes are strings, so "003" keeps its leading zeros: Anrede is "10003", and MgNr above is
    ''' "10000".
    ''' </summary>
    <Obsolete> Public Const Anrede = TableID & "003"
    <Obsolete> Public Const Language = TableID & "606"
    <Obsolete> Public Const Name2 = TableID & "006"
    <Obsolete> Public Const Strasse = TableID & "007"
    <Obsolete> Public Const PLZ = TableID & "008"
    <Obsolete> Public Const Wohnort = TableID & "009"
    <Obsolete> Public Const Land = TableID & "010"
    <Obsolete> Public Const GebDat = TableID & "011"
    <Obsolete> Public Const Familienstand = TableID & "012"
    <Obsolete> Public Const Telefon = TableID & "013"
    <Obsolete> Public Const Telefax = TableID & "014"
    Public Const Bemerkung = TableID & "015"
    ''' <summary>
    ''' Ends in "18", SK's TableID, as VT.Status ends in ST's "22".
    ''' </summary>
    Public Const Status = TableID & "618"
    ''' <summary>
    ''' Codes may contain letters ("62A", "69G"), so field ids cannot be parsed as integers.
    ''' PR.Gesellschaft uses the same "62A", giving "2162A" there.
    ''' </summary>
    Public Const Gesellschaft = TableID & "62A"
    Public Const BeNr = TableID & "650"
    Public Const AddressID = TableID & Entry_AddressID
    ''' <summary>
    ''' Shares the code "69G" with VT.MarketingCode, and the two ids differ only by prefix, "1069G"
    ''' and "2069G".
    ''' </summary>
    Public Const MarketingCode = TableID & "69G"
    'Beratener
    <Obsolete> Public Const VL = TableID & "021"
    <Obsolete> Public Const AName = TableID & "022"
    <Obsolete> Public Const AName2 = TableID & "023"
    <Obsolete> Public Const AStrasse = TableID & "024"
    <Obsolete> Public Const APLZ = TableID & "025"
    <Obsolete> Public Const AWohnort = TableID & "026"
    <Obsolete> Public Const ALand = TableID & "027"
    <Obsolete> Public Const AWerk = TableID & "028"
    <Obsolete> Public Const APersonalNr = TableID & "029"
    <Obsolete> Public Const AAbteilung = TableID & "030"
    <Obsolete> Public Const AAnsparzulage = TableID & "031"
    <Obsolete> Public Const AAnsprechpartner = TableID & "032"
    <Obsolete> Public Const ATelefon = TableID & "033"
    <Obsolete> Public Const WsFa = TableID & "034"
    '02
    <Obsolete> Public Const ExtMgNr = TableID & "808"
    ''' <summary>
    ''' The codes 802, 808 and 809 in this block fall inside the 800–827 range used by the address
    ''' block below, so both blocks must be checked before a code is reused.
    ''' </summary>
    <Obsolete> Public Const Passwort = TableID & "802"
    <Obsolete> Public Const WebGesperrt = TableID & "809"
    '03
    'cross fields
    Public Const Changed = TableID & "900"
    Public Const ReplicationDate = TableID & "901"
    Public Const Created = TableID & "903"
    Public Const CreatedBy = TableID & "904"
    Public Const Modified = TableID & "907"
    Public Const ModifiedBy = TableID & "908"
    Public Const ExtID = TableID & "912"
    Public Const Search = TableID & "930"
    '04
    'VF
    '05
    'Adress
    <Obsolete> Public Const EMail = TableID & "035"
    <Obsolete> Public Const MobilTel = TableID & "036"
    <Obsolete> Public Const Name = TableID & "800"
    <Obsolete> Public Const Vorname = TableID & "801"
    <Obsolete> Public Const Soundex = TableID & "803"
    <Obsolete> Public Const SteuerNr = TableID & "804"
    <Obsolete> Public Const SteuerID = TableID & "805"
    <Obsolete> Public Const Titel = TableID & "806"
    <Obsolete> Public Const Staatsangehoerigkeit = TableID & "807"
    <Obsolete> Public Const Website = TableID & "810"
    <Obsolete> Public Const GebOrt = TableID & "811"
    <Obsolete> Public Const Beruf = TableID & "812"
    <Obsolete> Public Const CO = TableID & "813"
    <Obsolete> Public Const Briefanrede = TableID & "814"
    <Obsolete> Public Const Adressfeld = TableID & "815"
    <Obsolete> Public Const Bildung = TableID & "816"
    <Obsolete> Public Const Spitzname = TableID & "817"
    <Obsolete> Public Const TwoFactorAuthMethod = TableID & "818"
    <Obsolete> Public Const TwoFactorAuthParameter = TableID & "819"
    <Obsolete> Public Const MTanMethod = TableID & "820"
    <Obsolete> Public Const ForceChangePassword = TableID & "821"
    <Obsolete> Public Const TwoFactorAuthLogin = TableID & "822"
    <Obsolete> Public Const ActivationRequired = TableID & "823"
    ''' <summary>
    ''' Classification stays active, while every other literal code from 800 to 875 in this class is
    ''' obsolete.
    ''' </summary>
    Public Const Classification = TableID & "825"
    <Obsolete> Public Const Image = TableID & "826"
    <Obsolete> Public Const ImageType = TableID & "827"
    'Partner
    <Obsolete> Public Const PName = TableID & "850"
    ''' <summary>
    ''' Partner fields occupy 850–857 and firm fields 870–875, leaving gaps between the blocks. PR
    ''' reuses the firm codes 871, 873, 874 and 875.
    ''' </summary>
    <Obsolete> Public Const PVorname = TableID & "851"
    <Obsolete> Public Const PAnrede = TableID & "852"
    <Obsolete> Public Const PTitel = TableID & "853"
    <Obsolete> Public Const PGebDat = TableID & "854"
    <Obsolete> Public Const PGebOrt = TableID & "855"
    <Obsolete> Public Const PBeruf = TableID & "856"
    <Obsolete> Public Const PBildung = TableID & "857"
    'Firma
    <Obsolete> Public Const Firma = TableID & "870"
    <Obsolete> Public Const FirmaZusatz = TableID & "871"
    <Obsolete> Public Const FirmaSitz = TableID & "872"
    <Obsolete> Public Const FirmaGruendung = TableID & "873"
    <Obsolete> Public Const RegisterNr = TableID & "874"
    <Obsolete> Public Const Registergericht = TableID & "875"
    '99
    Public Const Owner = TableID & "999"
    ''' <summary>
    ''' Reads mdGlobals.TableMap with the key "10" on each access. Owner above uses 999, as each
    ''' xtbl class here does.
    ''' </summary>
    Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
        Get
            Return mdGlobals.TableMap.Item(TableID)
        End Get
    End Property
#End Region
End Class
End Namespace
