''' <summary>
''' Base class of an online payment service (Zahlungsdienstleister) that pays out receivables:
''' it checks the receivables, writes the payout file and submits a payout set. The service's
''' web setting holds its configuration.
''' </summary>
Public MustInherit Class clPaymentAuthority
    Inherits clManagedClass

    Protected mWebSetting As clSettings.clWebSetting

    Public Sub New(oDataBlock As clDataBlock, oWebSetting As clSettings.clWebSetting)
        MyBase.New(oDataBlock)
        mWebSetting = oWebSetting
    End Sub

    ''' <summary>
    ''' Checks the receivables for a payout; problems go to strError
    ''' </summary>
    Public MustOverride Function CheckSollTransactionsForPayout(ByVal oDataSoll As clBindingListView(Of clSollTransactionList),
                                                                Optional ByVal oProgress As clProgressCallback = Nothing,
                                                                Optional ByRef strError As String = "") As Boolean

    ''' <summary>
    ''' Writes the payout file of the receivables; returns its name, empty when nothing was written
    ''' </summary>
    Public MustOverride Function CreatePayOutFile(oDataSoll As clBindingListView(Of clSollTransactionList), dNavigatorDate As Date) As String

    ''' <summary>
    ''' Submits a payout set to the service
    ''' </summary>
    Public MustOverride Function StartPayOut(oSollTransactionSet As clSollTransactionSet) As Object

    ''' <summary>
    ''' Cancels a submitted payout by the service's ID; True when it was cancelled
    ''' </summary>
    Public MustOverride Function CancelPayOut(strID As String) As Boolean

End Class
