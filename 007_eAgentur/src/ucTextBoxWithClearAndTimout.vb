' Debounces typing: each change in the inner box restarts a timer, and the control's own
' TextChanged fires only when the timer ticks after TimeoutMilliseconds without a further change.
' RaiseNow is the one place that stops the timer, updates the clear button and raises the event.
' Enter, Escape, the clear button, ResetText and the Text setter all end in RaiseNow, so no delay
' applies to them.
Imports System.ComponentModel

''' <summary>
''' Search field: a text box with a button that clears it. TextChanged is raised only when the
''' typing pauses (TimeoutMilliseconds), so a list filters once per word and not per key;
''' clearing, Enter and setting Text raise it at once.
''' </summary>
Public Class ucTextBoxWithClearAndTimout
    Inherits UserControl

    Public WithEvents txtFilter As New TextBox With {.Dock = DockStyle.Fill, .BorderStyle = BorderStyle.None}
    Public WithEvents btnUnfilter As New Button With {.Dock = DockStyle.Right, .Width = 22, .Text = "×", .FlatStyle = FlatStyle.Flat, .TabStop = False}
    Private WithEvents moTimer As New Timer With {.Interval = 500}

    <DefaultValue(500)>
    Public Property TimeoutMilliseconds As Integer
        Get
            Return moTimer.Interval
        End Get
        Set(value As Integer)
            ' Clamped to at least 1 because a Windows Forms timer rejects an interval below 1.
            ' Example: 0 becomes 1.
            moTimer.Interval = Math.Max(1, value)
        End Set
    End Property

    Public Property ControlName As String
    Public Property Data As Object

    Public Sub New()
        btnUnfilter.FlatAppearance.BorderSize = 0
        Controls.Add(txtFilter)
        Controls.Add(btnUnfilter)
        Size = New Size(150, 22)
        BackColor = SystemColors.Window
        BorderStyle = BorderStyle.FixedSingle
    End Sub

    <Browsable(True), EditorBrowsable(EditorBrowsableState.Always), DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)>
    Public Overrides Property Text As String
        Get
            Return txtFilter.Text
        End Get
        Set(value As String)
            ' An unchanged value raises nothing. Otherwise the assignment starts the timer through
            ' txtFilter_TextChanged, and RaiseNow stops it again at once, so exactly one event
            ' follows.
            If txtFilter.Text = value Then Exit Property
            txtFilter.Text = value
            RaiseNow()
        End Set
    End Property

    Public Overrides Sub ResetText()
        Text = ""
    End Sub

    ''' <summary>Gives the field the look of the current theme.</summary>
    Public Sub Styling()
        If clTheme.Current Is Nothing OrElse clTheme.IsSystemTheme Then Exit Sub
        clTheme.Current.StyleControl(txtFilter)
        txtFilter.BackColor = BackColor
        btnUnfilter.BackColor = BackColor
    End Sub

    Private Sub RaiseNow()
        moTimer.Stop()
        btnUnfilter.Visible = txtFilter.Text <> ""
        ' Raises this control's TextChanged, not the inner box's, which fires on every key.
        OnTextChanged(EventArgs.Empty)
    End Sub

    Private Sub txtFilter_TextChanged(sender As Object, e As EventArgs) Handles txtFilter.TextChanged
        btnUnfilter.Visible = txtFilter.Text <> ""
        ' Stop followed by Start restarts the interval. At 500 ms, keys at 0, 200 and 400 ms give
        ' a single tick at about 900 ms.
        moTimer.Stop()
        moTimer.Start()
    End Sub

    Private Sub txtFilter_KeyDown(sender As Object, e As KeyEventArgs) Handles txtFilter.KeyDown
        If e.KeyCode = Keys.Enter Then
            e.SuppressKeyPress = True
            RaiseNow()
        ElseIf e.KeyCode = Keys.Escape AndAlso txtFilter.Text <> "" Then
            e.SuppressKeyPress = True
            ' ResetText goes through the Text setter, so clearing raises TextChanged immediately.
            ResetText()
        End If
    End Sub

    Private Sub moTimer_Tick(sender As Object, e As EventArgs) Handles moTimer.Tick
        ' RaiseNow stops the timer, so each pause in typing produces one event and not one per
        ' interval.
        RaiseNow()
    End Sub

    Private Sub btnUnfilter_Click(sender As Object, e As EventArgs) Handles btnUnfilter.Click
        ResetText()
        txtFilter.Focus()
    End Sub

    Protected Overrides Sub OnGotFocus(e As EventArgs)
        MyBase.OnGotFocus(e)
        ' Focus given to the control passes straight to the inner box, so the user can type at
        ' once.
        txtFilter.Focus()
    End Sub
End Class
