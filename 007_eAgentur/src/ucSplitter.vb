' Lays out two panels and a bar inside the control's own client area, all derived from one stored
' distance: the size of the first panel along Length, which is the width when the panels are side
' by side and the height when stacked. RepositionPanels clamps that distance to the minimum sizes
' and sets the bounds of Panel1, Splitter and Panel2. OnResize first adjusts the distance
' according to SplitterMode. Dragging the bar changes SplitterDistance through the mouse handlers;
' releasing it raises SplitterMoved and, once EnableAutoSaveSplitterDistance has run, stores the
' distance through mdFormPosition.
Imports System.ComponentModel

''' <summary>
''' Split container of the program: two panels and a splitter bar between them. SplitterMode tells
''' what keeps its size when the control is resized: the first panel, the second panel, or the
''' share (SplitterPercent) of the first. The bar is drawn by the current theme.
''' </summary>
Public Class ucSplitter
    Inherits UserControl
    Implements ISupportInitialize

    Public Enum enSplitMode
        enFirst
        enSecond
        enPercentage
    End Enum

    Public Event SplitterMoved As SplitterEventHandler

    Public ReadOnly Panel1 As New Panel With {.Name = "Panel1"}
    Public ReadOnly Panel2 As New Panel With {.Name = "Panel2"}
    Public ReadOnly Splitter As New Panel With {.Name = "Splitter"}

    ''' <summary>
    ''' Vertical means the bar stands upright and the panels lie side by side.
    ''' </summary>
    Private mnOrientation As Orientation = Orientation.Vertical
    Private mnSplitterDistance As Integer = 50
    Private mnSplitterWidth As Integer = 4
    Private mnPanel1MinSize As Integer = 25
    Private mnPanel2MinSize As Integer = 25
    Private mbPanel1Collapsed As Boolean
    Private mbPanel2Collapsed As Boolean
    Private mnMode As enSplitMode = enSplitMode.enFirst
    ''' <summary>
    ''' The share is kept in step with the distance by both the SplitterDistance and the
    ''' SplitterPercent setters, and OnResize uses it in the mode enPercentage.
    ''' </summary>
    Private mdPercent As Double = 50
    ''' <summary>
    ''' The last non-zero Length, or -1 before the first sized resize. It lets the mode enSecond
    ''' shift the distance by exactly the change in size.
    ''' </summary>
    Private mnLastLength As Integer = -1
    ''' <summary>
    ''' -1 while no drag is running. Otherwise it holds the mouse coordinate inside the bar where
    ''' the left button went down.
    ''' </summary>
    Private mnDragStart As Integer = -1
    Private mbAutoSave As Boolean

    Public Sub New()
        Controls.AddRange({Panel1, Splitter, Panel2})
        AddHandler Splitter.MouseDown, AddressOf Splitter_MouseDown
        AddHandler Splitter.MouseMove, AddressOf Splitter_MouseMove
        AddHandler Splitter.MouseUp, AddressOf Splitter_MouseUp
        AddHandler Splitter.Paint, AddressOf Splitter_Paint
        UpdateCursor()
    End Sub

    ''' <summary>The designer brackets its settings with BeginInit and EndInit; the panels are laid out at the end.</summary>
    Public Sub BeginInit() Implements ISupportInitialize.BeginInit
    End Sub

    Public Sub EndInit() Implements ISupportInitialize.EndInit
        ' Layout waits until EndInit, after all designer settings have been applied.
        RepositionPanels()
    End Sub

    Private ReadOnly Property Length As Integer
        Get
            Return If(mnOrientation = Orientation.Vertical, ClientSize.Width, ClientSize.Height)
        End Get
    End Property

    Public Property Orientation As Orientation
        Get
            Return mnOrientation
        End Get
        Set(value As Orientation)
            mnOrientation = value
            UpdateCursor()
            RepositionPanels()
        End Set
    End Property

    Public Property SplitterDistance As Integer
        Get
            Return mnSplitterDistance
        End Get
        Set(value As Integer)
            ' Negative values become 0. The share is recomputed from the distance, for example 200
            ' of a Length of 800 gives 25 percent.
            mnSplitterDistance = Math.Max(0, value)
            ' Before the control has a size, the previous share is kept.
            If Length > 0 Then mdPercent = mnSplitterDistance * 100.0 / Length
            RepositionPanels()
        End Set
    End Property

    Public Property SplitterWidth As Integer
        Get
            Return mnSplitterWidth
        End Get
        Set(value As Integer)
            mnSplitterWidth = value
            RepositionPanels()
        End Set
    End Property

    ''' <summary>Thickness of the bar in the vertical direction (0 when the panels lie side by side).</summary>
    <Browsable(False)> Public ReadOnly Property SplitterThicknessY As Integer
        Get
            Return If(mnOrientation = Orientation.Horizontal AndAlso Not (mbPanel1Collapsed OrElse mbPanel2Collapsed), mnSplitterWidth, 0)
        End Get
    End Property

    Public Property Panel1MinSize As Integer
        Get
            Return mnPanel1MinSize
        End Get
        Set(value As Integer)
            ' Changing a minimum size does not relayout; it takes effect at the next
            ' RepositionPanels.
            mnPanel1MinSize = value
        End Set
    End Property

    Public Property Panel2MinSize As Integer
        Get
            Return mnPanel2MinSize
        End Get
        Set(value As Integer)
            mnPanel2MinSize = value
        End Set
    End Property

    Public Property Panel1Collapsed As Boolean
        Get
            Return mbPanel1Collapsed
        End Get
        Set(value As Boolean)
            mbPanel1Collapsed = value
            RepositionPanels()
        End Set
    End Property

    Public Property Panel2Collapsed As Boolean
        Get
            Return mbPanel2Collapsed
        End Get
        Set(value As Boolean)
            mbPanel2Collapsed = value
            RepositionPanels()
        End Set
    End Property

    Public Property SplitterMode As enSplitMode
        Get
            Return mnMode
        End Get
        Set(value As enSplitMode)
            ' Changing the mode does not relayout; it only affects how the next resize moves the
            ' distance.
            mnMode = value
        End Set
    End Property

    ''' <summary>Share of the first panel in percent, kept on resize in the mode enPercentage.</summary>
    Public Property SplitterPercent As Double
        Get
            Return mdPercent
        End Get
        Set(value As Double)
            mdPercent = value
            ' For example, 30 percent of a Length of 600 gives a distance of 180. With a Length of
            ' 0, only the share is stored.
            If Length > 0 Then mnSplitterDistance = CInt(Length * mdPercent / 100)
            RepositionPanels()
        End Set
    End Property

    ''' <summary>
    ''' Restores the distance stored for this control and form, and stores it again after each move.
    ''' </summary>
    Public Sub EnableAutoSaveSplitterDistance()
        ' Does nothing if autosave is already on or the control is not yet on a form.
        If mbAutoSave OrElse FindForm() Is Nothing Then Exit Sub
        mdFormPosition.LoadSplitter(Me, FindForm())
        mbAutoSave = True
    End Sub

    Protected Overrides Sub OnResize(e As EventArgs)
        Dim nLength As Integer = Length
        ' The distance is adjusted only when the size really changes between two non-zero lengths.
        ' enFirst keeps it as is. enSecond adds the growth: with a distance of 300, a Length going
        ' from 800 to 1000 gives 500, so the second panel keeps its 496 pixels. enPercentage
        ' recomputes from the share: 25 percent of 1000 gives 250.
        If mnLastLength > 0 AndAlso nLength > 0 AndAlso nLength <> mnLastLength Then
            Select Case mnMode
                Case enSplitMode.enSecond
                    mnSplitterDistance += nLength - mnLastLength
                Case enSplitMode.enPercentage
                    mnSplitterDistance = CInt(nLength * mdPercent / 100)
            End Select
        End If
        ' A zero length, for example while minimized, is not remembered, so the next real size is
        ' compared with the last real one.
        If nLength > 0 Then mnLastLength = nLength
        MyBase.OnResize(e)
        RepositionPanels()
    End Sub

    ''' <summary>
    ''' Lays out both panels and the bar for the current size, distance and collapsed state.
    ''' </summary>
    Public Sub RepositionPanels()
        Dim rc As Rectangle = ClientRectangle
        Dim nLength As Integer = Length
        Dim nDist As Integer = mnSplitterDistance
        ' The distance is clamped to at most Length minus Panel2MinSize and the bar, and to at
        ' least Panel1MinSize (capped at Length); when the two limits conflict, the lower one
        ' wins. With Length 100, minimums 25 and a bar of 4, a distance of 90 becomes 71 and 10
        ' becomes 25. Only the local copy is clamped, so growing the control back restores the
        ' stored distance.
        If nLength > 0 Then nDist = Math.Max(Math.Min(nDist, nLength - mnPanel2MinSize - mnSplitterWidth), Math.Min(mnPanel1MinSize, nLength))
        nDist = Math.Max(0, nDist)
        Panel1.Visible = Not mbPanel1Collapsed
        Panel2.Visible = Not mbPanel2Collapsed
        ' When either panel is collapsed, the bar is hidden and the other panel fills the whole
        ' client area. The collapsed panel keeps its old bounds but is invisible.
        Splitter.Visible = Not (mbPanel1Collapsed OrElse mbPanel2Collapsed)
        If mbPanel1Collapsed Then
            Panel2.Bounds = rc
        ElseIf mbPanel2Collapsed Then
            Panel1.Bounds = rc
        ElseIf mnOrientation = Orientation.Vertical Then
            Panel1.Bounds = New Rectangle(rc.Left, rc.Top, nDist, rc.Height)
            Splitter.Bounds = New Rectangle(rc.Left + nDist, rc.Top, mnSplitterWidth, rc.Height)
            ' The second panel's width never goes below 0, even when the control is smaller than
            ' the distance plus the bar.
            Panel2.Bounds = New Rectangle(rc.Left + nDist + mnSplitterWidth, rc.Top, Math.Max(0, rc.Width - nDist - mnSplitterWidth), rc.Height)
        Else
            Panel1.Bounds = New Rectangle(rc.Left, rc.Top, rc.Width, nDist)
            Splitter.Bounds = New Rectangle(rc.Left, rc.Top + nDist, rc.Width, mnSplitterWidth)
            Panel2.Bounds = New Rectangle(rc.Left, rc.Top + nDist + mnSplitterWidth, rc.Width, Math.Max(0, rc.Height - nDist - mnSplitterWidth))
        End If
    End Sub

    Private Sub UpdateCursor()
        Splitter.Cursor = If(mnOrientation = Orientation.Vertical, Cursors.VSplit, Cursors.HSplit)
    End Sub

    Private Function MousePos(e As MouseEventArgs) As Integer
        Return If(mnOrientation = Orientation.Vertical, e.X, e.Y)
    End Function

    Private Sub Splitter_MouseDown(sender As Object, e As MouseEventArgs)
        ' Only the left button starts a drag.
        If e.Button = MouseButtons.Left Then mnDragStart = MousePos(e)
    End Sub

    Private Sub Splitter_MouseMove(sender As Object, e As MouseEventArgs)
        If mnDragStart < 0 Then Exit Sub
        ' MousePos is relative to the bar, which moves after each change. The delta is therefore
        ' measured from the grab point inside the bar: grabbed at 2 and moved to 7 adds 5, and
        ' after the relayout that grab point is under the cursor again.
        Dim nDelta As Integer = MousePos(e) - mnDragStart
        If nDelta <> 0 Then SplitterDistance = mnSplitterDistance + nDelta
    End Sub

    Private Sub Splitter_MouseUp(sender As Object, e As MouseEventArgs)
        If mnDragStart < 0 Then Exit Sub
        mnDragStart = -1
        ' Only the coordinate along the moving axis carries the bar's new position; the other one
        ' is 0.
        Dim pt As Point = If(mnOrientation = Orientation.Vertical, New Point(Splitter.Left, 0), New Point(0, Splitter.Top))
        RaiseEvent SplitterMoved(Me, New SplitterEventArgs(pt.X, pt.Y, Splitter.Left, Splitter.Top))
        ' The distance is stored once, on release, and not during the drag.
        If mbAutoSave AndAlso FindForm() IsNot Nothing Then mdFormPosition.SaveSplitter(Me, FindForm())
    End Sub

    Private Sub Splitter_Paint(sender As Object, e As PaintEventArgs)
        ' With no theme or the system theme, nothing extra is drawn and the bar shows as a plain
        ' panel.
        If clTheme.Current IsNot Nothing AndAlso Not clTheme.IsSystemTheme Then clTheme.Current.DrawSplitter(e, Splitter, Splitter.ClientRectangle, mnOrientation)
    End Sub
End Class
