''' <summary>
''' Overrides PreImport with an empty body, leaving the data block and table untouched.
''' </summary>
Public Class MusterImportCustomerContract
    Inherits BaseImportCustomerContract

    Public Overrides Sub PreImport(dataBlock As clDataBlock, oTable As DataTable)

    End Sub

End Class
