' Builds every field code of table I7 by concatenating TableID with a three-character suffix, so a
' change to TableID renumbers all of the codes together. Table reads the entry for that ID from
' mdGlobals.TableMap on each access.
Imports eAgentur.Data
Imports eAgentur.Fields
Imports mdFieldmap.TableMap

Namespace xtbl
Public Class BC
  Public Const TableID As String = "I7"

  Public Shared ReadOnly Property Table As TableMap.Entry
    Get
      Return mdGlobals.TableMap(TableID)
    End Get
  End Property


  Public Const ID As String = TableID & "000"
  Public Const Name As String = TableID & "800"
  Public Const Negate As String = TableID & "801"
  Public Const Changed As String = TableID & "900"
  Public Const ReplicationDate As String = TableID & "901"
  Public Const Created As String = TableID & "903"
  Public Const CreatedBy As String = TableID & "904"
  ''' <summary>
  ''' The brackets let the keyword ReadOnly be used as the constant's name.
  ''' </summary>
  Public Const [ReadOnly] As String = TableID & "906"
  Public Const Modified As String = TableID & "907"
  Public Const ModifiedBy As String = TableID & "908"
  Public const Owner as string = TableID & "999"

End Class
End Namespace
