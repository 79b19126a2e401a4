' Field ids for table 12 built by string concatenation, with Table fetching the entry from
' mdGlobals.TableMap.
Namespace xtbl
Public Class IT
#Region "Constants"
    Public Const TableID = "12"
    Public Const ID = TableID & "000"
    'Btch
    Public Const Name = TableID & "800"
    'History
    'cross fields internal
    Public Const Changed = TableID & "900"
    Public Const ReplicationDate = TableID & "901"
    Public Const Created = TableID & "903"
    Public Const CreatedBy = TableID & "904"
    Public Const Modified = TableID & "907"
    Public Const ModifiedBy = TableID & "908"
    ''' <summary>
    ''' The config fields take their codes from the shared Tag_Config_* suffixes, as SK and ST do,
    ''' so the three tables' ids differ only in the prefix.
    ''' </summary>
    Public Const ConfigHash = TableID & Tag_Config_Hash
    Public Const Version = TableID & Tag_Config_Version
    Public Const ConfigPath = TableID & Tag_Config_Path
    'cross fields external
    'OwnerField
    Public Const Owner = TableID & "999"
    Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
        Get
            Return mdGlobals.TableMap.Item(TableID)
        End Get
    End Property
#End Region
End Class
End Namespace
