''' <summary>
''' A dialog that creates a new plan row, either empty or as a copy of an existing plan together
''' with its parts and link rows. ShowInputBox fills the controls from the current "P0" row,
''' preselects that plan in cboPlans and shows the dialog modally. AddPlan is called separately to
''' build and save the rows from the entered name, product and copy options. When copying, AddPlan
''' gathers cloned parts from two queries and records an old-to-new key map. Only after both queries
''' does it rewrite the parts' references through that map and save them, then the plan itself.
''' Errors are shown to the user and yield Nothing.
''' </summary>
Public Class frmNewPlan
    Dim mstrFilter As String

    Public Sub New(oDatablock As clDataBlock)
        MyBase.New(oDatablock, False)
        InitializeComponent()

        Me.Initialized = True

        'icon setzen
        Me.PictureBox1.Image = IconStore.GetImage("plan", 48, clIconStore.enIconState.NormalIcon)
    End Sub

    ''' <summary>
    ''' öffnet die Eingabemaske
    ''' </summary>
    ''' <returns>DialogResult des Dialogs</returns>
    Public Function ShowInputBox() As System.Windows.Forms.DialogResult

        ' Loads the current plan row into the bound controls, and the next line preselects that
        ' same plan as the default copy source.
        DataBlock.FillControls(Me.Controls, clDataBlock.enFillMode.enFillAll, Me.DataBlock.GetRow("P0", False))
        cboPlans.SelectedKey = Me.DataBlock.GetUniqueID("P0")

        Call LoadDefaults()


        Return Me.ShowDialogWithPos(CType(Nothing, System.Windows.Forms.Form))
    End Function

    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        TranslateControl(Me)

        SetTitle(_T("neue Zeitreihe erstellen", Nothing))
    End Sub

    Private Sub Panel1_Paint(sender As Object, e As PaintEventArgs) Handles Panel1.Paint
        ' Draws a one-pixel separator along the bottom edge; Height - 1 keeps the line inside the
        ' visible client area.
        e.Graphics.DrawLine(New Pen(Color.LightGray), 0, Panel1.Height - 1, Panel1.Width, Panel1.Height - 1)
    End Sub

    Public Function AddPlan() As clRowIdentifier
        ' The key is drawn from the PL table counter, so each call reserves a new number even if
        ' saving later fails.
        Dim rowNewPlan As New clRowData(New clRowIdentifier(xtbl.PL.Table.GetCounterValue(DataBlock), xtbl.PL.Table.DefaultOwner(), xtbl.PL.Table))
        rowNewPlan.Status = clRowData.enRowStatus.enPreparedForAdding

        Try
            rowNewPlan.SetFieldData("P0800", MakeText(Me.txtName.Text).Trim, False)

            Dim strNewProduct As String = cboProduct.SelectedKey
            rowNewPlan.SetFieldData("P0621", strNewProduct, False)

            ' Wenn eine Kopie angelegt soll, neue Datenzeile erstellen
            If Me.tcOptions.SelectedTab Is Me.tpCopy Then
                Dim identPlan As New clRowIdentifier(Me.cboPlans.SelectedKey, xtbl.PL.Table.DefaultOwner(), xtbl.PL.Table)
                ' The clone replaces the prepared row but keeps its reserved key. The name and
                ' product set above are therefore written again on the clone.
                rowNewPlan = Me.DataBlock.QueryRow(identPlan, False).CloneForAddNew(rowNewPlan.Key)
                rowNewPlan.SetFieldData("P0621", strNewProduct, False)
                rowNewPlan.SetFieldData("P0800", MakeText(Me.txtName.Text).Trim, False)

                'Kostenarten lesen
                Dim sql As New clSQLQueryNew(enSqlFlags.None)
                ' Reads the link rows of the source plan (PN joined with PP) by key and owner,
                ' sorted by P1810, so the copied parts keep that order.
                sql.From.Table = xtbl.PN.Table
                sql.From.AddTable(xtbl.PP.Table, JOIN_TYPE.INNER_JOIN)
                sql.Where.AddSimplePart("P26P0", identPlan.Key)
                sql.Where.AddSimplePart("P2999", identPlan.Owner)
                sql.Sort.Add("P1810", Nothing)

                Dim rowsPlanParts As New List(Of clRowData)
                Dim dicPartKeys As New Dictionary(Of String, String)

                ' Start value for numbering the copied parts when chkNewAccounts is checked.
                Dim acctType As Integer = clPlanPart.GetNextAcctType(Me.DataBlock, mdGlobals.Settings.DBProps.CounterStartPlanType.Value, "P1", Nothing, Nothing)

                ' Collects one key-and-owner condition per copied part, combined with OR, for the
                ' second query below.
                Dim filterAcctType As New clSQLQueryNew.clFilter(mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_AND)
                filterAcctType.Logic = mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_OR

                Using dt As DataTable = Me.DataBlock.GetDataEngine.GetDataTableFromQuery(sql.GetSQL, True, Nothing, -1)
                    For Each r As DataRow In dt.Rows
                        Dim rowPlanPart As New clRowData("P1", r)
                        filterAcctType.Parts.Add(New clSQLQueryNew.clFilter(New clSQLQueryNew.clCondition() {
                                        New clSQLQueryNew.clCondition(New clRowData.clFieldData("P16P1", rowPlanPart.Key), enClause_Operator.Clause_Equals),
                                        New clSQLQueryNew.clCondition(New clRowData.clFieldData("P1999", rowPlanPart.Owner), enClause_Operator.Clause_Equals)}))

                        ' Each copied part gets a fresh PP counter key and moves to the selected
                        ' product as owner.
                        Dim rowNewPart As clRowData = rowPlanPart.CloneForAddNew(xtbl.PP.Table.GetCounterValue(DataBlock))
                        rowNewPart.Owner = strNewProduct
                        ' Numbers are consecutive in query order: starting at 5 with three parts
                        ' gives 5, 6 and 7.
                        If Me.chkNewAccounts.Checked Then
                            rowNewPart.SetFieldData("P1802", acctType, False)
                            Inc(acctType, 1)
                        End If
                        rowsPlanParts.Add(rowNewPart)
                        ' The map from old part key to new part key is used by the reference
                        ' rewrite further down.
                        dicPartKeys(rowPlanPart.Key) = rowNewPart.Key

                        'Create a reference between rowNewPlan and rowNewPart
                        With New clRowData("P2", r).CloneForAddNew(xtbl.PN.Table.GetCounterValue(DataBlock))
                            .Owner = rowNewPlan.Owner
                            .SetFieldData("P26P1", rowNewPart.Key, False)
                            .SetFieldData("P27P1", rowNewPart.Owner, False)
                            .SetFieldData("P26P0", rowNewPlan.Key, False)
                            .Save(Me.DataBlock, Nothing, Nothing)
                        End With
                    Next
                End Using

                'select subplans, that have no Ist-Konto assigned in the original plan
                Dim sqlcount As New clSQLQueryNew(xtbl.PN.Table, enSqlFlags.None)
                sqlcount.Fields.Add(New clSQLQueryNew.clGroupFunctionField("P2000", clSQLQuery.GROUPFUNC.GROUPFUNC_DOMCount, ""))
                ' Correlated count of link rows whose P26P1 equals the outer part's P1000.
                sqlcount.Where.Parts.Add(New clSQLQueryNew.clConditionComplex(mdGlobals.FieldMap("P26P1").GetSQL + " = " + mdGlobals.FieldMap("P1000").GetSQL))

                Dim sql_subplan As New clSQLQueryNew(enSqlFlags.None)
                sql_subplan.From.Table = xtbl.PP.Table
                sql_subplan.Where.Parts.Add(filterAcctType)
                sql_subplan.Where.Parts.Add(New clSQLQueryNew.clConditionNotEmpty("P1837"))
                ' Selects parts matched by the collected filter that have a non-empty P1837 and no
                ' link row at all.
                sql_subplan.Where.Parts.Add(New clSQLQueryNew.clConditionComplex("(" + sqlcount.GetSQL() + ")", (0).ToString(), enClause_Operator.Clause_Equals))

                Using dt As DataTable = Me.DataBlock.GetDataEngine.GetDataTableFromQuery(sql_subplan.GetSQL, True, Nothing, -1)
                    For Each row As DataRow In dt.Rows
                        Dim rowPlanPart As New clRowData("P1", row)

                        ' These extra parts are cloned without a link row and without a new
                        ' account number.
                        Dim rowNewPart As clRowData = rowPlanPart.CloneForAddNew(xtbl.PP.Table.GetCounterValue(DataBlock))
                        rowNewPart.Owner = strNewProduct

                        rowsPlanParts.Add(rowNewPart)
                        dicPartKeys(rowPlanPart.Key) = rowNewPart.Key
                    Next
                End Using

                'Relate the copy of the source entry in Kostenstellen table with the copy of the Ist-Konto in Plan
                'Cannot be assigned before, as the assignment of the Ist-Konten is considered optional
                For Each rowPlanPart As clRowData In rowsPlanParts
                    ' P1803 is rewritten by substring replacement, so each old key appearing
                    ' anywhere in the text is swapped. For example, "A12+A13" with A12 mapped to
                    ' B40 becomes "B40+A13". P16P1 is replaced only on an exact match.
                    Dim strValue As String = rowPlanPart.FieldData("P1803", Nothing).ValueString
                    Dim strRelatedPart As String = rowPlanPart.FieldData("P16P1", Nothing).ValueString
                    For Each kvpPartKeys As KeyValuePair(Of String, String) In dicPartKeys
                        If strValue.Contains(kvpPartKeys.Key) Then
                            strValue = strValue.Replace(kvpPartKeys.Key, kvpPartKeys.Value)
                        End If
                        If strRelatedPart = kvpPartKeys.Key Then
                            strRelatedPart = kvpPartKeys.Value
                        End If
                    Next

                    rowPlanPart.SetFieldData("P1803", strValue, False)
                    rowPlanPart.SetFieldData("P16P1", strRelatedPart, False)
                    rowPlanPart.Save(DataBlock, Nothing, Nothing)
                Next
            End If

            ' The plan is saved last, after all copied parts and link rows.
            rowNewPlan.Save(Me.DataBlock, Nothing, Nothing)

            ' Re-reads the saved plan through DataBlock so the returned identifier comes from the
            ' stored row.
            rowNewPlan = Me.DataBlock.GetRow(rowNewPlan.Identifier, True, False)

            Return rowNewPlan.Identifier
        Catch ex As Exception
            ' On any failure the error is shown and Nothing is returned. Rows saved before the
            ' exception stay saved.
            mdTools.ShowError(ex, Nothing, True)
            Return Nothing
        End Try
    End Function

    Private Sub LoadDefaults()
    End Sub
End Class
