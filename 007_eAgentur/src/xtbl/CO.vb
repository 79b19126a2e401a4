' Declares the field codes of table K1 and resolves its map entry through Table on each read.
' ImmoAssetID (K16L0) ends in IA's table ID L0.
Namespace xtbl
Public Class CO
  Public Const TableID As String = "K1"

  Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
    Get
      Return mdGlobals.TableMap(TableID)
    End Get
  End Property

  Public Const ID As String = "K1000"
  Public Const CaseID as string = "K167R"
  Public Const ImmoAssetID as string = "K16L0"
  ''' <summary>
  ''' Uses the same 724 suffix as PP.Vertrieb (P1724).
  ''' </summary>
  Public Const Vertrieb as string = "K1724"
  ''' <summary>
  ''' The trio ReferenceID, ReferenceOwner and ReferenceTable follows the same ID, Owner, Table
  ''' order as AC's Target fields.
  ''' </summary>
  Public Const ReferenceID as string = "K1800"
  Public Const ReferenceOwner as string = "K1801"
  Public Const ReferenceTable as string = "K1802"
  Public Const Description As string = "K1803"
  Public Const ValidFrom As string = "K1804"
  Public Const ValidUntil As string = "K1805"
  Public Const ValueType as string = "K1806"
  Public Const ValueSqm as string = "K1807"
  Public Const Area As string = "K1808"
  Public Const Comment As String = "K1809"
  Public Const Value As string = "K1810"
  Public Const Changed As String = "K1900"
  Public Const ReplicationDate As String = "K1901"
  Public Const Created As String = "K1903"
  Public Const CreatedBy As String = "K1904"
  Public Const Modified As String = "K1907"
  Public Const ModifiedBy As String = "K1908"
  Public Const ExtID As String = "K1912"
  Public Const Owner As String = "K1999"
End Class
End Namespace
