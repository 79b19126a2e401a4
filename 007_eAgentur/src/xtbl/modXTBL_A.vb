' Groups the column codes of many tables into one class per table, each holding string constants,
' so callers can name a column by symbol instead of writing its code. Every code is the class's
' two-character TableID followed by a three-character field part, and the same parts recur for
' bookkeeping columns (900 changed, 901 replication, 903/904 created, 907/908 modified, 999
' owner). Where a column refers to another table declared here, its part is usually 6 followed by
' that table's ID, e.g. TP.VeranstaltungsID 7G67C points at VA (7C). Each class's shared Table
' property looks its TableID up in mdGlobals.TableMap on every read.
Imports Newtonsoft.Json

Imports eAgentur.Core

Namespace xtbl


    ''' <summary>
    ''' Column codes for table 7C. VE.VeranstaltungsID (7D67C), TP.VeranstaltungsID (7G67C) and
    ''' SE.VeranstaltungsID (7H67C) point at this table by the 6-plus-TableID convention. Those
    ''' codes hold 7C as literal text, so they would not follow a change made here.
    ''' </summary>
    Public Class VA

        ''' <summary>
        ''' The codes below repeat these two characters as literal text and are not built from
        ''' TableID. Changing TableID alone leaves every column code still naming table 7C.
        ''' </summary>
        Public Const TableID As String = "7C"

        Public Const ID As String = "7C000"
        Public Const Bezeichnung As String = "7C001"
        Public Const Beginn As String = "7C002"
        Public Const Ende As String = "7C003"
        Public Const MaxTeilnehmer As String = "7C005"
        Public Const Status As String = "7C006"
        Public Const Bemerkung As String = "7C007"

        ''' <summary>
        ''' Fifteen obsolete option slots, 011 to 025, in three groups of five: bits, then texts,
        ''' then floats. The attribute has no message and no error flag, so references still
        ''' compile, with a warning only. Reusing one of these codes for a new column would give two
        ''' names the same string.
        ''' </summary>
        <Obsolete()> Public Const OptionBit1 As String = "7C011"
        <Obsolete()> Public Const OptionBit2 As String = "7C012"
        <Obsolete()> Public Const OptionBit3 As String = "7C013"
        <Obsolete()> Public Const OptionBit4 As String = "7C014"
        <Obsolete()> Public Const OptionBit5 As String = "7C015"

        <Obsolete()> Public Const OptionText1 As String = "7C016"
        <Obsolete()> Public Const OptionText2 As String = "7C017"
        <Obsolete()> Public Const OptionText3 As String = "7C018"
        <Obsolete()> Public Const OptionText4 As String = "7C019"
        <Obsolete()> Public Const OptionText5 As String = "7C020"

        <Obsolete()> Public Const OptionFloat1 As String = "7C021"
        <Obsolete()> Public Const OptionFloat2 As String = "7C022"
        <Obsolete()> Public Const OptionFloat3 As String = "7C023"
        <Obsolete()> Public Const OptionFloat4 As String = "7C024"
        <Obsolete()> Public Const OptionFloat5 As String = "7C025"

        Public Const Produkt As String = "7C621"
        Public Const Gesellschaft As String = "7C62A"
        ''' <summary>
        ''' Part 67D is the same one VE.Vertreter and SE.Teilnehmer use, and it matches the
        ''' 6-plus-TableID form for VE (7D).
        ''' </summary>
        Public Const Verwalter As String = "7C67D"
        Public Const Typ As String = "7C800"
        Public Const StimmenDatum As String = "7C801"
        Public Const AnmeldungBis As String = "7C802"
        Public Const Veranstaltungsort As String = "7C803"
        Public Const Ort As String = "7C804"
        Public Const Strasse As String = "7C805"
        Public Const PLZ As String = "7C806"
        Public Const Land As String = "7C807"
        Public Const Telefon As String = "7C808"
        Public Const EMail As String = "7C809"
        Public Const Website As String = "7C810"
        Public Const Leitung As String = "7C811"
        Public Const Protokoll As String = "7C812"
        Public Const Art As String = "7C813"
        ''' <summary>
        ''' Brackets escape the keyword Public. After a dot no brackets are needed, so callers write
        ''' VA.Public.
        ''' </summary>
        Public Const [Public] As String = "7C814"
        Public Const Teilnehmerkreis As String = "7C815"
        Public Const ScanDef As String = "7C816"
        Public Const WJ As String = "7C817"
        Public Const VerwalterBetArt As String = "7C818"
        Public Const Quorum As String = "7C819"
        Public Const VoteDueDate As String = "7C820"
        ''' <summary>
        ''' Changed (900) and ReplicationDate (901) sit at the same field parts in every table of
        ''' this file. Code that builds a code from a TableID and a part can rely on that here.
        ''' </summary>
        Public Const Changed As String = "7C900"
        Public Const ReplicationDate As String = "7C901"

        Public Const Created As String = "7C903" 'Erstellt um 
        Public Const CreatedBy As String = "7C904" 'Erstellt durch 
        Public Const Modified As String = "7C907" 'Geändert um 
        Public Const ModifiedBy As String = "7C908" 'Geändert durch 

        ''' <summary>
        ''' Brackets escape the keyword ReadOnly. Its part 906 lies between the created pair
        ''' (903/904) and the modified pair (907/908). Among the classes here, only VA, VE, TP and
        ''' SE declare it.
        ''' </summary>
        Public Const [ReadOnly] As String = "7C906"
        ''' <summary>
        ''' Part 999 is the Owner column in every class in this file.
        ''' </summary>
        Public Const Owner As String = "7C999"

        ''' <summary>
        ''' Nothing is cached. The getter assigns to the property's own name, which VB treats as the
        ''' return value, so each read returns whatever mdGlobals.TableMap holds for 7C at that
        ''' moment.
        ''' </summary>
        Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
            Get
                Table = mdGlobals.TableMap(TableID)
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Column codes for table 7D. Each row links to a VA record through VeranstaltungsID 7D67C, and
    ''' SE.Teilnehmer (7H67D) points back at this table. MgNr, InteressentenID and BeNr use parts
    ''' 610, 613 and 650, the same parts SI uses for its columns of those names.
    ''' </summary>
    Public Class VE

        Public Const TableID As String = "7D"

        Public Const ID As String = "7D000"
        Public Const Status As String = "7D001"
        Public Const Bemerkung As String = "7D004"
        ''' <summary>
        ''' These three obsolete slots (002, 003, 005) sit among the live Status (001) and Bemerkung
        ''' (004). The numbering therefore does not follow meaning, and a new column must not take
        ''' one of these parts.
        ''' </summary>
        <Obsolete()> Public Const ZusageAm As String = "7D002"
        <Obsolete()> Public Const AbsageAm As String = "7D003"
        <Obsolete()> Public Const KeineTeilnahme As String = "7D005"

        <Obsolete()> Public Const OptionBit1 As String = "7D011"
        <Obsolete()> Public Const OptionBit2 As String = "7D012"
        <Obsolete()> Public Const OptionBit3 As String = "7D013"
        <Obsolete()> Public Const OptionBit4 As String = "7D014"
        <Obsolete()> Public Const OptionBit5 As String = "7D015"

        <Obsolete()> Public Const OptionText1 As String = "7D016"
        <Obsolete()> Public Const OptionText2 As String = "7D017"
        <Obsolete()> Public Const OptionText3 As String = "7D018"
        <Obsolete()> Public Const OptionText4 As String = "7D019"
        <Obsolete()> Public Const OptionText5 As String = "7D020"

        <Obsolete()> Public Const OptionFloat1 As String = "7D021"
        <Obsolete()> Public Const OptionFloat2 As String = "7D022"
        <Obsolete()> Public Const OptionFloat3 As String = "7D023"
        <Obsolete()> Public Const OptionFloat4 As String = "7D024"
        <Obsolete()> Public Const OptionFloat5 As String = "7D025"

        Public Const VID As String = "7D500"
        Public Const VTyp As String = "7D501"
        Public Const VName As String = "7D502"

        'Gemeldeter Vertreter (VAN Vertreter Name)
        Public Const VertreterGemeldetName As String = "7D503"
        Public Const VertreterName As String = "7D504"
        Public Const DateMaxScan As String = "7D505"
        Public Const BevStimmen As String = "7D506"
        Public Const BevInactiveVotes As String = "7D507"

        Public Const MgNr As String = "7D610"
        Public Const InteressentenID As String = "7D613"
        Public Const BeNr As String = "7D650"
        ''' <summary>
        ''' This column follows the reference convention: 6 plus VA's TableID 7C. It holds a VA
        ''' row's key, the column VA stores at 7C000.
        ''' </summary>
        Public Const VeranstaltungsID As String = "7D67C"

        'ID des von uns zugewiesenen VE.Vertreter (VE VertreterKontakt enthält VE.VertreterGemeldet)
        Public Const Vertreter As String = "7D67D"
        Public Const AddressID As String = "7D6B0"

        'ID des gemeldeten VE.Vertreter (VE.VertreterKontakt)
        Public Const VertreterGemeldet As String = "7D800"
        Public Const StatusGemeldet As String = "7D801"
        Public Const Zusage As String = "7D802"
        Public Const Absage As String = "7D803"
        Public Const Vollmacht As String = "7D804"
        Public Const AnzTeilnehmer As String = "7D805"
        Public Const Widerspruch As String = "7D806"
        Public Const KeineVertretung As String = "7D810"
        Public Const Stimmen As String = "7D811"
        Public Const Stimmzettel As String = "7D812"
        Public Const IsVertreter As String = "7D813"
        Public Const InactiveVotes As String = "7D814"
        Public Const Changed As String = "7D900"
        Public Const ReplicationDate As String = "7D901"

        Public Const Created As String = "7D903" 'Erstellt um 
        Public Const CreatedBy As String = "7D904" 'Erstellt durch 
        Public Const Modified As String = "7D907" 'Geändert um 
        Public Const ModifiedBy As String = "7D908" 'Geändert durch 

        Public Const [ReadOnly] As String = "7D906"
        Public Const Owner As String = "7D999"

        Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
            Get
                Table = mdGlobals.TableMap(TableID)
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Column codes for table 7E. Unlike VA and VE it declares no ReadOnly (906) column. Its MgNr,
    ''' InteressentenID and BeNr use parts 610, 613 and 650, matching VE.
    ''' </summary>
    Public Class SI

        Public Const TableID As String = "7E"

        Public Const ID As String = "7E000"
        Public Const Anschrift As String = "7E800"
        Public Const Betreff As String = "7E801"
        Public Const Begruessung As String = "7E802"
        Public Const Text As String = "7E803"
        Public Const RTF As String = "7E804"
        Public Const Bearbeiter As String = "7E805"
        Public Const MgNr As String = "7E610"
        Public Const InteressentenID As String = "7E613"
        Public Const BeNr As String = "7E650"
        Public Const Changed As String = "7E900"
        Public Const ReplicationDate As String = "7E901"

        Public Const Created As String = "7E903" 'Erstellt um 
        Public Const CreatedBy As String = "7E904" 'Erstellt durch 
        Public Const Modified As String = "7E907" 'Geändert um 
        Public Const ModifiedBy As String = "7E908" 'Geändert durch 

        Public Const Owner As String = "7E999"

        Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
            Get
                Table = mdGlobals.TableMap(TableID)
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Column codes for table 7F. TV.TextbausteinID (7I67F) points at this table. Parts 910/911 are
    ''' Approved/ApprovedBy here, while CA, RD and PX use the same parts for Verified/VerifiedBy.
    ''' </summary>
    Public Class TB

        Public Const TableID As String = "7F"

        Public Const ID As String = "7F000"
        Public Const Name As String = "7F800"
        Public Const Text As String = "7F801"
        Public Const RTF As String = "7F802"
        Public Const Kategorie As String = "7F803"
        Public Const Sort As String = "7F804"
        Public Const ValidFrom As String = "7F805"
        Public Const ValidUntil As String = "7F806"
        Public Const Changed As String = "7F900"
        Public Const ReplicationDate As String = "7F901"

        Public Const Created As String = "7F903" 'Erstellt um 
        Public Const CreatedBy As String = "7F904" 'Erstellt durch 
        Public Const Modified As String = "7F907" 'Geändert um 
        Public Const ModifiedBy As String = "7F908" 'Geändert durch 

        Public Const Approved As String = "7F910" 'Verifiziert um 
        Public Const ApprovedBy As String = "7F911" 'Verifiziert durch 

        Public Const Owner As String = "7F999"

        Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
            Get
                Table = mdGlobals.TableMap(TableID)
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Column codes for table 7G. Each row belongs to a VA record through VeranstaltungsID 7G67C.
    ''' It can also nest under another row of this same table through ParentID 7G67G, whose part
    ''' names 7G itself. SE.TOP (7H67G) also points here.
    ''' </summary>
    Public Class TP

        Public Const TableID As String = "7G"

        Public Const ID As String = "7G000"
        Public Const VeranstaltungsID As String = "7G67C"
        Public Const ParentID As String = "7G67G"
        Public Const Nr As String = "7G800"
        Public Const Name As String = "7G801"
        Public Const Stimmenbasis As String = "7G802"
        Public Const Abstimmbar As String = "7G803"
        Public Const DefaultVW As String = "7G804"
        Public Const DefaultNR As String = "7G805"
        Public Const StimmenUTOPs As String = "7G806"
        Public Const Bemerkung As String = "7G807"
        Public Const Sort As String = "7G808"
        Public Const Description As String = "7G809"
        Public Const Closed As String = "7G810"
        Public Const AbstimmbarVW As String = "7G811"
        Public Const AbstimmbarBetArt As String = "7G812"
        Public Const Mehrheitsbeschluss As String = "7G813"
        Public Const AbstimmbarTarif As String = "7G814"
        Public Const VoteOptions As String = "7G815"
        Public Const fConventionAgendaID As String = "7G816"
        Public Const fInternalDelete As String = "7G817"
        Public Const Changed As String = "7G900"
        Public Const ReplicationDate As String = "7G901"

        Public Const Created As String = "7G903" 'Erstellt um 
        Public Const CreatedBy As String = "7G904" 'Erstellt durch 
        Public Const Modified As String = "7G907" 'Geändert um 
        Public Const ModifiedBy As String = "7G908" 'Geändert durch 

        Public Const [ReadOnly] As String = "7G906"
        Public Const Owner As String = "7G999"

        ''' <summary>
        ''' Unlike VA and VE, this table carries no Search column. The lookup works the same way,
        ''' keyed by 7G.
        ''' </summary>
        Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
            Get
                Table = mdGlobals.TableMap(TableID)
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Column codes for table 7H. It joins three tables declared here by the reference convention:
    ''' VeranstaltungsID goes to VA (7C), Teilnehmer to VE (7D) and TOP to TP (7G).
    ''' </summary>
    Public Class SE

        Public Const TableID As String = "7H"

        Public Const ID As String = "7H000"
        Public Const VeranstaltungsID As String = "7H67C"
        Public Const Teilnehmer As String = "7H67D"
        Public Const TOP As String = "7H67G"
        Public Const Vertreter As String = "7H37D"
        Public Const Weisung As String = "7H800"
        Public Const Ergebnis As String = "7H801"
        Public Const IsDefault As String = "7H802"
        Public Const VertreterWeisung As String = "7H803"
        Public Const Stimmen As String = "7H804"
        Public Const InactiveVotes As String = "7H805"
        Public Const Changed As String = "7H900"
        Public Const ReplicationDate As String = "7H901"
        Public Const Created As String = "7H903" 'Erstellt um 
        Public Const CreatedBy As String = "7H904" 'Erstellt durch 
        Public Const Modified As String = "7H907" 'Geändert um 
        Public Const ModifiedBy As String = "7H908" 'Geändert durch 

        Public Const [ReadOnly] As String = "7H906"
        Public Const Owner As String = "7H999"

        Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
            Get
                Table = mdGlobals.TableMap(TableID)
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Column codes for table 7I. Each row ties a TB entry (TextbausteinID 7I67F) to Produkt,
    ''' Mandator and Report. Produkt uses part 621, as VA.Produkt does.
    ''' </summary>
    Public Class TV

        Public Const TableID As String = "7I"

        Public Const ID As String = "7I000"
        Public Const TextbausteinID As String = "7I67F"
        Public Const Produkt As String = "7I621"
        Public Const Mandator As String = "7I6H0"
        <Obsolete()> Public Const ObjektID As String = "7I6R6"
        Public Const Report As String = "7I690"
        Public Const Sort As String = "7I800"
        Public Const Changed As String = "7I900"
        Public Const ReplicationDate As String = "7I901"

        Public Const Created As String = "7I903" 'Erstellt um 
        Public Const CreatedBy As String = "7I904" 'Erstellt durch 
        Public Const Modified As String = "7I907" 'Geändert um 
        Public Const ModifiedBy As String = "7I908" 'Geändert durch 

        Public Const Owner As String = "7I999"

        Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
            Get
                Table = mdGlobals.TableMap(TableID)
            End Get
        End Property


    End Class

#Region "MASSRUN"

    ''' <summary>
    ''' MassRun Messages
    ''' </summary>
    Public Class EM
        ''' <summary>
        ''' Column codes for table 7J. Recipient and target are stored generically, as an ID plus a
        ''' table column: recipient at 803/805, target at 800/802 with its owner at 801. They do not
        ''' follow the 6-plus-TableID convention.
        ''' </summary>
        Public Const TableID As String = "7J"

        Public Const ID As String = "7J000"    'ob wirklich gebraucht ???
        Public Const TargetID As String = "7J800"
        Public Const TargetOwner As String = "7J801"
        Public Const TargetTable As String = "7J802"
        Public Const RecipientID As String = "7J803"
        Public Const RecipientTable As String = "7J805"
        Public Const FirstRead As String = "7J806"
        Public Const LastRead As String = "7J807"
        Public Const DateDeleted As String = "7J808"
        Public Const Subject As String = "7J809"
        Public Const Type As String = "7J810"
        Public Const NotificationType As String = "7J811"
        Public Const Published As String = "7J812"
        Public Const Changed As String = "7J900"
        Public Const ReplicationDate As String = "7J901"

        Public Const Created As String = "7J903" 'Erstellt um 
        Public Const CreatedBy As String = "7J904" 'Erstellt durch 
        Public Const Modified As String = "7J907" 'Geändert um 
        Public Const ModifiedBy As String = "7J908" 'Geändert durch 

        ''' <summary>
        ''' Part 930 is Search here and in ER, PJ, CA, RD, BN and AB. FB and FF use the same part
        ''' for Bezeichner.
        ''' </summary>
        Public Const Search As String = "7J930"
        Public Const Owner As String = "7J999"

        Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
            Get
                Table = mdGlobals.TableMap(TableID)
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Column codes for table 7K. ParentID 7K67K refers to another row of this table. ER.EventID,
    ''' FI.EventID and CM.EventID all use 67K to point here. An entry's origin is stored generically
    ''' as SourceTable, SourceID and SourceOwner at 801 to 803.
    ''' </summary>
    Public Class EE

        Public Const TableID As String = "7K"


        Public Const ID As String = "7K000"    'ob wirklich gebraucht ???
        Public Const ParentID As String = "7K67K"
        Public Const DMSType As String = "7K500"
        ''' <summary>
        ''' Brackets escape the keyword Event. Callers write EE.Event.
        ''' </summary>
        Public Const [Event] As String = "7K800"
        Public Const SourceTable As String = "7K801"
        Public Const SourceID As String = "7K802"
        Public Const SourceOwner As String = "7K803"
        Public Const Subject As String = "7K804"
        Public Const Comment As String = "7K805"
        Public Const DateBegin As String = "7K806"
        Public Const DateEnd As String = "7K807"
        Public Const [Public] As String = "7K808"   'NEU 08/2017(R220)
        Public Const MassRunID As String = "7K809"
        Public Const Changed As String = "7K900"
        Public Const ReplicationDate As String = "7K901"

        Public Const Created As String = "7K903" 'Erstellt um 
        Public Const CreatedBy As String = "7K904" 'Erstellt durch 
        Public Const Modified As String = "7K907" 'Geändert um 
        Public Const ModifiedBy As String = "7K908" 'Geändert durch 

        Public Const ExtID As String = "7K912"
        Public Const Owner As String = "7K999"

        Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
            Get
                Table = mdGlobals.TableMap(TableID)
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Column codes for table 7L. Each row names a parent EE row through EventID 7L67K and one
    ''' generic target at 800 to 802, ordered table, ID, owner.
    ''' </summary>
    Public Class ER

        Public Const TableID As String = "7L"

        Public Const ID As String = "7L000"
        Public Const RecipientsCount As String = "7L500"
        Public Const EventID As String = "7L67K"
        Public Const TargetTable As String = "7L800"
        Public Const TargetID As String = "7L801"
        Public Const TargetOwner As String = "7L802"
        Public Const Changed As String = "7L900"
        Public Const ReplicationDate As String = "7L901"

        Public Const Created As String = "7L903" 'Erstellt um 
        Public Const CreatedBy As String = "7L904" 'Erstellt durch 
        Public Const Modified As String = "7L907" 'Geändert um 
        Public Const ModifiedBy As String = "7L908" 'Geändert durch 

        Public Const Search As String = "7L930"
        Public Const Owner As String = "7L999"

        Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
            Get
                Table = mdGlobals.TableMap(TableID)
            End Get
        End Property

    End Class

#End Region


#Region "PROPERTY"

    ''' <summary>
    ''' Column codes for table 7M. A row attaches a Value to any record through TargetTable,
    ''' TargetID and TargetOwner (800 to 802). [Property] (7M67N) names the PC row that defines the
    ''' value. SourceTable, SourceID and SourceOwner (807 to 809) hold a second generic reference in
    ''' the same order.
    ''' </summary>
    Public Class PJ

        Public Const TableID As String = "7M"

        Public Const ID As String = "7M000"
        Public Const PropertyGroup As String = "7M500"
        ''' <summary>
        ''' Brackets escape the keyword Property. Part 67N points at PC (7N) by the reference
        ''' convention.
        ''' </summary>
        Public Const [Property] As String = "7M67N"
        Public Const TargetTable As String = "7M800"
        Public Const TargetID As String = "7M801"
        Public Const TargetOwner As String = "7M802"
        Public Const Value As String = "7M803"
        Public Const Description As String = "7M804"
        Public Const ValidFrom As String = "7M805"
        Public Const ValidTo As String = "7M806"

        Public Const SourceTable As String = "7M807"
        Public Const SourceID As String = "7M808"
        Public Const SourceOwner As String = "7M809"

        Public Const Changed As String = "7M900"
        Public Const ReplicationDate As String = "7M901"

        Public Const Created As String = "7M903" 'Erstellt um 
        Public Const CreatedBy As String = "7M904" 'Erstellt durch 
        Public Const Modified As String = "7M907" 'Geändert um 
        Public Const ModifiedBy As String = "7M908" 'Geändert durch 

        Public Const ExtID As String = "7M912"
        Public Const Search As String = "7M930"
        Public Const Owner As String = "7M999"

        Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
            Get
                Table = mdGlobals.TableMap(TableID)
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Column codes for table 7N. PJ.Property and PW.PropertyType both point here with part 67N.
    ''' ConfigHash, Version and ConfigPath (914, 916, 917) recur in FI and CY. PW, AA and MR carry
    ''' only 914 and 917.
    ''' </summary>
    Public Class PC

        Public Const TableID As String = "7N"

        Public Const ID As String = "7N000"

        Public Const [Property] As String = "7N800"
        Public Const DataType As String = "7N801"
        Public Const FreeEntry As String = "7N802"
        Public Const Caption As String = "7N803"
        Public Const TargetTable As String = "7N804"
        Public Const Group As String = "7N805"
        Public Const Hidden As String = "7N806"

        Public Const Changed As String = "7N900"
        Public Const ReplicationDate As String = "7N901"

        Public Const Created As String = "7N903" 'Erstellt um 
        Public Const CreatedBy As String = "7N904" 'Erstellt durch 
        Public Const Modified As String = "7N907" 'Geändert um 
        Public Const ModifiedBy As String = "7N908" 'Geändert durch 

        Public Const ConfigHash As String = "7N914"
        Public Const Version As String = "7N916"
        Public Const ConfigPath As String = "7N917"

        Public Const Owner As String = "7N999"

        Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
            Get
                Table = mdGlobals.TableMap(TableID)
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Column codes for table 7P. Each row is a Key with Description, Sort and Hidden, grouped
    ''' under one PC row through PropertyType 7P67N.
    ''' </summary>
    Public Class PW

        Public Const TableID As String = "7P"

        Public Const ID As String = "7P000"      'ob wirklich gebraucht ??? GUID is GUID
        Public Const PropertyType As String = "7P67N"
        Public Const Key As String = "7P800"
        Public Const Description As String = "7P801"
        Public Const Sort As String = "7P802"
        Public Const Hidden As String = "7P803"

        Public Const Changed As String = "7P900"
        Public Const ReplicationDate As String = "7P901"

        Public Const Created As String = "7P903" 'Erstellt um 
        Public Const CreatedBy As String = "7P904" 'Erstellt durch 
        Public Const Modified As String = "7P907" 'Geändert um 
        Public Const ModifiedBy As String = "7P908" 'Geändert durch 

        Public Const ConfigHash As String = "7P914"
        Public Const ConfigPath As String = "7P917"

        Public Const Owner As String = "7P999"

        Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
            Get
                Table = mdGlobals.TableMap(TableID)
            End Get
        End Property

    End Class

