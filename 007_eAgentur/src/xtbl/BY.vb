' Defines the field codes of table "52" as constants and reads the table's entry from
' mdGlobals.TableMap. Group has the code "5265A", which ends in a letter, so these codes are text
' and not numbers.
Imports eAgentur.Fields
Imports eAgentur.Fields.fmBY
Imports mdFieldmap
Namespace xtbl
Public Class BY
    Public Const TableID = "52"
    Public Const BuchungsSchluessel        = "52000"
    Public Const Group                     = "5265A"
    Public Const BuText                    = "52800"
    Public Const VAT                        = "52801"
    Public Const VATIncl                    = "52802"
    Public Const SummeAuszahlung           = "52803"
    ''' <summary>
    ''' Bracketed because Public is a keyword. The constant itself is an ordinary public string.
    ''' </summary>
    Public Const [Public]                     = "52804"
    Public Const NichtInDialogAnzeigen     = "52805"
    Public Const Changed                    = "52900"
    Public Const ReplicationDate            = "52901"
    Public Const Created                    = "52903"
    Public Const CreatedBy                  = "52904"
    Public Const Modified                   = "52907"
    Public Const ModifiedBy                 = "52908"

    Public Const Owner                      = "52999"

    Public Shared ReadOnly Property Table As TableMap.Entry
        Get
            Return mdGlobals.TableMap(TableID)
        End Get
    End Property
End Class
End Namespace
