' Declares the field codes of table "68" as constants and returns the table's entry from
' mdGlobals.TableMap. Several codes end in letters ("6866J", "6866W", "6876W"), so they must be
' handled as strings.
Imports eAgentur.Fields
Imports eAgentur.Fields.fmIB
Imports mdFieldmap
Namespace xtbl
Public Class IB
    Public Const TableID = "68"
    Public Const ID             = "68000"
    Public Const VertragsNr = "68620"
    Public Const FondsID          = "68720"
    Public Const BuchungsKonto = "68661"
    Public Const Currency = "68664"
    Public Const SollbuchungsID              = "68665"
    Public Const ParentID       = "68668"

    Public Const ZahlungsverkehrID         = "6866J"
    ''' <summary>
    ''' TargetID and TargetOwner end in "66W" and "76W", the same endings their namesakes use in BD
    ''' ("6066W", "6076W").
    ''' </summary>
    Public Const TargetID         = "6866W"
    Public Const BetNr = "68680"
    Public Const TargetOwner = "6876W"

    Public Const Hash = "68800"
    Public Const Bemerkung = "68801"
    Public Const BuchungsSumme = "68802"
    Public Const BuchungsDatum = "68803"
    Public Const ValutaDatum = "68804"
    ''' <summary>
    ''' Bracketed because Error is a Visual Basic keyword.
    ''' </summary>
    Public Const [Error]          = "68805"

    Public Const Done               = "68806"
    Public Const Saldo           = "68807"
    Public Const TextCode           = "68808"
    Public Const BuchungsText           = "68810"
    Public Const BLZ           = "68811"
    Public Const KtoNr           = "68812"
    Public Const Transaction           = "68813"
    Public Const EndSaldo           = "68814"
    Public Const TextCode2           = "68815"
    Public Const EndToEndID           = "68816"

    Public Const Changed        = "68900"
    Public Const ReplicationDate = "68901"
    Public Const Created        = "68903"
    Public Const CreatedBy      = "68904"
    Public Const Modified       = "68907"
    Public Const ModifiedBy     = "68908"
    ''' <summary>
    ''' Verified and VerifiedBy use the endings 910 and 911, which no other class in this namespace
    ''' declares.
    ''' </summary>
    Public Const Verified       = "68910"
    Public Const VerifiedBy     = "68911"

    Public Const Owner          = "68999"

    Public Shared ReadOnly Property Table As TableMap.Entry
        Get
            Return mdGlobals.TableMap(TableID)
        End Get
    End Property
End Class
End Namespace
