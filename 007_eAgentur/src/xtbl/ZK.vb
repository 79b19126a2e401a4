' Field ids for table 19, each TableID plus a three-character code, with Table reading the entry
' from mdGlobals.TableMap.
Namespace xtbl
''' <summary>
'''         ZK Bankverbindung
''' </summary>
''' <remarks>
''' </remarks>
Public Class ZK
#Region "Constants"
    Public Const TableID = "19"
    Public Const ID = TableID & Entry_ID
    Public Const Inhaber = TableID & "500"
    Public Const BIC = TableID & "501"
    Public Const IBAN = TableID & "502"
    Public Const Bank = TableID & "503"
    Public Const BLZ = TableID & "504"
    Public Const KontoNr = TableID & "505"
    ''' <summary>
    ''' MgNr, VertragsNr ("620") and Produkt ("720") use the same suffixes as in CP, so the ZK and
    ''' CP ids for these fields differ only in "19" versus "14".
    ''' </summary>
    Public Const MgNr = TableID & Entry_TA
    Public Const VertragsNr = TableID & "620"
    Public Const Produkt = TableID & "720"
    ''' <summary>
    ''' Uses the shared Entry_KontoVerbindung suffix, the same one behind the obsolete
    ''' VT.KontoVerbindung.
    ''' </summary>
    Public Const KontoVerbindung = TableID & Entry_KontoVerbindung
    ''' <summary>
    ''' TargetID ("1966W") and TargetOwner ("1976W") pair a 6xx code and a 7xx code with the same
    ''' ending, and the letter makes both ids alphanumeric.
    ''' </summary>
    Public Const TargetID = TableID & "66W"
    Public Const TargetOwner = TableID & "76W"
    Public Const Zweck = TableID & "800"
    Public Const Sperrgrund = TableID & "801"
    Public Const Quote = TableID & "802"
    Public Const QuoteTyp = TableID & "803"
    Public Const Currency = TableID & "804"
    Public Const Verwendungszweck = TableID & "805"
    Public Const ValidFrom = TableID & "806"
    Public Const ValidUntil = TableID & "807"
    Public Const CostCalculationType = TableID & "808"
    Public Const DebitType = TableID & "809"
    Public Const MandateReference = TableID & "810"
    Public Const MandateSigned = TableID & "811"
    Public Const Correspondent = TableID & "812"
    Public Const Changed = TableID & "900"
    Public Const ReplicationDate = TableID & "901"
    Public Const Created = TableID & "903"
    Public Const CreatedBy = TableID & "904"
    Public Const Modified = TableID & "907"
    Public Const ModifiedBy = TableID & "908"
    ''' <summary>
    ''' Verified and VerifiedBy use 910 and 911, codes that the other xtbl classes do not define.
    ''' </summary>
    Public Const Verified = TableID & "910"
    Public Const VerifiedBy = TableID & "911"
    Public Const ExtID = TableID & "912"
    Public Const Owner = TableID & "999"
    Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
        Get
            Return mdGlobals.TableMap.Item(TableID)
        End Get
    End Property
#End Region
End Class
End Namespace
