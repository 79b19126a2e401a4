' Tab control that, under any theme other than the system theme, takes its control styles, scaled
' padding, background and tab header drawing from the current theme. Under the system theme it
' falls back to the base control's behaviour.
Option Infer Off
Option Strict On
Option Explicit On


Public Class ucStylableTabControl
    Inherits ucTabControl

    Public Sub New()
        If Not clTheme.IsSystemTheme Then
            SetStyle(clTheme.Current.GetControlStyles(Me), True)
            ' The padding of 6 by 3 is scaled for display DPI, while under the system theme the
            ' base padding stays.
            Me.Padding = New Point(mdTools.GetAutoScaledX(6), mdTools.GetAutoScaledY(3))
        End If
        Me.ResetBackColor()
    End Sub

    Protected Overrides Sub OnCreateControl()
        ' The control is themed before base creation runs, with the closable flag and design mode
        ' passed along.
        If Not clTheme.IsSystemTheme Then clTheme.Current.StyleTabControl(Me, Me.Closable, DesignMode)

        MyBase.OnCreateControl()
    End Sub

    Protected Overrides Sub OnResize(e As EventArgs)
        MyBase.OnResize(e)

        Dim pageSize As Size = New Size
        For Each page As TabPage In TabPages
            ' The first page with a non-empty size sets the reference, and later pages of a
            ' different size are reset to it. For example, pages of 200x100 and 180x100 both end
            ' at 200x100.
            If pageSize = New Size Then
                pageSize = page.Size
            ElseIf Not pageSize.Equals(page.Size) Then
                page.Size = pageSize
            End If
        Next
    End Sub

    Protected Overrides Sub ScaleControl(factor As SizeF, specified As BoundsSpecified)
        MyBase.ScaleControl(factor, specified)
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub

    Protected Overrides Sub OnPaintBackground(pevent As PaintEventArgs)
        If clTheme.IsSystemTheme Then
            MyBase.OnPaintBackground(pevent)
        Else
            clTheme.Current.DrawBackground(pevent.Graphics, Me)
        End If
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        If clTheme.IsSystemTheme Then
            MyBase.OnPaint(e)
        Else
            ' Without a header, base painting is used even under a custom theme.
            If Not Me.ShowHeader Then
                MyBase.OnPaint(e)
            Else
                clTheme.Current.DrawTabHeader(e.Graphics, Me, FindForm(), Me.Closable)
            End If
        End If
    End Sub

End Class
