' Describes a BaseFilter that turns 32bpp ARGB, premultiplied ARGB and RGB images into 24bpp RGB;
' AForge's BaseFilter reads FormatTranslations to accept a source format and to choose the format
' of the new image it returns.
Imports System.Drawing.Imaging
Imports AForge.Imaging.Filters

Partial Public NotInheritable Class RgbA32ToRgb24
Inherits BaseFilter

    Private _formatTranslations As Dictionary(Of PixelFormat, PixelFormat)

    Public Overrides ReadOnly Property FormatTranslations As Dictionary(Of PixelFormat, PixelFormat)
        Get
            Return _formatTranslations
        End Get
    End Property

    ''' <summary>
    ''' A source format without an entry here is refused by Apply.
    ''' </summary>
    Public Sub New()
        _formatTranslations = New Dictionary(Of PixelFormat, PixelFormat)()
        _formatTranslations(System.Drawing.Imaging.PixelFormat.Format32bppArgb) = System.Drawing.Imaging.PixelFormat.Format24bppRgb
        _formatTranslations(System.Drawing.Imaging.PixelFormat.Format32bppPArgb) = System.Drawing.Imaging.PixelFormat.Format24bppRgb
        _formatTranslations(System.Drawing.Imaging.PixelFormat.Format32bppRgb) = System.Drawing.Imaging.PixelFormat.Format24bppRgb
    End Sub

End Class
