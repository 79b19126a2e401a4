Namespace xtbl
''' <summary>
''' Felder der Protokollzeilen (crm_LZ_LogZeilen) über ihren Namen; die FieldMap hält diese Tabelle nicht,
''' Field liefert dann Nothing.
''' </summary>
Public Class LZ
	Public Const RecordTable As String = "RecordTable"
	Public Const RecordID As String = "RecordID"

	''' <summary>FieldID zum Feldnamen über den Realnamen LZ_&lt;Name&gt;.</summary>
	Public Shared Function Field(strFieldName As String) As String
		Return mdGlobals.FieldMap.FieldIDbyRealName("LZ_" & strFieldName)
	End Function
End Class
End Namespace
