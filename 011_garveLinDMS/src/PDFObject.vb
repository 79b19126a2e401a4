Imports System.IO
Imports System.Security.Cryptography

Public Interface IBitmapFileViewer
    Sub Load(Image As Drawing.Image)
    Property ScrollPos As Point
End Interface
''' <summary>
''' Contract shared by multi-page viewers, so callers can page, zoom, rotate and print without
''' knowing the file format.
''' </summary>
Public Interface IFileViewer
    Sub Init(display As Windows.Forms.Panel)
    Event Zoomchanged(nValue As Integer)
    Property NumberOfPages As Integer 'number of pages of the imported file
    Property CurrentPage As Integer
    Property CurrentZoom As Integer
    Property FileName As String 'used to determine export name
    Sub Print()
    Sub GoToPage(pageNumber As Integer)
    Sub Close() 'Closes the current document
    Sub Load(FileName As String)
    ''' <summary>
    ''' Loads a file already held in memory instead of reading it from a path.
    ''' </summary>
    Sub Load(Data As Byte())
    Sub RotateLeft()
    Sub RotateRight()
End Interface
