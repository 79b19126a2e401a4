' Field ids for table 14, each built as TableID plus a three-character code, with a shared Table
' property that fetches the table's entry from mdGlobals.TableMap.
Namespace xtbl
''' <summary>
''' CP Compliance Prüfungen
''' </summary>
''' <remarks>
''' </remarks>
Public Class CP
#Region "Constants"
    Public Const TableID = "14"
    Public Const ID = TableID & Entry_ID
    Public Const Source = TableID & "500"
    ''' <summary>
    ''' MgNr and Datum use the common Entry_TA and Entry_Datum suffixes, so they share their codes
    ''' with the same-named fields in other tables.
    ''' </summary>
    Public Const MgNr = TableID & Entry_TA
    ''' <summary>
    ''' Ends in "15", AE's TableID, in the same way VertragsNr "620" ends in VT's "20".
    ''' </summary>
    Public Const Investmentsurvey = TableID & "615"
    Public Const VertragsNr = TableID & "620"
    Public Const Produkt = TableID & "720"
    Public Const Datum = TableID & Entry_Datum
    Public Const Status = TableID & "801"
    Public Const Bearbeitung = TableID & "802"
    Public Const Bemerkung = TableID & "803"
    Public Const KontrolleKU = TableID & "804"
    Public Const KontrolleVT = TableID & "805"
    Public Const KontrolleAE = TableID & "806"
    Public Const Errors = TableID & "807"
    Public Const Score = TableID & "808"
    Public Const ScoreReason = TableID & "809"

    '03
    Public Const Changed = TableID & "900"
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
    Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
        Get
            Return mdGlobals.TableMap.Item(TableID)
        End Get
    End Property
#End Region
End Class
End Namespace
