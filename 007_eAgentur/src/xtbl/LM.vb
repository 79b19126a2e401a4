' Names the codes of table "6G" as constants, with ID at 000, three codes in the 6xx and 7xx
' ranges and a consecutive run from 800 to 809. It returns the table's entry from
' mdGlobals.TableMap.
Imports eAgentur.Fields
Imports eAgentur.Fields.fmLM
Imports mdFieldmap
Namespace xtbl
Public Class LM
    Public Const TableID = "6G"
    Public Const ID                    = "6G000"
    Public Const ZweckKontoID          = "6G619"
    Public Const Vertrieb              = "6G724"
    Public Const DebitType = "6G800"
    Public Const CreditorName = "6G801"
    Public Const CreditorID = "6G802"
    Public Const CreditorIBAN = "6G803"
    Public Const CreditorBIC = "6G804"
    Public Const DebitorName = "6G805"
    Public Const DebitorIBAN = "6G806"
    Public Const DebitorBIC = "6G807"
    Public Const MandateReference = "6G808"
    Public Const MandateSigned = "6G809"

    Public Const Changed               = "6G900"
    Public Const ReplicationDate       = "6G901"
    Public Const Created               = "6G903"
    Public Const CreatedBy             = "6G904"
    Public Const Modified              = "6G907"
    Public Const ModifiedBy            = "6G908"

    Public Const Owner                 = "6G999"

    Public Shared ReadOnly Property Table As TableMap.Entry
        Get
            ' Visual Basic ignores case in names, so tableID here is the TableID constant, "6G",
            ' and the lookup uses that key.
            Return mdGlobals.TableMap(tableID)
        End Get
    End Property
End Class
End Namespace
