' Names the fields of table 15 as string constants. Each id is the two-character TableID followed
' by a three-character field code, so Produktklassen is "15" & "801" = "15801". The shared Table
' property resolves this table's map entry from mdGlobals.TableMap using the same prefix. Obsolete
' members keep their ids, so references to them still compile, with a warning.
Namespace xtbl
Public Class AE
#Region "Constants"
    '[agencyid],'[fieldid],'[format],'[basefield],'[type]
    Public Const TableID = "15"
    ''' <summary>
    ''' Entry_ID, Entry_AddressID and Entry_Datum are suffixes defined outside this class, and the
    ''' resulting ids still start with "15".
    ''' </summary>
    Public Const ID = TableID & Entry_ID
    ''' <summary>
    ''' The code "610" ends in "10", which is KU's TableID. CP.Investmentsurvey uses "615" the same
    ''' way for this table.
    ''' </summary>
    <Obsolete> Public Const MgNr = TableID & "610"
    '72 Ereignis 15672
    <Obsolete> Public Const EreignisID = TableID & "672"
    Public Const AddressID = TableID & Entry_AddressID
    Public Const Datum = TableID & Entry_Datum
    Public Const Produktklassen = TableID & "801"
    <Obsolete> Public Const ErfahrungKeine = TableID & "802"
    Public Const ErfahrungBis3J = TableID & "803"
    Public Const ErfahrungBis5J = TableID & "804"
    Public Const ErfahrungUeber5J = TableID & "805"
    Public Const TransAnz = TableID & "806"
    Public Const TransWert = TableID & "807"
    <Obsolete> Public Const TransAufKreditbasis = TableID & "808"
    <Obsolete> Public Const TransAufKreditbasisJaNein = TableID & "809"
    Public Const Unterschrieben = TableID & "810"
    Public Const Bemerkung = TableID & "811"
    <Obsolete> Public Const InfoQuellen = TableID & "812"
    <Obsolete> Public Const InfoSonstige = TableID & "813"

    ''' <summary>
    ''' Codes 814 to 826 continue the 801–813 block. Obsolete codes in that block still own their
    ''' ids, so reusing "802" would give a second name the id "15802".
    ''' </summary>
    Public Const KeineAngaben = TableID & "814"
    Public Const DienstleistungBis3J = TableID & "815"
    Public Const DienstleistungBis5J = TableID & "816"
    Public Const DienstleistungUeber5J = TableID & "817"

    Public Const ValidFrom = TableID & "818"
    Public Const ValidUntil = TableID & "819"
    Public Const Experience = TableID & "820"
    Public Const ExperienceInYears = TableID & "821"
    Public Const ExperienceCrypto = TableID & "822"
    Public Const ExperienceCryptoTransactionShare = TableID & "823"
    Public Const ExperienceByProfession = TableID & "824"
    Public Const Profession = TableID & "825"
    Public Const Score = TableID & "826"


    ''' <summary>
    ''' Codes 871 to 895 form one block with no gaps, separate from 801–826.
    ''' </summary>
    Public Const EinkuenfteGehalt = TableID & "871"
    Public Const EinkuenfteRente = TableID & "872"
    Public Const EinkuenfteKapital = TableID & "873"
    Public Const EinkuenfteSonstige = TableID & "874"

    Public Const AusgabenLebenshaltung = TableID & "875"
    Public Const AusgabenMiete = TableID & "876"
    Public Const AusgabenKredite = TableID & "877"
    Public Const AusgabenSonstige = TableID & "878"

    Public Const VermoegenLiquide = TableID & "879"
    Public Const VermoegenWertpapiere = TableID & "880"
    Public Const VermoegenImmobilien = TableID & "881"
    Public Const VermoegenSonstige = TableID & "882"

    Public Const VerbindlichkImmobilien = TableID & "883"
    Public Const VerbindlichkKonsum = TableID & "884"
    Public Const VerbindlichkSonstige = TableID & "885"

    Public Const HaushaltAnzEinkommen = TableID & "886"
    Public Const HaushaltAnzUnterhalte = TableID & "887"
    Public Const Risikobereitschaft = TableID & "888"
    Public Const Anlagewunsch = TableID & "889"
    Public Const Anlageziel = TableID & "890"
    Public Const Anlagehorizont = TableID & "891"
    Public Const KapitalanlagenKurzfristig = TableID & "892"
    Public Const KapitalanlagenMittelfristig = TableID & "893"
    Public Const KapitalanlagenLangfristig = TableID & "894"
    Public Const PortfolioGesamtwert = TableID & "895"

    '02
    '03
    Public Const Changed = TableID & "900"
    ''' <summary>
    ''' The suffixes 900–912 and 999 recur unchanged in the other xtbl classes, so only the prefix
    ''' separates AE.Changed ("15900") from CP.Changed ("14900").
    ''' </summary>
    Public Const ReplicationDate = TableID & "901"
    Public Const Created = TableID & "903"
    Public Const CreatedBy = TableID & "904"
    Public Const Modified = TableID & "907"
    Public Const ModifiedBy = TableID & "908"
    Public Const ExtID = TableID & "912"
    '04
    '05
    '99
    Public Const Owner = TableID & "999"
    ''' <summary>
    ''' Looked up on every read, keyed by the two-character TableID rather than by a full field id.
    ''' </summary>
    Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
        Get
            Return mdGlobals.TableMap.Item(TableID)
        End Get
    End Property
#End Region
End Class
End Namespace
