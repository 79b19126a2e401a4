' Renders SVG from a file path, an XML document or a stream into a Bitmap. The public overloads
' only open the document and pass it to the private overload, which rescales it so the longer side
' equals nSize, keeping the aspect ratio.
Imports System.IO
Imports Svg
Imports System.Drawing
Imports System.Drawing.Text
Imports System.Xml

Public Class SvgHelper
    Public Shared Function SvgToBitmap(strPath As String, nSize As Integer) As Bitmap
        SvgToBitmap = SvgToBitmap(SvgDocument.Open(strPath), nSize)
    End Function

    Public Shared Function SvgToBitmap(svg As XmlDocument, nSize As Integer) As Bitmap
        SvgToBitmap = SvgToBitmap(SvgDocument.Open(svg), nSize)
    End Function

    Public Shared Function SvgToBitmap(oStream As Stream, nSize As Integer) As Bitmap
        SvgToBitmap = SvgToBitmap(SvgDocument.Open(Of SvgDocument)(oStream), nSize)
    End Function

    Private Shared Function SvgToBitmap(oSvgDocument As SvgDocument, nSize As Integer) As Bitmap
        Dim fRel As Double

        fRel = CDbl(oSvgDocument.Width) / CDbl(oSvgDocument.Height)

        ' For example, a 50×100 document with nSize 32 gives fRel 0.5, so width 16 and height 32.
        If fRel < 1 Then
            oSvgDocument.Width = CInt(fRel * nSize)
            oSvgDocument.Height = nSize
        Else
            oSvgDocument.Width = nSize
            oSvgDocument.Height = CInt(nSize / fRel)
        End If

        SvgToBitmap = oSvgDocument.Draw()
    End Function
End Class
