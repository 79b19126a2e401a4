' Shows the current e-letter provider's batches in three tabs and the documents of the batches
' selected in the upper grid. Both grids are bound once to DataTables owned by the form, and the
' provider fills these in place through RefreshOrderList and UpdateDocumentListOfBatch. Opening
' the form and changing tabs reload without forcing a remote update. The refresh button and every
' submit or cancel run do force one.
Imports System.ComponentModel

''' <summary>
''' Status der E-Brief-Aufträge des aktuellen Anbieters: die Aufträge je Auftragsart und die
''' Dokumente der gewählten Aufträge. Gewählte Aufträge können abgesendet oder storniert werden.
''' </summary>
Public Class frmEBriefStatusDialog

    ''' <summary>
    ''' Tab index maps to these entries: 0 is Local, 1 Active, 2 Finished.
    ''' </summary>
    Private ReadOnly moTypes As clEBriefBase.OrderType() = {clEBriefBase.OrderType.Local, clEBriefBase.OrderType.Active, clEBriefBase.OrderType.Finished}
    Private ReadOnly moBatches As New DataTable
    Private ReadOnly moDocuments As New DataTable

    Public Sub New()

        InitializeComponent()
        Icon = mimevel.res.Instances.Icon("ebrief")

        grdBatches.DataSource = moBatches
        grdDocuments.DataSource = moDocuments
    End Sub

    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        MyBase.OnLoad(e)

        mdLocalizer.TranslateControl(Me)
        RefreshOrders(False)
    End Sub

    Private ReadOnly Property Provider As clEBriefCommonBase
        Get
            Return CType(clEBriefBase.Instance, clEBriefCommonBase)
        End Get
    End Property

    Private ReadOnly Property SelectedType As clEBriefBase.OrderType
        Get
            ' SelectedIndex is -1 when no tab is chosen; Math.Max clamps that to 0, so the Local
            ' type is used.
            Return moTypes(Math.Max(0, tabOrders.SelectedIndex))
        End Get
    End Property

    Public Sub SelectFirstTab()
        ' When the first tab is already selected, setting SelectedIndex to 0 raises no change
        ' event, so the reload is called directly.
        If tabOrders.SelectedIndex = 0 Then
            RefreshOrders(False)
        Else
            tabOrders.SelectedIndex = 0
        End If
    End Sub

    Private Sub RefreshOrders(forceRemoteUpdate As Boolean)
        Try
            ' Moving the split container into the selected tab lets one pair of grids serve
            ' whichever tab is active.
            splitLists.Parent = tabOrders.SelectedTab
            Using oDataBlock As clDataBlock = clDataEngine.GetNewDataBlock("frmEBriefStatusDialog.RefreshOrders")
                Provider.RefreshOrderList(oDataBlock, moBatches, SelectedType, forceRemoteUpdate)
            End Using
            Provider.UpdateDocumentListOfBatch(moDocuments, SelectedBatchIds(), SelectedType, New CancelEventArgs(), forceRemoteUpdate)
        Catch ex As Exception
            ShowError(ex)
        End Try
    End Sub

    Private Function SelectedBatchIds() As String()
        ' The first cell of each selected row is taken as the batch id.
        Return grdBatches.SelectedRows.Cast(Of DataGridViewRow)().Select(Function(oRow) MakeText(oRow.Cells(0).Value)).ToArray()
    End Function

    ''' <summary>
    ''' Runs the provider action for every selected batch, then reloads the lists from the provider.
    ''' </summary>
    Private Sub RunOnSelectedBatches(oAction As Action(Of clDataBlock, String, clProgressCallback))
        Try
            Using oDataBlock As clDataBlock = clDataEngine.GetNewDataBlock("frmEBriefStatusDialog.RunOnSelectedBatches")
                For Each strBatchId In SelectedBatchIds()
                    Using oProgress As New clProgressCallback(1)
                        oAction(oDataBlock, strBatchId, oProgress)
                    End Using
                Next
            End Using
        Catch ex As Exception
            ShowError(ex)
        End Try
        ' The reload also runs after an error, with a remote update, so the lists show the batches
        ' that the action handled before it failed.
        RefreshOrders(True)
    End Sub

    Private Sub tabOrders_SelectedIndexChanged(sender As Object, e As EventArgs) Handles tabOrders.SelectedIndexChanged
        RefreshOrders(False)
    End Sub

    Private Sub grdBatches_SelectionChanged(sender As Object, e As EventArgs) Handles grdBatches.SelectionChanged
        Try
            Provider.UpdateDocumentListOfBatch(moDocuments, SelectedBatchIds(), SelectedType, New CancelEventArgs(), False)
        Catch ex As Exception
            ShowError(ex)
        End Try
    End Sub

    Private Sub btnRefresh_Click(sender As Object, e As EventArgs) Handles btnRefresh.Click
        RefreshOrders(True)
    End Sub

    Private Sub btnSubmit_Click(sender As Object, e As EventArgs) Handles btnSubmit.Click
        ' Declared outside the lambda so that all batches of one run share this variable, which
        ' starts as Nothing.
        Dim bAcceptWarnings As Boolean? = Nothing
        RunOnSelectedBatches(Sub(oDataBlock, strBatchId, oProgress)
                                 ' elreMex releases a job only after the provider has checked it.
                                 Dim oElreMex = TryCast(Provider, clEBriefElreMex)
                                 ' When the provider is of the type cast here, a batch whose
                                 ' pre-submit check returns False is skipped and the loop goes on
                                 ' with the next one.
                                 If oElreMex IsNot Nothing AndAlso Not oElreMex.PreSubmitBatch(Me, strBatchId, bAcceptWarnings) Then Return
                                 Provider.SubmitBatch(oDataBlock, strBatchId, oProgress)
                             End Sub)
    End Sub

    Private Sub btnCancelBatch_Click(sender As Object, e As EventArgs) Handles btnCancelBatch.Click
        If MessageBox.Show(Me, _T("Die gewählten Aufträge stornieren?", Nothing), Me.Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Return
        RunOnSelectedBatches(AddressOf Provider.CancelBatch)
    End Sub

    Private Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        Me.Close()
    End Sub
End Class
