' Lists the field codes of table "R5" and looks up its entry in mdGlobals.TableMap.
Namespace xtbl
Public Class RL

    ''' <summary>
    ''' No ID constant is declared. Name holds "R5000", the code that the other tables here give to
    ''' ID.
    ''' </summary>
    Public Const TableID As String = "R5"

#Region "Einstellen/Datei übertragen"
    ''' <summary>
    ''' Name
    ''' </summary>
    Public Const Name As String = "R5000"

#End Region

#Region "Administration"
    Public Const Changed As String = "R5900"
    Public Const Replicationdate As String = "R5901"
    Public Const Created As String = "R5903"
    Public Const CreatedBy As String = "R5904"
    Public Const Modified As String = "R5907"
    Public Const ModifiedBy As String = "R5908"
    Public Const Owner As String = "R5999"
#End Region

    ''' <summary>
    ''' Each read performs a fresh lookup.
    ''' </summary>
    Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
        Get
            Return mdGlobals.TableMap(RL.TableID)
        End Get
    End Property

End Class
End Namespace
