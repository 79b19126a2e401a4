''' <summary>
''' Aufträge beim WIVA-Briefdruckzentrum (aktive und fehlerhafte) und das Guthaben der Konten.
''' </summary>
Public Class frmEBriefWIVABriefdruckzentrumStatusDialog

    ''' <summary>
    ''' Tab index 0 lists active orders and tab 1 orders with errors; an unselected tab (-1) falls
    ''' back to active.
    ''' </summary>
    Private ReadOnly moTypes As clEBriefBase.OrderType() = {clEBriefBase.OrderType.Active, clEBriefBase.OrderType.WithError}

    Public Sub New()

        InitializeComponent()
        Icon = mimevel.res.Instances.Icon("ebrief")
    End Sub

    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        MyBase.OnLoad(e)

        mdLocalizer.TranslateControl(Me)
        RefreshOrders()
    End Sub

    Private Sub RefreshOrders()
        Try
            ' The single order grid is moved into whichever tab is selected, and its data source
            ' is replaced on each refresh.
            grdOrders.Parent = tabOrders.SelectedTab
            Using oDataBlock As clDataBlock = clDataEngine.GetNewDataBlock("frmEBriefWIVABriefdruckzentrumStatusDialog")
                grdOrders.DataSource = clEBriefBase.Instance.GetOrderList(oDataBlock, moTypes(Math.Max(0, tabOrders.SelectedIndex)))
            End Using
            ' The balance line is written only when the provider supports the check; otherwise the
            ' label keeps its previous text. Each account gives its name and its amount formatted
            ' as currency, and the parts are joined with three spaces.
            If clEBriefBase.Instance.Supports(clEBriefBase.Feature.BalanceCheck) Then
                lblBalance.Text = String.Join("   ", clEBriefBase.Instance.BalanceAccounts().Keys.Select(Function(strAccount) _TF("Guthaben {0}: {1:C}", strAccount, clEBriefBase.Instance.GetBalance(strAccount))))
            End If
        Catch ex As Exception
            ShowError(ex)
        End Try
    End Sub

    Private Sub tabOrders_SelectedIndexChanged(sender As Object, e As EventArgs) Handles tabOrders.SelectedIndexChanged
        RefreshOrders()
    End Sub

    Private Sub btnRefresh_Click(sender As Object, e As EventArgs) Handles btnRefresh.Click
        RefreshOrders()
    End Sub
End Class
