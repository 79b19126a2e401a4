' Adds row checking, column creation, column-configuration loading and layout and update helpers
' to the grid. Checkable rows are resolved in one place, RowToCheckable, which click toggling,
' counting and check-all all use. The AddColumn overloads all feed one worker that picks a column
' class from the attribute's DataType and AdditionalParameters prefixes, then sets width, header,
' binding and position. BeginUpdate and EndUpdate share a nesting counter and must be called in
' pairs. OnPaint and GetCheckedRowCount both lock on the grid instance, so base painting and
' counting never overlap.
Imports System.ComponentModel
Imports System.Reflection
Imports eAgentur.Net.BankTools

Partial Public Class ucDataGridView
	Inherits DataGridView


#Region " Locals and Constants "

#End Region

#Region " Checked Rows "

	''' <summary>
	''' Items that implement ICheckableRow are returned as they are. A DataRowView is wrapped only
	''' when the grid has a column named CHECKED_COLUMN. Anything else, Nothing included, gives
	''' Nothing, which every caller here treats as "not checkable".
	''' </summary>
	Private Function RowToCheckable(oRow As Object) As mdColumnStyle.ICheckableRow
		If TypeOf oRow Is mdColumnStyle.ICheckableRow Then
			Return CType(oRow, mdColumnStyle.ICheckableRow)
		ElseIf TypeOf oRow Is DataRowView AndAlso Columns.Contains(CHECKED_COLUMN) Then
			' A new wrapper is made on each call around the underlying DataRow.
			Return New clCheckableDataRow() With {.Row = CType(oRow, DataRowView).Row}
		Else
			Return Nothing
		End If
	End Function

	Public Sub DataGrid_FilterClick(sender As Object, e As EventArgs) Handles pictureBoxFilter.Click
		SelectAll()
	End Sub

	Public Sub DataGrid_CellClick(sender As Object, e As DataGridViewCellEventArgs) Handles Me.CellClick
		' Acts only on a data row (RowIndex >= 0) in column 0, and only when that column is a
		' checkbox column whose value type is Boolean. The item toggled is SelectedItem rather
		' than the item at e.RowIndex.
		If e.ColumnIndex = 0 AndAlso e.RowIndex >= 0 AndAlso RowCount >= e.RowIndex AndAlso GetType(Boolean).Equals(Columns(e.ColumnIndex).ValueType) AndAlso TypeOf Columns(e.ColumnIndex) Is DataGridViewCheckBoxColumn Then
			Dim oCheckable As mdColumnStyle.ICheckableRow = RowToCheckable(SelectedItem)
			If oCheckable IsNot Nothing Then
				oCheckable.Checked = Not oCheckable.Checked
				' Writes the new state into the clicked cell so the shown checkbox matches the
				' item.
				Rows(e.RowIndex).Cells(e.ColumnIndex).Value = oCheckable.Checked
				' Passes the single toggled row, whereas CheckAll raises the same event with
				' Nothing to signal a bulk change.
				RaiseEvent ItemCheckedChanged(Me, oCheckable)
			End If
		End If
	End Sub

	Public Sub DataGrid_CellDoubleClick(sender As Object, e As DataGridViewCellEventArgs) Handles Me.CellDoubleClick
		' A double-click on a data row outside a button column runs the first button column
		' flagged FireOnDoubleClick, if its Enabled predicate accepts the selected row.
		' Double-clicks on a button column itself do nothing here.
		If e.RowIndex >= 0 AndAlso RowCount >= e.RowIndex Then
			If e.ColumnIndex < 0 OrElse e.ColumnIndex >= Columns.Count OrElse Not TypeOf Columns(e.ColumnIndex) Is clButtonColumn Then
				' Only the first matching button column is used, and with none the double-click is
				' ignored.
				Dim oButtonColumn As clButtonColumn = TryCast(Columns.Cast(Of Object)().Where(Function(c) TypeOf c Is clButtonColumn AndAlso CType(c, clButtonColumn).FireOnDoubleClick).FirstOrDefault(), clButtonColumn)
				If oButtonColumn IsNot Nothing AndAlso SelectedRow IsNot Nothing AndAlso oButtonColumn.Enabled.Invoke(SelectedRow) Then
					Try
						If oButtonColumn.Method Is Nothing Then
							' With no Method set, handlers get the clicked column and cell, not
							' the button column.
							RaiseEvent CellOnClick(Me, Columns(e.ColumnIndex), SelectedRow, Rows(e.RowIndex).Cells(e.ColumnIndex))
						Else
							oButtonColumn.Method.Invoke(SelectedRow)
						End If
					Catch ex As Exception
						' Errors from the action are shown to the user instead of propagating out
						' of the event handler.
						mdTools.ShowError(ex, mdGlobals._T(""), True)
					End Try
				End If
			End If
		End If
	End Sub

	Public Function GetCheckedRowCount() As Integer
		Dim nCount As Integer = 0

		' Returns 0 without scanning when the bound list's Count differs from RowCount, for
		' example 10 items but 9 grid rows partway through a rebind.
		If TypeOf DataSource Is Windows.Forms.BindingSource AndAlso CType(DataSource, Windows.Forms.BindingSource).Count <> RowCount Then
			Return nCount
		ElseIf TypeOf DataSource Is ICollection AndAlso CType(DataSource, ICollection).Count <> RowCount Then
			Return nCount
		End If

		' Takes the same lock as OnPaint, so counting and base painting never run at the same
		' time.
		SyncLock Me
			For Each oRow As DataGridViewRow In Rows
				' A failing row does not abort the count. IndexOutOfRangeException is skipped
				' silently, any other exception is logged, and in both cases that row is not
				' counted.
				Try
					Dim oCheckable As mdColumnStyle.ICheckableRow = RowToCheckable(oRow.DataBoundItem)
					If oCheckable IsNot Nothing AndAlso oCheckable.Checked Then
						nCount += 1
					End If
				Catch ex As IndexOutOfRangeException
				Catch ex As Exception
					LogException("ucDataGridView:GetCheckedRowCount", ex)
				End Try
			Next
		End SyncLock

		Return nCount
	End Function

	Public Sub CheckAll(bChecked As Boolean)
		' Rows implementing ICheckableNotifyRow are set through SetCheckedWithoutEvent so no
		' per-row notification fires. After the loop, one counter update, one repaint and one
		' ItemCheckedChanged with Nothing cover the whole change.
		Using mdHourglass.SetHourglass(Nothing)
			Dim oRow As DataGridViewRow
			Dim oCheckable As mdColumnStyle.ICheckableRow
			For Each oRow In Rows
				oCheckable = RowToCheckable(oRow.DataBoundItem)
				If oCheckable IsNot Nothing AndAlso TypeOf oCheckable Is mdColumnStyle.ICheckableNotifyRow Then
					CType(oCheckable, mdColumnStyle.ICheckableNotifyRow).SetCheckedWithoutEvent(bChecked)
				ElseIf oCheckable IsNot Nothing Then
					oCheckable.Checked = bChecked
				End If
			Next
			UpdateRowsCounter()
			Refresh()
			RaiseEvent ItemCheckedChanged(Me, Nothing)
		End Using
	End Sub

#End Region

#Region " Grid Bindung "

#Region " Columns aufbauen "




	''' Spalte hinzufügen
	Public Function AddColumn(
	  ByVal strCaption As String,
	  ByVal strProperty As String,
	  ByVal lType As Object,
	Optional ByVal strFormat As String = "",
	Optional ByVal strAdditionalParameters As String = "") As DataGridViewColumn

		' ColumnName, Position and FieldID stay at the attribute's defaults.
		Return AddColumn(New mdColumnStyle.ColumnStyleAttribute() With {
		   .FriendlyName = strCaption,
		   .PropertyName = strProperty,
		   .DataType = lType,
		   .Format = strFormat,
		   .AdditionalParameters = strAdditionalParameters
		 })
	End Function

	''' Spalte hinzufügen
	Public Function AddColumn(
	  ByVal strCaption As String,
	  ByVal strColumnName As String,
	  ByVal strProperty As String,
	  ByVal lType As Object,
	  ByVal strFormat As String,
	Optional ByVal strAdditionalParameters As String = "",
	Optional ByVal nPos As Integer = 9999,
	Optional ByVal strFieldID As String = "") As DataGridViewColumn

		' The default nPos of 9999 appends the column, because the worker clamps Position to
		' Columns.Count.
		Return AddColumn(New mdColumnStyle.ColumnStyleAttribute() With {
		  .FriendlyName = strCaption,
		  .ColumnName = strColumnName,
		  .PropertyName = strProperty,
		  .DataType = lType,
		  .Format = strFormat,
		  .AdditionalParameters = strAdditionalParameters,
		  .Position = nPos,
		  .FieldID = strFieldID
		 })

	End Function

	''' Spalte hinzufügen in spezifischem Column-Format
	Public Function AddColumn(Of T As DataGridViewColumn)(
	  ByVal strCaption As String,
	  ByVal strColumnName As String,
	  ByVal strProperty As String,
	  ByVal lType As Object,
	  ByVal strFormat As String,
	Optional ByVal strAdditionalParameters As String = "",
	Optional ByVal nPos As Integer = 9999,
	Optional ByVal strFieldID As String = "") As T

		' CType throws InvalidCastException if the class chosen from lType is not a T, and passes
		' Nothing through for array types.
		Return CType(AddColumn(New mdColumnStyle.ColumnStyleAttribute() With {
		  .FriendlyName = strCaption,
		  .ColumnName = strColumnName,
		  .PropertyName = strProperty,
		  .DataType = lType,
		  .Format = strFormat,
		  .AdditionalParameters = strAdditionalParameters,
		  .Position = nPos,
		  .FieldID = strFieldID
		 }), T)

	End Function

	''' <summary>
	''' Checks run in sequence, and a later match replaces an earlier column. For example, a String
	''' with "hyperlink,..." first gets a clTextColumn and then a clHyperlinkColumn, and the Action
	''' flag overrides every type. Array types return Nothing without adding a column, and unmatched
	''' types throw.
	''' </summary>
	Public Function AddColumn(oColumn As mdColumnStyle.ColumnStyleAttribute) As DataGridViewColumn

		With oColumn
			Dim lNewColumn As DataGridViewColumn
			lNewColumn = Nothing

			' Integer? becomes Integer so the type checks below match. The unwrapped type is
			' written back into the attribute, which also ends up in Tag.
			If TypeOf .DataType Is Type AndAlso Nullable.GetUnderlyingType(CType(.DataType, Type)) IsNot Nothing Then
				.DataType = Nullable.GetUnderlyingType(CType(.DataType, Type))
			End If

			' False only for EditProgrammatically. It disables the lookup and search editors,
			' selects display formatters instead, and makes the column read-only.
			Dim bEditMode As Boolean = EditMode <> DataGridViewEditMode.EditProgrammatically

			Dim sParse As String = mdTypes.MakeText(.AdditionalParameters)
			' Prefixes are matched case-insensitively on this lowered copy. "lookup" and "list"
			' need no comma, while "search," and "hyperlink," do.
			Dim sParseLower As String = sParse.ToLower()
			Dim IsLookup As Boolean = bEditMode AndAlso mdTools.IsNotEmpty(sParseLower) AndAlso
			  (sParseLower.StartsWith("lookup") OrElse
			   sParseLower.StartsWith("list"))
			Dim IsSearch As Boolean = bEditMode AndAlso mdTools.IsNotEmpty(sParseLower) AndAlso sParseLower.StartsWith("search,")
			' Hyperlink detection does not depend on edit mode.
			Dim IsHyperLink As Boolean = .Hyperlink OrElse (mdTools.IsNotEmpty(sParseLower) AndAlso sParseLower.StartsWith("hyperlink,"))

			'Im Fall von Image brauchen wir sowieso eine andere Spaltenklasse, gleich egal ob IsLookup
			If .DataType Is GetType(Image) Then
				lNewColumn = New clImageColumn()
				lNewColumn.Width = mdTools.GetAutoScaledX(25)
			End If

			If .DataType Is GetType(Boolean) Then
				lNewColumn = New clCheckBoxColumn()
				lNewColumn.Width = mdTools.GetAutoScaledX(25)
				lNewColumn.SortMode = DataGridViewColumnSortMode.Automatic
			End If

			If .DataType Is GetType(String) Then

				If IsSearch Then

					' FilterTag is the raw parameter string with "search," replaced by "list,", so
					' "search,Country" becomes "list,Country".
					lNewColumn = New clSearchBoxColumn() With {.FilterTag = oColumn.AdditionalParameters.Replace("search,", "list,")}

				ElseIf IsLookup Then
					'Lookup    

					lNewColumn = New clComboBoxColumn(CType(.DataType, Type))

					If .DropDownWidth > 0 Then
						CType(lNewColumn, clComboBoxColumn).DropDownWidth = .DropDownWidth
					End If

					' Only the raw "lookup," prefix loads a list. A "list..." prefix gets a combo
					' without a DataSource here.
					If .AdditionalParameters.StartsWith("lookup,") Then
						CType(lNewColumn, clComboBoxColumn).UnselectEnabled = True
						' The list name is the text before the first "|" and after the first
						' comma, so "lookup,Countries|x" gives "Countries". The split count of 2
						' keeps any later commas in the name.
						Dim sListname As String = .AdditionalParameters.Split("|")(0).Split(",".ToCharArray, 2)(1)
						CType(lNewColumn, clComboBoxColumn).DataSource = LookupList.GetList(sListname)
						' A missing or empty list is loaded once from the database and read again.
						' If it is still empty, an error is shown, but the column is still created
						' with the empty list.
						If CType(lNewColumn, clComboBoxColumn).DataSource Is Nothing OrElse CType(CType(lNewColumn, clComboBoxColumn).DataSource, List(Of clLookupList.clLookupEntry)).Count = 0 Then
							'Lookupliste existiert nicht oder beinhaltet keine Einträge

							'Lookup überprüfen und falls vorhanden über auf LookupList gemappten CurrentXDoc nachladen, ansonsten DB abfragen
							Using oDB As clDataBlock = CType(clDataBlockPool.Acquire("ucDataGrid:LoadMissingList"), clDataBlock)
								' Using disposes the acquired data block after the load.
								LookupList.LoadDefaultList(oDB, sListname)
							End Using

							'Lookupliste neu laden
							Dim sList As List(Of clLookupList.clLookupEntry) = LookupList.GetList(sListname)
							CType(lNewColumn, clComboBoxColumn).DataSource = sList

							If sList Is Nothing OrElse sList.Count = 0 Then
								mdTools.ShowError(mdGlobals._TF(
										"Die Lookupliste ""{0}"" existiert nicht in der Datenbank. Deshalb ist " &
										"die Auswahlliste in der Combobox in der Spalte ""{1}"" leer.", sListname, .FriendlyName))
							End If
						End If
					End If
				Else
					lNewColumn = New clTextColumn()

					If sParseLower.StartsWith("displayvalue,") Then
						' The whole parameter string becomes the Format handed to the custom
						' format provider.
						lNewColumn.DefaultCellStyle.Format = sParse
						lNewColumn.DefaultCellStyle.FormatProvider = New clFetchReferencedValueDataGridCellFormatter()

					ElseIf Not bEditMode AndAlso (sParseLower.StartsWith("lookup") OrElse sParseLower.StartsWith("enum")) Then
						' In a non-editable grid, lookup and enum strings are shown as text
						' through a formatter instead of a combo box.
						lNewColumn.DefaultCellStyle.FormatProvider = New clGetLookupTextFromLookupValueDataGridCellFormatter()
						lNewColumn.DefaultCellStyle.Format = sParse
					End If
				End If

				' Every String column gets a 100-unit scaled width, whichever class was chosen
				' above.
				lNewColumn.Width = mdTools.GetAutoScaledX(100)

			ElseIf (.DataType Is GetType(Integer) OrElse .DataType Is GetType(Long) OrElse .DataType Is GetType(Short) OrElse .DataType Is GetType(UInteger)) Then


				' Read-only display formatters are checked first. In edit mode, search and lookup
				' editors follow, and otherwise a plain number column uses .Format. Numeric lookup
				' combos get no DataSource here. Other integral types such as Byte are not covered
				' by this branch.
				If Not bEditMode AndAlso sParseLower.StartsWith("displayvalue,") Then
					lNewColumn = New clNumberColumn()
					lNewColumn.DefaultCellStyle.Format = sParse
					lNewColumn.DefaultCellStyle.FormatProvider = New clFetchReferencedValueDataGridCellFormatter()
					lNewColumn.Width = mdTools.GetAutoScaledX(100)

				ElseIf Not bEditMode AndAlso (sParseLower.StartsWith("lookup") OrElse sParseLower.StartsWith("enum")) Then
					lNewColumn = New clNumberColumn()
					lNewColumn.DefaultCellStyle.FormatProvider = New clGetLookupTextFromLookupValueDataGridCellFormatter()
					lNewColumn.DefaultCellStyle.Format = sParse
					lNewColumn.Width = mdTools.GetAutoScaledX(100)

				Else

					If IsSearch Then

						lNewColumn = New clSearchBoxColumn() With {.FilterTag = oColumn.AdditionalParameters.Replace("search,", "list,")}

					ElseIf IsLookup Then
						'Lookup   

						lNewColumn = New clComboBoxColumn(CType(.DataType, Type))

						If .DropDownWidth > 0 Then
							CType(lNewColumn, clComboBoxColumn).DropDownWidth = .DropDownWidth
						End If

					Else
						lNewColumn = New clNumberColumn()
					End If

					lNewColumn.Width = mdTools.GetAutoScaledX(100)
					lNewColumn.DefaultCellStyle.Format = .Format

				End If


			End If

			If IsHyperLink Then
				' After "hyperlink," is removed, the first value is the link type number and the
				' second is the table ID in upper case. For example, "hyperlink,2,cust" gives
				' LinkType 2 and TableID "CUST". The whole string is lowered first.
				Dim sHLParams As String() = If(.AdditionalParameters, "").ToLower().Replace("hyperlink,", "").Split(",".ToCharArray, StringSplitOptions.RemoveEmptyEntries)
				lNewColumn = New clHyperlinkColumn()
				If sHLParams.Length > 0 Then
					CType(lNewColumn, clHyperlinkColumn).LinkType = CType(mdTypes.MakeInt(sHLParams(0)), mdTools.enLinkType)
				End If
				If sHLParams.Length > 1 Then
					CType(lNewColumn, clHyperlinkColumn).TableID = sHLParams(1).ToUpper()
				Else

					' When no table ID was given, the field is looked up by PropertyName and then
					' by FieldID, and Coalesce takes the first one found.
					If mdGlobals.FieldMap.FieldLookup(.PropertyName) IsNot Nothing OrElse mdGlobals.FieldMap.FieldLookup(.FieldID) IsNot Nothing Then

						'Join Abhängigkeit suchen
						Dim oField As mdFieldmap.FieldMap.Entry = mdTools.Coalesce(mdGlobals.FieldMap.FieldLookup(.PropertyName), mdGlobals.FieldMap.FieldLookup(.FieldID))
						Dim oJoin As mdFieldmap.JoinMapEntry = oField.GetJoin()

						' A joined, non-special field links to the joined table, with
						' OwnerDataPropertyName set to the owner field's real name. Otherwise the
						' link uses the field's own table.
						If oJoin IsNot Nothing AndAlso mdTools.IsNotEmpty(oJoin.Table2) AndAlso Not oField.IsSpecialField Then
							CType(lNewColumn, clHyperlinkColumn).TableID = oJoin.Table2
							CType(lNewColumn, clHyperlinkColumn).OwnerDataPropertyName = mdGlobals.FieldMap(oJoin.Owner1).RealFieldName
						Else
							CType(lNewColumn, clHyperlinkColumn).TableID = oField.TableID
						End If

					End If

				End If

				lNewColumn.Width = mdTools.GetAutoScaledX(100)
				lNewColumn.DefaultCellStyle.Format = (.Format)

			End If

			' These checks run after the hyperlink step, so a Double with "hyperlink," ends up as
			' a number column.
			If .DataType Is GetType(Double) OrElse .DataType Is GetType(Single) Then
				lNewColumn = New clNumberColumn()
				lNewColumn.Width = mdTools.GetAutoScaledX(100)
				lNewColumn.DefaultCellStyle.Format = (.Format)
			End If

			If .DataType Is GetType(Decimal) Then
				lNewColumn = New clNumberColumn()
				lNewColumn.Width = mdTools.GetAutoScaledX(100)
				lNewColumn.DefaultCellStyle.Format = (.Format)
			End If

			' Nullable dates arrive here as Date because of the unwrapping above.
			If .DataType Is GetType(Date) OrElse .DataType Is GetType(Date?) Then
				lNewColumn = New clDateColumn()
				lNewColumn.Width = mdTools.GetAutoScaledX(100)
			End If

			If .DataType Is GetType(mdBankToolGlobal.clTristateString) Then
				lNewColumn = New clTristateColumn()
				lNewColumn.Width = mdTools.GetAutoScaledX(100)
			End If

			If .DataType Is GetType(clPlanCell) Then
				lNewColumn = New clNumericTrendColumn()
				lNewColumn.Width = mdTools.GetAutoScaledX(100)
				lNewColumn.DefaultCellStyle.Format = (.Format)
			End If

			If .DataType Is GetType(clSplitColumn.clSplitCell) Then
				lNewColumn = New clSplitColumn()
				' Split columns default to a narrow 8-unit width.
				lNewColumn.Width = mdTools.GetAutoScaledX(8)
			End If

			' Enum types are recognised by their base type being System.Enum.
			If TypeOf (.DataType) Is Type AndAlso CType(.DataType, Type).BaseType Is GetType(System.Enum) Then
				lNewColumn = New clEnumColumn()
				lNewColumn.Width = mdTools.GetAutoScaledX(100)
			End If

			''Action Column
			''.DataType ist vom Typ Action(Of datagridviewrow)
			If TypeOf .DataType Is Action(Of DataGridViewRow) Then
				' For button columns, Format holds the icon name, and the clicked-state icon
				' supplies the greyed image.
				lNewColumn = New clButtonColumn(CType(.DataType, Action(Of DataGridViewRow))) With {.Width = mdTools.GetAutoScaledX(40),
																								   .Image = IconStore.GetImage(oColumn.Format, 16, clIconStore.enIconState.NormalIcon),
																								   .ImageGreyed = mdGlobals.IconStore.GetImage(oColumn.Format, 16, clIconStore.enIconState.Clicked),
																								   .FireOnDoubleClick = oColumn.FireOnDoubleClick}

			''.DataType ist vom Typ Delegate --> Action()

			ElseIf TypeOf (.DataType) Is [Delegate] Then
				' Any other delegate is wrapped in a row action that ignores the row and invokes
				' it as a parameterless Action.
				lNewColumn = New clButtonColumn(New Action(Of DataGridViewRow)(Sub(oRow As DataGridViewRow) CType(oColumn.DataType, Action).Invoke())) With {.Width = mdTools.GetAutoScaledX(40),
										   .Image = IconStore.GetImage(oColumn.Format, 16, clIconStore.enIconState.NormalIcon),
										   .ImageGreyed = mdGlobals.IconStore.GetImage(oColumn.Format, 16, clIconStore.enIconState.Clicked),
										   .FireOnDoubleClick = oColumn.FireOnDoubleClick}
			End If

			If TypeOf .DataType Is Type AndAlso (CType(.DataType, Type).BaseType Is GetType(Array)) Then
				' Array-typed properties get no column, and the caller receives Nothing.
				Return Nothing
			End If

			If (.DataType Is GetType(Guid)) Then
				lNewColumn = New clTextColumn()
				lNewColumn.Width = mdTools.GetAutoScaledX(100)

			End If
			' The Action flag replaces whatever column was chosen by type. SwapImage names a
			' second icon.
			If .Action Then

				lNewColumn = New clButtonColumn(Nothing)
				lNewColumn.Width = mdTools.GetAutoScaledX(40)


				CType(lNewColumn, clButtonColumn).Image = mdGlobals.IconStore.GetImage(.Format, 16, clIconStore.enIconState.NormalIcon)
				CType(lNewColumn, clButtonColumn).ImageGreyed = mdGlobals.IconStore.GetImage(.Format, , clIconStore.enIconState.Clicked)
				CType(lNewColumn, clButtonColumn).SwapImage = mdGlobals.IconStore.GetImage(.SwapImage, 16, clIconStore.enIconState.NormalIcon)
				CType(lNewColumn, clButtonColumn).FireOnDoubleClick = .FireOnDoubleClick

			End If

			If lNewColumn Is Nothing Then
				' Reached only when no check above produced a column.
				Throw New mimevel.common.Exceptions.MimevelException($"ucDataGridView.AddColumn: Der Datentyp {If(.DataType Is GetType(Type), CType(.DataType, Type).Name, .DataType.ToString())} von Spalte {.PropertyName} ist unbekannt.")
			End If

			' A positive Width sets the scaled width, and the minimum becomes the smaller of the
			' raw Width and the scaled 20. Width 0 hides the column, and a negative Width keeps
			' the class default.
			lNewColumn.MinimumWidth = mdTools.GetAutoScaledX(20)

			If .Width > 0 Then
				lNewColumn.MinimumWidth = mdTools.Min(.Width, lNewColumn.MinimumWidth)
				lNewColumn.Width = mdTools.GetAutoScaledX(.Width)
			ElseIf .Width = 0 Then
				lNewColumn.Visible = False
			End If

			' The header falls back to PropertyName and is passed through _T. The column name
			' falls back to FriendlyName.
			lNewColumn.HeaderText = mdTools.Coalesce(.FriendlyName, .PropertyName)
			lNewColumn.HeaderText = mdGlobals._T(lNewColumn.HeaderText)
			lNewColumn.Name = mdTools.Coalesce(.ColumnName, .FriendlyName)
			' With a configuration and a master-detail list, the column binds to "FID" plus
			' FieldID, so FieldID "12" binds to "FID12". DataSource must be set in that case.
			If ColumnConfiguration IsNot Nothing AndAlso DataSource.GetType Is GetType(ucMultiRowControl.clMasterDetailRowList) Then
				lNewColumn.DataPropertyName = "FID" & .FieldID
			Else
				lNewColumn.DataPropertyName = .PropertyName
			End If
			' The column is read-only if the attribute cannot write or the grid is not editable.
			lNewColumn.ReadOnly = Not .CanWrite OrElse Not bEditMode
			' Tag keeps the attribute, with the unwrapped DataType, for later use.
			lNewColumn.Tag = oColumn
			' The header uses the same format string as the cells.
			lNewColumn.HeaderCell.Style.Format = lNewColumn.DefaultCellStyle.Format
			lNewColumn.Frozen = oColumn.Frozen

			' Header wrapping is switched off only for non-system themes when bHeaderWordWrap is
			' false.
			If Not clTheme.IsSystemTheme Then
				If Not bHeaderWordWrap Then
					lNewColumn.HeaderCell.Style.WrapMode = DataGridViewTriState.False
				End If
			End If

			Dim lnPos As Integer

			' Position is clamped to 0..Columns.Count, so 9999 appends and negative values insert
			' first.
			lnPos = oColumn.Position
			If lnPos > Columns.Count Then lnPos = Columns.Count
			If lnPos < 0 Then lnPos = 0

			' Visibility is read before insertion and re-applied to Columns(0) when the column is
			' inserted at the front.
			Dim bColumnIsVisible As Boolean = lNewColumn.Visible
			Me.Columns.Insert(lnPos, lNewColumn)

			If lnPos = 0 AndAlso Not bColumnIsVisible Then
				Me.Columns(0).Visible = False
			End If

			' This formatter replaces any FormatProvider set earlier, such as a lookup formatter.
			If mdLocalizer.IsCustomizedTranslateableColumn(.FriendlyName, Me.Name) Then
				lNewColumn.DefaultCellStyle.FormatProvider = New clGetTranslatedTextFormatter()
			End If

			Return lNewColumn
		End With

	End Function

