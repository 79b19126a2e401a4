' Declares the field codes of table P2, whose references end in PL's table ID (P0) and PP's table
' ID (P1), and fetches its map entry through Table.
Namespace xtbl
Public Class PN
  Public Const TableID As String = "P2"

  Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
    Get
      Return mdGlobals.TableMap(TableID)
    End Get
  End Property

  Public Const ID As string = "P2000"
  Public Const PlanID As string = "P26P0"
  Public Const PlanPostenID As string = "P26P1"
  ''' <summary>
  ''' The digit 7 in place of 6 sets this code apart from PlanPostenID (P26P1), though both end in
  ''' P1.
  ''' </summary>
  Public Const PlanPostenOwner as string = "P27P1"
  ''' <summary>
  ''' The code P1810 named in the message is PP.Sort. P2800 stays declared, and every use compiles
  ''' with a warning.
  ''' </summary>
  <Obsolete("Sort set on PlanPosition tow P1810 instead")>
  Public Const Sort As String = "P2800" ' Int
  Public Const Changed As String = "P2900"
  Public Const Replicationdate As String = "P2901"
  Public Const Created As String = "P2903"
  Public Const CreatedBy As String = "P2904"
  Public Const Modified As String = "P2907"
  Public Const ModifiedBy As String = "P2908"
  Public Const ConfigHash As String = "P2914"
  Public Const ConfigPath As String = "P2917"
  Public Const Owner As string = "P2999"
End Class
End Namespace
