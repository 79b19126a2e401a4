' Loads per-carer commission summaries for one company and calculation term, then acts on the
' carers a user has checked in that list. GetPayList builds one query in either of two booking
' schemes, chosen by Settings.DBProps.UseNewProvBookingSystem. It streams the rows into clCarerSum
' objects with their transactions and then attaches receipt IDs. The returned list carries Company
' and CalcTerm, which CreateSEPA, StartPayout and DeleteProv read later. CreateSEPA turns checked
' positive transfer amounts into a payment file, StartPayout turns their OPOS bookings into Soll
' postings, and DeleteProv and DeleteReceipts each remove data inside one database transaction.
Imports System.Data.Common
Imports eAgentur.eAgenturGlobals
Imports eAgentur.Fonds
Imports eAgentur.Net.BankTools
Imports eAgentur.Net.BankTools.mdBankToolGlobal
Imports eAgentur.Net.Tools
Imports Microsoft.Data.SqlClient

''' <summary>
''' Holds one clCarerSum per carer. The instance methods act only on entries whose Checked flag is
''' set, except GetPrintList, which also counts problems on unchecked entries, and GetItem, which
''' searches all entries.
''' </summary>
Public Class clCarerSumList
    Inherits clBindingListView(Of clCarerSum)

    ''' <summary>
    ''' GetPayList fills Company and CalcTerm. They must be set before CreateSEPA, StartPayout or
    ''' DeleteProv run, because those methods read the bank account, account keys, short name,
    ''' identifier and term dates from them.
    ''' </summary>
    Public Company As clCompany
    Public Currency As String
    Public CalcTerm As clCalcTerms

    ''' <summary>
    ''' Returns the summaries for bookings dated within oCalcTerm's first and last date for
    ''' oCompany. If anything outside the row loops throws, it shows the error and returns Nothing.
    ''' arrLimitToCarerIDs restricts the carers and strCurrency restricts the currency. nTransaction
    ''' restricts the result to one transaction number and is only used when UseNewProvBookingSystem
    ''' is on.
    ''' </summary>
    Public Shared Function GetPayList(DataBlock As clDataBlock, oCompany As clCompany, oCalcTerm As clCalcTerms, Optional arrLimitToCarerIDs As List(Of String) = Nothing, Optional strCurrency As String = Nothing, Optional nTransaction As Nullable(Of Integer) = Nothing) As clCarerSumList

        Dim oSumListSQL As New clSQLQuery(DataBlock)
        Dim oSumSQL As clSQLQuery
        ' oLastClientID and oCarerSum carry the previous row's carer across reader iterations.
        ' Consecutive rows with the same key therefore add transactions to one summary.
        Dim oLastClientID As clRowIdentifier = Nothing
        Dim oCarerSum As clCarerSum = Nothing
        Dim oCarerTrans As clCarerSum.clTrans

        Dim oSumList As New clCarerSumList
        oSumList.Company = oCompany
        oSumList.CalcTerm = oCalcTerm

        Try
            ' The UseNewProvBookingSystem branch reads BD joined to BZ and BE with PB left-joined.
            ' The other branch reads BB joined to BE. Both lay out columns as key, remaining list
            ' fields, opening Vorschuss balance, then transaction fields.
            If Settings.DBProps.UseNewProvBookingSystem.Value Then
                Dim oSQL As New clSQLQueryNew(xtbl.BD.Table)
                oSQL.From.AddTable(xtbl.BZ.Table, mdPublicEnums.JOIN_TYPE.INNER_JOIN)
                oSQL.From.AddTable(xtbl.BE.Table, mdPublicEnums.JOIN_TYPE.INNER_JOIN)
                oSQL.From.AddTable(xtbl.PB.Table, mdPublicEnums.JOIN_TYPE.LEFT_JOIN)
                oSQL.Where.Parts.Add(New clSQLQueryNew.clConditionBetween(xtbl.BD.BuchungsDatum, oCalcTerm.FirstDate, oCalcTerm.LastDate))
                ' Without nTransaction, every transaction in the term is read.
                If nTransaction.HasValue Then
                    oSQL.Where.AddSimplePart(xtbl.BD.Transaction, nTransaction.Value)
                End If
                oSQL.Where.AddSimplePart(xtbl.BD.Owner, oCompany.Key)

                ' In this branch an empty or missing carer list means no restriction. Otherwise
                ' BD.TargetID must be one of the BZ IDs whose TargetID is a listed carer, with
                ' target table "50" and BE's default owner.
                If arrLimitToCarerIDs IsNot Nothing AndAlso arrLimitToCarerIDs.Count > 0 Then
                    Dim oVermittlerSQL As New clSQLQueryNew(xtbl.BZ.Table)
                    oVermittlerSQL.Fields.Add(xtbl.BZ.ID)
                    oVermittlerSQL.Where.Parts.Add(New clSQLQueryNew.clConditionIn(xtbl.BZ.TargetID, arrLimitToCarerIDs.ToArray()))
                    oVermittlerSQL.Where.AddSimplePart(xtbl.BZ.TargetTable, "50")
                    oVermittlerSQL.Where.AddSimplePart(xtbl.BZ.TargetOwner, xtbl.BE.Table.DefaultOwner)
                    oSQL.Where.AddSimpleInPart(xtbl.BD.TargetID, oVermittlerSQL)
                End If

                ' useFW switches the amount, currency and sort columns, and the balance function,
                ' to their foreign-currency forms. It becomes True only when the requested
                ' currency differs from the accounting mandator's currency. An empty strCurrency
                ' adds no currency filter and keeps the domestic columns. Example: mandator
                ' currency EUR with strCurrency "USD" filters FWCurrency = USD and FWBuchung =
                ' True.
                Dim useFW As Boolean = False
                If IsNotEmpty(strCurrency) Then
                    If oCompany.AccountingMandator.Currency = strCurrency Then
                        oSQL.Where.AddSimplePart(xtbl.BD.Currency, strCurrency)
                        oSQL.Where.AddSimplePart(xtbl.BD.FWBuchung, False)
                    Else
                        oSQL.Where.AddSimplePart(xtbl.BD.FWCurrency, strCurrency)
                        oSQL.Where.AddSimplePart(xtbl.BD.FWBuchung, True)
                        useFW = True
                    End If
                End If

                ' The list fields for table "50" come first in the select list. The loop treats
                ' the first of them as the carer key and joins the rest into Name, so their count
                ' fixes the offset of every later column.
                Dim arrSumFields = Settings.DBProps.DefaultListFields("50", True)
                oSQL.Fields.AddRange(arrSumFields)

                ' Single quotes are doubled because both values are pasted as literals into the
                ' subquery text below, so A'B becomes A''B. A missing value becomes an empty
                ' literal.
                Dim strCurrencySql As String = If(strCurrency, "").Replace("'", "''")
                Dim strCompanyKeySql As String = If(oCompany.Key, "").Replace("'", "''")

                ' The extra column, aliased Vorschuss, calls a database function per row with the
                ' BZ ID and owner, the company key, the Vorschuss saldo type and the day before
                ' the term's first date. The foreign variant also passes the requested currency.
                ' The value becomes the carer's StandVorschussVorher.
                If useFW Then
                    oSQL.Fields.Add(New clSQLQueryNew.clAdvancedSubqueryField($"SELECT dbo.SaldoFWWithTarget('{strCurrencySql}', {xtbl.BZ.Table.SQLTableName}.{mdGlobals.FieldMap.Item(xtbl.BZ.ID).RealFieldName}, {xtbl.BZ.Table.SQLTableName}.{mdGlobals.FieldMap.Item(xtbl.BZ.Owner).RealFieldName}, '{strCompanyKeySql}', {MakeInt(clCarerSum.enSaldoType.Vorschuss)}, {DBLayer.SQLDateParameterObject(ShiftDate(oCalcTerm.FirstDate, -1))}, NULL)", "Vorschuss"))
                Else
                    oSQL.Fields.Add(New clSQLQueryNew.clAdvancedSubqueryField($"SELECT dbo.SaldoWithTarget({xtbl.BZ.Table.SQLTableName}.{mdGlobals.FieldMap.Item(xtbl.BZ.ID).RealFieldName}, {xtbl.BZ.Table.SQLTableName}.{mdGlobals.FieldMap.Item(xtbl.BZ.Owner).RealFieldName}, '{strCompanyKeySql}', {MakeInt(clCarerSum.enSaldoType.Vorschuss)}, {DBLayer.SQLDateParameterObject(ShiftDate(oCalcTerm.FirstDate, -1))}, NULL)", "Vorschuss"))
                End If

                oSQL.Fields.AddRange({xtbl.BD.ID, xtbl.BD.Owner, xtbl.BD.BuchungsSchluessel, xtbl.BD.Gegenkonto, xtbl.BD.BuchungsText, If(useFW, xtbl.BD.FWBuchungsSumme, xtbl.BD.BuchungsSumme), If(useFW, xtbl.BD.FWCurrency, xtbl.BD.Currency), xtbl.BD.VAT})
                oSQL.Fields.Add(New clSQLQueryNew.clConstantField("0", "AutoGenerated"))
                oSQL.Fields.AddRange({xtbl.BD.BelegNr, xtbl.BD.Transaction, xtbl.BD.BuchungsDatum})
                ' Sorting by BE.BeNr first keeps each carer's rows together, which the grouping in
                ' the loop depends on. Within a carer, rows follow currency, then booking key.
                oSQL.Sort.Add(New clSQLQueryNew.clSortList.clSortListEntry(xtbl.BE.BeNr, Nothing, False))
                oSQL.Sort.Add(New clSQLQueryNew.clSortList.clSortListEntry(If(useFW, xtbl.BD.FWCurrency, xtbl.BD.Currency), Nothing, False))
                oSQL.Sort.Add(New clSQLQueryNew.clSortList.clSortListEntry(xtbl.BD.BuchungsSchluessel, Nothing, False))

                ' DISTINCT collapses rows that would otherwise repeat identically through the
                ' joins.
                oSQL.Distinct = True
                ' The currency map and the company's transaction types are loaded once, and the
                ' same instances go to every summary.
                Dim regularCurrencies = GetPayOutCurrencies(DataBlock)
                Dim transactionType = GetCompanyTransactionTypes(DataBlock, oCompany)
                ' The hourglass stays active until the Using block ends, which includes the
                ' receipt lookups below.
                Using HourGlass As mdHourglass.clHourGlassData = mdHourglass.SetHourglass()

                    Dim myDataReader As DbDataReader =
                        DataBlock.GetDataEngine().GetDataReaderFromQuery(oSQL)

                    Try
                        ' Column walk, example with three list fields: column 0 is the key, and
                        ' columns 1 and 2 are joined with ", " into Name. Column 3 is the
                        ' Vorschuss balance, and transaction data starts at column 4.
                        While myDataReader.Read
                            Dim intCount As Integer = 0
                            Dim strClientKey As String = MakeText(myDataReader.GetValue(intCount)) : intCount += 1

                            ' A key that differs from the previous row's starts a new summary and
                            ' appends it; the same key reuses oCarerSum. A key that reappears
                            ' after another carer would produce a second summary, which is why
                            ' rows must arrive grouped by carer.
                            If oLastClientID Is Nothing OrElse oLastClientID.Key <> strClientKey Then
                                oLastClientID = New clRowIdentifier(strClientKey, xtbl.BE.Table.DefaultOwner, xtbl.BE.Table)
                                oCarerSum = New clCarerSum(oLastClientID)
                                While intCount < arrSumFields.Length
                                    If IsNotEmpty(oCarerSum.Name) Then
                                        oCarerSum.Name &= ", "
                                    End If
                                    oCarerSum.Name &= MakeText(myDataReader.GetValue(intCount)) : intCount += 1
                                End While
                                oCarerSum.CalcTerm = oCalcTerm
                                oCarerSum.StandVorschussVorher = MakeDecimal(myDataReader.GetValue(intCount)) : intCount += 1
                                oCarerSum.Company = oCompany
                                oCarerSum.Currencies = regularCurrencies
                                oCarerSum.TransactionTypes = transactionType
                                ' The requested currency, possibly Nothing, is stored on each
                                ' summary. The BB branch does not set this property.
                                oCarerSum.Currency = strCurrency

                                oSumList.Add(oCarerSum)
                            Else
                                ' A repeated carer skips the key, name and balance columns. With
                                ' three list fields the index jumps to 4, the first transaction
                                ' column.
                                intCount = arrSumFields.Length + 1
                            End If

                            ' The transaction identifier takes both ID and owner from the row.
                            ' Every following read advances intCount by one and must follow the
                            ' field order added above.
                            Dim oTransID As New clRowIdentifier(myDataReader.GetValue(intCount).ToString(), myDataReader.GetValue(intCount + 1).ToString(), xtbl.BD.Table) : intCount += 2
                            oCarerTrans = New clCarerSum.clTrans(oTransID)
                            oCarerTrans.Type = MakeInt(myDataReader.GetValue(intCount)) : intCount += 1
                            oCarerTrans.ContraType = MakeInt(myDataReader.GetValue(intCount)) : intCount += 1
                            oCarerTrans.TransText = MakeText(myDataReader.GetValue(intCount)) : intCount += 1
                            oCarerTrans.Value = MakeDecimal(myDataReader.GetValue(intCount)) : intCount += 1
                            oCarerTrans.Currency = MakeText(myDataReader.GetValue(intCount)) : intCount += 1
                            oCarerTrans.VAT = MakeDecimal(myDataReader.GetValue(intCount)) : intCount += 1
                            oCarerTrans.AutoGenerated = MakeBool(myDataReader.GetValue(intCount)) : intCount += 1
                            oCarerTrans.DocumentNo = MakeText(myDataReader.GetValue(intCount)) : intCount += 1
                            oCarerTrans.TransNo = MakeInt(myDataReader.GetValue(intCount)) : intCount += 1
                            oCarerTrans.TransDate = MakeDate(myDataReader.GetValue(intCount)) : intCount += 1
                            ' Each row contributes exactly one transaction to the summary that is
                            ' current at that point.
                            oCarerSum.AddRemoveTrans(oCarerTrans, False)
                        End While
                    Catch ex As Exception
                        ' Any failure while reading ends the loop. The exception goes to
                        ' SilentlyIgnoreException, and the summaries built so far are still
                        ' post-processed and returned.
                        SilentlyIgnoreException(ex)
                    Finally
                        ' Closing in Finally releases the reader whether the loop ended normally
                        ' or by an exception.
                        myDataReader.Close()
                    End Try

                    ' Post-processing runs after the reader is closed. The receipt lookups issue
                    ' their own query for each summary that has a receipt number.
                    For Each osum In oSumList
                        ' A failed CheckOK appends an error to Status instead of replacing it. The
                        ' summary stays in the list and keeps its Checked state.
                        If osum.CheckOK = False Then
                            osum.Status &= _T("Fehler: Die Quersumme ist nicht Null, Belege können nicht gedruckt werden.")
                        End If
                        ' Only summaries with a receipt number get a ReceiptID, which
                        ' DeleteReceipts relies on later.
                        If Not String.IsNullOrEmpty(osum.BelegNr) Then
                            If Settings.DBProps.UseCentralEvents.Value = True Then
                                ' With central events, the receipt is the first event-reference
                                ' row for this carer whose event is "Beleg" and whose document
                                ' number equals BelegNr. A failing lookup is logged and leaves
                                ' ReceiptID unset for this carer only.
                                Dim oQueryForFill As clSQLQueryNew = clEventReference.GetQueryForFill(New clRowIdentifier(osum.BeNr, xtbl.BE.Table), Nothing, clEventReference.enFilesSelect.All)
                                oQueryForFill.Where.AddSimplePart(xtbl.EE.Event, "Beleg")
                                oQueryForFill.Where.AddSimplePart(xtbl.FI.DocumentNr, osum.BelegNr)

                                Try
                                    Dim row = oQueryForFill.GetHierarchicalRowDataList(DataBlock).FirstOrDefault()
                                    If row IsNot Nothing Then
                                        osum.ReceiptID = row.Key
                                    End If
                                Catch ex As Exception
                                    LogException($"{NameOf(clCarerSumList)}.{NameOf(GetPayList)}() at GetHierarchicalRowDataList", ex)
                                End Try
                            Else

                                ' Without central events the receipt is a DO row for the
                                ' intermediary and receipt number whose Invalidated is null. Only
                                ' the first row in ID order is used.
                                Dim oReceipts As New clSQLQuery(DataBlock)
                                oReceipts.AddFields({xtbl.DO.ID, xtbl.DO.Uploaded})
                                oReceipts.AddSimpleWhereClause(xtbl.DO.BeNr, osum.BeNr)
                                oReceipts.AddSimpleWhereClause(xtbl.DO.DocumentNr, osum.BelegNr)
                                oReceipts.AddSimpleWhereClause(xtbl.DO.Invalidated, Nothing, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, mdPublicEnums.enClause_Operator.Clause_IS)
                                oReceipts.AddOrderClause(xtbl.DO.ID, True)
                                oReceipts.MaxRecords = 1
                                Dim oT As DataTable = DataBlock.GetDataEngine().GetDataTableFromQuery(oReceipts.SQL)
                                If oT.Rows.Count > 0 Then
                                    osum.ReceiptID = MakeText(oT.Rows(0)(0))
                                    ' A null Uploaded leaves Uploaded as Nothing instead of
                                    ' DBNull.
                                    osum.Uploaded = IIf(oT.Rows(0)(1) Is DBNull.Value, Nothing, oT.Rows(0)(1))
                                End If
                            End If
                        End If
                    Next

                    ' Returning inside the Using still releases the hourglass on the way out.
                    Return oSumList

                End Using
            Else
                ' In this branch the company is matched on Zahlfirma by ShortName rather than by
                ' key. Currency is matched directly on BB.Currency, with no foreign-currency
                ' distinction.
                oSumListSQL.StatementType = clSQLQuery.STATEMENT_TYPE.TYPE_SELECT
                oSumListSQL.AddSimpleWhereClause(xtbl.BB.BuchungsDatum, {oCalcTerm.FirstDate, oCalcTerm.LastDate}, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, mdPublicEnums.enClause_Operator.Clause_Between)
                oSumListSQL.AddSimpleWhereClause(xtbl.BB.Zahlfirma, oCompany.ShortName)
                If IsNotEmpty(strCurrency) Then
                    oSumListSQL.AddSimpleWhereClause(xtbl.BB.Currency, strCurrency)
                End If

                ' Here only Nothing means unrestricted. An empty list gets the placeholder key
                ' added to the caller's own list, so the IN clause is not empty and matches no
                ' real carer.
                If arrLimitToCarerIDs IsNot Nothing Then
                    If arrLimitToCarerIDs.Count = 0 Then
                        arrLimitToCarerIDs.Add("##__DUMMY__##")
                    End If
                    oSumListSQL.AddSimpleWhereClause(xtbl.BB.BeNr, arrLimitToCarerIDs.ToArray(), "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, mdPublicEnums.enClause_Operator.Clause_IN)
                End If

                Dim arrCurrency = GetPayOutCurrencies(DataBlock)
                ' Summaries in this branch receive carer transaction types through Types, not
                ' company transaction types through TransactionTypes.
                Dim arrType = GetCarerTransactionTypes(DataBlock)

                Dim arrSumFields = Settings.DBProps.DefaultListFields("50", True)

                oSumListSQL.AddFields(arrSumFields)

                ' The correlated subquery sums BuchungsSumme over this carer's BB rows that meet
                ' three conditions: the booking key is one of the company's two Vorschuss
                ' accounts, the paying company is the same, and the date is before the term's
                ' first date. It is added in parentheses as a prepared column directly after the
                ' list fields.
                oSumSQL = New clSQLQuery(DataBlock)
                oSumSQL.StatementType = clSQLQuery.STATEMENT_TYPE.TYPE_SELECTGROUP
                oSumSQL.AddField(xtbl.BB.BuchungsSumme, "", clSQLQuery.GROUPFUNC.GROUPFUNC_DOMSum, clSQLQuery.enExpressionType.NormalField)
                oSumSQL.AddSimpleWhereClause(xtbl.BB.BeNr, xtbl.BE.BeNr, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, mdPublicEnums.enClause_Operator.Clause_Equals, mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_AND, True)
                oSumSQL.AddSimpleWhereClause(xtbl.BB.BuchungsSchluessel, {oCompany.CompKontoVorschuss, oCompany.CompKontoVorschussAusgleich}, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, mdPublicEnums.enClause_Operator.Clause_IN)
                oSumSQL.AddSimpleWhereClause(xtbl.BB.Zahlfirma, oCompany.ShortName)
                oSumSQL.AddSimpleWhereClause(xtbl.BB.BuchungsDatum, oCalcTerm.FirstDate, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, mdPublicEnums.enClause_Operator.Clause_LessThan)
                oSumListSQL.AddField($"({oSumSQL.SQL})", "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, clSQLQuery.enExpressionType.PreparedData)
                ' Only one ID column is read here, and the owner is BB's default owner.
                ' BuchungsSchluessel fills Type and there is no contra-account column, so the
                ' reads below are two columns shorter than in the other branch.
                oSumListSQL.AddFields({xtbl.BB.ID, xtbl.BB.BuchungsSchluessel, xtbl.BB.BuchungsText, xtbl.BB.BuchungsSumme, xtbl.BB.Currency, xtbl.BB.VAT, xtbl.BB.AutoGenerated, xtbl.BB.DocumentNr, xtbl.BB.Transaction, xtbl.BB.BuchungsDatum})
                oSumListSQL.AddOrderClause(xtbl.BE.BeNr)
                oSumListSQL.AddOrderClause(xtbl.BB.Currency)
                oSumListSQL.AddOrderClause(xtbl.BB.BuchungsSchluessel)
                ' The inner join of table "50" to "51" on BeNr means only carers with at least one
                ' booking in the term appear.
                oSumListSQL.SetupJoin("50", xtbl.BE.BeNr, "51", xtbl.BB.BeNr, mdPublicEnums.enClause_Operator.Clause_Equals, mdPublicEnums.JOIN_TYPE.INNER_JOIN)

                Using HourGlass As mdHourglass.clHourGlassData = mdHourglass.SetHourglass()
                    Dim users As New List(Of String)
                    Dim myDataReader As DbDataReader =
                        DataBlock.GetDataEngine().GetDataReaderFromQuery(oSumListSQL)

                    Try
                        ' The grouping and column walk match the other branch's loop, minus the
                        ' owner and ContraType columns.
                        While myDataReader.Read
                            Dim intCount As Integer = 0
                            Dim strClientKey As String = MakeText(myDataReader.GetValue(intCount)) : intCount += 1

                            If oLastClientID Is Nothing OrElse oLastClientID.Key <> strClientKey Then
                                oLastClientID = New clRowIdentifier(strClientKey, xtbl.BE.Table.DefaultOwner, xtbl.BE.Table)
                                oCarerSum = New clCarerSum(oLastClientID)
                                While intCount < arrSumFields.Length
                                    If IsNotEmpty(oCarerSum.Name) Then
                                        oCarerSum.Name &= ", "
                                    End If
                                    oCarerSum.Name &= MakeText(myDataReader.GetValue(intCount)) : intCount += 1
                                End While
                                oCarerSum.CalcTerm = oCalcTerm
                                oCarerSum.StandVorschussVorher = MakeDecimal(myDataReader.GetValue(intCount)) : intCount += 1
                                oCarerSum.Company = oCompany
                                oCarerSum.Currencies = arrCurrency
                                oCarerSum.Types = arrType

                                oSumList.Add(oCarerSum)

                            Else
                                intCount = arrSumFields.Length + 1
                            End If

                            Dim oTransID As New clRowIdentifier(myDataReader.GetValue(intCount).ToString(), xtbl.BB.Table.DefaultOwner, xtbl.BB.Table) : intCount += 1
                            oCarerTrans = New clCarerSum.clTrans(oTransID)
                            oCarerTrans.Type = MakeInt(myDataReader.GetValue(intCount)) : intCount += 1
                            oCarerTrans.TransText = MakeText(myDataReader.GetValue(intCount)) : intCount += 1
                            oCarerTrans.Value = MakeDecimal(myDataReader.GetValue(intCount)) : intCount += 1
                            oCarerTrans.Currency = MakeText(myDataReader.GetValue(intCount)) : intCount += 1
                            oCarerTrans.VAT = MakeDecimal(myDataReader.GetValue(intCount)) : intCount += 1
                            oCarerTrans.AutoGenerated = MakeBool(myDataReader.GetValue(intCount)) : intCount += 1
                            oCarerTrans.DocumentNo = MakeText(myDataReader.GetValue(intCount)) : intCount += 1
                            oCarerTrans.TransNo = MakeInt(myDataReader.GetValue(intCount)) : intCount += 1
                            oCarerTrans.TransDate = MakeDate(myDataReader.GetValue(intCount)) : intCount += 1
                            oCarerSum.AddRemoveTrans(oCarerTrans, False)
                        End While
                    Catch ex As Exception
                        SilentlyIgnoreException(ex)
                    Finally
                        myDataReader.Close()
                    End Try

                    For Each osum In oSumList
                        If osum.CheckOK = False Then
                            osum.Status &= _T("Fehler: Die Quersumme ist nicht Null, Belege können nicht gedruckt werden.")
                        End If
                        If Not String.IsNullOrEmpty(osum.BelegNr) Then
                            If Settings.DBProps.UseCentralEvents.Value = True Then
                                Dim oQueryForFill As clSQLQueryNew = clEventReference.GetQueryForFill(New clRowIdentifier(osum.BeNr, xtbl.BE.Table), Nothing, clEventReference.enFilesSelect.All)
                                oQueryForFill.Where.AddSimplePart(xtbl.EE.Event, "Beleg")
                                oQueryForFill.Where.AddSimplePart(xtbl.FI.DocumentNr, osum.BelegNr)

                                Try
                                    Dim row = oQueryForFill.GetHierarchicalRowDataList(DataBlock).FirstOrDefault()
                                    If row IsNot Nothing Then
                                        osum.ReceiptID = row.Key
                                    End If
                                Catch ex As Exception
                                    LogException($"{NameOf(clCarerSumList)}.{NameOf(GetPayList)}() at GetHierarchicalRowDataList", ex)
                                End Try

                            Else

                                Dim oReceipts As New clSQLQuery(DataBlock)
                                oReceipts.AddFields({xtbl.DO.ID, xtbl.DO.Uploaded})
                                oReceipts.AddSimpleWhereClause(xtbl.DO.BeNr, osum.BeNr)
                                oReceipts.AddSimpleWhereClause(xtbl.DO.DocumentNr, osum.BelegNr)
                                oReceipts.AddSimpleWhereClause(xtbl.DO.Invalidated, Nothing, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, mdPublicEnums.enClause_Operator.Clause_IS)
                                oReceipts.AddOrderClause(xtbl.DO.ID, True)
                                oReceipts.MaxRecords = 1
                                Dim oT As DataTable = DataBlock.GetDataEngine().GetDataTableFromQuery(oReceipts.SQL)
                                If oT.Rows.Count > 0 Then
                                    osum.ReceiptID = MakeText(oT.Rows(0)(0))
                                    osum.Uploaded = IIf(oT.Rows(0)(1) Is DBNull.Value, Nothing, oT.Rows(0)(1))
                                End If
                            End If
                        End If
                    Next

                    Return oSumList

                End Using
            End If

        Catch ex As Exception
            ' Errors outside the row loops end up here, including query building and the DO
            ' receipt lookups, which have no handler of their own. They are shown to the user and
            ' the method returns Nothing.
            ShowError(ex)
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Builds a lookup from currency name and currency symbol to the currency name, so callers can
    ''' resolve either form. Example: a row with name EUR and symbol € yields EUR→EUR and €→EUR,
    ''' while a row whose symbol equals its name yields one entry. Names must be unique across rows,
    ''' since Dictionary.Add raises on a repeated key.
    ''' </summary>
    Public Shared Function GetPayOutCurrencies(Datablock As clDataBlock) As Dictionary(Of String, String)
        Dim arrCurrency As New Dictionary(Of String, String)
        If Settings.DBProps.UseNewProvBookingSystem.Value Then
            Dim oSQL As New clSQLQueryNew(xtbl.CU.Table)
            oSQL.Fields.AddRange({xtbl.CU.CurrencyName, xtbl.CU.CurrencySymbol})
            oSQL.Where.AddSimplePart(xtbl.CU.Owner, xtbl.CU.Table.DefaultOwner)
            Dim list = Datablock.GetDataEngine().GetListFromQuery(oSQL)

            ' No result gives an empty map. Rows are walked along the first dimension of the
            ' two-dimensional result, with column 0 the name and column 1 the symbol.
            If Not IsNothing(list) Then
                For i = LBound(list) To UBound(list)
                    Dim strCurrency As String = MakeText(list(i, 0))

                    arrCurrency.Add(strCurrency, strCurrency)

                    ' A symbol already present as a key is skipped, so when currencies share a
                    ' symbol the first mapping wins.
                    If Not strCurrency.Equals(MakeText(list(i, 1))) AndAlso
                        Not arrCurrency.ContainsKey(MakeText(list(i, 1))) Then
                        arrCurrency.Add(MakeText(list(i, 1)), strCurrency)
                    End If
                Next
            End If
        Else
            ' With UseNewProvBookingSystem off, currencies come from CB rows flagged Abrechnung
            ' under CB's default owner. A symbol that differs from its name is added without a
            ' ContainsKey test, so it must not equal any other key.
            Dim qGetPayOutCurrency As New clSQLQuery(Datablock)
            qGetPayOutCurrency.StatementType = clSQLQuery.STATEMENT_TYPE.TYPE_SELECT

            qGetPayOutCurrency.AddSimpleWhereClause(xtbl.CB.Abrechnung, True)
            qGetPayOutCurrency.AddSimpleWhereClause(xtbl.CB.Owner, xtbl.CB.Table.DefaultOwner)

            qGetPayOutCurrency.AddField(xtbl.CB.CurrencyName, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, clSQLQuery.enExpressionType.NormalField)
            qGetPayOutCurrency.AddField(xtbl.CB.CurrencySymbol, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, clSQLQuery.enExpressionType.NormalField)

            Dim list = Datablock.GetDataEngine().GetListFromQuery(qGetPayOutCurrency)

            If Not IsNothing(list) Then
                For i = LBound(list) To UBound(list)
                    Dim existingcompcurrency As String = MakeText(list(i, 0))
                    arrCurrency.Add(existingcompcurrency, existingcompcurrency)
                    If Not existingcompcurrency.Equals(MakeText(list(i, 1))) Then
                        arrCurrency.Add(MakeText(list(i, 1)), existingcompcurrency)
                    End If
                Next
            End If
        End If
        Return arrCurrency
    End Function

    ''' <summary>
    ''' Builds a SEPA transfer file from the company's bank account for each checked summary that
    ''' has a positive transfer amount and a usable carer account. It returns Nothing when the
    ''' company account data is incomplete or the user cancels the progress. Skipped carers get a
    ''' Status text instead of a transaction.
    ''' </summary>
    Public Function CreateSEPA(Datablock As clDataBlock, form As clFormWrapper, Optional dExecutionDate As Date? = Nothing) As clPaymentFile

        ' The batch ID is the term's last date formatted yyyyMMdd and read as an integer, so year
        ' Y, month M, day D gives the eight-digit YYYYMMDD. It serves as MessageId and as part of
        ' the file name.
        Dim nBatchId As Integer = MakeInt(Format(CalcTerm.LastDate, "yyyyMMdd"))
        Dim oRet As New clPaymentFile

        ' An IBAN alone suffices. Without one, both KontoNr and BLZ must be present.
        If String.IsNullOrEmpty(Company.BankAccount.IBAN) Then
            If String.IsNullOrEmpty(Company.BankAccount.KontoNr) OrElse String.IsNullOrEmpty(Company.BankAccount.BLZ) Then
                ShowInfo(form, _T("Fehlende Bankverbindung"), _T("Fehler: Die Bankverbindung der Zahlfirma ist nicht eingetragen."))
                Return Nothing
            End If
        End If

        If String.IsNullOrEmpty(Company.BankAccount.KontoInhaber) Then
            ShowInfo(form, _T("Fehlender Kontoinhaber"), _T("Fehler: Der Kontoinhaber der Zahlfirma ist nicht eingetragen."))
            Return Nothing
        End If

        oRet.BankAccount = Company.BankAccount.CreateBankAccount
        oRet.PaymentType = enZahlungsverkehrsart.SEPA_UEBERWEISUNG
        oRet.Zahlungsart = True
        oRet.ExecutionDate = If(dExecutionDate.HasValue, dExecutionDate.Value, Date.Today)
        oRet.MessageId = nBatchId.ToString
        oRet.BatchBooking = Settings.DBProps.SEPABatchBooking.Value
        oRet.WithAddress = Settings.DBProps.SEPAWithAddress.Value
        oRet.WithStructuredAddress = IsDebugFlagTrue("ENABLE_124796_USE_STRUCTURED_ADDRESS_IN_SEPA_ONLY")
        oRet.SepaFormat = Settings.DBProps.SEPAPaymentFormatVersion
        oRet.FileNameIdentifier = BeautifyName($"Provision_{Company.ShortName}_{nBatchId}_{CalcTerm.Term}")

        ' The first remittance line is Company.TextDTA, or "Provision" when that is empty,
        ' followed by CurrentCalcTerm's term.
        Dim strEditor As String = $"{IIf(String.IsNullOrEmpty(Company.TextDTA), "Provision", Company.TextDTA)} {CurrentCalcTerm.Term}"

        ' The progress counts every entry, checked or not. IncrementQuick returning True aborts
        ' the loop and discards the whole file.
        Using oProgress As New clProgressCallback(Count, form)
            For Each osum In Me
                If oProgress.IncrementQuick Then Return Nothing
                If osum.Checked Then

                    Dim decUeberweisung As Decimal = osum.Ueberweisung
                    ' Zero and negative amounts are skipped with a Status note, so a summary with
                    ' nothing to transfer never yields a payment line.
                    If decUeberweisung <= 0 Then
                        osum.Status = _T("negative Beträge können nicht ausgezahlt werden")
                        Continue For
                    End If

                    ' The remittance lines name the carer key and, when present, the receipt
                    ' number. Without a receipt, the third line stays as BelegNr, empty or
                    ' Nothing.
                    Dim strVermittler As String = $"Vermittler {osum.Carer.Key}"
                    Dim strBeleg As String = osum.BelegNr
                    If Not String.IsNullOrEmpty(strBeleg) Then strBeleg = $"Beleg {strBeleg}"

                    ' The carer record is loaded for each summary to get its current bank account.
                    Dim oCarer As New clCarer(Datablock, osum.Carer.Key)

                    Dim ffk As clBankAccountLight = oCarer.BankAccount

                    ' A blocked account skips the carer. Status shows the caption of the matching
                    ' entry in lookup list KontoSperrgrund, or the raw code when no entry matches.
                    If IsNotEmpty(ffk.Sperrgrund) Then
                        osum.Status = _TF("Die Kontoverbindung ist aus folgendem Grund ""{0}"" ungültig.",
                                            _T(Coalesce(LookupList.GetList("KontoSperrgrund", False, "").Find(
                                                    Function(oEntry As clLookupList.clLookupEntry) As Boolean
                                                        Return oEntry.Key = ffk.Sperrgrund
                                                    End Function)?.Caption,
                                                ffk.Sperrgrund)))

                        Continue For
                    End If

                    Dim oAccount As clBankAccount = ffk.CreateBankAccount()
                    ' A mismatch between the account currency and the payout currency only
                    ' produces a warning, and only when the setting requires matching; the
                    ' transaction is still added. An account without a currency code never
                    ' triggers it.
                    If IsNotEmpty(oAccount.CurrencyCode) AndAlso oAccount.CurrencyCode <> (osum.AuszahlungsWaehrung) AndAlso
                           Settings.DBProps.ProvPayoutCurrencyMustMatchAccountCurrency.Value Then

                        ShowError(form, _TF("Achtung: Die aktuelle Provision in ""{2}"" wird für Vermittler ""{0}"" in der falschen Währung ausgezahlt. " &
                                      "In der Bankverbindung ist die Währung {1} hinterlegt.",
                                     osum.Carer.Key, oAccount.CurrencyCode, osum.AuszahlungsWaehrung))
                    End If

                    ' The transaction is dated Today. dExecutionDate sets only the file's
                    ' ExecutionDate.
                    Dim oTrans As New clPaymentTransaction(oAccount, Today(), decUeberweisung, osum.AuszahlungsWaehrung, {strEditor, strVermittler, strBeleg}, Nothing)
                    oTrans.KostenverrechnungsschlüsselDTAZV = CType(Settings.DBProps.DTAZVCostCalculationType.Value, enKostenverrechnungsschlüsselDTAZV)

                    oRet.Transactions.Add(oTrans)
                End If
            Next

        End Using

        Return oRet
    End Function

    ''' <summary>
    ''' Creates Soll postings for the OPOS bookings of all checked carers and opens the payment
    ''' dialog. Bookings already linked to a Soll posting are not recreated; their due dates are
    ''' collected so the user can open those instead. It returns early on cancel, when only linked
    ''' bookings exist and nothing new is wanted, or when no due date can be found.
    ''' </summary>
    Friend Sub StartPayout(Datablock As clDataBlock, form As clFormWrapper)

        Using oProgress As New clProgressCallback(Count, form)

            oProgress.Start()

            Dim oLaufendeOpos As New List(Of clOposTransaction)
            ' dueDate takes the first due date found among unlinked bookings and is used for every
            ' new posting. dueDates collects the distinct due dates of existing Soll postings.
            Dim dueDate As Date? = Nothing

            Dim dueDates = New List(Of Date)()

            ' countOposTrans counts every OPOS booking examined and countSollTrans those already
            ' linked. Their difference is the number of bookings still without a posting.
            Dim countOposTrans As Integer = 0
            Dim countSollTrans As Integer = 0

            Dim failedOposTransIDs = New List(Of String)()

            For Each osum In Me
                If oProgress.IncrementQuick() Then Return

                If osum.Checked = True Then

                    For Each oTrans In osum.Transactions
                        Try
                            ' Only bookings whose contra account is flagged OPOS in the summary's
                            ' TransactionTypes are handled. The lookup key is ContraType converted
                            ' to a string.
                            If osum.TransactionTypes(oTrans.ContraType.ToString()).OPOS Then

                                Dim oOposTrans As New clOposTransaction(Datablock, oTrans.ID)
                                countOposTrans += 1

                                If IsNotEmpty(oOposTrans.SollBuchungsID) Then
                                    ' A linked booking loads its Soll posting by ID under the
                                    ' booking's owner, here only to read its due date.
                                    oOposTrans.SollBuchung = New clSollTransaction(Datablock, Datablock.QueryRow(New clRowIdentifier(oOposTrans.SollBuchungsID, oOposTrans.Owner, xtbl.SB.Table)))
                                    countSollTrans += 1
                                    If Not dueDates.Contains(oOposTrans.SollBuchung.TransactionDueDate) Then dueDates.Add(oOposTrans.SollBuchung.TransactionDueDate)
                                Else
                                    If oOposTrans.DueDate.HasValue AndAlso Not dueDate.HasValue Then
                                        dueDate = oOposTrans.DueDate
                                    End If
                                    ' Unlinked bookings are marked checked and kept once per
                                    ' OposID, so several bookings sharing an OposID produce one
                                    ' entry.
                                    oOposTrans.Checked = True
                                    If oLaufendeOpos.Find(Function(oFindOposTrans As clOposTransaction) (oFindOposTrans.OposID = oOposTrans.OposID)) Is Nothing Then
                                        oLaufendeOpos.Add(oOposTrans)
                                    End If
                                End If
                            End If
                        Catch ex As clFondsTransactionAccountsAreNoOposTypesException
                            ' Bookings whose accounts are not OPOS types are logged and gathered
                            ' into one combined message instead of stopping the run.
                            LogException("clCarerSum:StartPayout", ex)
                            failedOposTransIDs.Add(_TF("Buchung {0}, Konto: {1}, Gegenkonto: {2}", oTrans.ID.Key, oTrans.Type, oTrans.ContraType))
                        End Try
                    Next
                End If
            Next

            If failedOposTransIDs.Count > 0 Then
                ShowError(_TF("Bei einigen Buchungen konnte die Auszahlung nicht gestartet werden, da das Konto und das Gegenkonto der Buchung kein Oposkonto waren." & vbNewLine &
                              "Betroffene Buchungen:" & vbNewLine &
                              "{0}", String.Join(vbNewLine, failedOposTransIDs.ToArray())))
            End If

            ' Runs only when nothing new was collected but existing postings were found. Answer
            ' 1000 opens one payment dialog per distinct due date.
            If oLaufendeOpos.Count = 0 AndAlso countSollTrans > 0 AndAlso dueDates.Count > 0 Then
                If ShowInfo(form, _T("Vorhander Zahlungsverkehr"), _T("Zu den Buchungen gibt es schon Sollstellungen. Soll der Zahlungsverkehr dazu geöffnet werden?"),
                            _TF($"Betroffene Zahlungsdaten:{vbNewLine}" & "{0}" & If(dueDates.Count > 1, $"{vbNewLine}Achtung: Für jedes Datum wird ein Fenster geöffnet.", String.Empty), String.Join(", ", dueDates.ToArray())),
                                Nothing, {_Option("Zahlungsverkehr öffnen", 1000),
                                          _Option("Abbrechen", 2000)}) = 1000 Then

                    For Each selectedDate In dueDates
                        Dim frm As New frmZahlungsVerkehr(Datablock, Company.Identifier)
                        frm.RunDialog(selectedDate)
                    Next
                End If

                ' The second question appears only when some OPOS bookings lack a posting; for
                ' example, 5 OPOS bookings with 3 linked asks about 2. It returns when all are
                ' linked or when the user picks 2000.
                If countSollTrans >= countOposTrans OrElse ShowInfo(form, _T("Buchugnsdaten ohne Sollstellungen"), _TF("Es gibt {0} Buchungen, die noch keine Sollstellung haben, soll für diese Buchungen ein Zahlungsverkehr erstellt werden?", countOposTrans - countSollTrans),
                            Nothing, Nothing, {_Option("Sollstellungen erstellen", 1000),
                                          _Option("Abbrechen", 2000)}) = 2000 Then
                    Return
                End If
            End If

            ' Without a due date from the bookings the user is asked. No answer ends the payout.
            If oLaufendeOpos.Count > 0 Then
                If Not dueDate.HasValue Then
                    dueDate = clOpos.AskDueDate()
                End If

                If Not dueDate.HasValue Then Return

                Dim oError As New clMassError(Of clOposTransaction)
                Dim oSollStellung() As clSollTransaction = Nothing

                ' Postings are created for all collected items with the single due date. Per-item
                ' failures go into oError, and the valid results into the returned array.
                oSollStellung = clSollTransactionSet.CreateSollTrans_Core(Datablock, oProgress, oError, dueDate.Value, oLaufendeOpos.ToArray(), Nothing, Nothing, Nothing,
                                                             Nothing, Nothing)

                ' The message reports the valid postings as none, exactly one, or their number,
                ' and answer 1000 shows the per-item error list. Internal errors recorded by the
                ' progress are shown only when oError has none.
                If oError.HasErrors Then
                    Dim strInfo As String = ""
                    If oSollStellung.Length = 0 Then
                        strInfo = _T("Bei der Erstellung des Zahlungsverkehrs sind Fehler aufgetreten. Es wurden keine gültigen Daten erzeugt.")
                    ElseIf oSollStellung.Length = 1 Then
                        strInfo = _T("Bei der Erstellung des Zahlungsverkehrs sind Fehler aufgetreten. Es wurde nur ein gültiger Datensatz erzeugt.")
                    Else
                        strInfo = _TF("Bei der Erstellung des Zahlungsverkehrs sind Fehler aufgetreten. Es wurden {0} gültigen Daten erzeugt.", oSollStellung.Length)
                    End If
                    If ShowInfo(form, _T("Zahlungsverkehr"), strInfo, Nothing, Nothing,
                                {_Option("Fehlerliste anzeigen", 1000), _Option("Dialog schließen", 2000)}, TaskDialog.TaskDialogIcon.Warning) = 1000 Then
                        clSollTransactionWorker.ShowErrors(Datablock, GetRunningMainForm(), dueDate.Value, oError)
                    End If
                ElseIf oProgress.Errors.Count > 0 Then
                    ShowError(_T("Bei der Erstellung des Zahlungsverkehrs ist ein interner Fehler aufgetreten:") & vbNewLine & vbNewLine & oProgress.GetErrorMessage())
                End If

                ' The dialog opens for the owner of the first created posting and the due date
                ' used.
                If oSollStellung IsNot Nothing AndAlso oSollStellung.Length > 0 Then
                    Dim frmZV As New frmZahlungsVerkehr(Datablock, New clRowIdentifier(oSollStellung(0).Owner, xtbl.AF.Table))
                    frmZV.RunDialog(dueDate)
                End If
            Else
                ' Reached when no unlinked OPOS booking was collected.
                ShowHint(_T("Es konnten keine offenen Posten ermittelt werden, die ausgezahlt werden sollen"))
            End If

            oProgress.Done()
        End Using
    End Sub

    ''' <summary>
    ''' Removes the commission bookings and payout points of all checked carers for this list's
    ''' company and term, in chunks, inside one database transaction. With bDeletePBs False in the
    ''' UseNewProvBookingSystem branch, the PB rows are kept and only their ProvTransactionID is
    ''' cleared. Any exception is rethrown after the rollback in Finally.
    ''' </summary>
    Public Sub DeleteProv(DataBlock As clDataBlock, form As clFormWrapper, Optional bDeletePBs As Boolean = True)

        Try
            ' The transaction opens before the empty check, so the Return below relies on the
            ' Finally block to roll it back.
            DataBlock.ExecLayer.BeginTrans()

            ' strLst is a deferred query over the checked entries, so Any, Count and GroupBy each
            ' enumerate it again.
            Dim strLst As IEnumerable(Of String) = (From sum In Me Where sum.Checked Select sum.BeNr)
            If strLst.Any = False Then
                ShowHint(_T("Es wurden keine Vermittler markiert!"))
                Return
            End If

            Dim oCarerSQL As clSQLQueryNew

            ' The progress allows 100 units per carer. In the BB branch, the two delete steps take
            ' 80 and 20 of them.
            Using oProgress As New clProgressCallback(strLst.Count * 100, form)

                Dim nIndex As Integer = 0
                ' nIndex counts across all keys, and integer division by 500 puts consecutive keys
                ' into groups of up to 500 so each IN list stays bounded. For example, 1200 keys
                ' give three chunks.
                Dim chunked = strLst.GroupBy(Function(strBenr As String) mdTools.Inc(nIndex) \ 500, Function(Chunk, a) New With {.Chunk = Chunk, .Rows = a})

                For Each chunk In chunked
                    If Settings.DBProps.UseNewProvBookingSystem.Value Then
                        Dim arrOPs As List(Of String) = New List(Of String)

                        ' Step 1 deletes the company's BD rows whose ID is the ProvTransactionID
                        ' of a PB row for these carers, paid by the company within the term, with
                        ' a non-empty link.
                        Using oSQL As New clSQLQueryNew()
                            oSQL.From.Table = xtbl.BD.Table
                            oSQL.Where.AddSimplePart(xtbl.BD.Owner, Company.Key)
                            oCarerSQL = New clSQLQueryNew()
                            oCarerSQL.Fields.Add(xtbl.PB.ProvTransactionID)
                            oCarerSQL.From.Table = xtbl.PB.Table
                            oCarerSQL.Where.Parts.Add(New clSQLQueryNew.clConditionBetween(xtbl.PB.PayDate, CalcTerm.FirstDate, CalcTerm.LastDate))
                            oCarerSQL.Where.AddSimplePart(xtbl.PB.ZahlFirma, Company.ShortName)
                            oCarerSQL.Where.Parts.Add(New clSQLQueryNew.clConditionIn(xtbl.PB.BeNr, chunk.Rows))
                            oCarerSQL.Where.Parts.Add(New clSQLQueryNew.clConditionNotEmpty(xtbl.PB.ProvTransactionID))
                            oSQL.Where.AddSimpleInPart(xtbl.BD.ID, oCarerSQL)

                            ' A deep copy of the same PB filter selects only PB.ID. These IDs
                            ' limit step 3 to the points that carried a transaction link.
                            Dim carerSqlIDs As clSQLQueryNew = oCarerSQL.CloneDeep
                            carerSqlIDs.Fields.Clear()
                            carerSqlIDs.Fields.Add(xtbl.PB.ID)

                            For Each strID In DataBlock.GetDataEngine.GetListFromQuery(carerSqlIDs)
                                arrOPs.Add(MakeText(strID))
                            Next

                            ' The delete runs as SQL text built from the query, with a
                            ' sub-progress of 80 units per carer in the chunk.
                            clDataEngine.DeleteData(DataBlock, oProgress.SubProgress(MakeInt(chunk.Rows.Count * 80)), oSQL.GetSQL())
                        End Using

                        ' Step 2 deletes the company's BD rows with booking key CompKontoVortrag
                        ' and contra account CompKontoProvPayOut dated in the term, whose BZ
                        ' target is one of these carers in table "50" under BE's default owner.
                        Using oSQL As New clSQLQueryNew(xtbl.BD.Table)
                            oSQL.From.AddTable(xtbl.BZ.Table, mdPublicEnums.JOIN_TYPE.INNER_JOIN)
                            oSQL.Fields.AddRange(xtbl.BD.Table.Fields)
                            oSQL.Where.AddSimplePart(xtbl.BD.Owner, Company.Key)
                            oSQL.Where.AddSimplePart(xtbl.BD.Gegenkonto, Company.CompKontoProvPayOut)
                            oSQL.Where.AddSimplePart(xtbl.BD.BuchungsSchluessel, Company.CompKontoVortrag)
                            oSQL.Where.Parts.Add(New clSQLQueryNew.clConditionBetween(xtbl.BD.BuchungsDatum, CalcTerm.FirstDate, CalcTerm.LastDate))
                            oSQL.Where.AddSimplePart(xtbl.BZ.TargetTable, "50")
                            oSQL.Where.AddSimplePart(xtbl.BZ.TargetOwner, xtbl.BE.Table.DefaultOwner)
                            oSQL.Where.Parts.Add(New clSQLQueryNew.clConditionIn(xtbl.BZ.TargetID, chunk.Rows))

                            clDataEngine.DeleteData(DataBlock, oProgress.SubProgress(MakeInt(chunk.Rows.Count * 80)), oSQL.GetSQL())
                        End Using

                        ' Step 3 selects the PB rows of these carers in the term, restricted to
                        ' the IDs collected in step 1.
                        Using oSQL As New clSQLQueryNew()
                            oSQL.From.Table = xtbl.PB.Table
                            oSQL.Where.Parts.Add(New clSQLQueryNew.clConditionBetween(xtbl.PB.PayDate, CalcTerm.FirstDate, CalcTerm.LastDate))
                            oSQL.Where.AddSimplePart(xtbl.PB.ZahlFirma, Company.ShortName)
                            oSQL.Where.Parts.Add(New clSQLQueryNew.clConditionIn(xtbl.PB.BeNr, chunk.Rows))
                            oSQL.Where.Parts.Add(New clSQLQueryNew.clConditionIn(xtbl.PB.ID, arrOPs.ToArray()))

                            ' Keeping the points clears ProvTransactionID on each row and writes
                            ' all changes in one bulk save.
                            If bDeletePBs Then
                                clDataEngine.DeleteData(DataBlock, oProgress.SubProgress(MakeInt(chunk.Rows.Count * 80)), oSQL.GetSQL())
                            Else
                                Dim bulk As New clRowObjectsBulk
                                For Each point In oSQL.GetRowDataList(DataBlock)
                                    point.SetFieldData(xtbl.PB.ProvTransactionID, Nothing, False)
                                    point.SaveBulk(bulk)
                                Next
                                bulk.Save(DataBlock)
                            End If
                        End Using
                    Else
                        Using oSQL As New clSQLQueryNew()
                            oSQL.From.Table = xtbl.PB.Table
                            oSQL.Where.Parts.Add(New clSQLQueryNew.clConditionBetween(xtbl.PB.PayDate, CalcTerm.FirstDate, CalcTerm.LastDate))
                            oSQL.Where.AddSimplePart(xtbl.PB.ZahlFirma, Company.ShortName)
                            oSQL.Where.Parts.Add(New clSQLQueryNew.clConditionIn(xtbl.PB.BeNr, chunk.Rows))

                            clDataEngine.DeleteData(DataBlock, oProgress.SubProgress(MakeInt(chunk.Rows.Count * 80)), oSQL.GetSQL())
                        End Using

                        Using oSQL As New clSQLQueryNew()
                            oSQL.From.Table = xtbl.BB.Table
                            oSQL.Where.Parts.Add(New clSQLQueryNew.clConditionBetween(xtbl.BB.BuchungsDatum, CalcTerm.FirstDate, CalcTerm.LastDate))
                            oSQL.Where.AddSimplePart(xtbl.BB.Zahlfirma, Company.ShortName)
                            oSQL.Where.Parts.Add(New clSQLQueryNew.clConditionIn(xtbl.BB.BeNr, chunk.Rows))
                            oSQL.Where.AddSimplePart(xtbl.BB.AutoGenerated, True)

                            clDataEngine.DeleteData(DataBlock, oProgress.SubProgress(MakeInt(chunk.Rows.Count * 20)), oSQL.GetSQL())
                        End Using
                    End If
                Next


                oProgress.Done()

                If Settings.DBProps.UseNewProvBookingSystem.Value Then
                    ' Cached data of the touched tables is dropped so later reads see the
                    ' deletions. The table numbers differ by branch.
                    DataBlock.GetDataEngine.EmptyCache({"60", "34"})
                Else
                    DataBlock.GetDataEngine.EmptyCache({"51", "34"})
                End If


                ' The commit happens only after every chunk succeeded, so
                ' RollbackTransIfTransRunning in Finally then finds no open transaction.
                DataBlock.ExecLayer.CommitTrans()
            End Using

        Catch ex As Exception
            Throw
        Finally
            DataBlock.ExecLayer.RollbackTransIfTransRunning()
        End Try

    End Sub

    ''' <summary>
    ''' Deletes the stored receipt of every checked carer that has a ReceiptID and clears the
    ''' carer's document number, all inside one transaction. nTransaction is passed on to
    ''' ClearDocumentNo. If no checked carer has a receipt, it shows an error and rolls back.
    ''' </summary>
    Public Sub DeleteReceipts(DataBlock As clDataBlock, Optional nTransaction As Nullable(Of Integer) = Nothing)

        Try
            Using HourGlass As mdHourglass.clHourGlassData = mdHourglass.SetHourglass()

                DataBlock.ExecLayer.BeginTrans()

                ' lst records the carers with a receipt. An empty list at the end means no such
                ' carer was selected.
                Dim lst As New List(Of String)

                For Each osum As clCarerSum In Me
                    If osum.Checked AndAlso Not IsEmpty(osum.ReceiptID) Then
                        lst.Add(osum.BeNr)
                        If Settings.DBProps.UseCentralEvents.Value = True Then
                            ' With central events, ReceiptID identifies an ER row. Its event
                            ' reference is loaded and deleted before the document number is
                            ' cleared.
                            Dim qEventRef As clSQLQueryNew = clEventReference.GetQueryForFill(Nothing, Nothing, clEventReference.enFilesSelect.All)
                            qEventRef.Where.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(New clRowIdentifier(osum.ReceiptID, xtbl.ER.Table)))

                            Dim oEventRef As New clEventReference(DataBlock, qEventRef.GetFirstRowData(DataBlock))
                            oEventRef.Delete()
                            osum.ClearDocumentNo(DataBlock, nTransaction)
                        Else
                            ' Otherwise ReceiptID is a DO row under DO's default owner, and its
                            ' UploadID selects the uploaded document to remove first.
                            Dim BEDeleteRow As clRowData = DataBlock.QueryRow(New clRowIdentifier(osum.ReceiptID, xtbl.DO.Table.DefaultOwner, xtbl.DO.Table))
                            Dim RecNr As Integer = BEDeleteRow.FieldData(xtbl.DO.UploadID).ValueInteger

                            ' UploadID 0 means there is no uploaded document, so the row is
                            ' deleted directly. Otherwise the row and document number are cleared
                            ' only when DeleteDocument reports success. A failure leaves this
                            ' carer unchanged while the others proceed.
                            If RecNr = 0 OrElse DeleteDocument(DataBlock, osum.Carer, RecNr) Then
                                If osum.ReceiptID IsNot Nothing Then
                                    clDataEngine.DeleteDataRecursive(DataBlock, BEDeleteRow, True)
                                End If
                                osum.ClearDocumentNo(DataBlock, nTransaction)
                            End If
                        End If
                    End If
                Next

                ' The Return leaves the open transaction to the Finally block for rollback.
                If lst.Count = 0 Then
                    ShowError(_T("Es wurden keine Vermittler mit Belegen markiert!"))
                    Return
                End If

                DataBlock.ExecLayer.CommitTrans()

            End Using
        Catch ex As Exception
            Throw
        Finally
            DataBlock.ExecLayer.RollbackTransIfTransRunning()
        End Try
    End Sub

    ''' <summary>
    ''' Result of GetPrintList: the number of summaries failing CheckOK and the carer identifiers to
    ''' print.
    ''' </summary>
    Public Class clGetPrintListResult
        Public Problems As Integer = 0
        Public PrintList As New List(Of clRowIdentifier)
    End Class

    ''' <summary>
    ''' Marks and counts every summary whose CheckOK fails, checked or not. Checked summaries are
    ''' added to PrintList even when they fail, so callers must look at Problems. Each identifier is
    ''' a clone of Carer.
    ''' </summary>
    Public Function GetPrintList() As clGetPrintListResult
        Dim oRet As New clGetPrintListResult

        For Each osum In Me
            If osum.CheckOK = False Then
                osum.Status = _T("Fehler: Die Quersumme der Buchungen ist nicht null.")
                oRet.Problems += 1
            End If
            If osum.Checked Then
                oRet.PrintList.Add(osum.Carer.Clone)
            End If
        Next

        Return oRet
    End Function

    ''' <summary>
    ''' Linear search by Carer.Key only, ignoring the owner and table of oID. Returns the first
    ''' match or Nothing.
    ''' </summary>
    Public Function GetItem(oID As clRowIdentifier) As clCarerSum
        For Each itm In Me
            If itm.Carer.Key = oID.Key Then
                Return itm
            End If
        Next
        Return Nothing
    End Function

End Class