#End Region

#Region " Column Configuration "

	Sub AddColumnConfiguration(oDataBlock As clDataBlock, strConfigCustomForm As String, strConfigName As String)
		Try
			' Errors are logged, not thrown, and ColumnConfiguration keeps its previous value on
			' failure.
			AddColumnConfiguration(New clFormConfig(oDataBlock, strConfigCustomForm), strConfigName)
		Catch ex As Exception
			LogException("ucDataGridView:AddColumnConfiguration", ex)
		End Try
	End Sub

	Sub AddColumnConfiguration(oFormConfig As clFormConfig, strConfigName As String)
		Try
			Me.ColumnConfiguration = oFormConfig.GetConfig(strConfigName)
		Catch ex As Exception
			LogException("ucDataGridView:AddColumnConfiguration", ex)
		End Try
	End Sub

	Sub AddColumnsToGridColumnConfiguration(oFormConfig As clFormConfig, strConfigName As String)
		Try
			' Appends the named configuration's elements to the current ColumnConfiguration. If
			' that is Nothing, the exception is logged, and on a mid-loop failure the elements
			' already added stay.
			For Each x In oFormConfig.GetConfig(strConfigName).Elements
				ColumnConfiguration.Add(x)
			Next
		Catch ex As Exception
			LogException("ucDataGridView:AddColumnsToGridColumnConfiguration", ex)
		End Try
	End Sub

