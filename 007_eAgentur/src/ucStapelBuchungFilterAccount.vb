''' <summary>
''' Builds an AND-joined SQL filter from three comma-separated lists typed into the account,
''' contra-account and VAT boxes. Each non-empty list becomes an IN condition on its field-map
''' entry, and empty boxes add nothing. Typing in a box or pressing the swap button notifies
''' listeners through RaiseChanged.
''' </summary>
Public Class ucStapelBuchungFilterAccount
    Inherits ucStapelBuchungFilter

    Public Overrides Function GetSQL() As String
        Dim filter As New clSQLQueryNew.clFilter(mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_AND)
        filter.Logic = WHERE_CLAUSE_LOGIC.LOGIC_AND

        Dim strAccount As String = mdTypes.MakeText(mtxtAccountRange.Text)
        Dim strContraAccount As String = mdTypes.MakeText(mtxtContraAccountRange.Text)
        Dim strVat As String = mdTypes.MakeText(mtxtVatRange.Text)

        Dim fldAccount As mdFieldmap.FieldMap.Entry = mdGlobals.FieldMap.Item("60661")
        Dim fldContraAccount As mdFieldmap.FieldMap.Entry = mdGlobals.FieldMap.Item("60008")
        Dim fldVat As mdFieldmap.FieldMap.Entry = mdGlobals.FieldMap.Item("60807")

        ' Split drops empty pieces, so "1200,,1400," gives the two values 1200 and 1400. The
        ' pieces are not trimmed here.
        If mdTools.IsNotEmpty(strAccount) Then filter.Parts.Add(New clSQLQueryNew.clConditionIn(fldAccount, strAccount.Split(","c, StringSplitOptions.RemoveEmptyEntries)))
        If mdTools.IsNotEmpty(strContraAccount) Then filter.Parts.Add(New clSQLQueryNew.clConditionIn(fldContraAccount, strContraAccount.Split(","c, StringSplitOptions.RemoveEmptyEntries)))
        If mdTools.IsNotEmpty(strVat) Then filter.Parts.Add(New clSQLQueryNew.clConditionIn(fldVat, strVat.Split(","c, StringSplitOptions.RemoveEmptyEntries)))


        Return filter.GetSQL
    End Function

    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.

    End Sub

    Private Sub ParametersChanged(sender As Object, e As EventArgs) Handles mtxtAccountRange.TextChanged, mtxtContraAccountRange.TextChanged, mtxtVatRange.TextChanged
        ' The Focused check lets only user typing raise the event, so programmatic text changes,
        ' such as those made by the swap below, stay silent.
        If CType(sender, Control).Focused Then Me.RaiseChanged()
    End Sub

    Private Sub mctrSwapAccounts_Click() Handles mctrSwapAccounts.Click
        Dim strswap As String = Me.mtxtAccountRange.Text
        Me.mtxtAccountRange.Text = Me.mtxtContraAccountRange.Text
        Me.mtxtContraAccountRange.Text = strswap

        ' This call is needed because the button holds focus during the swap, so the Focused check
        ' suppresses both text changes.
        Me.RaiseChanged()
    End Sub
End Class
