' Field codes of table Y1 and its map entry through Table. Unlike YS and YC, it declares no
' Created, CreatedBy, Modified or ModifiedBy constants.
Namespace xtbl
Public Class YP
    Public Const TableID As String = "Y1"
    Public Const ID As String = "Y1000"
    ''' <summary>
    ''' SpaceTitle to Tags use the 5xx codes Y1501 to Y1504 rather than the 8xx range.
    ''' </summary>
    Public Const SpaceTitle As String = "Y1501"
    Public Const Content As String = "Y1502"
    Public Const VersionComment As String = "Y1503"
    Public Const Tags As String = "Y1504"
    ''' <summary>
    ''' Ends in Y0, YS's TableID, while ParentID ends in Y1, this class's own TableID.
    ''' </summary>
    Public Const SpaceID As String = "Y16Y0"
    Public Const ParentID As String = "Y16Y1"
    Public Const Sort As String = "Y1800"
    Public Const VersionNo As String = "Y1801"
    Public Const Changed As String = "Y1900"
    Public Const Search As String = "Y1930"
    Public Const ReplicationDate As String = "Y1901"
    Public Const ExtID As String = "Y1912"
    Public Const ACL As String = "Y1918"
    Public Const Owner As String = "Y1999"
    Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
        Get
            Return TableMap(TableID)
        End Get
    End Property
End Class
End Namespace
