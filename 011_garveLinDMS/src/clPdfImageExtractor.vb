' Opens a PDF with the TallComponents rasterizer, either from a file path or from a stream,
' records its page count and renders pages to Bitmaps. GetBitmap(nPage) renders at
' DefaultScaleFactor. The shared GetBitmaps helpers open a reader, render every page in order and
' dispose the reader through Using.
Imports System.IO
Imports SkiaSharp

Partial Public Class clPdfImageExtractor
    Implements IDisposable

    Public Shared ReadOnly Property DefaultScaleFactor As Single
        Get
            Return mConstDefaultScaleFactor
        End Get
    End Property

    ''' <summary>
    ''' Scale used by GetBitmap(nPage) and by the GetBitmaps overloads that take no scale.
    ''' </summary>
    Private Const mConstDefaultScaleFactor As Single = 4.1666665F

    Public PageCount As Integer = 0
    Private PdfDoc As TallComponents.PDF.Rasterizer.Document
    Private InputStream As Stream

    Public Sub New(strPath As String)
        ' The file is opened read-only, and other processes may still read, write or delete it
        ' while it is open.
        InputStream = New FileStream(strPath,
                                     FileMode.Open,
                                     FileAccess.Read,
                                     FileShare.Read Or FileShare.Write Or FileShare.Delete
                                     )
        PdfDoc = New TallComponents.PDF.Rasterizer.Document(InputStream)
        PageCount = PdfDoc.Pages.Count
    End Sub

    ''' <summary>
    ''' The extractor takes over the passed stream: Dispose closes it, so GetBitmaps(oStream) leaves
    ''' the caller's stream closed.
    ''' </summary>
    Public Sub New(oStream As Stream)
        InputStream = oStream
        PdfDoc = New TallComponents.PDF.Rasterizer.Document(InputStream)
        PageCount = PdfDoc.Pages.Count
    End Sub

    ''' <summary>
    ''' Drops the document reference and closes the input stream, whether it was opened here or
    ''' passed in.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        PdfDoc = Nothing
        InputStream.Close()
        InputStream = Nothing
    End Sub

    Public Function GetBitmap(nPage As Integer) As Bitmap
        Return GetBitmap(nPage, DefaultScaleFactor, False)
    End Function

    Public Shared Sub SaveSkBitmapToPngFile(strFile As String, skiaBitmap As SKBitmap)
        Using stream As SKFileWStream = New SKFileWStream(strFile)
            ' The Using block closes the file stream after encoding.
            skiaBitmap.Encode(stream, SKEncodedImageFormat.Png, 99)
        End Using
    End Sub

    Public Shared Function GetBitmaps(strFileName As String) As Bitmap()
        ' Using disposes the reader even though the result is returned from inside the block.
        Using oPdfReader = New clPdfImageExtractor(strFileName)

            Dim oImages As New List(Of Bitmap)(capacity:=oPdfReader.PageCount)

            For i As Integer = 0 To oPdfReader.PageCount - 1
                oImages.Add(oPdfReader.GetBitmap(i))
            Next
            Return oImages.ToArray
        End Using
    End Function

    ''' <summary>
    ''' scaleFactor is passed to every page's render; no code here reassigns it.
    ''' </summary>
    Public Shared Function GetBitmaps(strFileName As String, ByRef scaleFactor As Single) As Bitmap()
        Using oPdfReader = New clPdfImageExtractor(strFileName)

            Dim oImages As New List(Of Bitmap)(capacity:=oPdfReader.PageCount)

            For i As Integer = 0 To oPdfReader.PageCount - 1
                oImages.Add(oPdfReader.GetBitmap(i, scaleFactor, False))
            Next
            Return oImages.ToArray
        End Using
    End Function

    Public Shared Function GetBitmaps(oStream As Stream) As Bitmap()
        Using oPdfReader = New clPdfImageExtractor(oStream)

            Dim oImages As New List(Of Bitmap)(capacity:=oPdfReader.PageCount)

            For i As Integer = 0 To oPdfReader.PageCount - 1
                oImages.Add(oPdfReader.GetBitmap(i))
            Next
            Return oImages.ToArray
        End Using
    End Function

    Public Shared Function GetBitmaps(oStream As Stream, ByRef scaleFactor As Single) As Bitmap()
        Using oPdfReader = New clPdfImageExtractor(oStream)

            Dim oImages As New List(Of Bitmap)(capacity:=oPdfReader.PageCount)

            For i As Integer = 0 To oPdfReader.PageCount - 1
                oImages.Add(oPdfReader.GetBitmap(i, scaleFactor, False))
            Next
            Return oImages.ToArray
        End Using
    End Function

End Class
