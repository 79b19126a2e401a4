''' <summary>
''' Thrown when the user cancels a report (a question answered with cancel, or the progress
''' stopped). The callers catch it and end without an error message.
''' </summary>
Public Class clReportingAbortException
    Inherits Exception

    Public Sub New()
        MyBase.New(_T("Die Meldung wurde abgebrochen."))
    End Sub

End Class