#End Region


    ''' <summary>
    ''' Column codes for table 7Q. It refers to EE through EventID (67K) and to CA through CaseID
    ''' (67R), and has a generic target at 810 to 812. RD.FileSequence (7U67Q) points back at this
    ''' table.
    ''' </summary>
    Public Class FI

        Public Const TableID As String = "7Q"

        Public Const ID As String = "7Q000"
        Public Const ReportID As String = "7Q690"
        Public Const EventID As String = "7Q67K"
        Public Const SpoolerID As String = "7Q6C5"
        Public Const CaseID As String = "7Q67R"
        Public Const DocumentType As String = "7Q656"
        Public Const Designation As String = "7Q800"
        Public Const File As String = "7Q801"
        Public Const DataType As String = "7Q802"
        Public Const FileHash As String = "7Q803"
        Public Const ScanID As String = "7Q804"
        Public Const ScanDate As String = "7Q805"
        Public Const DMSType As String = "7Q806"
        Public Const MassRunID As String = "7Q807"
        Public Const [Public] As String = "7Q808"
        ''' <summary>
        ''' This is a column named Obsolete. It is unrelated to the Obsolete attribute used on
        ''' constants in other classes here.
        ''' </summary>
        Public Const Obsolete As String = "7Q809"
        Public Const TargetTable As String = "7Q810"
        Public Const TargetID As String = "7Q811"
        Public Const TargetOwner As String = "7Q812"
        Public Const Sequence As String = "7Q813"

        Public Const Inbound As String = "7Q814"
        Public Const DocumentNr As String = "7Q815"
        Public Const Transaction As String = "7Q816"
        Public Const Signed As String = "7Q820"
        Public Const LegalForm As String = "7Q821"

        Public Const FileSize As String = "7Q898"
        ''' <summary>
        ''' FileSize and DontSynchronize take parts 898 and 899, just below the Changed and
        ''' ReplicationDate columns at 900 and 901.
        ''' </summary>
        Public Const DontSynchronize As String = "7Q899"

        Public Const Changed As String = "7Q900"
        Public Const ReplicationDate As String = "7Q901"

        Public Const Created As String = "7Q903" 'Erstellt um 
        Public Const CreatedBy As String = "7Q904" 'Erstellt durch 
        Public Const Modified As String = "7Q907" 'Geändert um 
        Public Const ModifiedBy As String = "7Q908" 'Geändert durch 

        Public Const ExtID As String = "7Q912"
        Public Const ConfigHash As String = "7Q914"
        Public Const Version As String = "7Q916"
        Public Const ConfigPath As String = "7Q917"

        Public Const Owner As String = "7Q999"

        Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
            Get
                Table = mdGlobals.TableMap(TableID)
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Column codes for table 7R. Type (7R67S) points at a CY row, and FI.CaseID and RD.CaseID use
    ''' 67R to point here. Assignment, completion, planning and tagging columns fill 802 to 818,
    ''' with a generic target at 807 to 809.
    ''' </summary>
    Public Class CA

        Public Const TableID As String = "7R"

        Public Const ID As String = "7R000"
        Public Const Type As String = "7R67S"
        Public Const Subject As String = "7R800"
        Public Const Status As String = "7R801"
        Public Const Assigned As String = "7R802"
        Public Const AssignedTo As String = "7R803"
        Public Const Completed As String = "7R804"
        Public Const CompletedBy As String = "7R805"
        Public Const Comment As String = "7R806"
        Public Const TargetTable As String = "7R807"
        Public Const TargetID As String = "7R808"
        Public Const TargetOwner As String = "7R809"
        Public Const AlarmDate As String = "7R810"
        Public Const NeedsVerification As String = "7R811"
        Public Const Priority As String = "7R812"
        Public Const Tags As String = "7R813"
        Public Const EffortEstimated As String = "7R814"
        Public Const BeginPlanned As String = "7R815"
        Public Const EndPlanned As String = "7R816"
        Public Const ChangedData As String = "7R817"
        Public Const ExternalReference As String = "7R818"
        Public Const Changed As String = "7R900"
        Public Const ReplicationDate As String = "7R901"

        Public Const Created As String = "7R903" 'Erstellt um 
        Public Const CreatedBy As String = "7R904" 'Erstellt durch 
        Public Const Modified As String = "7R907" 'Geändert um 
        Public Const ModifiedBy As String = "7R908" 'Geändert durch 

        Public Const Verified As String = "7R910" 'Verifiziert um 
        Public Const VerifiedBy As String = "7R911" 'Verifiziert durch 

        ''' <summary>
        ''' HideLog takes part 913, next to the verification pair at 910/911. No other class in this
        ''' file uses 913.
        ''' </summary>
        Public Const HideLog As String = "7R913"
        Public Const Search As String = "7R930"
        Public Const Owner As String = "7R999"

        Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
            Get
                Table = mdGlobals.TableMap(TableID)
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Column codes for table 7S, the rows that CA.Type (7R67S) refers to. Its config columns at
    ''' 914, 916 and 917 match PC and FI.
    ''' </summary>
    Public Class CY
        Public Const TableID As String = "7S"

        Public Const ID As String = "7S000"
        Public Const Name As String = "7S800"
        Public Const NeedsVerification As String = "7S801"
        Public Const Sort As String = "7S802"
        Public Const Obsolete As String = "7S803"
        Public Const UserOnOpen As String = "7S804"  'ID des bei Aktenöffnung anzumeldenen Bearbeiters
        Public Const UserOnVerificationNeeded As String = "7S805"
        Public Const Comment As String = "7S806"
        Public Const Settings As String = "7S807"
        Public Const Changed As String = "7S900"
        Public Const ReplicationDate As String = "7S901"

        Public Const Created As String = "7S903" 'Erstellt um 
        Public Const CreatedBy As String = "7S904" 'Erstellt durch 
        Public Const Modified As String = "7S907" 'Geändert um 
        Public Const ModifiedBy As String = "7S908" 'Geändert durch 

        Public Const ConfigHash As String = "7S914"
        Public Const Version As String = "7S916"
        Public Const ConfigPath As String = "7S917"

        Public Const Owner As String = "7S999"

        Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
            Get
                Table = mdGlobals.TableMap(TableID)
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Column codes for table 7T. EventID 7T67K refers to an EE row. Its generic target has only
    ''' TargetID (805) and TargetTable (806), without the owner column that the target triples in
    ''' other classes carry.
    ''' </summary>
    Public Class CM
        Public Const TableID As String = "7T"

        Public Const ID As String = "7T000"
        <Obsolete()> Public Const MgNr As String = "7T610"
        Public Const EventID As String = "7T67K" 'Beschwerde zu Veranstaltung
        Public Const Subject As String = "7T800" 'Gegenstand
        Public Const RequestTo As String = "7T801" 'Anfragegegenstand
        Public Const ComplaintTarget As String = "7T802" 'Gegenstand der Beschwerde
        Public Const Rank As String = "7T803" 'Rang
        Public Const Status As String = "7T804" 'Status
        Public Const TargetID As String = "7T805" 'ZielID
        Public Const TargetTable As String = "7T806" 'ZielTabelle
        Public Const Changed As String = "7T900"
        Public Const ReplicationDate As String = "7T901"

        Public Const Created As String = "7T903" 'Erstellt um 
        Public Const CreatedBy As String = "7T904" 'Erstellt durch 
        Public Const Modified As String = "7T907" 'Geändert um 
        Public Const ModifiedBy As String = "7T908" 'Geändert durch 

        Public Const Owner As String = "7T999"

        Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
            Get
                Table = mdGlobals.TableMap(TableID)
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Column codes for table 7U. FileSequence points at FI (67Q) and CaseID at CA (67R). It holds
    ''' two generic triples: Target at 805 to 807 and TargetObject at 808 to 810, each ordered ID,
    ''' table, owner.
    ''' </summary>
    Public Class RD
        Public Const TableID As String = "7U"

        Public Const ID As String = "7U000"
        Public Const FileSequence As String = "7U67Q"
        Public Const CaseID As String = "7U67R"
        Public Const ContactID As String = "7U6B0"
        Public Const RequirementReport As String = "7U690"
        Public Const Status As String = "7U500"
        Public Const CaseSubject As String = "7U501"
        Public Const AssignedTo As String = "7U800"
        Public Const Requested As String = "7U801"
        Public Const ReceiptDate As String = "7U802"
        Public Const Reminded As String = "7U803"
        Public Const DueDate As String = "7U804"
        Public Const TargetID As String = "7U805"
        Public Const TargetTable As String = "7U806"
        Public Const TargetOwner As String = "7U807"
        Public Const TargetObjectID As String = "7U808"
        Public Const TargetObjectTable As String = "7U809"
        Public Const TargetObjectOwner As String = "7U810"
        Public Const DMSType As String = "7U811"
        Public Const Comment As String = "7U812"
        Public Const Mandatory As String = "7U813"
        Public Const LegalForm As String = "7U814"

        Public Const Changed As String = "7U900"
        Public Const ReplicationDate As String = "7U901"

        Public Const Created As String = "7U903" 'Erstellt um 
        Public Const CreatedBy As String = "7U904" 'Erstellt durch 
        Public Const Modified As String = "7U907" 'Geändert um 
        Public Const ModifiedBy As String = "7U908" 'Geändert durch 

        Public Const Verified As String = "7U910" 'Verifiziert um 
        Public Const VerifiedBy As String = "7U911" 'Verifiziert durch 

        Public Const Search As String = "7U930"
        Public Const Owner As String = "7U999"

        Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
            Get
                Table = mdGlobals.TableMap(TableID)
            End Get
        End Property

    End Class

    '==========================================================================
    ' Class datXPROJECT
    '==========================================================================
    Public Class PX
        ''' <summary>
        ''' Column codes for table 7V. ParentID 7V67V nests a row under another row of this table.
        ''' TargetID, TargetOwner and TargetTable sit at 801 to 803 in that order, which differs
        ''' from the table, ID, owner order of ER and FI. Code must not infer one column from
        ''' another by offset.
        ''' </summary>
        Public Const TableID As String = "7V"

        Public Const ID As String = "7V000"
        Public Const ParentID As String = "7V67V"
        Public Const Description As String = "7V800"
        Public Const TargetID As String = "7V801"
        Public Const TargetOwner As String = "7V802"
        Public Const TargetTable As String = "7V803"
        Public Const Projekttype As String = "7V804"
        Public Const Status As String = "7V805"
        Public Const StartDate As String = "7V806"
        Public Const EndDate As String = "7V807"
        Public Const Comment As String = "7V808"

        Public Const Changed As String = "7V900"
        Public Const ReplicationDate As String = "7V901"

        Public Const Created As String = "7V903" 'Erstellt um 
        Public Const CreatedBy As String = "7V904" 'Erstellt durch 
        Public Const Modified As String = "7V907" 'Geändert um 
        Public Const ModifiedBy As String = "7V908" 'Geändert durch 

        Public Const Verified As String = "7V910" 'Verifiziert um 
        Public Const VerifiedBy As String = "7V911" 'Verifiziert durch 

        Public Const Owner As String = "7V999"

        Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
            Get
                Table = mdGlobals.TableMap(TableID)
            End Get
        End Property

    End Class
    'End Class datXPROJECT

    '==========================================================================
    ' Class datBN (Betrieb)
    '==========================================================================
    Public Class BN
        ''' <summary>
        ''' From here on TableIDs start with 8 (80, 81, 82, 88, 89, 8A, 8B, 8C, 8E). The 000 slot is
        ''' named BetNr here instead of ID. HE.BetNr (81680) and AB.BetNr (8A680) point at it with
        ''' part 680.
        ''' </summary>
        Public Const TableID As String = "80"
        Public Const BetNr As String = "80000"
        Public Const t80t10owner As String = "80710"
        Public Const Search As String = "80930"

        <Obsolete()> Public Const ExtBetNr As String = "80800" '(Nicht mehr bef., nicht eindeutig!)
        ''' <summary>
        ''' This column takes part 801, the slot right after the obsolete ExtBetNr at 800.
        ''' </summary>
        Public Const TaxOfficeHoldingId As String = "80801" 'Neu 04/17
        Public Const Kontext As String = "80802"

        Public Const Changed As String = "80900"
        Public Const ReplicationDate As String = "80901"

        Public Const Created As String = "80903" 'Erstellt um 
        Public Const CreatedBy As String = "80904" 'Erstellt durch 
        Public Const Modified As String = "80907" 'Geändert um 
        Public Const ModifiedBy As String = "80908" 'Geändert durch 

        Public Const ExtID As String = "80912"
        Public Const Owner As String = "80999"

        Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
            Get
                Table = mdGlobals.TableMap(TableID)
            End Get
        End Property

    End Class
    'End Class datBN

    '==========================================================================
    ' Class datHALTER (Gesellschafter)
    '==========================================================================
    Public Class HE
        ''' <summary>
        ''' Column codes for table 81. BetNr (81680) refers to a BN row, and HV.EintragsID (82681)
        ''' uses part 681 to point at this table.
        ''' </summary>
        Public Const TableID As String = "81"

        Public Const ID As String = "81000"

        Public Const BetNr As String = "81680"
        <Obsolete()> Public Const RegisterNr As String = "81800" '(Nicht mehr bef, nicht eindeutig!)

        Public Const Anforderung As String = "81801"
        Public Const Vollmacht As String = "81802"
        Public Const Geloescht As String = "81803"
        Public Const Haftgrenze As String = "81804"
        Public Const Unlimited As String = "81805"

        Public Const Changed As String = "81900"
        Public Const ReplicationDate As String = "81901"

        Public Const Created As String = "81903" 'Erstellt um 
        Public Const CreatedBy As String = "81904" 'Erstellt durch 
        Public Const Modified As String = "81907" 'Geändert um 
        Public Const ModifiedBy As String = "81908" 'Geändert durch 

        Public Const Owner As String = "81999"

        Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
            Get
                Table = mdGlobals.TableMap(TableID)
            End Get
        End Property

    End Class
    'End Class datHALTER

    '==========================================================================
    ' Class datHAFTUNG(Haftungen)
    '==========================================================================
    Public Class HV
        ''' <summary>
        ''' Column codes for table 82. EintragsID (82681) refers to an HE row. VertragsNr uses part
        ''' 620, as AB.VertragsNr does.
        ''' </summary>
        Public Const TableID As String = "82"

        Public Const ID As String = "82000"
        Public Const VertragsNr As String = "82620"
        Public Const EintragsID As String = "82681"
        Public Const Vorgang As String = "82800"
        Public Const Anmeldung As String = "82801"
        Public Const Eintragung As String = "82802"
        Public Const Betrag As String = "82803"
        Public Const Mitteilung As String = "82804"

        Public Const Changed As String = "82900"
        Public Const ReplicationDate As String = "82901"

        Public Const Created As String = "82903" 'Erstellt um 
        Public Const CreatedBy As String = "82904" 'Erstellt durch 
        Public Const Modified As String = "82907" 'Geändert um 
        Public Const ModifiedBy As String = "82908" 'Geändert durch 

        Public Const Owner As String = "82999"

        Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
            Get
                Table = mdGlobals.TableMap(TableID)
            End Get
        End Property

    End Class
    'End Class datHAFTUNG

    '==========================================================================
    ' Class datFONDSBETEILIGUNG(Fondsbeteiligung)
    '==========================================================================
    Public Class FB
        ''' <summary>
        ''' Column codes for table 88. FondsID (88689) points at an FF row by the reference
        ''' convention. Part 930 is Bezeichner here, not Search.
        ''' </summary>
        Public Const TableID As String = "88"

        Public Const ID As String = "88000"
        Public Const FondsID As String = "88689"
        Public Const AuslStID As String = "886B4"
        Public Const Currency As String = "88800"
        Public Const BetSumme As String = "88801"

        'Neu 08/2005 (R132) dat.FONDSBETEILIGUNG.PP (Pauschalprovision)
        Public Const PP As String = "88802"

        Public Const Changed As String = "88900"
        Public Const ReplicationDate As String = "88901"

        Public Const Created As String = "88903" 'Erstellt um 
        Public Const CreatedBy As String = "88904" 'Erstellt durch 
        Public Const Modified As String = "88907" 'Geändert um 
        Public Const ModifiedBy As String = "88908" 'Geändert durch 

        Public Const Bezeichner As String = "88930"
        Public Const Owner As String = "88999"

        Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
            Get
                Table = mdGlobals.TableMap(TableID)
            End Get
        End Property

    End Class

    '==========================================================================
    ' Class datFONDSBET_FONDS(Fondsbeteiligungsdaten)
    '==========================================================================
    Public Class FF
        ''' <summary>
        ''' Column codes for table 89, which FB.FondsID refers to. This table's own FondsID sits at
        ''' part 6B0, so it is not a reference to itself. Part 930 is Bezeichner, as in FB.
        ''' </summary>
        Public Const TableID As String = "89"

        Public Const ID As String = "89000"
        Public Const InitiatorID As String = "893B0"
        Public Const Land As String = "89608"
        Public Const FondsID As String = "896B0"
        Public Const Currency As String = "89800"
        Public Const InitiatorBez As String = "89801"
        Public Const FondsBez As String = "89802"
        Public Const StBBez As String = "89803"
        Public Const Suchname As String = "89890"

        Public Const Changed As String = "89900"
        Public Const ReplicationDate As String = "89901"

        Public Const Created As String = "89903" 'Erstellt um 
        Public Const CreatedBy As String = "89904" 'Erstellt durch 
        Public Const Modified As String = "89907" 'Geändert um 
        Public Const ModifiedBy As String = "89908" 'Geändert durch 

        Public Const Bezeichner As String = "89930"
        Public Const Owner As String = "89999"

        Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
            Get
                Table = mdGlobals.TableMap(TableID)
            End Get
        End Property

    End Class


