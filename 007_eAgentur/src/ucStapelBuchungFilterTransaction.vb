''' <summary>
''' Builds an AND-joined SQL filter that matches one transaction ID typed by the user. It raises the
''' change event only when the text box is edited while it has focus.
''' </summary>
Public Class ucStapelBuchungFilterTransaction
    Inherits ucStapelBuchungFilter

    Public Overrides Function GetSQL() As String

        Dim filter As New clSQLQueryNew.clFilter(mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_AND)
        filter.Logic = WHERE_CLAUSE_LOGIC.LOGIC_AND

        Dim lTransactionID As Integer = mdTypes.MakeInt(mctrTransaction.Text)
        Dim field As mdFieldmap.FieldMap.Entry = mdGlobals.FieldMap.Item("60006")

        ' An ID of zero or less, including text that converts to zero, adds no condition, so the
        ' filter then has no parts.
        If lTransactionID > 0 Then filter.AddSimplePart(New clRowData.clFieldData(field, lTransactionID))

        Return filter.GetSQL
    End Function

    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.

    End Sub

    Private Sub ChooseTransaction(sender As Object, e As EventArgs) Handles mctrChooseTransaction.Click

    End Sub

    Private Sub ParametersChanged(sender As Object, e As EventArgs) Handles mctrTransaction.TextChanged
        If CType(sender, Control).Focused Then Me.RaiseChanged()
    End Sub
End Class
