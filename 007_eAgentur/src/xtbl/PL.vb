' Declares the field codes of table P0 and resolves its map entry through Table. PN.PlanID (P26P0)
' ends in this table's ID. Besides the 8xx fields, the table has 6xx references, two 5xx codes and
' the shared 9xx and config codes.
Namespace xtbl
Public Class PL
  Public Const TableID As String = "P0"

  Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
    Get
      Return mdGlobals.TableMap(TableID)
    End Get
  End Property

  Public Const ID As string = "P0000"
  Public Const Produkt as string = "P0621" 'AID
  Public Const MeldungsTyp As String = "P06Q2"
  Public Const Name As String = "P0800"
  Public Const QuelleQuery As String = "P0801"
  Public Const Intervall As String = "P0802"
  Public Const Perioden As string = "P0803"
  Public Const Anlass As string = "P0804"
  ''' <summary>
  ''' Anlass, Anlaesse and Anlass2 are three separate codes (P0804, P0805, P0807), not aliases of
  ''' one another.
  ''' </summary>
  Public Const Anlaesse As string = "P0805"
  Public Const AutoUpdate As string = "P0806"
  Public Const Anlass2 As string = "P0807"
  Public Const Bemerkung As String = "P0808"
  Public Const Level As string = "P0809"
  ''' <summary>
  ''' ValuesUpdated and StructureUpdated sit in the 5xx range, apart from the 8xx fields.
  ''' </summary>
  Public Const ValuesUpdated As string = "P0500"
  Public Const StructureUpdated As string = "P0501"
  Public Const Changed As String = "P0900"
  Public Const Replicationdate As String = "P0901"
  Public Const Created As String = "P0903"
  Public Const CreatedBy As String = "P0904"
  Public Const Modified As String = "P0907"
  Public Const ModifiedBy As String = "P0908"
  Public Const ConfigHash As string = "P0914"
  Public Const ConfigPath As string = "P0917"
  Public Const Owner As string = "P0999"
End Class
End Namespace