#End Region


#End Region

#Region " Helper Functions "

	''' <summary>
	''' Sizes columns to their contents and then shares the spare width equally. For example, a
	''' width of 800, row headers of 40 and three 100-wide columns give a total of 40 + 3 × 110 =
	''' 370, so each column gains (800 − 370) \ 3 = 143.
	''' </summary>
	Public Sub AutoFitColumns()
		Dim nTotalWidth, nExtraWidth As Integer
		Dim oColumn As DataGridViewColumn
		Try
			BeginUpdate()
			AutoResizeColumns(DataGridViewAutoSizeColumnsMode.AllCellsExceptHeader)
			' Returning inside Try still runs Finally, so EndUpdate always matches the BeginUpdate
			' above.
			If Columns.Count = 0 Then Return

			nTotalWidth = 0
			If RowHeadersVisible Then
				nTotalWidth += RowHeadersWidth
			End If

			For Each oColumn In Columns
				nTotalWidth += oColumn.Width + 10
			Next

			nExtraWidth = (Width - nTotalWidth) \ Columns.Count
			' If the columns already fill or exceed the grid, widths stay as auto-sized.
			If nExtraWidth <= 0 Then Return

			For Each oCol As DataGridViewColumn In Columns
				oCol.Width += nExtraWidth
			Next
		Catch ex As Exception
			SilentlyIgnoreException(ex)
		Finally
			EndUpdate(True)
			ResetDropDownOnAllColumnHeaders()
		End Try
	End Sub

	''' <summary>
	''' additionalVisibleRows keeps a margin of rows, and −1 means a quarter of the displayed rows.
	''' For example, with first row 10, 20 visible rows and margin 0, index 35 scrolls so row 16 is
	''' first, and index 5 scrolls so row 4 is first. Calls before the handle exists are ignored,
	''' and errors are swallowed.
	''' </summary>
	Public Sub EnsureVisible(idx As Integer, Optional additionalVisibleRows As Integer = 0)
		Try
			If Not IsHandleCreated Then Return

			If additionalVisibleRows = -1 Then
				additionalVisibleRows = DisplayedRowCount(True) \ 4
			End If

			Dim nFirstRow As Integer = FirstDisplayedScrollingRowIndex
			Dim nVisibleRows As Integer = DisplayedRowCount(False) - additionalVisibleRows
			Dim nIndex As Integer = idx

			If nIndex >= nFirstRow + nVisibleRows Then
				FirstDisplayedScrollingRowIndex = nIndex - nVisibleRows + 1
			ElseIf nIndex < nFirstRow + additionalVisibleRows Then
				FirstDisplayedScrollingRowIndex = Math.Max(0, nIndex - 1)
			End If
		Catch ex As Exception
			SilentlyIgnoreException(ex)
		End Try
	End Sub

	Public Sub EnsureVisible(oRow As DataGridViewRow)
		' Scrolls only when the row is not already displayed.
		If Not oRow.Displayed Then
			EnsureVisible(oRow.Index, 0)
		End If
	End Sub


	' The internal update lock is .NET's own: Mono's DataGridView has none.
	'Alle Aktualisierungen die in OnPaint stattfinden können diese behindern wenn Datenbindung im Gange ist, daher diese wenn notwendig unterbinden.
	'http://stackoverflow.com/questions/15163429/datagridview-insertrows-exception-operation-is-not-valid-due-to-the-current-st
	Friend Sub BeginUpdate()
		' The nesting counter is updated on every runtime, even where the reflection call is
		' skipped.
		mNumColumnsUpdatingLocks += 1
		If Type.GetType("Mono.Runtime") Is Nothing Then GetType(DataGridView).InvokeMember("BeginUpdateInternal", BindingFlags.Instance Or BindingFlags.NonPublic Or
										   BindingFlags.InvokeMethod, Nothing, Me, Nothing)
	End Sub

	Friend Sub EndUpdate(Optional bWithoutSelect As Boolean = False)
		' Pending work runs only when the outermost call ends. bWithoutSelect skips queued
		' selection-changed events, as AutoFitColumns does.
		mNumColumnsUpdatingLocks -= 1
		If Type.GetType("Mono.Runtime") Is Nothing Then GetType(DataGridView).InvokeMember("EndUpdateInternal", BindingFlags.Instance Or BindingFlags.NonPublic Or
										   BindingFlags.InvokeMethod, Nothing, Me, Nothing)
		If Not IsUpdating Then
			ResetDropDownOnAllColumnHeaders()
			If Not bWithoutSelect Then ProcessPendingSelectionChangedEvents()
			StyleAllRows()
		End If
		' Invalidates on every call, nested ones included.
		Invalidate(True)
	End Sub

	Protected Overrides Sub OnPaint(e As PaintEventArgs)
		' Painting is skipped entirely while data binding is pending. Base painting runs under the
		' lock shared with GetCheckedRowCount, and paint errors are logged rather than thrown.
		If Not mbDataBindingPending Then
			Try
				SyncLock Me
					MyBase.OnPaint(e)
				End SyncLock
			Catch ex As Exception
				LogException("ucDataGridView.OnPaint", ex)
			End Try
		End If
	End Sub

	Private ReadOnly Property LargeBoldFont As Font
		Get
			' Built once on first use, so later resizes do not change it. Grids narrower than 300
			' or shorter than 200 use the factor 1.2 instead of 1.5. For example, a DefaultFont
			' height of 13 gives a size of 19.5 at 1.5.
			If mLargeBoldFont Is Nothing Then
				Dim sizeFactor As Single = 1.5
				If Me.Width < 300 OrElse Me.Height < 200 Then
					sizeFactor = 1.2
				End If
				mLargeBoldFont = New Font(DefaultFont.Name, DefaultFont.Height * sizeFactor, FontStyle.Bold)
			End If
			Return mLargeBoldFont
		End Get
	End Property

#End Region


End Class
