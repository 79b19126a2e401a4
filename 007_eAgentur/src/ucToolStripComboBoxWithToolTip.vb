' Turns a toolbar combo box into an owner-drawn list that also shows the selected item's text in a
' tooltip beside it. Owner drawing and the draw handler are set up when the hosted ComboBox is
' attached and unhooked when it is detached. Each draw call condenses the item text and paints it.
' The tooltip is hidden when the drop-down closes.
Imports System.Text

Public Class ucToolStripComboBoxWithToolTip : Inherits ToolStripComboBox

    Public moToolTip As New ToolTip With {.UseFading = False, .UseAnimation = False}

    Private moComboBox As ComboBox

    Protected Overrides Sub OnSubscribeControlEvents(control As Control)

        MyBase.OnSubscribeControlEvents(control)

        ' Owner-drawn fixed mode makes DrawItem fire for every item, so the handler below does all
        ' the painting.
        moComboBox = CType(control, ComboBox)
        If moComboBox IsNot Nothing Then
            moComboBox.DrawMode = DrawMode.OwnerDrawFixed
            AddHandler moComboBox.DrawItem, AddressOf Combobox_DrawItem
        End If
    End Sub

    Protected Overrides Sub OnUnsubscribeControlEvents(control As Control)

        MyBase.OnUnsubscribeControlEvents(control)

        Dim comboBox As ComboBox = CType(control, ComboBox)
        If comboBox IsNot Nothing Then
            RemoveHandler comboBox.DrawItem, AddressOf Combobox_DrawItem
        End If
    End Sub

    Protected Overrides Sub OnDropDownClosed(e As System.EventArgs)
        MyBase.OnDropDownClosed(e)
        moToolTip.Hide(Parent)
    End Sub

    Public Sub Combobox_DrawItem(sender As Object, e As DrawItemEventArgs)

        Try

            Dim sText As String = CType(Me.Items(e.Index), String)
            Dim sText2 As String = mdTypes.MakeText(sText)

            ' Capping the text at 5000 characters bounds the split below for very long items.
            If sText2.Length > 5000 Then sText2 = sText2.Left(5000)

            Dim asLines() As String = sText2.Split(vbLf)

            Dim iMaxLines As Integer = Math.Min(51, asLines.Length)

            Dim oStringBuilder As New StringBuilder
            ' Lines are joined without separators; for example, a 100-character line contributes
            ' its first 80 characters followed by ">>>".
            For lineIndex = 0 To Math.Min(50, asLines.Length) - 1
                oStringBuilder.Append(If(asLines(lineIndex).Length < 80, asLines(lineIndex), asLines(lineIndex).Left(80) + ">>>"))
            Next
            sText = oStringBuilder.ToString

            If e.State And DrawItemState.Selected Then

                'Show tooltip
                If iMaxLines < asLines.Length Then oStringBuilder.Append(" ... ")
                ' The " ... " marker is added only when the item has more than 51 lines.
                moToolTip.Show(oStringBuilder.ToString, moComboBox, e.Bounds.Right + 8, e.Bounds.Bottom + 4)
            End If

            e.DrawBackground()

            Using brush = New SolidBrush(e.ForeColor)
                e.Graphics.DrawString(sText.Replace(vbCrLf, "¶"), e.Font, brush, e.Bounds)

            End Using

            e.DrawFocusRectangle()

        Catch ex As Exception
            ' Any failure, such as an out-of-range item index, is logged instead of escaping the
            ' paint event.
            LogException(NameOf(ucToolStripComboBoxWithToolTip), ex)
        End Try

    End Sub

End Class
