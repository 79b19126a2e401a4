' Field ids for table 18, each TableID plus a three-character code, with Table reading the entry
' from mdGlobals.TableMap.
Namespace xtbl
Public Class SK
#Region "Constants"
    '[agencyid],'[fieldid],'[format],'[basefield],'[type]
    Public Const TableID = "18"
    ''' <summary>
    ''' StatusNr is "18000", and KU.Status ends in "18", this table's TableID.
    ''' </summary>
    Public Const StatusNr = TableID & "000"
    Public Const StatusDesc = TableID & "800"
    Public Const Icon = TableID & "801"
    Public Const Changed = TableID & "900"
    Public Const ReplicationDate = TableID & "901"
    Public Const Created = TableID & "903"
    Public Const CreatedBy = TableID & "904"
    Public Const Modified = TableID & "907"
    Public Const ModifiedBy = TableID & "908"
    ''' <summary>
    ''' Uses the same Tag_Config_* suffixes as IT and ST, so the ids differ only in the "18" prefix.
    ''' </summary>
    Public Const ConfigHash = TableID & Tag_Config_Hash
    Public Const Version = TableID & Tag_Config_Version
    Public Const ConfigPath = TableID & Tag_Config_Path
    'cross fields
    Public Const Owner = TableID & "999"
    Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
        Get
            Return mdGlobals.TableMap.Item(TableID)
        End Get
    End Property
#End Region
End Class
End Namespace
