Imports AForge.Imaging

Partial Public NotInheritable Class RgbA32ToRgb24

    ''' <summary>
    ''' Copies blue, green and red of each pixel and drops the fourth byte.
    ''' </summary>
    Protected Overrides Sub ProcessFilter(source As UnmanagedImage, destination As UnmanagedImage)
        For i As Integer = 0 To source.Width * source.Height - 1
            Array.Copy(source.Data, i * 4, destination.Data, i * 3, 3)
        Next
    End Sub

End Class