#Region "KONTEN"

    '==========================================================================
    ' Class datKONTEN (Konten)
    '==========================================================================
    Public Class AB
        ''' <summary>
        ''' Column codes for table 8A. ParentID 8A68A points at another row of this table,
        ''' AnteilsArt 8A68C at an AA row and BetNr 8A680 at BN. AP.AnteilsArt uses the same part
        ''' 68C.
        ''' </summary>
        Public Const TableID As String = "8A"

        Public Const ID As String = "8A000"
        Public Const ZweckKontoID As String = "8A619"
        Public Const VertragsNr As String = "8A620"    'keine Verwendung??
        Public Const Tranche As String = "8A62D"    'keine Verwendung??
        Public Const BuchungsdatenID As String = "8A660"
        Public Const BetNr As String = "8A680"    'keine Verwendung??
        Public Const Currency As String = "8A664"    'keine Verwendung????
        Public Const Transaction As String = "8A66A"
        Public Const Herkunft As String = "8A66U"    'keine Verwendung??
        Public Const ParentID As String = "8A68A" 'Für den Ankauf wird das zum Verkauf zugeordnete Konto referenziert
        Public Const AnteilsArt As String = "8A68C"
        Public Const KontoVerbindung As String = "8A6B2" 'noch nicht verwendet
        Public Const Vertrieb As String = "8A724"
        Public Const BuchungsDatum As String = "8A800"
        Public Const BuchungsText As String = "8A801"
        Public Const Anzahl As String = "8A802"
        Public Const Preis As String = "8A803"
        Public Const TransferID As String = "8A804" 'Aktenzeichnen zu Bearbeitung ÜBER PWL? hat keine Verwendung
        Public Const NrVon As String = "8A805" 'Nummernkreis VON hat keine Verwendung
        Public Const NrBis As String = "8A806" 'Nummernkreis BIS hat keine Verwendung
        Public Const ValidFrom As String = "8A807" 'Gültig ab hat keine Verwendung
        Public Const ValidUntil As String = "8A808" 'Gültig bis hat keine Verwendung
        Public Const Zertifikat As String = "8A809" 'Zertifikatnummer wird nicht mehr verwendet??????
        Public Const Kaufpreis As String = "8A810" 'NEU 28.10.2020: 339255
        Public Const Verkaufspreis As String = "8A811" 'NEU 28.10.2020: 339255
        Public Const DateKaufvertrag As String = "8A812" 'NEU 28.10.2020: 339255
        Public Const DateUrsprErwerb As String = "8A813" 'NEU 28.10.2020: 339255
        Public Const TransferDate As String = "8A814" 'NEU 04.04.2023: Datum der Übertragung (Anteils-BX hat jetzt zwei Buchungsdaten)

        Public Const Changed As String = "8A900"
        Public Const ReplicationDate As String = "8A901"

        Public Const Created As String = "8A903" 'Erstellt um 
        Public Const CreatedBy As String = "8A904" 'Erstellt durch 
        Public Const Modified As String = "8A907" 'Geändert um 
        Public Const ModifiedBy As String = "8A908" 'Geändert durch 

        Public Const Search As String = "8A930"
        Public Const Owner As String = "8A999"

        Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
            Get
                Table = mdGlobals.TableMap(TableID)
            End Get
        End Property

    End Class
    'End Class datKONTEN

    '==========================================================================
    ' Class datKONTEN_PREISE (Konten-Preishistorie)
    '==========================================================================
    Public Class AP

        ''' <summary>
        ''' Column codes for table 8B. Rows carry a Datum with two price columns, Preis and Preis2,
        ''' per AnteilsArt (8B68C, an AA row).
        ''' </summary>
        Public Const TableID As String = "8B"

        Public Const ID As String = "8B000"

        Public Const AnteilsArt As String = "8B68C"
        Public Const Datum As String = "8B800"
        Public Const Preis As String = "8B801"
        Public Const Preis2 As String = "8B802"

        Public Const Changed As String = "8B900"
        Public Const ReplicationDate As String = "8B901"

        Public Const Created As String = "8B903" 'Erstellt um 
        Public Const CreatedBy As String = "8B904" 'Erstellt durch 
        Public Const Modified As String = "8B907" 'Geändert um 
        Public Const ModifiedBy As String = "8B908" 'Geändert durch 

        Public Const Owner As String = "8B999"

        Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
            Get
                Table = mdGlobals.TableMap(TableID)
            End Get
        End Property

    End Class
    'End Class datKONTEN_PREISE

#End Region

#Region "ASSET"

    Public Class AA
        ''' <summary>
        ''' Column codes for table 8C, which AB.AnteilsArt and AP.AnteilsArt point at with part 68C.
        ''' AssetID (6P7) and tP7Owner (7P7) share the trailing P7 and differ only in the leading 6
        ''' or 7 of their field part.
        ''' </summary>
        Public Const TableID As String = "8C"

        Public Const ID As String = "8C000"
        Public Const AssetID As String = "8C6P7"
        Public Const tP7Owner As String = "8C7P7"
        Public Const Description As String = "8C800"
        Public Const VertriebBeendet As String = "8C801"

        Public Const VAT As String = "8C802"      'Umsatzsteuer bezogen 
        Public Const Category As String = "8C803"

        Public Const Details As String = "8C804"
        Public Const NominalPrice As String = "8C805"
        Public Const Precision As String = "8C806"
        Public Const DeliveryPaused As String = "8C807"

        Public Const Changed As String = "8C900"
        Public Const ReplicationDate As String = "8C901"

        Public Const Created As String = "8C903" 'Erstellt um 
        Public Const CreatedBy As String = "8C904" 'Erstellt durch 
        Public Const Modified As String = "8C907" 'Geändert um 
        Public Const ModifiedBy As String = "8C908" 'Geändert durch 
        Public Const ConfigHash As String = "8C914"
        Public Const ConfigPath As String = "8C917"

        Public Const Owner As String = "8C999"

        Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
            Get
                Table = mdGlobals.TableMap(TableID)
            End Get
        End Property

    End Class

