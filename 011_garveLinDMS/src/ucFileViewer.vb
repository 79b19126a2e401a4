' Hosts one document viewer at a time in pnlDisplay and drives it from a toolbar. LoadFile clears
' the previous viewer, picks an IFileViewer by file extension and ends in UpdateTools. A PDF is
' rendered to page bitmaps once, and each page is fed alone to a clTiffViewer, so paging, the page
' label and field markings for PDFs are handled here rather than by the viewer. mPdfPages not
' being Nothing is the PDF mode that PageCount, PageNumber and GoToPage branch on.
Imports System.Drawing.Drawing2D
Imports System.IO
Imports System.Text.RegularExpressions

''' <summary>
''' Shows a document file with the viewer for its type: PDF pages (rendered; form and signature
''' fields can be marked), images and TIFF, e-mails (EML/MHT, MSG) and XPS.
''' </summary>
Public Class ucFileViewer
    Inherits UserControl

    Private WithEvents tsTools As New ToolStrip With {.Dock = DockStyle.Top, .GripStyle = ToolStripGripStyle.Hidden}
    Private WithEvents btnPrint As New ToolStripButton("Drucken")
    Private WithEvents btnPrevious As New ToolStripButton("<")
    Private lblPage As New ToolStripLabel
    Private WithEvents btnNext As New ToolStripButton(">")
    Private WithEvents btnRotateLeft As New ToolStripButton("Links drehen")
    Private WithEvents btnRotateRight As New ToolStripButton("Rechts drehen")
    Private WithEvents btnFormularFields As New ToolStripButton("Formularfelder") With {.CheckOnClick = True}
    Private WithEvents btnSignatureFields As New ToolStripButton("Signaturfelder") With {.CheckOnClick = True}
    Private pnlDisplay As New Panel With {.Dock = DockStyle.Fill}

    ''' <summary>
    ''' The only live viewer; Clear closes it before another is opened.
    ''' </summary>
    Private mViewer As IFileViewer
    Private mFileName As String
    ''' <summary>
    ''' The raw PDF bytes are kept so that ShowPdfPage can read the form fields again on every
    ''' redraw.
    ''' </summary>
    Private mPdfBytes As Byte()
    ''' <summary>
    ''' The rendered pages, never drawn on; each marking works on a copy.
    ''' </summary>
    Private mPdfPages As Bitmap()
    ''' <summary>
    ''' Zero-based; PageNumber adds one for display.
    ''' </summary>
    Private mPdfPage As Integer
    Private mSmoothingMode As SmoothingMode = SmoothingMode.AntiAlias
    Private mReadOnly As Boolean
    Private mDisplayFormularFields As Boolean
    Private mDisplaySignatureFields As Boolean

    ''' <summary>Regular expression on the field names that are marked; Nothing marks all.</summary>
    Public Property FormularFieldFilter As String
    ''' <summary>
    ''' Same rule as FormularFieldFilter, for signature fields. The match is unanchored, so "Sig"
    ''' marks "Signature1".
    ''' </summary>
    Public Property SignatureFieldFilter As String

    Public Sub New()
        tsTools.Items.AddRange({btnPrint, New ToolStripSeparator, btnPrevious, lblPage, btnNext, New ToolStripSeparator,
                                btnRotateLeft, btnRotateRight, btnFormularFields, btnSignatureFields})
        btnFormularFields.Visible = False
        btnSignatureFields.Visible = False
        ' The Fill panel is added before the Top strip, because the last-added control is docked
        ' first and the panel would otherwise lie under the strip.
        Controls.Add(pnlDisplay)
        Controls.Add(tsTools)
        UpdateTools()
    End Sub

    ''' <summary>
    ''' Setting a name loads that file; an empty name clears the viewer.
    ''' </summary>
    Public Property FileName As String
        Get
            Return mFileName
        End Get
        Set(value As String)
            If String.IsNullOrEmpty(value) Then
                Clear()
            ElseIf value <> mFileName Then
                LoadFile(value)
            End If
        End Set
    End Property

    ''' <summary>A read-only viewer offers no rotation.</summary>
    Public Property [ReadOnly] As Boolean
        Get
            Return mReadOnly
        End Get
        Set(value As Boolean)
            mReadOnly = value
            UpdateTools()
        End Set
    End Property

    Public Property ShowPrintButton As Boolean
        Get
            Return btnPrint.Visible
        End Get
        Set(value As Boolean)
            btnPrint.Visible = value
        End Set
    End Property

    Public Property ShowDisplayFormularFieldsButton As Boolean
        Get
            Return btnFormularFields.Visible
        End Get
        Set(value As Boolean)
            btnFormularFields.Visible = value
        End Set
    End Property

    Public Property ShowDisplaySignatureFieldsButton As Boolean
        Get
            Return btnSignatureFields.Visible
        End Get
        Set(value As Boolean)
            btnSignatureFields.Visible = value
        End Set
    End Property

    Public Property DisplayFormularFields As Boolean
        Get
            Return mDisplayFormularFields
        End Get
        Set(value As Boolean)
            mDisplayFormularFields = value
            btnFormularFields.Checked = value
            ' Redraws the current page; with no PDF loaded, ShowPdfPage returns at once.
            ShowPdfPage(mPdfPage)
        End Set
    End Property

    Public Property DisplaySignatureFields As Boolean
        Get
            Return mDisplaySignatureFields
        End Get
        Set(value As Boolean)
            mDisplaySignatureFields = value
            btnSignatureFields.Checked = value
            ShowPdfPage(mPdfPage)
        End Set
    End Property

    Public Sub LoadFile(strFileName As String)
        ' Passes no bytes, so the file is read from disk, and keeps the current smoothing mode.
        LoadFile(strFileName, Nothing, mSmoothingMode)
    End Sub

    ''' <summary>
    ''' Shows the bytes (or, when there are none, the file) with the viewer for the file's extension.
    ''' </summary>
    Public Sub LoadFile(strFileName As String, arrData As Byte(), eSmoothingMode As SmoothingMode)
        ' Closes the old viewer and resets the PDF state first, so no page from the previous file
        ' survives.
        Clear()
        mSmoothingMode = eSmoothingMode
        mFileName = strFileName
        If arrData Is Nothing Then arrData = File.ReadAllBytes(strFileName)
        ' The extension is lowercased, so ".PDF" takes the PDF case.
        Select Case Path.GetExtension(strFileName).ToLowerInvariant
            Case ".pdf"
                mPdfBytes = arrData
                ' The PDF is rendered here once; paging later only swaps bitmaps.
                mPdfPages = clPdfImageExtractor.GetBitmaps(New MemoryStream(arrData))
                OpenViewer(New clTiffViewer)
                ShowPdfPage(0)
            Case ".eml", ".mht", ".mhtml"
                OpenViewer(New clEMLViewer).Load(arrData)
            Case ".msg"
                OpenViewer(New clMSGViewer).Load(arrData)
            Case ".xps"
                OpenViewer(New clXpsViewer).Load(arrData)
            Case Else
                ' Any other extension, images included, goes to the TIFF viewer.
                OpenViewer(New clTiffViewer).Load(arrData)
        End Select
        mViewer.FileName = strFileName
        UpdateTools()
    End Sub

    Public Sub LoadFile(oBitmap As Bitmap)
        Clear()
        ' Loading a bitmap sets no FileName, so the property stays Nothing after Clear.
        CType(OpenViewer(New clTiffViewer), IBitmapFileViewer).Load(oBitmap)
        UpdateTools()
    End Sub

    Public Sub Clear()
        If mViewer IsNot Nothing Then mViewer.Close()
        mViewer = Nothing
        mFileName = Nothing
        mPdfBytes = Nothing
        mPdfPages = Nothing
        mPdfPage = 0
        UpdateTools()
    End Sub

    Private Function OpenViewer(oViewer As IFileViewer) As IFileViewer
        mViewer = oViewer
        mViewer.Init(pnlDisplay)
        Return mViewer
    End Function

    ''' <summary>
    ''' Shows a rendered PDF page, with the chosen form and signature fields framed and named.
    ''' </summary>
    Private Sub ShowPdfPage(nPage As Integer)
        ' Out-of-range pages and the non-PDF case return without touching mPdfPage, so stepping
        ' past the last page keeps the current one.
        If mPdfPages Is Nothing OrElse nPage < 0 OrElse nPage >= mPdfPages.Length Then Return
        mPdfPage = nPage
        ' Works on a copy, so switching markings off redraws from the clean render.
        Dim bmPage As New Bitmap(mPdfPages(nPage))
        If mDisplayFormularFields OrElse mDisplaySignatureFields Then
            Using oReader As New iTextSharp.text.pdf.PdfReader(mPdfBytes)
                Dim oFields = oReader.AcroFields
                ' Signed and blank signature fields count as signatures; all other fields count as
                ' form fields.
                Dim oSignatures = oFields.GetSignatureNames().Concat(oFields.GetBlankSignatureNames()).ToList
                ' iText counts pages from 1. The scale maps points to pixels: a page 595 points
                ' wide rendered 1190 pixels wide gives 2.
                Dim fScale As Single = bmPage.Width / oReader.GetPageSizeWithRotation(nPage + 1).Width
                Dim fPageHeight As Single = oReader.GetPageSizeWithRotation(nPage + 1).Height
                Using g = Graphics.FromImage(bmPage)
                    g.SmoothingMode = mSmoothingMode
                    For Each strName As String In oFields.Fields.Keys
                        Dim bSignature As Boolean = oSignatures.Contains(strName)
                        Dim strFilter As String = If(bSignature, SignatureFieldFilter, FormularFieldFilter)
                        If Not If(bSignature, mDisplaySignatureFields, mDisplayFormularFields) Then Continue For
                        ' An empty or Nothing filter marks every field of the enabled kind.
                        If Not String.IsNullOrEmpty(strFilter) AndAlso Not Regex.IsMatch(strName, strFilter) Then Continue For
                        Dim arrPos As Single() = oFields.GetFieldPositions(strName)
                        If arrPos Is Nothing Then Continue For
                        ' Positions come in groups of five (page, left, bottom, right, top), one
                        ' group per widget. Ten values give i = 0 and i = 5.
                        For i As Integer = 0 To arrPos.Length - 5 Step 5
                            If CInt(arrPos(i)) <> nPage + 1 Then Continue For
                            ' PDF y grows upward from the bottom, bitmap y grows downward. On an
                            ' 842-point page at scale 2, a top of 800 lands at (842 - 800) * 2 =
                            ' 84 pixels.
                            Dim rc As New RectangleF(arrPos(i + 1) * fScale, (fPageHeight - arrPos(i + 4)) * fScale,
                                                     (arrPos(i + 3) - arrPos(i + 1)) * fScale, (arrPos(i + 4) - arrPos(i + 2)) * fScale)
                            Dim oColor As Color = If(bSignature, Color.Red, Color.Blue)
                            ' Alpha 40 leaves the page readable beneath the fill. Red marks
                            ' signatures, blue marks form fields.
                            Using oBrush As New SolidBrush(Color.FromArgb(40, oColor)), oPen As New Pen(oColor, 2), oText As New SolidBrush(oColor)
                                g.FillRectangle(oBrush, rc)
                                g.DrawRectangle(oPen, rc.X, rc.Y, rc.Width, rc.Height)
                                g.DrawString(strName, Font, oText, rc.Location)
                            End Using
                        Next
                    Next
                End Using
            End Using
        End If
        CType(mViewer, IBitmapFileViewer).Load(bmPage)
        UpdateTools()
    End Sub

    Private ReadOnly Property PageCount As Integer
        Get
            ' In PDF mode the viewer only ever holds the one page shown, so the count comes from
            ' the renders.
            If mPdfPages IsNot Nothing Then Return mPdfPages.Length
            Return If(mViewer Is Nothing, 0, mViewer.NumberOfPages)
        End Get
    End Property

    Private ReadOnly Property PageNumber As Integer
        Get
            If mPdfPages IsNot Nothing Then Return mPdfPage + 1
            Return If(mViewer Is Nothing, 0, mViewer.CurrentPage)
        End Get
    End Property

    Private Sub UpdateTools()
        ' With nothing loaded both values are 0: the label is empty and 0 > 1 and 0 < 0 disable
        ' both arrows.
        lblPage.Text = If(PageCount = 0, "", PageNumber & " / " & PageCount)
        btnPrevious.Enabled = PageNumber > 1
        btnNext.Enabled = PageNumber < PageCount
        btnRotateLeft.Enabled = mViewer IsNot Nothing AndAlso Not mReadOnly
        btnRotateRight.Enabled = btnRotateLeft.Enabled
        btnPrint.Enabled = mViewer IsNot Nothing
    End Sub

    Private Sub GoToPage(nPage As Integer)
        If mPdfPages IsNot Nothing Then
            ' GoToPage takes a 1-based number. From the first PDF page, Next calls GoToPage(2),
            ' which shows index 1.
            ShowPdfPage(nPage - 1)
        ElseIf mViewer IsNot Nothing Then
            mViewer.GoToPage(nPage)
        End If
        UpdateTools()
    End Sub

    Private Sub btnPrevious_Click(sender As Object, e As EventArgs) Handles btnPrevious.Click
        GoToPage(PageNumber - 1)
    End Sub

    Private Sub btnNext_Click(sender As Object, e As EventArgs) Handles btnNext.Click
        GoToPage(PageNumber + 1)
    End Sub

    Private Sub btnPrint_Click(sender As Object, e As EventArgs) Handles btnPrint.Click
        mViewer?.Print()
    End Sub

    Private Sub btnRotateLeft_Click(sender As Object, e As EventArgs) Handles btnRotateLeft.Click
        mViewer?.RotateLeft()
    End Sub

    Private Sub btnRotateRight_Click(sender As Object, e As EventArgs) Handles btnRotateRight.Click
        mViewer?.RotateRight()
    End Sub

    Private Sub btnFormularFields_Click(sender As Object, e As EventArgs) Handles btnFormularFields.Click
        ' CheckOnClick has already flipped Checked, and the property then redraws the page.
        DisplayFormularFields = btnFormularFields.Checked
    End Sub

    Private Sub btnSignatureFields_Click(sender As Object, e As EventArgs) Handles btnSignatureFields.Click
        DisplaySignatureFields = btnSignatureFields.Checked
    End Sub

End Class
