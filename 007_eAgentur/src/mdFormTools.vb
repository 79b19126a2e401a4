' Runs a report query under a progress indicator and hourglass, returning the table, or Nothing
' after showing any error.
Option Explicit On
Option Infer Off

Public Module mdFormTools
	Public Function QueryData(oDataBlock As clDataBlock, oForm As clFormWrapper, strSQL As String, Optional oPapamerter As IEnumerable(Of System.Data.Common.DbParameter) = Nothing) As DataTable
		Using frmIndeterminatedProgress.ShowProgress(oForm)
			Try
				Using SetHourglass
					' Parameters go as an array or Nothing; the timeout comes from
					' ReportQueryTimeOut.
					Return oDataBlock.GetDataEngine.GetDataTableFromQuery(strSQL, True, If(oPapamerter Is Nothing, Nothing, oPapamerter.ToArray()), Settings.DBProps.ReportQueryTimeOut.Value)
				End Using
			Catch ex As Exception
				ShowError(ex)
				Exit Try
			End Try
		End Using

		Return Nothing
	End Function

End Module
