' Names the five-character codes of table "53" as constants and reads the table's entry from
' mdGlobals.TableMap. Unlike several of the other classes here, it declares no ConfigHash or
' ConfigPath code, so the 914 and 917 endings are not available through this class.
Imports eAgentur.Fields
Imports eAgentur.Fields.fmBK
Imports mdFieldmap
Namespace xtbl
Public Class BK
    Public Const TableID = "53"
    Public Const ID                         = "53000"
    Public Const FirmaName                  = "53623"
    Public Const BuSchluessel               = "53652"
    Public Const BuText                     = "53800"
    Public Const USt                        = "53801"
    Public Const CalcValue                  = "53802"
    Public Const CalcUnit                   = "53803"
    Public Const Changed                    = "53900"
    Public Const ReplicationDate            = "53901"
    Public Const Created                    = "53903"
    Public Const CreatedBy                  = "53904"
    Public Const Modified                   = "53907"
    Public Const ModifiedBy                 = "53908"
    Public Const Owner                      = "53999"

    Public Shared ReadOnly Property Table As TableMap.Entry
        Get
            Return mdGlobals.TableMap(TableID)
        End Get
    End Property
End Class
End Namespace
