Imports System.Text.RegularExpressions

Partial Public Class ucDataGridView

	Partial Public MustInherit Class ucAutoFilterColumnHeaderCell

		''' <summary>
		''' The list box entry that stands for "no filter", and the prefix of entries that are
		''' sums and can never be checked.
		''' </summary>
		Friend Const cstrAll As String = "(Alle)"
		Friend Const cstrSumme As String = "Summe"

		''' <summary>
		''' Set while the mouse is over the grid: the filter button is then drawn at full width,
		''' otherwise narrow.
		''' </summary>
		Friend bFilterButtonWideOnMouseEnter As Boolean = False

		''' <summary>
		''' The drop-down of this header while it is shown, Nothing otherwise.
		''' </summary>
		Protected DropDownControl As Control = Nothing

		Private mstrFilter As String = ""

		''' <summary>
		''' The filter of the grid that concerns this column. A header with a filter draws its
		''' button pressed.
		''' </summary>
		Public Property Filter As String
			Get
				Return mstrFilter
			End Get
			Set(value As String)
				mstrFilter = If(value, "")
			End Set
		End Property

		''' <summary>
		''' Width of the filter button in pixels: a scroll bar's width when wide, half of it when
		''' narrow.
		''' </summary>
		Private ReadOnly Property ButtonWidth As Integer
			Get
				Return If(bFilterButtonWideOnMouseEnter, SystemInformation.VerticalScrollBarWidth, SystemInformation.VerticalScrollBarWidth \ 2)
			End Get
		End Property

		''' <summary>
		''' The filter button's rectangle in grid coordinates: at the right edge of the header,
		''' at the left edge right to left, vertically centred.
		''' </summary>
		Friend ReadOnly Property DropDownButtonBounds As Rectangle
			Get
				If DataGridView Is Nothing OrElse ColumnIndex < 0 Then Return Rectangle.Empty
				Dim rc As Rectangle = DataGridView.GetCellDisplayRectangle(ColumnIndex, -1, False)
				Dim w As Integer = ButtonWidth
				Dim h As Integer = Math.Min(rc.Height - 4, SystemInformation.VerticalScrollBarWidth)
				Dim x As Integer = If(DataGridView.RightToLeft = RightToLeft.Yes, rc.Left + 2, rc.Right - w - 2)
				Return New Rectangle(x, rc.Top + (rc.Height - h) \ 2, w, h)
			End Get
		End Property

		''' <summary>
		''' The preferred width of the column plus room for the filter button.
		''' </summary>
		Public Function AdjustWidth(nWidth As Integer) As Integer
			Return nWidth + ButtonWidth + 4
		End Function

		''' <summary>
		''' Hides a shown drop-down, for example after scrolling or resizing, where it would no
		''' longer stand under its button.
		''' </summary>
		Public Sub ResetDropDown()
			If DropDownControl IsNot Nothing Then
				DropDownControl.Visible = False
				DropDownControl = Nothing
			End If
			If DataGridView IsNot Nothing AndAlso ColumnIndex >= 0 Then DataGridView.InvalidateCell(Me)
		End Sub

		''' <summary>
		''' Adds "[column]condition" to the grid's filter. strCondition is a format whose {0} takes
		''' the value, quotes doubled; in a condition such as "&lt;100 and &gt;35" each part after
		''' AND/OR gets the column too.
		''' </summary>
		Public Sub OnContextMenuFilter(strCondition As String, oValue As Object)
			Dim oGrid As ucDataGridView = TryCast(DataGridView, ucDataGridView)
			If oGrid Is Nothing OrElse OwningColumn Is Nothing Then Return
			Dim strColumn As String = "[" & OwningColumn.DataPropertyName & "]"
			Dim strPart As String = strColumn & Regex.Replace(String.Format(strCondition, MakeText(oValue).Replace("'", "''")), "(?i)\s+(and|or)\s+", " $1 " & strColumn)
			Dim strOld As String = oGrid.Filter
			oGrid.Filter = If(String.IsNullOrEmpty(strOld), strPart, strOld & " AND " & strPart)
		End Sub

		Protected Overrides Sub Paint(graphics As Graphics, clipBounds As Rectangle, cellBounds As Rectangle, rowIndex As Integer, dataGridViewElementState As DataGridViewElementStates, value As Object, formattedValue As Object, errorText As String, cellStyle As DataGridViewCellStyle, advancedBorderStyle As DataGridViewAdvancedBorderStyle, paintParts As DataGridViewPaintParts)
			MyBase.Paint(graphics, clipBounds, cellBounds, rowIndex, dataGridViewElementState, value, formattedValue, errorText, cellStyle, advancedBorderStyle, paintParts)
			Dim rcButton As Rectangle = DropDownButtonBounds
			If rcButton.Width > 0 AndAlso rcButton.Height > 0 Then
				ControlPaint.DrawComboButton(graphics, rcButton, If(String.IsNullOrEmpty(mstrFilter), ButtonState.Normal, ButtonState.Pushed))
			End If
		End Sub

	End Class

End Class
