' Field ids for table 11 formed by concatenating TableID and a code, with Table resolving the
' entry from mdGlobals.TableMap.
Namespace xtbl
Public Class SO
#Region "Constants"
    Public Const TableID = "11"
    Public Const ID = TableID & "000"
    ''' <summary>
    ''' Written with the literal code "6B0" rather than the Entry_AddressID suffix used by AE, ID,
    ''' KU and PR.
    ''' </summary>
    Public Const AddressID = TableID & "6B0"
    'cross
    Public Const Group = TableID & "801"
    Public Const Changed = TableID & "900"
    Public Const ReplicationDate = TableID & "901"
    Public Const Created = TableID & "903"
    Public Const CreatedBy = TableID & "904"
    Public Const Modified = TableID & "907"
    Public Const ModifiedBy = TableID & "908"
    Public Const ExtID = TableID & "912"
    Public Const Search = TableID & "930"
    Public Const Owner = TableID & "999"
    Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
        Get
            Return mdGlobals.TableMap.Item(TableID)
        End Get
    End Property
#End Region
End Class
End Namespace
