Imports System.Runtime.CompilerServices

''' <summary>
''' The xtbl constants are field IDs (e.g. xtbl.TD.Value = "I3801"). Code that writes SQL by hand
''' reads from such an ID the column as the query needs it: FullName, the table-qualified column
''' (as FieldMap.Entry.GetSQL gives it), Value, the bare column name, and QuotedVariable, the
''' quoted result-column name (the field's FriendlyName) that the row readers look for.
''' They stand in the namespace mimevelDataTools, which their callers import, so that the name Value
''' reaches no other file (loops such as For Each Value In Values).
''' </summary>
Namespace Global.mimevelDataTools
Public Module mdFieldExtensions

	<Extension>
	Public Function FullName(strFieldID As String) As String
		Return eAgentur.mdGlobals.FieldMap(strFieldID).GetSQL()
	End Function

	<Extension>
	Public Function Value(strFieldID As String) As String
		Return eAgentur.mdGlobals.FieldMap(strFieldID).RealFieldName
	End Function

	<Extension>
	Public Function QuotedVariable(strFieldID As String) As String
		Return QuoteColumnAlias(eAgentur.mdGlobals.FieldMap(strFieldID).FriendlyName)
	End Function

	''' <summary>
	''' A result-column name in the quotes of the current database: [Name] on SQL Server, "Name" else.
	''' </summary>
	Friend Function QuoteColumnAlias(strName As String) As String
		If eAgentur.mdGlobals.DBLayer.SQLServer() Then Return "[" & strName.Replace("]", "]]") & "]"
		Return """" & strName.Replace("""", """""") & """"
	End Function

End Module
End Namespace
