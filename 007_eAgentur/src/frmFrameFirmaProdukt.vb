' A company and product data-explorer form that hands its function list group "FirmaProdukt_Main"
' to frmDataExplorerForm and is reached as a singleton through GetInstance. Its delete and save
' checks run the base check first, then, for selected rows of table "21", a tag-access check
' against enDataROProduct. Two menu handlers open custom form dialogs, and any exception they
' raise goes to mdTools.ShowError.
Option Strict On

Imports eAgentur.frmDatenPool.clSQLDataRow
Imports mimevel

Public Class frmFrameFirmaProdukt
    Inherits frmDataExplorerForm


    Sub New(DataBlock As clDataBlock)
        MyBase.New(DataBlock, "FirmaProdukt_Main", False, True)          ' übergibt die Funktionslistengruppe 
        SetTitle(_T("", Nothing))
        Icon = mimevel.res.Instances.Icon("corporation")
        ' Initialized is set before Init runs, so Init sees a form already marked initialized.
        Initialized = True
        Init(Nothing)
    End Sub

    Protected Overrides Sub InitToolbar()
        MyBase.InitToolbar()
    End Sub


    ''' <summary>
    ''' True blocks the delete: either the base check refused it, or the product tag check failed
    ''' and InteractiveCheckFailed returned True. Rows of other tables get only the base check.
    ''' </summary>
    Public Overrides Function CheckTagActionDelete() As Boolean
        If MyBase.CheckTagActionDelete() Then Return True
        Select Case DataExplorer.SelectedItem().TableID
            Case "21"
                Dim Res = DataExplorer.SelectedItem().CheckTagAccess(DataBlock, clTagAction.enTagActionBitNo.enDataROProduct)
                If Res.CheckFailed Then
                    If Res.InteractiveCheckFailed(Me) Then Return True
                End If
        End Select
        Return False
    End Function

    ''' <summary>
    ''' Mirrors CheckTagActionDelete, so saving and deleting a table "21" row go through the same
    ''' enDataROProduct check.
    ''' </summary>
    Public Overrides Function CheckTagActionSave() As Boolean
        If MyBase.CheckTagActionSave() Then Return True
        Select Case DataExplorer.SelectedItem().TableID
            Case "21"
                Dim Res = DataExplorer.SelectedItem().CheckTagAccess(DataBlock, clTagAction.enTagActionBitNo.enDataROProduct)
                If Res.CheckFailed Then
                    If Res.InteractiveCheckFailed(Me) Then Return True
                End If
        End Select
        Return False
    End Function

    Public Shared Function GetInstance(Optional DataBlock As clDataBlock = Nothing) As frmFrameFirmaProdukt
        ' DataBlock is wrapped as the only constructor argument, matching Sub New(DataBlock).
        Return CType(mdForm.GetSingletonFormInstance(GetType(frmFrameFirmaProdukt), New Object() {DataBlock}, False), frmFrameFirmaProdukt)
    End Function

    Public Sub mnuMergeProductKonfiguration(sender As Object)
        Try
            Dim frmTest = New frmCustomFormDialog(DataBlock, "Produkt_KonfigurationAnpassung",
                                                  "Produktkonfigurationen", "", False, False, Nothing, False, False)
            ' When the data block has no PR row, the dialog is filled from the MN row instead.
            If DataBlock.Rows.ContainsKey(xtbl.PR.Table) Then
                frmTest.ShowAndFill(DataBlock.Rows(xtbl.PR.Table), False, Nothing, Nothing)
            Else
                frmTest.ShowAndFill(DataBlock.Rows(xtbl.MN.Table), False, Nothing, Nothing)
            End If
        Catch ex As Exception
            mdTools.ShowError(ex, Nothing, True)
        End Try
    End Sub

    Public Sub mnuAddOrChangeAccountingDefaultEntries(sender As Object)
        Try
            Dim curRow = DataExplorer.SelectedItem()

            ' With no row selected, no dialog opens.
            If curRow IsNot Nothing Then
                Call New frmCustomFormDialog(DataBlock, "Accounting_ManageDefaultEntries",
                                        "Buchhaltung Standardeinträge verwalten", "", False, False, Nothing, False, False).ShowAndFill(curRow, False, Nothing, Nothing)
            End If
        Catch ex As Exception
            mdTools.ShowError(ex, Nothing, True)
        End Try

    End Sub
End Class
