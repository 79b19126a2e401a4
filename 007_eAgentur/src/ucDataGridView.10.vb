' Supplies the drop-down controls that an auto-filter column header cell shows under its button,
' plus row styling helpers and the grid's delegate types. Both drop-downs implement
' IAutoFilterDropDownControl, so the header cell can position, focus and read or write a filter
' through either one in the same way. The checked list box turns its checked item texts into a
' line-feed separated filter string. The search box passes its filter through the wrapped
' ucSearchBox's SelectedKey. The row stylers turn XML rules into named style classes and apply
' them to grid rows, caching the applied set in the row's Tag.
Imports System.ComponentModel

Partial Public Class ucDataGridView
	Inherits DataGridView
	Implements ISupportInitialize

	Partial Public MustInherit Class ucAutoFilterColumnHeaderCell
		Inherits DataGridViewColumnHeaderCell

#Region " Private Class DropDownFilterListBox "

		Partial Private Class DropDownFilterListBox
			Inherits CheckedListBox
			Implements IAutoFilterDropDownControl

			''' <summary>
			''' The box starts hidden until the header cell positions and shows it, and CheckOnClick
			''' makes a single click toggle an item.
			''' </summary>
			Public Sub New()
				Visible = False
				IntegralHeight = True
				BorderStyle = BorderStyle.FixedSingle
				TabStop = False
				CheckOnClick = True
			End Sub

			''' <summary>
			''' Set by SetDropDownListBoxBounds; DataGridView and DropDownButtonBounds read through
			''' it, so both need that call to have happened first.
			''' </summary>
			Private moCurrentAutoFilterHeaderCell As ucAutoFilterColumnHeaderCell = Nothing

			' Enable processing of Keys.Enter to derived classes.
			Protected Overrides Function IsInputKey(ByVal keyData As Keys) As Boolean
				' Returning True for every key sends arrows, Enter and Escape to the key events
				' instead of letting them be handled as dialog keys.
				Return True
			End Function

			Protected Overrides Function ProcessKeyMessage(ByRef m As Message) As Boolean
				' Raises KeyDown/KeyPress/KeyUp directly from the message, skipping the parent's
				' key preprocessing.
				Return Me.ProcessKeyEventArgs(m)
			End Function

			''' <summary>
			''' Line count used by DropDownListBoxMaxHeightInternal to cap the list height.
			''' </summary>
			Friend DropDownListBoxMaxLines As Integer = 20

			' This flag is used to avoid infinite recursion
			Private insideSetFilterString As Boolean

			Protected Overrides Sub OnItemCheck(ice As ItemCheckEventArgs)
				' SetItemChecked and SetItemCheckState inside this class re-enter OnItemCheck;
				' while the flag is up, those nested calls return at once.
				If insideSetFilterString Then Return

				Dim oItem As Object = Items(ice.Index)
				If oItem Is Nothing Then oItem = String.Empty
				' Items whose text starts with cstrSumme are forced to stay unchecked.
				If oItem.ToString.StartsWith(cstrSumme) Then
					ice.NewValue = CheckState.Unchecked
				End If
				' Checking the cstrAll item goes through the FilterString setter, which leaves
				' checked only items whose text equals cstrAll.
				If oItem.ToString = cstrAll AndAlso ice.NewValue = CheckState.Checked Then
					Me.FilterString = cstrAll
					MyBase.OnItemCheck(ice)
					Return
				End If

				Try
					insideSetFilterString = True
					' With Shift held, the click becomes an exclusive choice: every other item is
					' unchecked.
					If KeyIsDown(Keys.ShiftKey) Then
						For itl As Integer = 0 To Items.Count - 1
							If itl <> ice.Index Then
								MyBase.SetItemChecked(itl, False)
							End If
						Next
					Else
						' Without Shift, checking a specific value removes the check from cstrAll,
						' so "all" and single values are not mixed.
						If MyBase.CheckedItems.Contains(cstrAll) AndAlso ice.NewValue = CheckState.Checked Then
							MyBase.SetItemChecked(MyBase.CheckedItems.IndexOf(cstrAll), False)
						End If
					End If
				Finally
					insideSetFilterString = False
				End Try

				Try
					insideSetFilterString = True
					' Applies the new state now, while nested OnItemCheck calls are suppressed, so
					' CheckedItems already reflects the click when ItemCheck subscribers run in
					' the next line.
					MyBase.SetItemCheckState(ice.Index, ice.NewValue)
					MyBase.OnItemCheck(ice)
				Finally
					insideSetFilterString = False
					' Runs after every handled click, also when a subscriber throws.
					DataGridView.ProcessPendingSelectionChangedEvents()
				End Try
			End Sub

			Public Property FilterString As String Implements IAutoFilterDropDownControl.FilterString
				Get
					' Joins the checked texts with line feeds; for example, checked "A" and "B"
					' give "A" & vbLf & "B", and nothing checked gives "".
					Dim sbResult As New System.Text.StringBuilder
					Try
						For Each itm In MyBase.CheckedItems
							' DirectCast requires string items; any other item type throws and is
							' reported in the message box below.
							sbResult.AppendFormat("{0}" & vbLf, DirectCast(itm, String))
						Next
					Catch ex As Exception
						'CheckedItems manchmal nicht vorhanden? lt. MSDN unklar
						MessageBox.Show(ex.ToString)
					End Try
					' Drops the trailing line feed added after the last item.
					If sbResult.Length > 1 Then
						sbResult.Remove(sbResult.Length - 1, 1)
					End If
					Return sbResult.ToString
				End Get
				Set(value As String)
					' Ignored while a check change is already being processed.
					If insideSetFilterString Then Return

					insideSetFilterString = True
					Try
						' Each item is checked exactly when its text equals one of the line-feed
						' separated parts, so "A" & vbLf & "B" checks A and B and unchecks
						' everything else.
						Dim ar As String() = value.Split(vbLf)
						For itl As Integer = 0 To Items.Count - 1
							If Array.IndexOf(ar, Items(itl).ToString) > -1 Then
								MyBase.SetItemChecked(itl, True)
							Else
								MyBase.SetItemChecked(itl, False)
							End If
						Next
					Catch ex As Exception
						MessageBox.Show(ex.ToString)
					End Try
					insideSetFilterString = False
				End Set
			End Property

			''' <summary>
			''' Width is the widest item text plus the check box glyph plus 6. Height is 2 plus
			''' ItemHeight per item, capped by DropDownListBoxMaxHeightInternal. The box is then
			''' shifted, and if needed narrowed, to stay inside the grid's client area.
			''' </summary>
			Friend Sub SetDropDownListBoxBounds(oCurrentAutoFilterHeaderCell As ucAutoFilterColumnHeaderCell)
				Dim txtbreit As Integer = 2
				Dim txtmax As Integer = 0
				Dim txtMaxBiggest As Integer = 0
				Dim label_X As Integer = 0

				' Must come first, because DataGridView and DropDownButtonBounds below read
				' through this cell.
				moCurrentAutoFilterHeaderCell = oCurrentAutoFilterHeaderCell

				' Calculate Width:

				Using g As Graphics = Me.CreateGraphics()
					Dim checkBoxWidth As Integer = CheckBoxRenderer.GetGlyphSize(g, System.Windows.Forms.VisualStyles. _
CheckBoxState.CheckedPressed).Width
					' Every item must be a String here, or the loop throws.
					For Each Element As String In Items
						txtmax = g.MeasureString(Element, Font).Width
						txtbreit += ItemHeight
						txtmax += checkBoxWidth
						' just needed to handle the Width
						If txtMaxBiggest < txtmax Then txtMaxBiggest = txtmax
					Next
				End Using

				'+ margin
				txtMaxBiggest += 6


				' Once the height is capped, a vertical scroll bar appears, so its width is added
				' to keep the texts from being covered.
				If txtbreit > DropDownListBoxMaxHeightInternal Then
					txtbreit = DropDownListBoxMaxHeightInternal
					txtMaxBiggest += SystemInformation.VerticalScrollBarWidth
				End If

				' Left-to-right aligns the box's right edge with the button's right edge;
				' right-to-left starts the box at the button's left edge.
				If (Me.DataGridView.RightToLeft = RightToLeft.No) Then
					label_X = Me.DropDownButtonBounds.Right - txtMaxBiggest + 1
				Else
					label_X = Me.DropDownButtonBounds.Left - 1
				End If

				Dim maxLeft As Integer = 1
				Dim maxRight As Integer = Me.DataGridView.ClientRectangle.Right
				' When not all rows are displayed, the grid shows a vertical scroll bar, and the
				' box must not cover it.
				If (Me.DataGridView.DisplayedRowCount(False) < Me.DataGridView.RowCount) Then
					If (Me.DataGridView.RightToLeft = RightToLeft.Yes) Then
						maxLeft += SystemInformation.VerticalScrollBarWidth
					Else
						maxRight -= SystemInformation.VerticalScrollBarWidth
					End If
				End If
				If label_X < maxLeft Then
					label_X = maxLeft
				End If
				' Example: width 150 and button right 400 give X 251 and freeRight 402; with
				' maxRight 300, X moves left by 102 to 149. If that move passes maxLeft, the box
				' is narrowed instead.
				Dim freeRight As Integer = label_X + txtMaxBiggest + 1
				If freeRight > maxRight Then
					If label_X = maxLeft Then
						txtMaxBiggest -= freeRight - maxRight
					Else
						label_X -= freeRight - maxRight
						If label_X < maxLeft Then
							txtMaxBiggest -= maxLeft - label_X
							label_X = maxLeft
						End If
					End If
				End If

				' Set the bounds.
				Me.Bounds = New Rectangle(label_X, Me.DropDownButtonBounds.Bottom, txtMaxBiggest, txtbreit)
			End Sub

			''' <summary>
			''' Private, so it is reached only through the interface; it forwards to
			''' SetDropDownListBoxBounds.
			''' </summary>
			Private Overloads Sub SetDropDownBoxBounds(oCurrentAutoFilterHeaderCell As ucAutoFilterColumnHeaderCell) Implements IAutoFilterDropDownControl.SetDropDownBoxBounds
				SetDropDownListBoxBounds(oCurrentAutoFilterHeaderCell)
			End Sub

			Public ReadOnly Property DropDownButtonBounds() As Rectangle
				Get
					Return moCurrentAutoFilterHeaderCell.DropDownButtonBounds
				End Get
			End Property

			Overloads Sub SetFocus() Implements IAutoFilterDropDownControl.SetFocus
				MyBase.Focus()
			End Sub

			''' <summary>
			''' The maximum height of the drop down filter list box.
			''' </summary>
			Protected ReadOnly Property DropDownListBoxMaxHeightInternal As Integer
				Get
					' Available height is the grid height below the headers, less the horizontal
					' scroll bar height when some columns are hidden. The result is the smaller of
					' this and DropDownListBoxMaxLines rows; for example, 20 rows at ItemHeight 15
					' give 302, and a 250-pixel area gives 250.
					Dim listBoxMaxHeight As Integer = Me.DataGridView.Height - Me.DataGridView.ColumnHeadersHeight - 1

					If Me.DataGridView.DisplayedColumnCount(False) < Me.DataGridView.ColumnCount Then
						listBoxMaxHeight -= SystemInformation.HorizontalScrollBarHeight
					End If

					Dim iBestSize As Integer
					Dim maxRowsToDisplay As Integer = DropDownListBoxMaxLines
					Dim maxOptionHeight As Integer = maxRowsToDisplay * Me.ItemHeight + 2

					If maxOptionHeight < listBoxMaxHeight Then
						iBestSize = maxOptionHeight
					Else
						iBestSize = listBoxMaxHeight
					End If

					Return iBestSize
				End Get
			End Property

			Protected ReadOnly Property DataGridView As ucDataGridView
				Get
					' Returns Nothing until a header cell has been assigned.
					If moCurrentAutoFilterHeaderCell Is Nothing Then Return Nothing

					Return moCurrentAutoFilterHeaderCell.DataGridView
				End Get
			End Property

		End Class

#End Region

#Region " Private Class DropDownFilterSearchBox "
		Private Class DropDownFilterSearchBox
			Inherits UserControl
			Implements IAutoFilterDropDownControl

			''' <summary>
			''' The height follows the default font; the width of 100 is replaced by
			''' SetDropDownBoxBounds.
			''' </summary>
			Public Sub New()
				Visible = False
				BorderStyle = BorderStyle.FixedSingle
				Me.BackColor = Color.Red
				TabStop = False

				Me.Font = System.Drawing.SystemFonts.DefaultFont
				Size = New Size(100, CInt(MyBase.FontHeight * 1.4) + 4)

				' moSearchBox already exists here, because field initializers run before the
				' constructor body. Its four-side anchor keeps it filling this control when the
				' bounds change.
				moSearchBox.Size = Size
				moSearchBox.Anchor = AnchorStyles.Left Or AnchorStyles.Top Or AnchorStyles.Right Or AnchorStyles.Bottom
				Controls.Add(moSearchBox)
			End Sub

			Friend moSearchBox As New DropDownSearchBox

			Public Class DropDownSearchBox
				Inherits ucSearchBox

				Public Sub New()

				End Sub

				''' <summary>
				''' Enable processing of Keys.Enter to derived classes.
				''' </summary>
				Protected Overrides Function IsInputKey(ByVal keyData As Keys) As Boolean
					Return True
				End Function

				Protected Overrides Function ProcessKeyMessage(ByRef m As System.Windows.Forms.Message) As Boolean
					Return Me.ProcessKeyEventArgs(m)
				End Function
			End Class

			Private moCurrentAutoFilterHeaderCell As ucAutoFilterColumnHeaderCell = Nothing

			Public Property SelectedKey As String

			''' <summary>
			''' The filter is the wrapped search box's selected key, in both directions.
			''' </summary>
			Public Property FilterString As String Implements IAutoFilterDropDownControl.FilterString
				Get
					Return moSearchBox.SelectedKey
				End Get
				Set(value As String)
					moSearchBox.SelectedKey = value
				End Set
			End Property

			''' <summary>
			''' Places the box directly under the button, as wide as the column, with its right edge
			''' on the button's right edge; unlike the list box, it is not clamped to the grid.
			''' </summary>
			Public Overloads Sub SetDropDownBoxBounds(oCurrentAutoFilterHeaderCell As ucAutoFilterColumnHeaderCell) Implements IAutoFilterDropDownControl.SetDropDownBoxBounds
				moCurrentAutoFilterHeaderCell = oCurrentAutoFilterHeaderCell
				Dim rect As Rectangle = oCurrentAutoFilterHeaderCell.DropDownButtonBounds
				Dim w As Integer = oCurrentAutoFilterHeaderCell.DataGridView.Columns(oCurrentAutoFilterHeaderCell.ColumnIndex).Width
				Me.Bounds = New Rectangle(rect.Right - w, rect.Bottom, w, Me.Height)
			End Sub

			Public Overloads Sub SetFocus() Implements IAutoFilterDropDownControl.SetFocus
				moSearchBox.Focus()
			End Sub

			''' <summary>
			''' The tag is set before FillControlList runs, and the data block lease is disposed
			''' when the fill ends, even on error.
			''' </summary>
			Public Overloads Sub Init(tag As String)
				moSearchBox.Tag = tag
				Using db As clDataBlockPool.Lease = clDataBlockPool.Acquire("ucDataGridView.DropDownFilterSearchBox")
					db.DataBlock.FillControlList(moSearchBox, New clRowIdentifier)
				End Using
			End Sub

		End Class

#End Region

		Public Enum enDropdownType
			ListBox
			SearchBox
		End Enum

		''' <summary>
		''' Lets the header cell handle the list box and the search box alike.
		''' </summary>
		Public Interface IAutoFilterDropDownControl
			Overloads Sub SetDropDownBoxBounds(oCurrentAutoFilterHeaderCell As ucAutoFilterColumnHeaderCell)

			Overloads Sub SetFocus()

			Property FilterString As String
		End Interface
	End Class

	Public Class clCheckableDataRow
		Implements ICheckableRow

		Private _Row As DataRow
		Public Property Row As DataRow
			Set(value As DataRow)
				_Row = value
			End Set
			Get
				Return _Row
			End Get
		End Property

		''' <summary>
		''' Reads and writes the CHECKED_COLUMN field of the wrapped row, so Row must be set first.
		''' </summary>
		Public Property [Checked] As Boolean Implements ICheckableRow.Checked
			Get
				Return MakeBool(Row(CHECKED_COLUMN))
			End Get
			Set(value As Boolean)
				Row(CHECKED_COLUMN) = value
			End Set
		End Property
	End Class

	Public Class clStyleColumnRowStyler

		Private strStyleColName As String

		Public Sub New(eStyles As XElement)
			' Throws when the element has no Column attribute.
			strStyleColName = eStyles.Attribute("Column").Value
		End Sub

		''' <summary>
		''' The style names come from each row's own cell in the configured column; rows of a grid
		''' without that column keep their style.
		''' </summary>
		Public Sub RowStyler(oNode As DataGridViewRow)
			Dim col As DataGridViewColumn = oNode.DataGridView.Columns(strStyleColName)

			If col IsNot Nothing Then
				clDefaultRowStyler.ApplyStyle(oNode, MakeText(oNode.Cells(col.Index).Value))
			End If
		End Sub
	End Class

	Public Class clDefaultRowStyler
		''' <summary>
		''' Maps each parsed condition to its style class; each rowstyle element adds its own
		''' delegate key.
		''' </summary>
		Private arrStyles As New Dictionary(Of Func(Of DataGridViewRow, Boolean), String)

		''' <summary>
		''' The style names a row style may use, case-insensitive, each with what it does to the row.
		''' </summary>
		Public Shared ReadOnly RowStyles As New Dictionary(Of String, Action(Of DataGridViewRow))(StringComparer.OrdinalIgnoreCase) From {
			{"bold", Sub(r) r.DefaultCellStyle.Font = New Font(r.InheritedStyle.Font, r.InheritedStyle.Font.Style Or FontStyle.Bold)},
			{"italic", Sub(r) r.DefaultCellStyle.Font = New Font(r.InheritedStyle.Font, r.InheritedStyle.Font.Style Or FontStyle.Italic)},
			{"strikeout", Sub(r) r.DefaultCellStyle.Font = New Font(r.InheritedStyle.Font, r.InheritedStyle.Font.Style Or FontStyle.Strikeout)},
			{"readonly", Sub(r) r.ReadOnly = True},
			{"gray", Sub(r) r.DefaultCellStyle.ForeColor = Color.Gray},
			{"red", Sub(r) r.DefaultCellStyle.ForeColor = Color.Red},
			{"green", Sub(r) r.DefaultCellStyle.ForeColor = Color.Green},
			{"blue", Sub(r) r.DefaultCellStyle.ForeColor = Color.Blue}
		}

		''' <summary>
		''' Only child elements named rowstyle, in any case, are read; each needs Condition and
		''' Class attributes.
		''' </summary>
		Public Sub New(eStyles As XElement)
			For Each eRowStyle As XNode In eStyles.Nodes
				If TypeOf (eRowStyle) Is XElement Then
					Dim eStyle As XElement = DirectCast(eRowStyle, XElement)
					Select Case eStyle.Name.LocalName.ToLower
						Case "rowstyle"
							arrStyles.Add(ParseWhereClause(eStyle.Attribute("Condition").Value), eStyle.Attribute("Class").Value)
					End Select
				End If
			Next

		End Sub

		''' <summary>
		''' A condition is "Column,Value", split at the first comma when the row is tested. "true"
		''' matches every row; "Status,Closed" matches rows whose Status cell text is "Closed";
		''' "Note,a,b" compares the Note column with "a,b". A missing comma or an unknown column
		''' matches nothing.
		''' </summary>
		Public Shared Function ParseWhereClause(strCondition As String) As Func(Of DataGridViewRow, Boolean)
			Return Function(oRow As DataGridViewRow)
					   Dim arr As String() = strCondition.Split({","c}, 2)
					   If arr(0).EqualsCI("true") Then Return True
					   If arr.Length < 2 Then Return False
					   Dim Col As DataGridViewColumn = oRow.DataGridView.Columns(arr(0))

					   If Col Is Nothing Then Return False

					   Return MakeText(oRow.Cells(Col.Index).Value) = arr(1)
				   End Function
		End Function

		''' <summary>
		''' Every matching condition is applied in turn. Since ApplyStyle resets the row whenever
		''' the class differs, a later match replaces an earlier one rather than adding to it.
		''' </summary>
		Public Sub RowStyler(oNode As DataGridViewRow)
			For Each r As KeyValuePair(Of Func(Of DataGridViewRow, Boolean), String) In arrStyles
				If r.Key(oNode) Then ApplyStyle(oNode, r.Value)
			Next
		End Sub

		Public Shared Sub ApplyStyle(oNode As DataGridViewRow, strStyles As String)
			strStyles = CheckStyle(strStyles, True)
			If MakeText(oNode.Tag) <> strStyles Then
				oNode.Tag = strStyles
				oNode.DefaultCellStyle = Nothing
				oNode.ReadOnly = False
				For Each strStyle As String In strStyles.Split({" "c, ","c, ";"c}, StringSplitOptions.RemoveEmptyEntries)

					RowStyles(strStyle).Invoke(oNode)
				Next
			End If
		End Sub

		''' <summary>
		''' Splits on space, comma and semicolon, then keeps known names in their order, joined by
		''' ";". For example, "Bold x,red" gives "Bold;red" and, with bShowDialog, a message about
		''' "x".
		''' </summary>
		Public Shared Function CheckStyle(strStyles As String, bShowDialog As Boolean) As String
			Dim strResult As String = ""

			For Each strStyle As String In strStyles.Split({" "c, ","c, ";"c}, StringSplitOptions.RemoveEmptyEntries)
				If RowStyles.ContainsKey(strStyle) Then
					If IsNotEmpty(strResult) Then strResult &= ";"
					strResult &= strStyle
				ElseIf bShowDialog Then
					ShowInfo(_TF("Der Stil ""{0}"" ist ungültig.", strStyle), Nothing)
				End If
			Next

			Return strResult
		End Function

	End Class

	Public Delegate Sub AddIndividualColumnsEventHandler(sender As ucDataGridView, bBefore As Boolean)
	Public Delegate Sub AfterDataSourceSetEventHandler(sender As ucDataGridView)
	Public Delegate Sub ButtonColumnClickHandler(oRow As DataGridViewRow)
	Public Delegate Sub CellOnClickEventHandler(sender As ucDataGridView, oCol As DataGridViewColumn, oRow As DataGridViewRow, oCell As DataGridViewCell)
	Public Delegate Sub ContextMenuClickEventHandler(sender As Object, e As ToolStripItemClickedEventArgs)
	Public Delegate Sub DesignColumnsEventHandler(sender As ucDataGridView)
	Public Delegate Sub FilterChangedEventHandler(sender As IBindingListView)
	Public Delegate Sub ItemCheckedChangedEventHandler(sender As ucDataGridView, oItem As ICheckableRow)
	Public Delegate Sub NodeSelectionChangedEventHandler(sender As ucDataGridView, node As DataGridViewRow)
	''' <summary>
	''' Matches the RowStyler methods of both styler classes.
	''' </summary>
	Public Delegate Sub RowStylerDelegate(oNode As DataGridViewRow)

	Private Interface IHyperLinkColumn
		Property TableID As String
		Property LinkType As mdTools.enLinkType
		Property DataPropertyName As String
		Property OwnerDataPropertyName As String
	End Interface

	Private Enum enExportMode As Integer
		csv
		xlsx
		campaign
	End Enum

End Class
