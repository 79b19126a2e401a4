Partial Public Class clReportingAIFMD

End Class
