' Sample PDF report that reverses the page order when the report starts, then marks page 1 with a
' red line and green text at half the page height.
Imports eAgentur.modMailingSystem
Public Class MusterPdfReport
    Inherits mdBaseScripts.BasePdfReport

    Public Overrides Sub Report_Start(sender As clPDFReport, e As mdBaseScripts.BasePdfReport.PdfReportEventArgs)

        Dim oPDF As garveLin.Net.Tools.Pdf
        Dim oPage As garveLin.Net.Tools.WritablePdfPage
        ' VB sizes arrays by upper bound, so this holds PageCount + 1 slots. Slot 0 stays 0 and
        ' slot i gets PageCount - i + 1; for example, three pages give 3, 2, 1.
        Dim pageIndexes(e.Pdf.PageCount) As Integer
        For iPage As Integer = 1 To e.Pdf.PageCount
            pageIndexes(iPage) = e.Pdf.PageCount - iPage + 1
        Next

        e.Pdf.ReorganizePages(pageIndexes)

    End Sub

    Public Overrides Sub Report_Postprocess(sender As clPDFReport, e As mdBaseScripts.BasePdfReport.PdfReportEventArgs)
        Dim oPage As garveLin.Net.Tools.WritablePdfPage
        oPage = e.Pdf.Page(1)

        oPage.SetColor(Color.Red)
        oPage.SetStrokeStyle(10)
        ' The line runs from x 10 to x 50 at half the page height, and the green text below starts
        ' at that same point.
        oPage.DrawLine(10, oPage.Size.Height / 2, 50, oPage.Size.Height / 2)

        oPage.SetColor(Color.Green)
        oPage.DrawText("abc", 10, oPage.Size.Height / 2, "Arial", 10)
    End Sub
End Class
