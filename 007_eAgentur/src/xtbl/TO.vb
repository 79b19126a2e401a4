' Declares the field codes of table K0 and resolves its map entry through Table on every read.
Namespace xtbl
''' <summary>
''' The brackets are needed because To is a VB keyword; without them the class name would not
''' compile.
''' </summary>
Public Class [TO]
  Public Const TableID As String = "K0"

  Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
    Get
      Return mdGlobals.TableMap(TableID)
    End Get
  End Property

  Public Const ID As String = "K0000"
  ''' <summary>
  ''' In this class TargetTable (K0801) comes before TargetOwner (K0802), the reverse of AC's Target
  ''' trio, so match the fields by name and not by position.
  ''' </summary>
  Public Const TargetID as string = "K0800"
  Public Const TargetTable as string = "K0801"
  Public Const TargetOwner As String = "K0802"
  Public Const Name As String = "K0803"
  Public Const Type As String = "K0804"
  Public Const SubType As String = "K0805"
  Public Const SerialNr As String = "K0806"
  Public Const InventoryNr As string = "K0807"
  Public Const ConcstructionYear As string = "K0808"
  Public Const Location As String = "K0809"
  Public Const WarrantyUntil As string = "K0810"
  Public Const LastSeen As string = "K0811"
  Public Const NextSeen As string = "K0812"
  Public Const Condition As String = "K0813"
  Public Const ConditionDate As string = "K0814"
  Public Const Comment As string = "K0815"
  ''' <summary>
  ''' K0816 is the last 8xx code declared here, so a new field would take K0817.
  ''' </summary>
  Public Const AssessmentRequired As string = "K0816"
  Public Const Changed As String = "K0900"
  Public Const ReplicationDate As String = "K0901"
  Public Const Created As String = "K0903"
  Public Const CreatedBy As String = "K0904"
  Public Const Modified As String = "K0907"
  Public Const ModifiedBy As String = "K0908"
  Public Const ExtID As String = "K0912"
  Public Const Owner As String = "K0999"
End Class
End Namespace
