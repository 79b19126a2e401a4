' Recalculates and derives booking values for one reporting run. The runs are identified by the
' report head in Datablock("Q3000") and bounded by oCalcterm.FirstDate/LastDate. CalcExRate first
' refreshes exchange rates through clReportingBBk.UpdateRates, then recomputes each booking's rate
' and converted amount. SetBruttoabsatz uses GetBuchungsSummeByPosten to copy a one-sided total
' between the MITTELZUFLUESSE and BRUTTOABSATZ posten. GetFondsValue sums signed asset and
' liability bookings into a FONDSVERMOEGEN booking, creating it if needed. The CheckChangeReport*
' functions decide per owner whether a change report is needed, accumulating found report rows in
' a caller-owned dictionary across calls.
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json
Imports System.Data.Common
Imports eAgentur.Net.Tools
Imports System.ComponentModel
Imports System.Xml.Serialization
Imports eAgentur.Net.BankTools
Imports TallComponents.PDF.Rasterizer.Internal.zlib
Imports System.ComponentModel.Design.ObjectSelectorEditor
Imports System.Runtime.InteropServices

Partial Public Class clReportingInvV1039x

    ''' <summary>
    ''' Works in two passes over the same booking rows. The first pass gathers the distinct non-EUR
    ''' currencies of rows with a nonzero field 60811 and refreshes only those rates. The second
    ''' pass sets field 60812 to a rate and field 60004 to 60811 × 60812 on every row, then saves
    ''' it. Without an oProgress, the method creates, shows and finishes its own progress dialog.
    ''' </summary>
    Public Shared Sub CalcExRate(oCalcterm As clCalcTerms, Datablock As clDataBlock, Optional oForm As mdGlobals.clFormWrapper = Nothing, Optional oProgress As clProgressCallback = Nothing)
        ' Every rate is taken at the end of the period, not at each booking's own date, and the
        ' same date appears in the missing-rate warnings.
        Dim dtInitialDate As Date = oCalcterm.LastDate
        Dim lstRequiredRates As New List(Of String)
        ' Bookings of the current report head within the period, reached through plan posten, plan
        ' structure, plan and report; posten of type KRYPTOWERT are excluded and get no rate.
        Dim strSQl As String = "SELECT bd.* " & vbCrLf & _
                                    "FROM Fonds_BD_Buchungsdaten bd " & vbCrLf & _
                                    "INNER JOIN AIFM_PP_PlanPosten ON BD_BuchungsSchluessel = AIFM_PP_PlanPosten.PP_IstKto AND BD_Owner = AIFM_PP_PlanPosten.PP_Owner  " & vbCrLf & _
                                    "INNER JOIN AIFM_PN_PlanAufbau ON PP_ID = PN_PlanPostenID AND PP_Owner = PN_PlanPostenOwner " & vbCrLf & _
                                    "INNER JOIN AIFM_PL_Planungen ON PN_PlanID = PL_ID AND PN_Owner = PL_Owner " & vbCrLf & _
                                    "INNER JOIN AIFM_ML_Meldungen ON PL_ID = ML_PlanID AND PL_Owner = ML_Owner " & vbCrLf & _
                                    "WHERE ML_MeldungsKopfID = @MKID " & vbCrLf & _
                                    "AND BD_BuchungsDatum BETWEEN @von AND @bis " & vbCrLf & _
                                    "AND PP_Typ <> 'KRYPTOWERT'"
        Dim lstP As New List(Of DbParameter)
        lstP.Add(DBLayer.NewParameter("MKID", Datablock("Q3000").ValueString))
        lstP.Add(DBLayer.NewParameter("von", oCalcterm.FirstDate))
        lstP.Add(DBLayer.NewParameter("bis", oCalcterm.LastDate))

        Dim lstRows As List(Of clRowData) = Datablock.DataEngine.GetRowDataList(strSQl, lstP.ToArray, True, True)
        ' Rows with a zero 60811 add no currency here but are still recalculated in the second
        ' pass.
        For Each oRow As clRowData In lstRows
            If oRow.FieldData("60811", Nothing).ValueDecimal <> 0 Then
                Dim strCurrency As String = oRow.FieldData("60364", Nothing).ValueString
                If Not mdTools.IsEmpty(strCurrency) AndAlso Not strCurrency.Equals("EUR") Then
                    If Not lstRequiredRates.Contains(strCurrency) Then
                        lstRequiredRates.Add(strCurrency)
                    End If
                End If
            End If
        Next
        ' Rates must be updated before the second pass reads them via GetExchangeRate. If every
        ' row is EUR, blank or zero, the method returns without touching any row, and shows an
        ' info only when no progress callback was passed.
        If (lstRequiredRates.Count > 0) Then
            clReportingBBk.UpdateRates(Datablock, lstRequiredRates.ToArray, dtInitialDate, oForm, New List(Of String), oProgress)
        Else
            If oProgress Is Nothing Then
                mdTools.ShowInfo(oForm, _T(""), _T(""))
            End If
            Return
        End If

        ' Despite its name, this list holds distinct warning texts, not posten IDs.
        Dim lstCheckedPP As New List(Of String)
        If (oProgress Is Nothing) Then oProgress = New clProgressCallback(1)
        oProgress.ProgressMax = lstRows.Count
        oProgress.ShowDialog()
        If (Not oProgress.Running) Then oProgress.Start()
        Dim intPos As Integer = 0
        For Each row As clRowData In lstRows
            ' The counter text uses intPos before it is incremented, so the first row shows 0 / n.
            oProgress.Increment(1, mdGlobals._TF("Kurse aktualisieren {0} / {1}", mdTypes.MakeText(intPos), mdTypes.MakeText(lstRows.Count)))
            intPos += 1

            Dim curr As String = row.FieldData("60364", Nothing).ValueString
            mdSollTransactions.GetFonds(Datablock, row.FieldData("60999", Nothing).ValueString)

            ' A blank currency keeps an existing positive rate; only a missing or non-positive
            ' 60812 is forced to 1.
            If (curr = "") Then
                If (row.FieldData("60812", Nothing).ValueDecimal <= 0) Then
                    row.SetFieldData("60812", 1)
                End If
            Else
                ' The rate is fetched before the EUR test; for EUR rows the result is ignored and
                ' the rate is fixed at 1.
                Dim oRate As clExchangeRate = clExchangeRate.GetExchangeRate(Datablock, dtInitialDate, "ECB", curr, "EUR")
                If (curr = "EUR") Then
                    row.SetFieldData("60812", 1)
                Else
                    ' A missing rate falls back to 1, so 60004 simply equals 60811 for that row
                    ' and a warning is queued.
                    row.SetFieldData("60812", If(oRate Is Nothing, 1, oRate.Rate))
                    If (oRate Is Nothing) Then
                        Dim strMsg As String = mdGlobals._TF("Für die Währung {0} wurde zum Datum {1} kein Kurs gefunden.", curr, dtInitialDate)
                        ' The appended hint depends on whether the date lies in the future, before
                        ' the fixed cutoff literal, or in between.
                        If (dtInitialDate > Today) Then
                            strMsg &= vbNewLine & _T("")
                        ElseIf (dtInitialDate < #1/4/1999#) Then
                            strMsg &= vbNewLine & _T("")
                        Else
                            strMsg &= vbNewLine & _T("")
                        End If
                        ' The text is built only from currency and the single period date, so many
                        ' rows in one currency yield one warning.
                        If Not lstCheckedPP.Contains(strMsg) Then
                            lstCheckedPP.Add(strMsg)
                        End If
                    End If
                End If
            End If
            ' Example: 60811 = 100 and 60812 = 1.1 give 60004 = 110.
            row.SetFieldData("60004", row.FieldData("60811", Nothing).ValueDecimal * row.FieldData("60812", Nothing).ValueDecimal)


            ' Termination is checked after the fields are changed but before Save, so the current
            ' row is not persisted while earlier rows stay saved.
            If (oProgress.UserTerminated) Then Exit For
            row.Save(Datablock)
        Next
        If lstCheckedPP.Count > 0 Then
            mdTools.ShowInfo(oForm, _T(""), _T(""), , String.Join(vbNewLine, lstCheckedPP.ToArray), , TaskDialog.TaskDialogIcon.Warning)
        End If

        oProgress.Done(True)
    End Sub

    'Methode zur Remappung und aggregation von Fondsdaten
    Public Shared Sub SetBruttoabsatz(Datablock As clDataBlock, oCalcterm As clCalcTerms, Optional ByRef lstFeedback As List(Of String) = Nothing)

        'Schritt 1 : für alle PP mit dem Typ Mittelzuflüsse 
        Dim oSQL As New clSQLQueryNew(xtbl.ML.Table)
        ' For each report of the current head, the two posten totals are compared. When only one
        ' side has a nonzero total, that total is written into a booking of the other posten.
        oSQL.Where.AddSimplePart("Q06Q3", Datablock("Q3000").ValueString)

        Dim lstMeldungen As List(Of clRowData) = oSQL.GetRowDataList(Datablock)
        For Each oMeldunge As clRowData In lstMeldungen
            'Steigerung des Fondsvermögens - Mittelzuflüsse als Brutto-Absatz Method = Fixed Value;  SollField = ;Posten = Mittelzuflüsse;  
            Dim dblMittelzufluesse As Nullable(Of Decimal) = GetBuchungsSummeByPosten(Datablock, oMeldunge, oCalcterm, {"MITTELZUFLUESSE"}.ToList)
            Dim dblBruttoabsatz As Nullable(Of Decimal) = GetBuchungsSummeByPosten(Datablock, oMeldunge, oCalcterm, {"BRUTTOABSATZ"}.ToList)
            ' Comparing two Nullable values yields Nothing when either is missing, which If treats
            ' as False, so only two present, equal totals skip here.
            If (dblMittelzufluesse = dblBruttoabsatz) Then Continue For

            If dblBruttoabsatz.HasValue OrElse dblMittelzufluesse.HasValue Then
                Dim strIstPP As String
                Dim vDbl As Decimal
                ' Example: Mittelzuflüsse = 500 and Bruttoabsatz missing or 0 means 500 is written
                ' to the BRUTTOABSATZ posten. Two different nonzero totals fall to the Else branch
                ' and are left unchanged.
                If dblMittelzufluesse.HasValue AndAlso (Not dblBruttoabsatz.HasValue OrElse dblBruttoabsatz = 0) Then
                    'Der PP Typ Mittelzuflüsse zusammenfassen
                    strIstPP = "BRUTTOABSATZ"
                    vDbl = dblMittelzufluesse
                ElseIf dblBruttoabsatz.HasValue AndAlso (Not dblMittelzufluesse.HasValue OrElse dblMittelzufluesse = 0) Then
                    'Der PP Typ Brutto-Absatz verwenden
                    strIstPP = "MITTELZUFLUESSE"
                    vDbl = dblBruttoabsatz
                Else
                    Continue For
                End If


                'Gleichen PP aus dem Fonds holen
                Dim oSQLZieldaten As New clSQLQueryNew(xtbl.PP.Table)
                ' Finds the plan posten of the target type that belongs to this report, joined
                ' through plan structure and plan.
                oSQLZieldaten.From.AddTable(xtbl.PN.Table, JOIN_TYPE.INNER_JOIN)
                oSQLZieldaten.From.AddTable(xtbl.PL.Table, JOIN_TYPE.INNER_JOIN)
                oSQLZieldaten.From.AddTable(xtbl.ML.Table, JOIN_TYPE.INNER_JOIN)
                oSQLZieldaten.Where.AddSimplePart("P16P5", strIstPP)
                oSQLZieldaten.Where.AddSimplePart("Q0000", oMeldunge.FieldData("Q0000", Nothing).ValueString)
                Dim oRow As clRowData = oSQLZieldaten.GetFirstRowData(Datablock)

                'Buchung suchen
                Dim oSQLZielBuchung As New clSQLQueryNew(xtbl.BD.Table)
                ' Only the first booking on that posten's P1802 key within the period is used; any
                ' further ones are not touched.
                oSQLZielBuchung.Where.AddSimplePart("60661", oRow.FieldData("P1802", Nothing).ValueInteger)
                oSQLZielBuchung.Where.Parts.Add(New clSQLQueryNew.clConditionBetween("60005", oCalcterm.FirstDate, oCalcterm.LastDate))
                Dim oBDRow As clRowData = oSQLZielBuchung.GetFirstRowData(Datablock)
                ' With no booking in the period, a new one is prepared on the posten's owner,
                ' dated at period end and labelled with the term.
                If (oBDRow Is Nothing) Then
                    oBDRow = clRowData.GetRowForAddNew(Datablock, xtbl.BD.Table, oRow.Owner)
                    oBDRow.SetFieldData("60005", oCalcterm.LastDate)
                    oBDRow.SetFieldData("60661", oRow.FieldData("P1802", Nothing).ValueInteger)
                    oBDRow.SetFieldData("60008", Settings.DBProps.CounterStartNavType.Value)
                    oBDRow.SetFieldData("60003", "Meldung " & oCalcterm.Term)
                    oBDRow.SetFieldData("60664", oRow.FieldData("P1808", Nothing).ValueString)
                    oBDRow.SetFieldData("60800", oCalcterm.LastDate)
                End If
                ' The value overwrites whatever amount an existing booking held.
                oBDRow.SetFieldData("60004", vDbl)
                oBDRow.Save(Datablock)
            End If
        Next
        ' One feedback line is added after all reports, not one per report.
        If Not lstFeedback Is Nothing Then lstFeedback.Add(_T(""))
    End Sub


    ''' <summary>
    ''' Sums all bookings of one report within the period whose posten type is in lstPosten. A
    ''' missing result (SQL SUM over no rows is NULL) lets callers tell "no bookings" apart from a
    ''' zero total.
    ''' </summary>
    Public Shared Function GetBuchungsSummeByPosten(Datablock As clDataBlock, rdML As clRowData, oCalcterm As clCalcTerms, lstPosten As List(Of String)) As Nullable(Of Decimal)
        ' An empty list returns Nothing before any SQL is built, so the IN clause is never empty.
        If lstPosten.Count = 0 Then Return Nothing

        Dim strSQL As String
        Dim o As Int32 = 0
        ' Interlocked.Increment returns the new value n while o - 1 is n - 1, so Min yields the
        ' pre-increment index: three items give @p0, @p1, @p2.
        Dim lstINPosten As List(Of String) = (From oItem As String In lstPosten
                                              Select "@p" & (System.Math.Min(System.Threading.Interlocked.Increment(o), o - 1))).ToList
        strSQL = "SELECT Sum(BD_BuchungsSumme) " & vbCrLf &
                        "FROM Fonds_BD_Buchungsdaten " & vbCrLf &
                        "INNER JOIN AIFM_PP_PlanPosten ON BD_BuchungsSchluessel = PP_IstKto AND BD_Owner = PP_Owner " & vbCrLf &
                        "INNER JOIN AIFM_PN_PlanAufbau ON PP_ID = PN_PlanPostenID AND PP_Owner = PN_PlanPostenOwner " & vbCrLf &
                        "INNER JOIN AIFM_PL_Planungen ON PN_PlanID = PL_ID AND PN_Owner = PL_Owner " & vbCrLf &
                        "INNER JOIN AIFM_ML_Meldungen ON PL_ID = ML_PlanID AND PL_Owner = ML_Owner " & vbCrLf &
                        "WHERE ML_ID = @MLID " & vbCrLf &
                         "And BD_BuchungsDatum BETWEEN @Von And @Bis" & vbCrLf &
                         "AND PP_Typ IN (" & String.Join(",", lstINPosten) & ")"
        Dim lstP As New List(Of DbParameter)
        lstP.Add(DBLayer.NewParameter("MLID", rdML.FieldData("Q0000", Nothing).ValueString))
        ' The dates are passed as yyyyMMdd strings here, unlike the Date values used in
        ' CalcExRate.
        lstP.Add(DBLayer.NewParameter("Von", oCalcterm.FirstDate.ToString("yyyyMMdd")))
        lstP.Add(DBLayer.NewParameter("Bis", oCalcterm.LastDate.ToString("yyyyMMdd")))

        ' ToList has already built the placeholder names, so reusing o from 0 produces parameter
        ' names matching them one to one.
        For o = 0 To lstPosten.Count - 1
            lstP.Add(DBLayer.NewParameter("p" & (o), lstPosten(o)))
        Next

        Return MakeDecimalNullable(Datablock.GetDataEngine().GetValueFromQuery(strSQL, True, lstP.ToArray, True), , 10)
    End Function


    ''' <summary>
    ''' Update DownstreamFonds cases like PostenMove / Factor * Value
    ''' </summary>
    ''' <param name="Datablock"></param>
    ''' <param name="oCalcterm"></param>
    ''' <param name="strMkID">Can be used to restrict the process to a Fondsmeldung (used by BackgroundJob-ChangeEvent-Processing)</param>
    ''' <param name="oProgress"></param>
    ''' <param name="lstFeedback"></param>
    ''' <remarks>Add BD Rows if required</remarks>
    Public Shared Sub GetFondsValue(Datablock As clDataBlock, oCalcterm As clCalcTerms, Optional strMkID As String = Nothing, Optional oProgress As clProgressCallback = Nothing, Optional ByRef lstFeedback As List(Of String) = Nothing)
        'First get all Fonds-Vermögen PP from relevant Produkte
        Dim oSQL As New clSQLQueryNew(xtbl.PP.Table)
        ' Selects the FONDSVERMOEGEN posten of each product through a custom join map, restricted
        ' to one report head. strMkID only replaces Q3000 when it is Nothing; an empty string is
        ' used as is.
        oSQL.From.AddTable(xtbl.PR.Table, JOIN_TYPE.INNER_JOIN, New mdFieldmap.JoinMapEntry("21", "P1", "21000", "P1999", "21000", "P1999", "", False, False, False, False, False, False))
        oSQL.From.AddTable(xtbl.PL.Table, JOIN_TYPE.INNER_JOIN)
        oSQL.From.AddTable(xtbl.ML.Table, JOIN_TYPE.INNER_JOIN)
        oSQL.Where.AddSimplePart("P16P5", "FONDSVERMOEGEN")
        oSQL.Where.AddSimplePart("Q06Q3", If(strMkID, Datablock("Q3000").ValueString))

        Dim oProg As clProgressCallback
        ' Without a caller progress, a standalone one is sized by running the posten query once
        ' more. A caller progress that was already cancelled stops the method before anything is
        ' written.
        If (oProgress Is Nothing) Then
            oProg = New clProgressCallback(oSQL.GetRowDataList(Datablock).Count)
        ElseIf oProgress.UserTerminated Then
            Exit Sub
        Else
            oProg = oProgress.SubProgress(1, _T("Fondsvermögen übertragen"))
        End If

        For Each oRow As clRowData In oSQL.GetRowDataList(Datablock)
            Try
                oProg.Increment(1, oRow.Owner & " | " & oRow.FieldData("P1800", Nothing).ValueString)
                ' The sum negates the five liability types and keeps the asset types positive.
                ' Example: BANKGUTHABEN 1000 and KREDITE 300 give 700.
                Dim strSQL As String = "Select SUM(Fondsvermoegen)
	From (
		Select distinct PP_ID, PP_Typ, Fondsvermoegen = BD_BuchungsSumme * (Case
		When PP_Typ In ('VERB_WP_LEIH_GESCH', 'SONSTIGE_VERBINDLICHKEITEN/ZINSEN_AUFGELAUFEN','KREDITE', 'SONSTIGE_VERBINDLICHKEITEN/SONSTIGE','DERIVATE_PASSIVA')
		Then -1
		Else 1 End)
		From AIFM_PP_PlanPosten
		INNER Join Fonds_BD_Buchungsdaten On PP_IstKto = BD_BuchungsSchluessel And PP_Owner = BD_Owner
		Where PP_Typ In (
			'WERTPAPIERE/MIT_ISIN', 'WERTPAPIERE/OHNE_ISIN','BANKGUTHABEN','BETEILIGUNG_IMMOGESELLSCHAFT','BETEILIGUNG_OEPP','BETEILIGUNG_SONST','CONTAINER','DARL_IMMO_GES','DERIVATE_AKTIVA',
			'ENERGIE_ANLAGEN','FORD_WP_LEIH_GESCH','GRUNDSTUECKE_BEBAUT','GRUNDSTUECKE_UNBEBAUT','LUFTFAHRZEUGE','SCHIFFE',
			'SCHULDSCHEINDARLEHEN','SONST_FORDERUNGEN','SONSTIGE_NF_VERM','SONSTIGES_VERMOEGEN/FORDERUNGEN','SONSTIGES_VERMOEGEN/SONSTIGE',
			'SONSTIGES_VERMOEGEN/ZINSEN_EINLAGEN','SONSTIGES_VERMOEGEN/ZINSEN_WERTPAPIERE','UNVERBR_DARL_FORD','VERB_WP_LEIH_GESCH', 'SONSTIGE_VERBINDLICHKEITEN/ZINSEN_AUFGELAUFEN','KREDITE', 'SONSTIGE_VERBINDLICHKEITEN/SONSTIGE','DERIVATE_PASSIVA'
		)
		And BD_Owner = @Produkt
		And BD_BuchungsDatum BETWEEN @Von And @Bis
	) tmp"


                Dim dblFV As Decimal = MakeDecimal(Datablock.GetDataEngine().GetValueFromQuery(strSQL, True, New DbParameter() {mdGlobals.DBLayer.NewParameter("Produkt", oRow.Owner), mdGlobals.DBLayer.NewParameter("von", oCalcterm.FirstDate.ToString("yyyyMMdd")), mdGlobals.DBLayer.NewParameter("bis", oCalcterm.LastDate.ToString("yyyyMMdd"))}, True))

                'Check Booking
                Dim oBDSQL As New clSQLQueryNew(xtbl.BD.Table)
                oBDSQL.From.AddTable(xtbl.PP.Table, JOIN_TYPE.INNER_JOIN)
                oBDSQL.From.AddTable(xtbl.PR.Table, JOIN_TYPE.INNER_JOIN)
                oBDSQL.Where.AddSimplePart("P16P5", "FONDSVERMOEGEN")
                oBDSQL.Where.AddSimplePart("60999", oRow.Owner)
                oBDSQL.Where.Parts.Add(New clSQLQueryNew.clConditionBetween("60005", oCalcterm.FirstDate, oCalcterm.LastDate))
                ' Looks for an existing FONDSVERMOEGEN booking of this product within the period
                ' to update instead of adding a second one.
                If oBDSQL.GetRowDataList(Datablock).Count = 0 Then
                    Dim newRow As clRowData = clRowData.GetRowForAddNew(Datablock, xtbl.BD.Table, oRow.Owner)
                    ' New rows are marked as prepared for adding before their fields are filled
                    ' and saved.
                    newRow.Status = clRowData.enRowStatus.enPreparedForAdding
                    newRow.SetFieldData("60005", oCalcterm.LastDate)
                    newRow.SetFieldData("60661", oRow.FieldData("P1802", Nothing).ValueInteger)
                    newRow.SetFieldData("60004", dblFV)
                    newRow.SetFieldData("60008", Settings.DBProps.CounterStartNavType.Value)
                    newRow.SetFieldData("60003", "Meldung " & oCalcterm.Term)
                    newRow.SetFieldData("60664", oRow.FieldData("P1808", Nothing).ValueString)
                    newRow.SetFieldData("60800", oCalcterm.LastDate)
                    newRow.Save(Datablock)
                Else
                    ' When several bookings match, only the first is updated.
                    Dim oBDRow As clRowData = oBDSQL.GetFirstRowData(Datablock)
                    oBDRow.SetFieldData("60004", dblFV)
                    ' Field 60811 is derived back from the EUR amount. For EUR or blank it is
                    ' equal. Otherwise it is divided by the stored 60812, for example 1100 / 1.1 =
                    ' 1000.00 rounded to 2 places. Without a stored 60812, the ECB rate at period
                    ' end is used instead, or 1 if none exists.
                    If oBDRow.FieldData("60364", Nothing).ValueString.Trim.IsAnyOfCI("EUR", "") Then
                        oBDRow.SetFieldData("60811", dblFV)
                    ElseIf oBDRow.FieldData("60812", Nothing).ValueDecimalNullable.HasValue Then
                        oBDRow.SetFieldData("60811", RoundKfmDec(dblFV / oBDRow.FieldData("60812", Nothing).ValueDecimal, 2))
                    Else
                        Dim oRate As clExchangeRate = clExchangeRate.GetExchangeRate(Datablock, oCalcterm.LastDate, "ECB", oBDRow.FieldData("60364", Nothing).ValueString, "EUR")

                        Dim dblRate As Decimal = If(oRate Is Nothing, 1, oRate.Rate)
                        oBDRow.SetFieldData("60811", RoundKfmDec(dblFV / dblRate, 2))
                    End If
                    oBDRow.SetFieldData("60003", "Meldung " & oCalcterm.Term)
                    ' The row is set back to ready before saving.
                    oBDRow.Status = clRowData.enRowStatus.enReady
                    oBDRow.Save(Datablock)
                End If

                ' Cancelling is checked after the current row is saved and is passed on to the
                ' caller's progress so outer loops stop too.
                If oProg.UserTerminated Then
                    If Not oProgress Is Nothing Then oProgress.Terminate()
                    Exit For
                End If
            Catch ex As Exception
                ' A failing product is reported and the loop moves on to the next one.
                ShowError(ex, _TF("Die Verarbeitung wurde abgebrochen bei Datensatz {0}", oRow.Identifier.ToString), True)
            End Try
        Next
        oProg.Done(True)
        ' Without a feedback list, the result is shown as a dialog; otherwise it is appended for
        ' the caller.
        If lstFeedback Is Nothing Then
            mdTools.ShowInfo(CType(Nothing, clFormWrapper), _T(""), _T(""))
        Else
            lstFeedback.Add(_T(""))
        End If
    End Sub


    ''' <summary>
    ''' Only "InvV_10390" under the new scheme can return True. An owner already in the dictionary
    ''' returns True at once. Otherwise a changed value or changed core data triggers a lookup of
    ''' that owner's report row under the current head and type.
    ''' </summary>
    Public Shared Function CheckChangeReportValues(DataBlock As clDataBlock, strOwner As String, strReportingType As String, dValue As Nullable(Of Decimal), dLastValue As Nullable(Of Decimal), ByRef dictAenderungsmeldugen As Dictionary(Of String, clRowData), ByRef lstCheckedCoreData As List(Of String)) As Boolean
        If mdTools.IsEmpty(strOwner) Then Return False

        Select Case strReportingType
            Case "InvV_10390"
                If IsNewScheme(DataBlock) Then
                    If dictAenderungsmeldugen.ContainsKey(strOwner) Then
                        Return True
                    ElseIf ((dValue.HasValue AndAlso dLastValue.HasValue) AndAlso (dValue.Value <> dLastValue.Value)) OrElse clReportingInvV1039x.CheckChangeReportCoreData(DataBlock, strOwner, lstCheckedCoreData) Then
                        Dim oSQl As New clSQLQueryNew(xtbl.ML.Table)
                        oSQl.Fields.AddRange(xtbl.ML.Table.Fields)
                        oSQl.From.AddTable(xtbl.PL.Table, JOIN_TYPE.INNER_JOIN)
                        oSQl.Where.AddSimplePart("Q06Q3", DataBlock("Q3000").ValueString)
                        oSQl.Where.AddSimplePart("P06Q2", strReportingType)
                        oSQl.Where.AddSimplePart("P0621", strOwner)
                        Dim rowML As clRowData = oSQl.GetFirstRowData(DataBlock)
                        If Not rowML Is Nothing Then
                            dictAenderungsmeldugen.AddOrSet(strOwner, rowML)
                        End If
                        ' Returns True even when no report row was found, in which case nothing is
                        ' added to the dictionary.
                        Return True
                    End If
                End If
        End Select
        Return False
    End Function

    ''' <summary>
    ''' Compares fields Q0815, Q0816 and Q0015 of the current and previous report as strings. Any
    ''' difference, or changed core data, means True. If either report row is Nothing, only the
    ''' core-data check decides, using a fresh list on every call.
    ''' </summary>
    Public Shared Function CheckChangeReportPart(DataBlock As clDataBlock, strOwner As String, strReportingType As String, rdML As clRowData, rdLastML As clRowData) As Boolean
        If mdTools.IsEmpty(strOwner) Then Return False

        Select Case strReportingType
            Case "InvV_10390"
                Dim blnChanged As Boolean = False
                If Not rdML Is Nothing AndAlso Not rdLastML Is Nothing Then
                    For Each strField As String In {"Q0815", "Q0816", "Q0015"}
                        If rdML.FieldData(strField, Nothing).ValueString <> rdLastML.FieldData(strField, Nothing).ValueString Then
                            blnChanged = True
                        End If
                    Next
                End If
                If Not blnChanged AndAlso Not CheckChangeReportCoreData(DataBlock, strOwner, New List(Of String)) Then Return False
                Return True
        End Select

        Return False
    End Function

    'Daten für die sich das Prüfdatum innerhalb des Zeitraums der Meldung befindet
    Public Shared Function GetChangeReportCoreDataFieldsToCheck(strTableID As String) As String()
        ' Maps a table ID to the fields checked for changes; only tables "21" and "B0" have
        ' entries.
        Select Case strTableID
            Case "21"
                Return {"21858", "216B0", "21843", "21608", "21863", "21864", "21865", "21866", "21862", "21868", "21869", "21859", "21421", "21417", "21418", "21419", "21420"}
            Case "B0"
                Return {"B0870", "B0860", "B0807", "B0809", "B0810"}
            Case Else
                ' Other tables return Nothing rather than an empty array, so callers must test for
                ' Nothing.
                Return Nothing
        End Select
    End Function

End Class
