''' <summary>
''' Overrides ProcessData to overwrite column Spalte1 in every row with one fixed string, and does
''' nothing when the table is Nothing.
''' </summary>
Public Class MusterDataReport
    Inherits BaseReport

    Public Overrides Sub ProcessData(ByVal oTable As DataTable)
        If Not oTable Is Nothing Then
            For Each row As DataRow In oTable.Rows
                row("Spalte1") = "Wert für Spalte1"
            Next
        End If
    End Sub

End Class
