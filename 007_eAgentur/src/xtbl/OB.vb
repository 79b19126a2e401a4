' Maps link table "R9", which joins two kinds of objects through two reference fields and two
' share fields. It also holds the usual administration codes and a lookup of the table's entry in
' mdGlobals.TableMap.
Namespace xtbl
''' <summary>
''' Verknüpfung Unterobjekte/Objekte
''' </summary>
Public Class OB

    Public Const TableID As String = "R9"
    Public Const ID As String = "R9000"
    Public Const UnterObjektID As String = "R93R6"
    Public Const ObjektID As String = "R96R6"
    Public Const AnteilObjekt As String = "R9800"
    Public Const AnteilUnterObjekt As String = "R9801"

#Region "Administration"
    Public Const Changed As String = "R9900"
    Public Const Replicationdate As String = "R9901"
    Public Const Created As String = "R9903"
    Public Const CreatedBy As String = "R9904"
    Public Const Modified As String = "R9907"
    Public Const ModifiedBy As String = "R9908"
    Public Const Owner As String = "R9999"
#End Region

    ''' <summary>
    ''' Fetches the entry anew on each access by indexing the global map with TableID.
    ''' </summary>
    Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
        Get
            Return mdGlobals.TableMap(OB.TableID)
        End Get
    End Property

End Class
End Namespace