#End Region

#Region "X...RESTE"

    Public Class MR
        ''' <summary>
        ''' Column codes for table 8E. As in BN, the 000 slot carries a named key, here ArtikelNr,
        ''' rather than ID. Its config columns at 914/917 match AA and PW.
        ''' </summary>
        Public Const TableID As String = "8E"

        Public Const ArtikelNr As String = "8E000"
        Public Const Bezeichnung As String = "8E801"
        Public Const BezeichnungKurz As String = "8E802"
        Public Const Image As String = "8E803"
        Public Const ImageType As String = "8E804"
        Public Const Kategorie As String = "8E805"
        Public Const CalcValue As String = "8E806"
        Public Const CalcUnit As String = "8E807"
        Public Const Aktiv As String = "8E808"
        Public Const Sort As String = "8E809"
        Public Const Changed As String = "8E900"
        Public Const ReplicationDate As String = "8E901"

        Public Const Created As String = "8E903" 'Erstellt um 
        Public Const CreatedBy As String = "8E904" 'Erstellt durch 
        Public Const Modified As String = "8E907" 'Geändert um 
        Public Const ModifiedBy As String = "8E908" 'Geändert durch 

        Public Const ExtID As String = "8E912"
        Public Const ConfigHash As String = "8E914"
        Public Const ConfigPath As String = "8E917"
        Public Const Owner As String = "8E999"

        Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
            Get
                ' Same lookup pattern as the other classes, keyed by 8E. The result depends on
                ' what mdGlobals.TableMap holds when the property is read.
                Table = mdGlobals.TableMap(TableID)
            End Get
        End Property

    End Class

#End Region

End Namespace
