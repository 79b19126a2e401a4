' Overrides the report and subreport event methods and leaves every one empty except
' Report_Postprocess. Report_Postprocess reverses the page order of the PDF it receives. It then
' draws a thick red line and green text at half height on the new first page, which was the last
' page before the reordering.
Imports eAgentur.Net.Tools

Public Class MusterMetaReport
    Inherits BaseMetaReport

    Public Overrides Sub Report_Start(sender As Object, e As EventArgs)
    End Sub

    Public Overrides Sub Subreport_Start(sender As Object, e As EventArgs)
    End Sub

    Public Overrides Sub Subreport_NoData(sender As Object, e As EventArgs)
    End Sub

    Public Overrides Sub Subreport_Postprocess(sender As Object, e As clMetaReport.PdfPostprocessEventArgs)
    End Sub

    Public Overrides Sub Subreport_End(sender As Object, e As EventArgs)
    End Sub

    Public Overrides Sub Report_Postprocess(sender As Object, e As clMetaReport.PdfPostprocessEventArgs)
        'We will reverse the order of pages
        Dim map(e.Pdf.PageCount) As Integer
        For i As Integer = 1 To e.Pdf.PageCount
            ' Pages count from 1, so map(0) stays unused. With 3 pages, map(1..3) is 3, 2, 1.
            ' Reversal is its own inverse, so the result is reversed whichever way ReorganizePages
            ' reads the map.
            map(i) = e.Pdf.PageCount - i + 1
        Next i

        e.Pdf.ReorganizePages(map)

        'Take the first page
        Dim page As WritablePdfPage = e.Pdf.Page(1)

        'Do a red thick line
        page.SetColor(Color.Red)
        ' Stroke width 10 makes the line thick. It runs from x 10 to x 50 at half the page height.
        page.SetStrokeStyle(10)
        page.DrawLine(10, CDbl(page.Size.Height / 2), 50, CDbl(page.Size.Height / 2))

        'Do a green text
        page.SetColor(Color.Green)
        ' The text starts where the line starts, at x 10 and half height, in Arial at size 10.
        page.DrawText("abc", 10, CDbl(page.Size.Height / 2), "Arial", 10.0)
    End Sub

    Public Overrides Sub Report_Finished(sender As Object, e As EventArgs)
    End Sub

End Class
