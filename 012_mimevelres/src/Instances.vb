' Caches icons and images loaded by name from the Icons resource manager, so repeated requests
' return one shared object. Icon, Image and Bitmap all go through ByName. ByName locks the
' dictionary and reloads an entry that is missing or that IsDisposed reports as disposed. It can
' also return a fresh Bitmap copy instead of the shared one.
Imports System.Drawing
Imports System.Collections.Generic

Public Module Instances
    ''' <summary>
    ''' Keyed by resource name. Each value stays the shared instance until it is found disposed.
    ''' </summary>
    Private moInstances As New Dictionary(Of String, Object)

    Public Function Icon(strName As String) As Icon
        Icon = ByName(Of Icon)(strName)
    End Function

    Public Function Image(strName As String) As Image
        Image = ByName(Of Image)(strName)
    End Function

    ''' <summary>
    ''' With Clone set, the caller gets a private copy it can change or dispose without affecting
    ''' the cached one.
    ''' </summary>
    Public Function Bitmap(strName As String, Optional Clone As Boolean = False) As Bitmap
        Bitmap = DirectCast(ByName(Of Image)(strName, Clone), Bitmap)
    End Function

    Public Function Contains(oImage As Image) As Boolean
        Contains = moInstances.ContainsValue(oImage)
    End Function

    Private Function ByName(Of T)(strName As String, Optional Clone As Boolean = False) As T
        Dim oValue As Object = Nothing

        SyncLock moInstances
            ' A disposed cached entry is replaced by loading the resource again.
            If Not moInstances.TryGetValue(strName, oValue) OrElse IsDisposed(oValue) Then
                oValue = Icons.ResourceManager.GetObject(strName, Icons.Culture)

                If oValue Is Nothing Then
                    ' Unknown names throw instead of returning Nothing, and nothing is cached for
                    ' them.
                    Throw New KeyNotFoundException($"Icon/Image {strName} not found")
                Else
                    moInstances(strName) = oValue
                End If
            End If

            If Clone Then
                ' Only Bitmaps are copied. For other image types, Clone has no effect.
                If TypeOf oValue Is Bitmap Then
                    oValue = New Bitmap(DirectCast(oValue, Image))
                End If
            End If
        End SyncLock

        ByName = CType(oValue, T)
    End Function

    Private Function IsDisposed(obj As Object) As Boolean
        Try
            If TypeOf obj Is Image Then
                IsDisposed = DirectCast(obj, Bitmap).PixelFormat = 0
            ElseIf TypeOf obj Is Icon Then
                IsDisposed = DirectCast(obj, Icon).Handle = IntPtr.Zero
            Else
                IsDisposed = False
            End If
        Catch ex As ObjectDisposedException
            IsDisposed = True
        End Try
    End Function
End Module
