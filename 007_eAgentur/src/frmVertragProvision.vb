' Shows a contract's provision rows (table "30") in a master/detail list beside a custom detail
' form, and rebuilds that list from a fresh provision calculation. Fill lays out the custom form
' only when the owner changes, then fills all controls and keeps the identifier in moFillBasis.
' InsertProvision passes moFillBasis as the only input to the calculation, so it depends on Fill
' having run with a row first. It then merges the results into the list: it updates matching rows,
' adds new ones, and deletes or marks the rows that are left over.
Option Explicit On

Imports eAgentur.Agents.clAgent
Imports eAgentur.xtbl.F
Imports eAgentur.xtbl.VT
Imports eAgentur.Provision.clProvision

Public Class frmVertragProvision
    Inherits eAgentur.frmDataPaneForm

    Public Sub New()
        MyBase.New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        Initialized = True
    End Sub

    Public Sub New(ByVal ctrDataExplorer As ucDataExplorer)
        MyBase.New(ctrDataExplorer)
        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        Initialized = True
    End Sub

    Protected Overrides Sub OnLoad(e As System.EventArgs)
        MyBase.OnLoad(e)

        mdLocalizer.TranslateControl(Me)

        SetTitle(_T(""))
    End Sub

    ''' <summary>
    ''' Identifier from the last Fill that had a row. Fill compares its Owner to decide on a layout
    ''' rebuild, and InsertProvision uses it as the calculation input.
    ''' </summary>
    Private moFillBasis As clRowIdentifier

    Public Overrides Sub Fill(ByVal nMode As clDataBlock.enFillMode, ByVal oIdentifier As clRowIdentifier)
        If Not oIdentifier Is Nothing Then
            ' The custom form is laid out on the first Fill and again only when the Owner changes.
            ' Fills for the same owner just refill the controls.
            If moFillBasis Is Nothing OrElse moFillBasis.Owner <> oIdentifier.Owner Then
                Dim oFonds As clFonds = New clFonds(Me.DataBlock, oIdentifier.Owner)

                ucCustomFormSet.MainForm = "Vertrag_ProvisionsDetails"
                ucCustomFormSet.CurrentForm = MakeText(oFonds.SpecialFormName)

                ucCustomFormSet.GetCurrentCustomForm.ParentControl = Me

                ' A custom form wider than this form gets 40 extra pixels of splitter distance;
                ' for example, a height of 300 gives 340.
                If ucCustomFormSet.Width > Me.Width Then
                    SplitContainer.SplitterDistance = ucCustomFormSet.Height + 40
                Else
                    SplitContainer.SplitterDistance = ucCustomFormSet.Height
                End If
            End If

            ' Stored after the layout check, so the next Fill compares against this owner.
            moFillBasis = oIdentifier.Clone
            Me.DataBlock.FillControls(Me.Controls, nMode, oIdentifier)
        End If
    End Sub

    ''' <summary>
    ''' Comma-separated field IDs that the Load handler copies into ucMasterDetail, so changes only
    ''' take effect if made before Load. The first sort field, 30010, is the one InsertProvision
    ''' renumbers for rows it keeps.
    ''' </summary>
    Public ListFields As String = "30650,30633,30003,30005,30007,30008,30012,30013,30010,30623,30009,30808"
    Public SortFields As String = "30010,30650,30633"

    Private Sub frmVertragProvision_Load(sender As Object, e As System.EventArgs) Handles MyBase.Load
        If Not Me.DesignMode Then

            GetCustomForm(DataBlock, "Vertrag_ProvisionsDetails")

            ucMasterDetail.CustomForm = "Vertrag_ProvisionsListe"
            ucMasterDetail.TableID = "30"
            ucMasterDetail.ListFields = ListFields
            ucMasterDetail.SortFields = SortFields
            ucMasterDetail.ShowWholeTable = False
            ucMasterDetail.AllowAddnew = True
            ucMasterDetail.AllowDelete = True

            RegisterEvents(ucMasterDetail)
            RegisterEvents(ucCustomFormSet)

            Dim oPageDescriptor = New ucDataExplorer.clPageList.clPageDescriptorRandomForm("TabVertragProvision", "Provision", "")
            Dim strParentLabel = Me.DataPane.DataExplorer.ActiveTab.Text & "/" & xtbl.VT.Table.FriendlyName
            ' When the page right is denied, users who hold fnInsertProvision still see the list
            ' read-only and everyone else has it hidden. A denied mnuFileSave on table "30" then
            ' forces read-only regardless.
            If Not RightsManager.CheckRight(oPageDescriptor, strParentLabel) Then
                If RightsManager.CheckRight("fnInsertProvision", "") Then
                    ucMasterDetail.ReadOnlyMode = True
                Else
                    ucMasterDetail.Visible = False
                End If
            End If

            If RightsManager.GetRight("mnuFileSave", "30") = clRightsManagement.enRightsState.enDeny Then
                ucMasterDetail.ReadOnlyMode = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' The right is checked here as well as in the Action handler because this method is public and
    ''' can be called directly.
    ''' </summary>
    Public Sub InsertProvision()
        Try
            Dim Prov As clProvision
            Dim ProvID As clRowIdentifier

            Dim strBetreuer As String = ""
            Dim nNewReihenfolge As Integer = 0

            Dim dcAllIDs As New Dictionary(Of String, clRowIdentifier)
            Dim dcExistingIDs As New Dictionary(Of String, clRowIdentifier)

            If Not RightsManager.CheckRight("fnInsertProvision", "") Then
                MsgBox(_T(""))
                Exit Sub
            End If

            If ucMasterDetail.Rows.Count > 0 Then
                If MsgBox(_T("Es gibt schon Provisionen, wollen Sie wirklich einfügen ?"), MsgBoxStyle.YesNo) = vbNo Then Exit Sub
            End If
            ' Unsaved changes are saved only when Button1 is chosen; any other answer cancels the
            ' insert.
            If mctrDataExplorer.Dirty Then
                If ShowInfo(_T(""), _T(""), Nothing, Nothing, {_T(""), _T("")}) = enButtons.Button1 Then
                    DataPane.DataExplorer.Save(True, Nothing)
                Else
                    Exit Sub
                End If
            End If

            ' Both dictionaries start with every current row key. dcAllIDs stays complete for
            ' lookups, while dcExistingIDs loses each key that the new calculation matches, so it
            ' ends up holding the rows to delete. Dictionary.Add throws on a duplicate key, and
            ' the outer Catch reports it.
            For Each ProvID In ucMasterDetail.Rows.Keys
                dcAllIDs.Add(ProvID.Key, ProvID)
                dcExistingIDs.Add(ProvID.Key, ProvID)
            Next

            Dim runnerData As New clProvMassActionRunner.ProvRunnerData() With {
                .Stichtag = Now.Date,
                .Type = clProvMassActionRunner.enCalcMode.enInsertProv
            }

            Dim oList As New List(Of clRowIdentifier)
            ' moFillBasis is the only identifier handed to the calculation.
            oList.Add(moFillBasis)

            Dim oProvMassAction = New clProvMassAction(DataBlock, Nothing, oList,
                                                           runnerData, True).Start()


            Dim coll = CType(oProvMassAction, clMyProvCollection)

            ' An empty result still goes on when the list had rows, so those rows all pass through
            ' the deletion loop below.
            If coll Is Nothing OrElse (coll.Count() = 0 AndAlso dcAllIDs.Count = 0) Then
                Exit Sub
            End If

            ' Adding is switched on temporarily so AddRow works, and the original setting is
            ' restored at the end.
            Dim bAllowAddnew As Boolean = ucMasterDetail.AllowAddnew

            For Each Prov In coll.List
                If Prov.OK Then

                    If Not bAllowAddnew Then
                        ucMasterDetail.AllowAddnew = True
                    End If

                    ProvID = Prov.CheckForExistingProv()

                    ' A provision flagged OldProv neither updates nor adds a row, and its key
                    ' stays in dcExistingIDs, so its row is handled by the deletion loop.
                    If Not Prov.OldProv Then

                        ' A calculated provision that matches a listed row overwrites that row and
                        ' keeps it out of deletion; otherwise a new row is appended.
                        If Not ProvID Is Nothing AndAlso dcAllIDs.ContainsKey(ProvID.Key) Then
                            dcExistingIDs.Remove(ProvID.Key)  'Eintrag für Löschung aus dict entfernen
                            ucMasterDetail.SelectRow(ProvID)
                        Else
                            ProvID = ucMasterDetail.AddRow(Nothing)
                        End If

                        ' SetCurrentRowField writes to the current row, so the active row is
                        ' selected before the fields are copied.
                        ucMasterDetail.SelectRow(ucMasterDetail.ActiveRow)

                        For Each fldData In Prov.GetRow().ToFieldDataArray()
                            If Not fldData.Field.IsSpecialField Then
                                ucMasterDetail.SetCurrentRowField(fldData)
                            End If
                        Next

                        ' Tracks the highest Reihenfolge among the written provisions, which is
                        ' used to number the rows kept below.
                        nNewReihenfolge = Max(nNewReihenfolge, Prov.Reihenfolge)
                    End If
                End If
            Next

            Dim bWarning = False
            ' Integer division: a highest Reihenfolge of 250 gives 10 + 2 = 12, so kept rows get
            ' 12, 13 and so on.
            nNewReihenfolge = 10 + nNewReihenfolge \ 100

            ' Leftover rows are deleted when AllowDelete permits. Otherwise their BetreuerNr is
            ' collected for the warning, fields 30003, 30007 and 30012 are zeroed, 30010 gets the
            ' next order number and 30808 is set to False.
            For Each ProvID In dcExistingIDs.Values
                Try
                    Me.DataBlock.SetUniqueID(ProvID)
                    Prov = New clProvision(DataBlock, DataBlock.GetRow(ProvID, True, False))

                    If Prov.AllowDelete() Then
                        ucMasterDetail.DeleteRow(ProvID)
                    Else
                        bWarning = True
                        If strBetreuer = "" Then
                            strBetreuer = Prov.BetreuerNr
                        Else
                            strBetreuer = strBetreuer + ", " + Prov.BetreuerNr
                        End If
                        ' Einfach irgendeinen als Doppelte markieren vorerst
                        ucMasterDetail.SelectRow(ProvID)
                        ucMasterDetail.SetCurrentRowField(New clRowData.clFieldData(DataBlock.FieldMap("30003"), 0))
                        ucMasterDetail.SetCurrentRowField(New clRowData.clFieldData(DataBlock.FieldMap("30007"), 0))
                        ucMasterDetail.SetCurrentRowField(New clRowData.clFieldData(DataBlock.FieldMap("30012"), 0))
                        ucMasterDetail.SetCurrentRowField(New clRowData.clFieldData(DataBlock.FieldMap("30010"), nNewReihenfolge))
                        ucMasterDetail.SetCurrentRowField(New clRowData.clFieldData(DataBlock.FieldMap("30808"), False))
                        nNewReihenfolge += 1
                    End If

                Catch ex As Exception
                    ' Any failure while loading a leftover row removes that row from the list
                    ' instead of aborting the loop.
                    ucMasterDetail.DeleteRow(ProvID)
                End Try

            Next

            If ucMasterDetail.Rows.Count > 0 Then
                ucMasterDetail.SelectRow(ucMasterDetail.ActiveRow)
            End If

            ' Signals a change for table "20" after the list has been rebuilt.
            RaiseChanged(Me, "20")

            If bWarning Then
                MsgBox(_TF("ACHTUNG: Es wurden schon Provisionen an die Vermittler ({0} ) ausgezahlt, die nicht mehr in der neuen Aufstellung enthalten sind. Diese bleiben in der Liste und werden storniert.", strBetreuer))
            End If

            ' Restored only when it was originally off, which reverses the switch made in the
            ' loop.
            If Not bAllowAddnew Then
                ucMasterDetail.AllowAddnew = bAllowAddnew
            End If
        Catch ex As Exception
            ShowError(ex, Nothing, True)
        End Try
    End Sub

    ''' <summary>
    ''' Only the "ProvisionEinfuegen" action is handled, and it requires both the insert right and
    ''' permission to save on table "30".
    ''' </summary>
    Private Sub ucCustomFormSet_Action(ByVal Sender As Object, ByVal e As eAgentur.ucCustomForm.ActionEventArgs) Handles ucCustomFormSet.Action
        Select Case e.ActionID

            Case "ProvisionEinfuegen"
                If RightsManager.CheckRight("fnInsertProvision", "") AndAlso RightsManager.CheckRightSaveAllow("30") Then

                    InsertProvision()

                End If

        End Select
    End Sub

    ''' <summary>
    ''' Saving is delegated entirely to the custom form's NotifySave; the base Save is not called.
    ''' </summary>
    Public Overrides Sub Save(Optional ByVal oSaveSession As clDataBlock.clSaveSession = Nothing)
        ucCustomFormSet.GetCurrentCustomForm.NotifySave()
    End Sub


End Class
