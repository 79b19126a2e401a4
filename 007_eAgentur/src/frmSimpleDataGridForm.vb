''' <summary>
''' Einfacher Dialog zum Bearbeiten einer kleinen Tabelle in einem Grid, z.B. der erlaubten
''' Empfängertabellen einer Kampagne. Höchstens nMaxRows Zeilen.
''' </summary>
Public Class frmSimpleDataGridForm
    Inherits frmManagedForm

    Private ReadOnly mnMaxRows As Integer

    Public Sub New(oTable As DataTable, strTitle As String, nMaxRows As Integer)
        MyBase.New()
        InitializeComponent()
        mnMaxRows = nMaxRows
        Me.Text = strTitle
        grdData.DataSource = oTable
        UpdateAllowAddRows()
        TranslateControl(Me)
    End Sub

    Private Sub UpdateAllowAddRows()
        grdData.AllowUserToAddRows = DirectCast(grdData.DataSource, DataTable).Rows.Count < mnMaxRows
    End Sub

    Private Sub grdData_RowsChanged(sender As Object, e As EventArgs) Handles grdData.UserAddedRow, grdData.UserDeletedRow
        UpdateAllowAddRows()
    End Sub

    Private Sub cmdOK_Click(sender As Object, e As EventArgs) Handles cmdOK.Click
        grdData.EndEdit()
        DirectCast(grdData.DataSource, DataTable).AcceptChanges()
    End Sub
End Class
