Imports System.Windows.Media.Imaging

''' <summary>
''' Images and icons of the program by name, from mimevel.res (entries "name_size"): a name may
''' carry its size ("save,16"), a table gives its icon, and the state draws the image disabled or
''' marks it. Images handed out here are shared and must not be disposed by the caller.
''' </summary>
Public Class clIconStore

    Public Enum enIconState
        NormalIcon
        DisabledIcon
        BusyIcon
        NewIcon
        Clicked
        Search
    End Enum

    Private Shared ReadOnly gmoImages As New Dictionary(Of String, Image)
    Private moImageList As ImageList

    ''' <summary>True for the images of the store, which stay alive for the whole run.</summary>
    Public Shared Function IsNonDisposableImage(oImage As Image) As Boolean
        SyncLock gmoImages
            Return gmoImages.ContainsValue(oImage)
        End SyncLock
    End Function

    Public Function GetImage(strName As String, Optional nSize As Integer = 16, Optional eState As enIconState = enIconState.NormalIcon) As Image
        If IsEmpty(strName) Then Return Nothing
        Dim arrName = strName.Split(","c)
        If arrName.Length > 1 AndAlso IsNumeric(arrName(1)) Then nSize = CInt(arrName(1))
        Dim strKey = arrName(0).Trim & "_" & nSize & "_" & eState.ToString
        SyncLock gmoImages
            Dim oImage As Image = Nothing
            If Not gmoImages.TryGetValue(strKey, oImage) Then
                Dim oBase = LoadImage(arrName(0).Trim, nSize)
                If oBase Is Nothing Then Return Nothing
                oImage = ApplyState(oBase, eState)
                gmoImages(strKey) = oImage
            End If
            Return oImage
        End SyncLock
    End Function

    Public Function GetImageSmall(strName As String, Optional eState As enIconState = enIconState.NormalIcon) As Image
        If mdGlobals.TableMap IsNot Nothing AndAlso strName IsNot Nothing AndAlso mdGlobals.TableMap.ContainsKey(strName) Then strName = mdGlobals.TableMap(strName).Icon
        Return GetImage(strName, 16, eState)
    End Function

    Public Function GetImageSmall(oTable As mdFieldmap.TableMap.Entry, Optional eState As enIconState = enIconState.NormalIcon) As Image
        Return If(oTable Is Nothing, Nothing, GetImage(oTable.Icon, 16, eState))
    End Function

    Public Function GetImageAsIcon(strName As String, Optional nSize As Integer = 32) As Icon
        Dim oImage = TryCast(GetImage(strName, nSize), Bitmap)
        Return If(oImage Is Nothing, Nothing, Icon.FromHandle(oImage.GetHicon()))
    End Function

    ''' <summary>The small images of all tables, keyed by icon name (for tree and list views).</summary>
    Public Function GetImageList() As ImageList
        If moImageList Is Nothing Then
            moImageList = New ImageList With {.ColorDepth = ColorDepth.Depth32Bit, .ImageSize = New Size(GetAutoScaledX(16), GetAutoScaledY(16))}
            If mdGlobals.TableMap IsNot Nothing Then
                For Each strIcon In mdGlobals.TableMap.Values.Select(Function(t) t.Icon).Where(Function(s) IsNotEmpty(s)).Distinct()
                    Dim oImage = GetImage(strIcon, 16)
                    If oImage IsNot Nothing Then moImageList.Images.Add(strIcon, oImage)
                Next
            End If
        End If
        Return moImageList
    End Function

    ''' <summary>The image with a round count badge at its top right corner (nothing for 0).</summary>
    Public Function GetImageWithBadgeCount(strName As String, nSize As Integer, nBadgeSize As Integer, nCount As Integer) As Image
        Dim oBase = GetImage(strName, nSize)
        If oBase Is Nothing OrElse nCount <= 0 Then Return oBase
        Dim oResult As New Bitmap(oBase)
        Using g = Graphics.FromImage(oResult), oBadge = iof.BadgeBubble(nCount, nBadgeSize, nBadgeSize)
            g.DrawImage(oBadge, oResult.Width - nBadgeSize, 0)
        End Using
        Return oResult
    End Function

    ''' <summary>The image for WPF (ribbon), cut at nX/nY when they are set.</summary>
    Public Function GetBitmapSource(strName As String, nSize As Integer, nX As Integer, nY As Integer) As BitmapSource
        Dim oImage = GetImage(strName, nSize)
        If oImage Is Nothing Then Return Nothing
        Using oStream As New IO.MemoryStream
            oImage.Save(oStream, Imaging.ImageFormat.Png)
            oStream.Position = 0
            Dim oSource = BitmapFrame.Create(oStream, BitmapCreateOptions.None, BitmapCacheOption.OnLoad)
            If nX = 0 AndAlso nY = 0 Then Return oSource
            Return New CroppedBitmap(oSource, New System.Windows.Int32Rect(nX, nY, oSource.PixelWidth - nX, oSource.PixelHeight - nY))
        End Using
    End Function

    Private Shared Function LoadImage(strName As String, nSize As Integer) As Image
        For Each strResource In {strName & "_" & nSize, strName}
            Try
                Return mimevel.res.Instances.Image(strResource)
            Catch ex As KeyNotFoundException
            End Try
        Next
        Return Nothing
    End Function

    Private Shared Function ApplyState(oImage As Image, eState As enIconState) As Image
        Select Case eState
            Case enIconState.DisabledIcon
                Dim oResult As New Bitmap(oImage.Width, oImage.Height)
                Using g = Graphics.FromImage(oResult)
                    ControlPaint.DrawImageDisabled(g, oImage, 0, 0, Color.Transparent)
                End Using
                Return oResult
            Case enIconState.NormalIcon, enIconState.Search
                Return oImage
            Case Else
                ' marked states: a small dot at the bottom right (busy grey, new green, clicked blue)
                Dim oResult As New Bitmap(oImage)
                Using g = Graphics.FromImage(oResult)
                    Dim nDot = Math.Max(4, oResult.Width \ 3)
                    g.FillEllipse(If(eState = enIconState.BusyIcon, Brushes.Gray, If(eState = enIconState.NewIcon, Brushes.Green, Brushes.SteelBlue)),
                                  oResult.Width - nDot, oResult.Height - nDot, nDot - 1, nDot - 1)
                End Using
                Return oResult
        End Select
    End Function
End Class
