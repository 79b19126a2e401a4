''' <summary>
''' The SEPA profile of the invoice settings (clInvoiceSettings.clSepaProfile). Nothing reads
''' values from it yet.
''' </summary>
Public Class clSepaProfileData
End Class
