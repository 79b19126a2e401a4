' Field ids for table 22, each TableID plus a three-character code, with Table fetching the entry
' from mdGlobals.TableMap.
Namespace xtbl
Public Class ST
#Region "Constants"
    '[agencyid],'[fieldid],'[format],'[basefield],'[type]
    Public Const TableID = "22"
    ''' <summary>
    ''' Status is "22000", and VT.Status ("20622") ends in "22", this table's TableID.
    ''' </summary>
    Public Const Status = TableID & "000"
    Public Const OpenDataState = TableID & "800"
    Public Const StateGroup = TableID & "801"

    '04
    '05
    '06 X
    '99
    'Own
    Public Const Changed = TableID & "900"
    Public Const ReplicationDate = TableID & "901"
    Public Const Created = TableID & "903"
    Public Const CreatedBy = TableID & "904"
    Public Const Modified = TableID & "907"
    Public Const ModifiedBy = TableID & "908"
    ''' <summary>
    ''' Built from the same Tag_Config_* suffixes as IT and SK.
    ''' </summary>
    Public Const ConfigHash = TableID & Tag_Config_Hash
    Public Const Version = TableID & Tag_Config_Version
    Public Const ConfigPath = TableID & Tag_Config_Path
    Public Const Owner = TableID & "999"
    Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
        Get
            Return mdGlobals.TableMap.Item(TableID)
        End Get
    End Property
#End Region
End Class
End Namespace
