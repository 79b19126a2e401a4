' Constants naming the codes of table Y2, and Table, which looks up the entry in TableMap by
' TableID on each read.
Namespace xtbl
Public Class YC
    Public Const TableID As String = "Y2"
    Public Const ID As String = "Y2000"
    ''' <summary>
    ''' Ends in Y1, YP's TableID.
    ''' </summary>
    Public Const PageID As String = "Y26Y1"
    Public Const Title As String = "Y2800"
    Public Const Slug As String = "Y2801"
    Public Const Content As String = "Y2802"
    Public Const Tags As String = "Y2803"
    ''' <summary>
    ''' VersionNo, VersionComment and VersionContributors take consecutive codes Y2804 to Y2806.
    ''' </summary>
    Public Const VersionNo As String = "Y2804"
    Public Const VersionComment As String = "Y2805"
    Public Const VersionContributors As String = "Y2806"
    Public Const EditorState As String = "Y2807"
    Public Const Changed As String = "Y2900"
    Public Const ReplicationDate As String = "Y2901"
    Public Const Created As String = "Y2903"
    Public Const CreatedBy As String = "Y2904"
    Public Const Modified As String = "Y2907"
    Public Const ModifiedBy As String = "Y2908"
    Public Const ExtID As String = "Y2912"
    Public Const Owner As String = "Y2999"
    ''' <summary>
    ''' There is no caching; TableMap(TableID) runs on every get.
    ''' </summary>
    Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
        Get
            Return TableMap(TableID)
        End Get
    End Property
End Class
End Namespace
