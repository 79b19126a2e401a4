''' <summary>
''' Names of result columns in hand-written SQL: GetAlias(xtbl.TD.Transaction, "TransactionNumber")
''' gives the quoted alias under which a row reader finds the field; without an alias, the field's
''' own QuotedVariable.
''' </summary>
Public Class clField

	Public Shared Function GetAlias(strFieldID As String, Optional strAlias As String = Nothing) As String
		If String.IsNullOrEmpty(strAlias) Then Return mimevelDataTools.QuotedVariable(strFieldID)
		Return mimevelDataTools.QuoteColumnAlias(strAlias)
	End Function

End Class
