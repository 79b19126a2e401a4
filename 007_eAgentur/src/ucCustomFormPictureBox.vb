' Provides an image panel for custom forms that paints its own picture, loads icons by name, and
' forwards tooltips to the enclosing form. Normal mode draws the image at native size; Zoom and
' StretchImage scale it by one factor from the top-left corner. The transparent window style,
' together with the parent-redraw helpers, keeps sibling shapes visible beneath it. A tooltip set
' before the handle exists is applied later, when the handle is created.
Imports System.ComponentModel

Public Class ucCustomFormPictureBox
    Inherits Panel
    Implements ICustomFormControl
    Implements IHasToolTipText

    Private moImage As Image
    Private moExtension As New clCustomFormControlExtension(Me)
    Private mstrPicture As String
    ''' <summary>
    ''' Kept even when no handle exists yet, so OnHandleCreated can register it later.
    ''' </summary>
    Private mstrToolTipText As String = Nothing
    Private moSizeMode As PictureBoxSizeMode = PictureBoxSizeMode.Zoom

    Public Property ToolTipText As String Implements IHasToolTipText.ToolTipText
        Get
            Return mstrToolTipText
        End Get
        Set(ByVal Value As String)
            mstrToolTipText = Value
            ' Without a handle, registration waits for OnHandleCreated; an empty text triggers no
            ' registration here.
            If IsHandleCreated AndAlso mdTools.IsNotEmpty(mstrToolTipText) Then
                InitToolTip()
            End If
        End Set
    End Property

    Public ReadOnly Property Extension As clCustomFormControlExtension Implements ICustomFormControl.Extension
        Get
            Return moExtension
        End Get
    End Property

    Public Property Image As Image
        <System.Diagnostics.DebuggerStepThrough()>
        Get
            Return moImage
        End Get
        Set(value As Image)
            moImage = value
            ' Invalidate makes OnPaint redraw with the new image; Nothing leaves a blank panel.
            Invalidate()
        End Set
    End Property

    Protected Overrides ReadOnly Property CreateParams As CreateParams
        Get
            Dim oParams As CreateParams = MyBase.CreateParams
            ' With this style, Windows paints the controls beneath (e.g. sibling shapes) first, so
            ' the image is drawn over them instead of over an opaque background.
            oParams.ExStyle = oParams.ExStyle Or &H20 ' Turn on WS_EX_TRANSPARENT
            Return oParams
        End Get
    End Property

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        If moImage IsNot Nothing Then
            Select Case moSizeMode
                Case PictureBoxSizeMode.Normal
                    ' Native size at the origin; anything larger than the panel is clipped.
                    e.Graphics.DrawImage(Image, 0, 0, Image.Width, Image.Height)

                Case Else
                    ' Both ratios compare panel size to image size. E.g. panel 100x50 and image
                    ' 200x200 give 0.5 and 0.25.
                    Dim dWidthRatio As Double = CDbl(Width) / Image.Width
                    Dim dHeightRatio As Double = CDbl(Height) / Image.Height
                    Dim dScaleRatio As Double = 1.0

                    Select Case moSizeMode
                        Case PictureBoxSizeMode.Zoom
                            ' Zoom takes the smaller ratio so the whole image fits: 0.25 in the
                            ' example gives 50x50.
                            dScaleRatio = System.Math.Min(dWidthRatio, dHeightRatio)
                        Case PictureBoxSizeMode.StretchImage
                            ' StretchImage takes the larger ratio, keeping the aspect ratio and
                            ' filling the panel: 0.5 in the example gives 100x100, with the lower
                            ' half clipped.
                            dScaleRatio = System.Math.Max(dWidthRatio, dHeightRatio)
                    End Select

                    ' The scaled image is anchored at the top-left, not centred.
                    e.Graphics.DrawImage(Image, 0, 0, CInt(Image.Width * dScaleRatio), CInt(Image.Height * dScaleRatio))

            End Select
        End If
    End Sub

    <DefaultValue(PictureBoxSizeMode.Zoom)>
    Public Property SizeMode As PictureBoxSizeMode
        Set(value As PictureBoxSizeMode)
            ' Only the three modes OnPaint handles pass; any other mode throws and leaves the
            ' current one unchanged.
            If Not value.IsAnyOf(PictureBoxSizeMode.Normal, PictureBoxSizeMode.Zoom, PictureBoxSizeMode.StretchImage) Then
                Throw New mimevel.common.Exceptions.MimevelException($"Unsupported PictureSizeMode {value}")
            End If
            moSizeMode = value
            Invalidate()
        End Set
        Get
            Return moSizeMode
        End Get
    End Property

    Public Property Data As Object Implements ICustomFormControl.Data
        Get
            ' The panel carries no form data; reads give Nothing and writes are ignored.
            Return Nothing
        End Get
        Set(value As Object)
        End Set
    End Property

    Public ReadOnly Property IsEmpty As Boolean
        Get
            Return moImage Is Nothing
        End Get
    End Property

    Public ReadOnly Property TypeName As String Implements ICustomFormControl.TypeName
        Get
            Return "Image"
        End Get
    End Property

    Public Property Picture As String
        Get
            Return mstrPicture
        End Get
        Set(value As String)
            mstrPicture = value
            ' Null or empty names are stored but keep the current image.
            If Not String.IsNullOrEmpty(value) Then
                ' A visible panel that already shows an image is hidden while the image is
                ' swapped. Hiding and showing raise OnVisibleChanged, which can make the parent
                ' repaint, clearing the old picture from under sibling shapes.
                Dim bVisible As Boolean = Visible AndAlso Image IsNot Nothing
                If bVisible Then Visible = False
                ' Icons are always requested at 16 pixels in their normal state.
                Image = mdGlobals.IconStore.GetImage(value, 16, clIconStore.enIconState.NormalIcon)
                If bVisible Then Visible = True
            End If
        End Set
    End Property

    Public Property ControlName As String Implements ICustomFormControl.ControlName
        Get
            Return Extension.Name
        End Get
        Set(ByVal Value As String)
            Extension.Name = Value
        End Set
    End Property

    Public Sub SetFocus() Implements ICustomFormControl.SetFocus
        Me.Select()
    End Sub

    Protected Overrides Sub OnVisibleChanged(ByVal e As EventArgs)
        MyBase.OnVisibleChanged(e)
        RefreshParent()
    End Sub

    Protected Overrides Sub OnEnabledChanged(ByVal e As EventArgs)
        MyBase.OnEnabledChanged(e)
        RefreshParent()
    End Sub

    Private Sub RefreshParent()
        ' Erase shape image to restore background after hiding/disabling the image
        Try
            ' Repaints the parent and all its children only when this control is enabled, the
            ' parent has a handle, and the parent holds at least one shape.
            If NeedParentAndSiblingRedraw Then
                Parent.Invalidate(True)
            End If
        Catch ex As Exception
            ' Redraw failures are logged silently so a visibility or enabled change never throws.
            mdLogger.SilentlyIgnoreException(ex)
        End Try
    End Sub

    Private ReadOnly Property NeedParentAndSiblingRedraw As Boolean
        Get
            Return Enabled AndAlso Parent IsNot Nothing AndAlso Parent.IsHandleCreated AndAlso Parent.Controls.OfType(Of ucCustomFormShape)().Count > 0
        End Get
    End Property

    ''' <summary>
    ''' Invalidates the parent and siblings, then Refresh paints this panel right away so it lands
    ''' on top of the repainted shapes.
    ''' </summary>
    Friend Sub RedrawWithSieblings()
        Try
            If NeedParentAndSiblingRedraw Then
                RefreshParent()
                Refresh()
            End If
        Catch ex As Exception
            mdLogger.SilentlyIgnoreException(ex)
        End Try
    End Sub

    Protected Overrides Sub OnHandleCreated(ByVal e As EventArgs)
        MyBase.OnHandleCreated(e)
        If mdTools.IsNotEmpty(ToolTipText) Then
            InitToolTip()
        End If
    End Sub

    Public Sub InitToolTip()
        ' Searches ancestors up to a depth of 100; with no custom form ancestor, the tooltip is
        ' not registered.
        Dim oTopLevel As ucCustomForm = mdTools.FindTopLevelAncestor(Of ucCustomForm)(Me, 100)
        If oTopLevel IsNot Nothing Then
            oTopLevel.SetToolTipText(Me, ToolTipText, Nothing)
        End If
    End Sub
End Class
