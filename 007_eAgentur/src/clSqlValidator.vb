' Checks SQL against the database without running it. Inside a transaction, SET NOEXEC ON makes
' the server compile but not execute the batch. Server errors become clScriptException entries
' with line numbers and source text.
Imports System.Data.Common

Public Class clSqlValidator : Inherits clCodeValidator

  Private mRowsAffected As Integer = 0

  Public Sub New()
  End Sub

  Public Overrides Sub ValidateCode(oDataBlock As clDataBlock, strCode As String)
    Try
      oDataBlock.ExecLayer.BeginTrans(IsolationLevel.Unspecified)
      ' NOEXEC is switched on before the user SQL runs, so the statements are only compiled.
      oDataBlock.ExecLayer.Execute("SET NOEXEC ON", True, -1, True)

      ' mdReport.ParseUserParameters parses the script and throws an exception when scripts are in the query. 
      strCode = mdReport.ParseUserParameters(oDataBlock, New clVBA(oDataBlock, "ucQueryAnalyzer.RunQuery"), strCode, False, Nothing)

      oDataBlock.ExecLayer.Execute(strCode, True, -1, True, mRowsAffected, False)
    Catch ex As DbException
      Dim arrErrors As New List(Of clErrorInformation)
      If TypeOf ex Is Microsoft.Data.SqlClient.SqlException Then
        ' Each SqlError gives its own entry, and its 1-based server line number is used to pick
        ' the offending source line.
        For Each oError As Microsoft.Data.SqlClient.SqlError In CType(ex, Microsoft.Data.SqlClient.SqlException).Errors
          Dim lstLines As String() = strCode.Split(vbCrLf)
          arrErrors.Add(New clErrorInformation(oError.Message, oError.LineNumber, 1, oError.Number, "sql", lstLines(oError.LineNumber - 1)))
        Next
      Else
        arrErrors.Add(New clErrorInformation(ex.Message, 1, 1, ex.ErrorCode, "sql", ""))
      End If
      Throw New clScriptException(arrErrors.ToArray, "clSqlValidator.ValidateCode")
    Finally
      ' Runs on success and on failure alike: NOEXEC is switched off before the rollback, so the
      ' connection executes statements again afterwards.
      oDataBlock.ExecLayer.Execute("SET NOEXEC OFF", True, -1, True)
      oDataBlock.ExecLayer.RollbackTransIfTransRunning()
    End Try
  End Sub

End Class
