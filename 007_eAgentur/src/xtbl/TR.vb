' Gives table "6A" its field codes and returns its entry from the global table map. CalcProfile
' ends in "66F", a letter, so codes are strings. Count and Amount at 803 and 804 have
' counterparts, WertCount and WertAmount, at 808 and 809.
Imports eAgentur.Fields
Imports eAgentur.Fields.fmTR
Imports mdFieldmap
Namespace xtbl
Public Class TR
    Public Const TableID = "6A"
    Public Const ID               = "6A000"
    Public Const CalcProfile = "6A66F"
    Public Const Transaction = "6A800"
    Public Const TransType = "6A801"
    Public Const Count = "6A803"
    Public Const Amount = "6A804"
    Public Const DeletionDate = "6A806"
    Public Const CalcTerm = "6A807"
    Public Const WertCount = "6A808"
    Public Const WertAmount = "6A809"
    Public Const Name = "6A810"
    Public Const Description = "6A811"

    Public Const Changed          = "6A900"
    Public Const ReplicationDate  = "6A901"
    Public Const Created          = "6A903"
    Public Const CreatedBy        = "6A904"
    Public Const Modified         = "6A907"
    Public Const ModifiedBy       = "6A908"
    Public Const Owner            = "6A999"

    Public Shared ReadOnly Property Table As TableMap.Entry
        Get
            Return mdGlobals.TableMap(TableID)
        End Get
    End Property
End Class
End Namespace
