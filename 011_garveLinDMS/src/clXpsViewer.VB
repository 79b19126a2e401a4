Imports System.Drawing.Printing
Imports System.IO
Imports System.Windows.Forms
Imports garveLin.Net.Tools

Public Class clXpsViewer
    Implements IFileViewer
    Public Event Zoomchanged As IFileViewer.ZoomchangedEventHandler Implements IFileViewer.Zoomchanged

    Private mFileName As String
    Private mCurrentPage As Integer
    Private mNumberOfPages As Integer
    Private WithEvents mPanel As Panel
    Private mXpsViewer As XPSViewer.WinformsXpsViewerControl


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
        Set(value As Integer)
            mCurrentPage = value
            GoToPage(value)
        End Set
    End Property


    Public Property FileName As String Implements IFileViewer.FileName
        Get
            Return mFileName
        End Get
        Set(value As String)
            mFileName = value
        End Set
    End Property

    Public Sub GoToPage(pageNumber As Integer) Implements IFileViewer.GoToPage
    End Sub

    Public Sub Init(display As Panel) Implements IFileViewer.Init
        mPanel = display
        mPanel.BackColor = SystemColors.ControlLight

        mXpsViewer = New XPSViewer.WinformsXpsViewerControl()
        mPanel.Controls.Add(mXpsViewer)

        mPanel.AutoScroll = True
        mXpsViewer.Size = mPanel.Size
    End Sub

    Public Sub Load(strFileName As String) Implements IFileViewer.Load
        Me.FileName = strFileName
        mXpsViewer.ShowDocument(FileName)
    End Sub

    Public Sub Load(Data() As Byte) Implements IFileViewer.Load
        Me.FileName = String.Empty
        mXpsViewer.ShowDocument(New MemoryStream(Data))
    End Sub


    Public Sub Close() Implements IFileViewer.Close
        If mXpsViewer IsNot Nothing Then
            mPanel.Controls.Remove(mXpsViewer)
            mXpsViewer.Dispose()
            mXpsViewer = Nothing
            mPanel = Nothing
        End If
    End Sub

    Public Sub Print() Implements IFileViewer.Print
        Dim dlg As New System.Windows.Forms.PrintDialog
        mXpsViewer.PrintDocumentWithBarcode(dlg.PrinterSettings.PrinterName, FileName, Nothing, Point.Empty, Size.Empty)
    End Sub

    Private Sub mPicBox_Zoom(sender As Object, e As MouseEventArgs)
        Dim numberOfScrolls As Double = e.Delta / SystemInformation.MouseWheelScrollLines
        If numberOfScrolls > 0 Then
            CurrentZoom += CurrentZoom \ 2
        Else
            CurrentZoom -= CurrentZoom \ 4
        End If
    End Sub

    Public Property CurrentZoom As Integer Implements IFileViewer.CurrentZoom
        Get

        End Get
        Set(value As Integer)

        End Set
    End Property

    Public Function OptimalZoom() As Integer

    End Function

    Private Sub mPanel_Resize(sender As Object, e As EventArgs) Handles mPanel.Resize
    End Sub

    Public Sub RotateLeft() Implements IFileViewer.RotateLeft

    End Sub

    Public Sub RotateRight() Implements IFileViewer.RotateRight

    End Sub
End Class
