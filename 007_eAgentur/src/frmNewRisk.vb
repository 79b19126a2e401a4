' Collects the input for a new risk row: a base risk, an additional name and a responsible user.
' ShowInputBox fills the controls from the current R7 row, preselects the logged-on user and loads
' the base-risk list through FillComboboxes. The dialog is shown only if that list is not empty;
' otherwise Abort is returned. AddRisk reads the choice in cboBaseRisk, copies several fields from
' that base risk row into a new row and saves it. The name validator uses the same base-risk
' selection to warn about duplicates.
Imports eAgentur.clNatPersonTools

Public Class frmNewRisk
	Inherits frmManagedForm

	Public Sub New(oDatablock As clDataBlock, oDefaultValues As clRowData)
		MyBase.New(oDatablock, False)
		InitializeComponent()
		Me.Initialized = True
	End Sub

	Protected Overrides Sub OnLoad(e As EventArgs)
		MyBase.OnLoad(e)
		PictureBox1.Image = IconStore.GetImage("risiko", 48, clIconStore.enIconState.NormalIcon)
		TranslateControl(Me)
		Me.SetTitle(_T("neues Risiko erstellen", Nothing))
	End Sub

	Private Sub Panel1_Paint(sender As Object, e As PaintEventArgs) Handles Panel1.Paint
		Dim g As Graphics = e.Graphics
		Dim bp As New Pen(Color.LightGray)
		' Draws a light gray separator along the bottom edge; Height - 1 keeps the line inside the
		' panel's drawable area.
		g.DrawLine(bp, 0, Panel1.Height - 1, Panel1.Width, Panel1.Height - 1)
	End Sub


	Private Function FillComboboxes(colSelectedIds As List(Of clRowIdentifier)) As Boolean

		Dim strRiskCategoryID As String = String.Empty
		Dim oBaseRiskRowID As clRowIdentifier = Nothing

		' If several selected identifiers belong to the same table, the last one wins.
		For Each r In colSelectedIds
			If r.Table.Equals(xtbl.RK.Table) AndAlso Not IsEmpty(r.Key) Then
				strRiskCategoryID = r.Key
			End If

			If r.Table.Equals(xtbl.RI.Table) AndAlso Not IsEmpty(r.Key) Then
				oBaseRiskRowID = r
			End If
		Next

		' Splits comma-separated RB_Type and MO_Type values into rows with an XML trick, so "A, B"
		' becomes <M>A</M><M> B</M> and then the trimmed values "A" and "B". A base risk is kept
		' when its owner equals the mandator's MO_Vertrieb and one of its types is among the
		' mandator's types. The category filter is added only when a category was selected. Quotes
		' are doubled before insertion, and DISTINCT removes rows repeated by several matching
		' types.
		Dim strSQLBase As String = String.Format(
"SELECT DISTINCT AIFM_RB_RisikoBasis.RB_Owner, AIFM_RB_RisikoBasis.RB_ID, AIFM_RB_RisikoBasis.RB_Name
FROM AIFM_RB_RisikoBasis
LEFT JOIN (SELECT RisikoBasisID, LTrim(RTrim(Split.a.value('.', 'VARCHAR(100)'))) 'Value' 
	FROM  
	(     
	     SELECT RisikoBasisID = RB_ID, Cast ('<M>' + REPLACE(RB_Type, ',', '</M><M>') + '</M>' AS XML) AS Data
	     FROM AIFM_RB_RisikoBasis
	) AS A 
	CROSS APPLY Data.nodes ('/M') AS Split(a)) rbtypes ON RisikoBasisID = RB_ID
INNER JOIN Agentur_MO_Mandator ON RB_Owner = MO_Vertrieb AND rbtypes.value IN (SELECT DISTINCT LTrim(RTrim(Split.a.value('.', 'VARCHAR(100)'))) 'Value' 
	FROM  
	(     
	     SELECT Cast('<M>' + REPLACE(MO_Type, ',', '</M><M>') + '</M>' AS XML) AS Data
	) AS A 
	CROSS APPLY Data.nodes ('/M') AS Split(a))
WHERE MO_Type = '{0}' {1}", Replace(DataBlock("H0817").ValueString, "'", "''"), IIf(Not IsEmpty(strRiskCategoryID), "AND RB_KategorieID = '" & Replace(strRiskCategoryID, "'", "''") & "'", ""))

		Dim arrData As Object(,) = DataBlock.DataEngine.GetListFromQuery(strSQLBase, False, , Nothing, True, -1)
		' An empty result stops the dialog before it opens; ShowInputBox then returns Abort.
		If arrData Is Nothing OrElse arrData.Length = 0 Then
			ShowError(_T("Für die Mandanten-Risikokategorie-Kombination sind keine Basisrisiken vorhanden", Nothing))
			Return False
		End If

		cboBaseRisk.LoadWithArray(arrData, False, Nothing)

		If oBaseRiskRowID IsNot Nothing Then
			' Preselects the base risk referenced by the selected RI row's R76R0 field.
			cboBaseRisk.SetSelectedKey(DataBlock.QueryRow(oBaseRiskRowID, False).FieldData("R76R0", Nothing).ValueString, False)
		End If

		Return True
	End Function

	Public Function ShowInputBox(DataExplorer As frmDataExplorerForm) As DialogResult

		DataBlock.FillControls(Me.Controls, clDataBlock.enFillMode.enFillAll, DataBlock.GetRow("R7", False))
		Me.cbResponsible.SelectedKey = User.LogonUserID

		If FillComboboxes(DataExplorer.GetSelectedRIDs()) Then
			Return ShowDialogWithPos()
		Else
			Return DialogResult.Abort
		End If

	End Function

	''' <summary>
	''' Adds a clRowData object to the table R7
	''' </summary>
	''' <returns>Returns a clRowIdentifier pointing to the newly created row on success, Nothing on error</returns>
	''' <remarks>The new row gets initialized with the defaults of the table R7.</remarks>
	Public Function AddRisk() As clRowIdentifier
		Dim NewRow As clRowData = clRowData.GetRowForAddNew(DataBlock, xtbl.RI.Table, Nothing)

		Try
			' With no selection, SelectedRow is Nothing and this line throws; the Catch below
			' shows the error and returns Nothing.
			Dim oBRiskRow As clRowData = DataBlock.QueryRow(New clRowIdentifier(cboBaseRisk.SelectedRow.Key, cboBaseRisk.SelectedRow.Owner, "R0"), False)

			NewRow.SetFieldData("R76H0", DataBlock("H0000").ValueString, False)
			NewRow.SetFieldData("R7999", Settings.UID, False)
			NewRow.SetFieldData("R76R0", oBRiskRow.Key, False)
			NewRow.SetFieldData("R7810", txtAdditionalName.Text, False)
			NewRow.SetFieldData("R7698", cbResponsible.SelectedKey, False)
			NewRow.SetFieldData("R76R2", oBRiskRow.FieldData("R06R2", Nothing).ValueString, False)
			NewRow.SetFieldData("R7803", oBRiskRow.FieldData("R0803", Nothing).ValueIntegerNullable, False)
			NewRow.SetFieldData("R7811", oBRiskRow.FieldData("R0811", Nothing).ValueString, False)
			NewRow.SetFieldData("R7807", oBRiskRow.FieldData("R0805", Nothing).ValueBoolean, False)
			NewRow.SetFieldData("R7808", oBRiskRow.FieldData("R0806", Nothing).ValueBoolean, False)
			NewRow.SetFieldData("R7804", oBRiskRow.FieldData("R0804", Nothing).ValueBoolean, False)

			' The row is saved before its identifier is returned, so callers get an identifier
			' only for a saved row.
			NewRow.Save(DataBlock, Nothing, Nothing)

			Return NewRow.Identifier
		Catch ex As Exception
			ShowError(ex, Nothing, True)
			Return Nothing
		End Try

	End Function

	''' <summary>
	''' True when no R7 row matches the name, the base risk and the current H0000 value together; an
	''' empty name is still queried.
	''' </summary>
	Private Function CheckUniqueName(strName As String, strBasisRisikoID As String) As Boolean

		Dim oQuery As New clSQLQueryNew(enSqlFlags.None)
		oQuery.From.Table = DataBlock.TableMap("R7")

		oQuery.Where.AddSimplePart("R7810", strName)
		oQuery.Where.AddSimplePart("R76R0", strBasisRisikoID)
		oQuery.Where.AddSimplePart("R76H0", DataBlock("H0000").ValueString)

		Dim oRow As clRowData = oQuery.GetFirstRowData(DataBlock)
		Return oRow Is Nothing
	End Function

	Private Sub txtAdditionalName_ValidateControlData(sender As Object, ByRef result As clControlValidatorResult) Handles txtAdditionalName.ValidateControlData
		' Uniqueness depends on the base risk, so the check is skipped until one is chosen.
		If cboBaseRisk.SelectedRow Is Nothing Then
			result.Result = clControlValidatorResult.enValidationResult.enNotChecked
			result.Message = String.Empty
			Return
		End If

		If Not CheckUniqueName(txtAdditionalName.Text, cboBaseRisk.SelectedRow.Key) Then
			' A duplicate pair is reported as a warning, not an error.
			result.Result = clControlValidatorResult.enValidationResult.enWarn
			result.Message = _T("Ein gleiches Basisrisiko-Bezeichnungs-Paar existiert bereits.", Nothing)
			Return
		End If

		result.Result = clControlValidatorResult.enValidationResult.enOK
		result.Message = String.Empty

	End Sub

	Private Sub cmdOK_Click(sender As Object, e As EventArgs) Handles cmdOK.Click
		Me.Close()
	End Sub

End Class
