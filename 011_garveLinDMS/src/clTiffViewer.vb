' Displays a multi-page image such as a TIFF in a host panel, with page navigation, zoom, pan,
' rotation and print preview. Init places a TiffZoomPanPanel in the panel and subscribes to its
' Ctrl+wheel Zoom event. Load sets the image, selects page 1, reads the frame count and applies a
' fitting zoom. CurrentZoom sizes and positions the box relative to DocSize, and the scrolling
' panel plus the shared helper handle panning.
Imports System.IO
Imports System.Drawing
Imports System.Windows.Forms
Imports garveLin.Net.Tools
Imports garveLin.Net.Tools.Interfaces

Public Class clTiffViewer
    Implements IFileViewer, IBitmapFileViewer
    ''' <summary>
    ''' Prints every frame of a bitmap, one frame per page, through a maximized print preview
    ''' dialog.
    ''' </summary>
    Public Class clTiffPrinter
        Private WithEvents oPrintDoc As New Printing.PrintDocument()
        Private printImage As Image
        Private m_CurrentPage As Integer = 0

        Public Sub New(oImage As Bitmap)
            printImage = oImage
        End Sub

        Public Sub ShowPrintPreview()
            Dim frm As New PrintPreviewDialog
            frm.Document = oPrintDoc
            frm.WindowState = FormWindowState.Maximized
            frm.ShowDialog()
        End Sub

        Public Sub PoPrintdoc_PrintPage(sender As Object, _
                        e As Printing.PrintPageEventArgs) _
                        Handles oPrintDoc.PrintPage

            Dim totalPages As Integer = printImage.GetFrameCount(Drawing.Imaging.FrameDimension.Page)
            printImage.SelectActiveFrame(System.Drawing.Imaging.FrameDimension.Page, m_CurrentPage)
            Dim bmp As New Bitmap(printImage)
            e.Graphics.DrawImage(bmp, 0, 0, e.PageBounds.Width, e.PageBounds.Height)
            ' The counter advances per printed page and returns to 0 after the last frame, so
            ' printing again from the preview starts at the first frame.
            m_CurrentPage += 1
            If m_CurrentPage = totalPages Then
                m_CurrentPage = 0
                e.HasMorePages = False
            Else
                e.HasMorePages = True
            End If
        End Sub
    End Class

    Private mFileName As String
    Private mCurrentPage As Integer
    Private mNumberOfPages As Integer
    Private WithEvents mPanel As Panel
    Private mPicBox As TiffZoomPanPanel
    Public Event Zoomchanged As IFileViewer.ZoomchangedEventHandler Implements IFileViewer.Zoomchanged

    Public Property NumberOfPages As Integer Implements IFileViewer.NumberOfPages
        Get
            Return mNumberOfPages
        End Get
        Set(value As Integer)
            mNumberOfPages = value
        End Set
    End Property

    Public Property CurrentPage As Integer Implements IFileViewer.CurrentPage
        Get
            Return mCurrentPage
        End Get
        Set(ByVal value As Integer)
            mCurrentPage = value
            GoToPage(value)
        End Set
    End Property

    Public Property FileName As String Implements IFileViewer.FileName
        Get
            Return mFileName
        End Get
        Set(ByVal value As String)
            mFileName = value
        End Set
    End Property

    Public Sub GoToPage(ByVal pageNumber As Integer) Implements IFileViewer.GoToPage
        Try
            ' Pages are 1-based. A number outside 1..frame count is ignored and leaves the shown
            ' frame unchanged.
            If pageNumber < 1 OrElse pageNumber > mPicBox.Image.GetFrameCount(Drawing.Imaging.FrameDimension.Page) Then Return

            mPicBox.Image.SelectActiveFrame(System.Drawing.Imaging.FrameDimension.Page, pageNumber - 1)

            ' Refresh the picturebox so that it shows the next image
            mPicBox.Refresh()

            mCurrentPage = pageNumber
        Catch ex As Exception

        End Try
    End Sub

    Public Sub Init(display As Panel) Implements IFileViewer.Init
        mPanel = display
        mPanel.BackColor = SystemColors.ControlLight
        mPicBox = New TiffZoomPanPanel()

        AddHandler mPicBox.Zoom, AddressOf mPicBox_Zoom
        mPanel.Controls.Add(mPicBox)
        mPanel.AutoScroll = True
        ' With AutoScroll the panel shows scroll bars once zooming makes the box larger than the
        ' panel. SizeMode Zoom keeps the image's aspect ratio inside the box.
        mPicBox.Size = mPanel.Size
        mPicBox.SizeMode = PictureBoxSizeMode.Zoom

    End Sub

    Public Sub Load(ByVal strFileName As String) Implements IFileViewer.Load
        Me.FileName = strFileName
        Load(New Bitmap(New FileStream(FileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite Or FileShare.Delete)))
    End Sub

    Public Sub Load(Data() As Byte) Implements IFileViewer.Load
        FileName = String.Empty
        Load(New Bitmap(New MemoryStream(Data)))
    End Sub


    Public Sub Load(img As Image) Implements IBitmapFileViewer.Load
        Me.mPicBox.Image = img

        ' The width follows the image's aspect ratio at the current height, before the zoom below
        ' sets the final size. For example, height 600 and an 800×1000 image give width 480.
        mPicBox.Width = CInt(mPicBox.Image.Width * mPicBox.Height / mPicBox.Image.Height)

        mPicBox.Refresh()
        CurrentPage = 1
        NumberOfPages = mPicBox.Image.GetFrameCount(Drawing.Imaging.FrameDimension.Page)
        CurrentZoom = OptimalZoom()

    End Sub

    Public Sub Close() Implements IFileViewer.Close
        If mPicBox Is Nothing Then Return
        mPicBox.Image = Nothing
        mPanel.Controls.Remove(mPicBox)
        mPicBox.Dispose()
        mPicBox = Nothing
        mPanel = Nothing
    End Sub

    Public Sub RotateLeft() Implements IFileViewer.RotateLeft
        If mPicBox.Image Is Nothing Then Return
        ' A clone is rotated and passed through Load, which resets to page 1 and recomputes the
        ' fitting zoom.
        Dim img As Image = mPicBox.Image.Clone()
        img.RotateFlip(RotateFlipType.Rotate270FlipNone)
        Load(img)
    End Sub

    Public Sub RotateRight() Implements IFileViewer.RotateRight
        If mPicBox.Image Is Nothing Then Return
        Dim img As Image = mPicBox.Image.Clone()
        img.RotateFlip(RotateFlipType.Rotate90FlipNone)
        Load(img)
    End Sub

    Public Sub Print() Implements IFileViewer.Print
        Dim oPrinter As New clTiffPrinter(CType(mPicBox.Image, Bitmap))
        oPrinter.ShowPrintPreview()

    End Sub

    Public Class TiffZoomPanPanel
        Inherits PictureBox
        Implements IDirectMouseWheelRecipient

        Private helper As ZoomPanPanelHelper(Of TiffZoomPanPanel)

        Private ptMouseStart As Point
        Private ptScrollStart As Point

        Public Sub New()
            MyBase.New()
            Me.DoubleBuffered = True
            helper = New ZoomPanPanelHelper(Of TiffZoomPanPanel)(Me)
            AddHandler helper.Zoom, AddressOf OnZoom
        End Sub

        Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
            MyBase.OnMouseDown(e)
            helper.OnMouseDown(e)
        End Sub

        Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
            MyBase.OnMouseMove(e)
            helper.OnMouseMove(e)
        End Sub

        Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
            helper.OnMouseUp(e)
            MyBase.OnMouseUp(e)
        End Sub


        Protected Overrides Sub OnMouseWheel(e As MouseEventArgs)
            ' When the helper handles a Ctrl+wheel turn, the base handler and its MouseWheel event
            ' are skipped.
            If Not helper.OnMouseWheel(e) Then MyBase.OnMouseWheel(e)
        End Sub

        Friend Sub OnZoom(sender As Object, e As MouseEventArgs)
            ' Re-raises the helper's event with the picture box as sender, and the viewer handles
            ' it in mPicBox_Zoom.
            RaiseEvent Zoom(Me, e)
        End Sub

        Public Event Zoom As MouseEventHandler Implements IDirectMouseWheelRecipient.Zoom
    End Class

    Public Property ScrollPos As Point Implements IBitmapFileViewer.ScrollPos
        Get
            Return New Point(mPanel.HorizontalScroll.Value, mPanel.VerticalScroll.Value)
        End Get
        Set(value As Point)
            mPanel.HorizontalScroll.Value = Math.Min(mPanel.HorizontalScroll.Maximum, value.X)
            mPanel.VerticalScroll.Value = Math.Min(mPanel.VerticalScroll.Maximum, value.Y)
        End Set
    End Property

    Private Sub mPicBox_Zoom(sender As Object, e As MouseEventArgs)
        ' A positive quotient zooms in by half the current value and a negative one zooms out by a
        ' quarter, using integer division. From 100 the steps go to 150 or 75, and the setter
        ' clamps the result to 10..400.
        If e.Delta / SystemInformation.MouseWheelScrollLines > 0 Then
            CurrentZoom = CurrentZoom + CurrentZoom \ 2
        Else
            CurrentZoom = CurrentZoom - CurrentZoom \ 4
        End If
    End Sub

    Public Property CurrentZoom As Integer Implements IFileViewer.CurrentZoom
        Get
            If mPicBox Is Nothing Then Exit Property
            ' The zoom is the box width as a percentage of the DocSize width. Without a picture
            ' box the getter yields 0.
            Return Math.Round(mPicBox.Width / DocSize.Width * 100)
        End Get
        Set(value As Integer)
            Static LimitReentrance As Boolean = False
            ' Nested sets made while one is running, for example from a Zoomchanged handler, are
            ' ignored.
            If LimitReentrance Then Exit Property

            LimitReentrance = True
            If value > 400 Then value = 400
            If value < 10 Then value = 10

            Dim f = value / 100#
            Dim sz = DocSize
            ' With no image DocSize has height 0, so nothing is resized.
            If sz.Height = 0 Then
                LimitReentrance = False
                Exit Property
            End If

            mPicBox.Width = CInt(f * sz.Width)
            mPicBox.Height = CInt(f * sz.Height)

            ' The box is centred horizontally while narrower than the panel and vertically too,
            ' but its top offset is capped at 20 px. In an 800×600 panel a 400×300 box goes to
            ' (200, 20).
            Dim CenterX = CInt(CInt(Math.Max(0, (mPanel.Width - mPicBox.Width) / 2)))
            Dim CenterY = CInt(CInt(Math.Min(20, Math.Max(0, (mPanel.Height - mPicBox.Height) / 2))))

            mPicBox.Location = New Point(CenterX, CenterY)
            ' The event carries the value read back from the new width, which can differ from the
            ' requested value by rounding.
            RaiseEvent Zoomchanged(CurrentZoom)
            LimitReentrance = False
        End Set

    End Property

    Public ReadOnly Property DocSize As Size
        Get
            Dim s As Size
            If (mPicBox.Image Is Nothing) Then

                s = New Size(1, 0)
            Else

                ' With a non-negative ratio the image maps onto a virtual page 1000 units tall.
                ' For example, a 1999×1000 image gives a ratio of 0.5 and a size of 2000×1000, so
                ' zoom 100 makes the box 1000 px tall.
                Dim sh = (CType(mPicBox.Image.Height, Double) / (mPicBox.Image.Width + 1))
                If (sh < 0) Then
                    s = New Size(1000, (CInt((1000 * sh))))
                Else
                    s = New Size((CInt((1000 / sh))), 1000)
                End If
            End If
            Return s
        End Get

    End Property

    Public Function OptimalZoom() As Integer
        ' Fits DocSize into the panel minus 20 px each way and takes the smaller factor, clamped
        ' to 60..180. A 1020×720 panel with a 2000×1000 page gives 0.5 and 0.7, so 50, which is
        ' raised to 60.
        Dim dx = CDbl(mPanel.Width - 20) / CDbl(DocSize.Width)
        Dim dy = CDbl(mPanel.Height - 20) / CDbl(DocSize.Height)

        Dim lOptZoom As Integer = Math.Min(dx, dy) * 100
        If lOptZoom < 60 Then
            lOptZoom = 60
        ElseIf lOptZoom > 180 Then
            lOptZoom = 180
        End If
        Return lOptZoom
    End Function

    Private Sub mPanel_Resize(sender As Object, e As EventArgs) Handles mPanel.Resize
        ' Any panel resize replaces a manually chosen zoom with the fitting one.
        CurrentZoom = OptimalZoom()
    End Sub
End Class
