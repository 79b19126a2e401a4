''' <summary>
''' Filters by foreign currency, exchange-rate source and trade date, joined with AND, adding a part
''' only for inputs that are set. Fill loads the two combo lists, and the combos must be filled
''' before their keys can be selected. The date control notifies even without focus.
''' </summary>
Public Class ucStapelBuchungFilterForeignCurrency
    Inherits ucStapelBuchungFilter

    Public Overrides Function GetSQL() As String
        Dim oWC As New clSQLQueryNew.clFilter(WHERE_CLAUSE_LOGIC.LOGIC_AND)
        oWC.Logic = WHERE_CLAUSE_LOGIC.LOGIC_AND

        ' An empty SelectedKey after MakeText means no selection, so no currency part is added.
        Dim sForeignCurrency As String = MakeText(mcboForeignCurrency.SelectedKey)
        Dim sExchangeRateSource As String = MakeText(mcboExchangeRateSource.SelectedKey)
        Dim datForeignTrade As Date? = mtxtForeignTrade.DateValue

        If IsNotEmpty(sForeignCurrency) Then
            ' The key is wrapped in %, so it matches any stored value that contains it, not only
            ' an exact key.
            oWC.AddSimplePart("60364", "%" & sForeignCurrency & "%", enClause_Operator.Clause_Like)
        End If

        If IsNotEmpty(sExchangeRateSource) Then
            oWC.AddSimplePart("60818", "%" & sExchangeRateSource & "%", enClause_Operator.Clause_Like)
        End If

        If datForeignTrade.HasValue Then
            ' The trade date is compared for equality, unlike the day range used in the export
            ' filter.
            oWC.AddSimplePart("60813", datForeignTrade.Value, enClause_Operator.Clause_Equals)
        End If

        Return oWC.GetSQL
    End Function

    Public Sub New()

        ' Das Formular-Design wird über diesen Aufruf benötigt.
        InitializeComponent()
    End Sub

    Private Sub ParametersChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles mcboForeignCurrency.SelectedIndexChanged, mcboExchangeRateSource.SelectedIndexChanged, mtxtForeignTrade.Changed
        ' The combos notify only when focused, but mtxtForeignTrade always notifies, so a date
        ' change not made through focus still reaches the owner.
        If (CType(sender, System.Windows.Forms.Control).Focused) OrElse (sender Is mtxtForeignTrade) Then RaiseChanged()
    End Sub


    ''' <summary>
    ''' Clears both lists, then loads currencies restricted to Settings.UID into mcboForeignCurrency
    ''' and reloads mcboExchangeRateSource through DataBlock.FillControlList.
    ''' </summary>
    Public Overrides Sub Fill(ByVal arrFonds() As clFonds)
        mcboForeignCurrency.Items.Clear()
        mcboExchangeRateSource.Items.Clear()

        Dim SQL As New clSQLQueryNew(xtbl.CU.Table, enSqlFlags.None)
        SQL.Fields.Add("64000")
        SQL.Fields.Add("64000")
        SQL.Fields.Add("64800")

        ' Only with exactly one fonds is that mandator's currency excluded. With several fonds,
        ' every currency for the UID is listed.
        If (arrFonds.Length = 1) Then
            SQL.Where.AddSimplePart("64000", arrFonds(0).AccountingMandator.Currency, enClause_Operator.Clause_NotEqual)
        End If
        SQL.Where.AddSimplePart("64999", Settings.UID)

        Initialized = True
        mcboForeignCurrency.LoadWithArray(DataBlock.GetDataEngine().GetListNew(SQL), False, Nothing)
        'alle einsätze neu laden
        mcboExchangeRateSource.Timestamp = 0
        ' Timestamp is reset to 0 just before this call, which the existing note ties to reloading
        ' all entries.
        DataBlock.FillControlList(mcboExchangeRateSource, Nothing)


    End Sub
End Class
