' Stores and looks up dated exchange rates between a base currency and a foreign currency, keyed
' by rate source, as rows of table H2, and converts amounts with them. GetExchangeRate is the
' single lookup that the other shared methods build on. GetOrAddExchangeRateFromECB saves a
' zero-rate ECB row when none is found. AddRate asks the user for a rate, either through a
' progress callback's user interaction or through a custom form dialog, and then reuses or saves a
' row. The synchronous AddRate blocks on the asynchronous path by reading Task.Result.
Imports TXTextControl.DocumentServer
Imports System.Windows.Forms

<TableID("H2")>
Public Class clExchangeRate : Inherits clRowObjectsBase
    <FieldID("H2801")>
    Public Property Currency As String
    <FieldID("H2805")>
    Public Property ForeignCurrency As String
    <FieldID("H2802")>
    Public Property Rate As Decimal
    <FieldID("H2803")>
    Public Property DateValid() As Date
    <FieldID("H2804")>
    Public Property Source() As String
    Public Const OLD_EXCHANGERATE_MARKER = "ProductWK|"
    ''' <summary>
    ''' Source value that GetOrAddExchangeRateFromECB both searches for and writes into new rows.
    ''' </summary>
    Public Const ECB_DAILY_EXCHANGERATE_SOURCE = "ECB"
    Public Const MAN_EXCHANGERATE_SOURCE = "MAN"
    Public Sub New()
        MyBase.New
    End Sub
    Public Sub New(DataBlock As clDataBlock, oRow As clRowData)
        MyBase.New(DataBlock, oRow)
    End Sub
    Public Overrides Sub AfterFill()
        MyBase.AfterFill()
    End Sub

    ''' <summary>
    ''' Takes the rate source and base currency from the product's accounting mandator, so
    ''' strWaehrung becomes the foreign currency; a missing date falls back to today.
    ''' </summary>
    <Obsolete("Use AddRate without Product Parameter instead")>
    Public Shared Function AddRate(DataBlock As clDataBlock, Parent As clFormWrapper, strProduct As String, dDate As Date?, strWaehrung As String) As clExchangeRate
        If Not dDate.HasValue OrElse Not dDate.HasValue Then
            dDate = Today
        End If

        Dim oFonds = New clFonds(DataBlock, strProduct)

        Return AddRate(DataBlock, Parent, dDate, oFonds.AccountingMandator.ExchangeRateSource, oFonds.AccountingMandator.Currency, strWaehrung)
    End Function


    Public Shared Function AddRate(DataBlock As clDataBlock, Parent As clFormWrapper, dDate As Date?, strExchangeRateSource As String, strWaehrung As String, strFWWaehrung As String) As clExchangeRate
        Return AddRateAsync(DataBlock, Parent, Nothing, dDate, strExchangeRateSource, strWaehrung, strFWWaehrung).Result
    End Function


    ''' <summary>
    ''' Resolves source and base currency from the product's accounting mandator, as the AddRate
    ''' overload does, then delegates.
    ''' </summary>
    <Obsolete("Use GetExchangeRate without Product Parameter instead")>
    Public Shared Function GetExchangeRate(DataBlock As clDataBlock, strProduct As String, dDate As Date, strCurrency As String, Optional nToleranceDays As Integer = 0) As clExchangeRate
        Dim oFonds = New clFonds(DataBlock, strProduct)

        Return GetExchangeRate(DataBlock, dDate, oFonds.AccountingMandator.ExchangeRateSource, oFonds.AccountingMandator.Currency, strCurrency, nToleranceDays)
    End Function

    ''' <summary>
    ''' Filters on source, currency pair and a validity date on or before dDate, sorted on that
    ''' date, and fetches at most one row. The row is then kept only if its date lies between dDate
    ''' plus nToleranceDays and dDate, so the tolerance is given as a negative day count: with the
    ''' default 0 only a rate dated on dDate itself is returned, with -30 one up to 30 days earlier.
    ''' Otherwise the result is Nothing.
    ''' </summary>
    Public Shared Function GetExchangeRate(DataBlock As clDataBlock, dDate As Date, strExchangeRateSource As String, strCurrency As String, strFWCurrency As String, Optional nToleranceDays As Integer = 0) As clExchangeRate
        Dim oSQL As New clSQLQueryNew(enSqlFlags.None)
        oSQL.From.Table = xtbl.DF.Table
        oSQL.Sort.Add("H2803", False)
        oSQL.Where.AddSimplePart("H2804", strExchangeRateSource)
        oSQL.Where.AddSimplePart("H2801", strCurrency)
        oSQL.Where.AddSimplePart("H2805", strFWCurrency)
        oSQL.Where.AddSimplePart("H2803", dDate, enClause_Operator.Clause_EqualorLess)
        oSQL.MaxRecords = 1
        Dim lstRows As List(Of clRowData) = oSQL.GetRowDataList(DataBlock)

        If lstRows.Count = 1 Then
            If Between(lstRows(0).FieldData("H2803", Nothing).ValueDate, dDate.AddDays(nToleranceDays), dDate) Then
                Return New clExchangeRate(DataBlock, lstRows(0))
            End If
        End If

        Return Nothing

    End Function

    ''' <summary>
    ''' On a miss, a new row with rate 0.0 is given the next H2 counter value as its key and saved
    ''' at once. Later lookups for the same date and pair then return this zero-rate row instead of
    ''' creating another one.
    ''' </summary>
    Public Shared Function GetOrAddExchangeRateFromECB(oDataBlock As clDataBlock, dDate As Date, strCurrency As String, strFWCurrency As String, Optional nToleranceDays As Integer = 0) As clExchangeRate
        Dim ER As clExchangeRate = GetExchangeRate(oDataBlock, dDate, ECB_DAILY_EXCHANGERATE_SOURCE, strCurrency, strFWCurrency, nToleranceDays:=nToleranceDays)
        If ER Is Nothing Then
            'add exchange rate from ECB
            Dim rowER As clRowData = clExchangeRateManager.GetNewRowForExchangeRate(dDate, strCurrency, strFWCurrency, ECB_DAILY_EXCHANGERATE_SOURCE, 0.0)
            rowER.Key = oDataBlock.GetDataEngine.CounterValue(oDataBlock, "H2")
            rowER.Save(oDataBlock)
            ER = New clExchangeRate(oDataBlock, rowER)
        End If
        Return ER
    End Function

    ''' <summary>
    ''' Only converts into the rate's foreign currency, e.g. 100 at Rate 1.1 gives 110; any other
    ''' target currency throws WrongTargetCurrencyException.
    ''' </summary>
    Friend Function Convert(nAmount As Decimal, strTargetCurrency As String) As Decimal
        If strTargetCurrency = ForeignCurrency Then
            Return nAmount * Rate
        Else
            Throw New WrongTargetCurrencyException(_TF("Die Zielwährung {0} enspricht nicht der Zielwährung des Wechselkurses ({1}).", strTargetCurrency, ForeignCurrency))
        End If
    End Function

    Public Shared Async Function AddRateAsync(DataBlock As clDataBlock, oProgress As clProgressCallback, dDate As Date?, strExchangeRateSource As String, strWaehrung As String, strFWWaehrung As String) As Task(Of clExchangeRate)
        Return Await AddRateAsync(DataBlock, Nothing, oProgress, dDate, strExchangeRateSource, strWaehrung, strFWWaehrung)
    End Function

    ''' <summary>
    ''' Uses the user-interaction path when a progress callback with a user action handler is given,
    ''' otherwise the modal form dialog owned by Parent's form.
    ''' </summary>
    Private Shared Async Function AddRateAsync(DataBlock As clDataBlock, Parent As clFormWrapper, oProgress As clProgressCallback, dDate As Date?, strExchangeRateSource As String, strWaehrung As String, strFWWaehrung As String) As Task(Of clExchangeRate)
        ' On this path the entered value fills an in-memory row, but the function returns Nothing
        ' whatever the dialog result.
        If oProgress IsNot Nothing AndAlso oProgress.HasUserActionHandler Then
            Dim oPart As New clUserInteraction.clPart("exchangerate")
            oPart.Title = _T("Wechselkurs erfassen")
            oPart.Message = _TF("Erfassen Sie bitte den Wechselkurs für {0} nach {1} für den Tag {2}", strWaehrung, strFWWaehrung, dDate)
            oPart.PartType = clUserInteraction.clPart.enInteractionPartType.ListOption
            oPart.List = "lookup,ExchangeRateSource"
            ' Preselects the caller's source in the lookup list; after the dialog, Result holds
            ' the user's entry.
            oPart.Result = strExchangeRateSource

            Dim res = Await oProgress.ShowUserActionAsync(New clUserInteraction With {.Parts = {oPart}, .Style = New clUserInteraction.clStyle With {.Icon = "info"}})
            If res = System.Windows.Forms.DialogResult.OK Then
                Dim oRow As clRowData = DataBlock.GetNewRowWithAutocounter(xtbl.DF.Table)
                oRow.SetFieldData("H2801", strWaehrung)
                oRow.SetFieldData("H2805", strFWWaehrung)
                oRow.SetFieldData("H2803", dDate)
                oRow.SetFieldData("H2804", strExchangeRateSource)
                oRow.SetFieldData("H2802", MakeDouble(oPart.Result))
            End If
            Return Nothing
        Else
            Dim oForm As New frmCustomFormDialog(DataBlock, "Currency_ExchangeRate", _T("Wechselkurs erfassen"), "", True, False, Nothing, False, False)
            ' Reserves the next counter value of the table up front so that the dialog fills a row
            ' with a definite identity.
            Dim oRowIdent As New clRowIdentifier(xtbl.DF.Table.GetCounterValue(DataBlock), xtbl.DF.Table)

            Dim dicParams As New Dictionary(Of String, Object)

            If Not dDate.HasValue OrElse Not dDate.HasValue Then
                dDate = Today
            End If


            dicParams.Add("cboSource", strExchangeRateSource)
            dicParams.Add("Referenz", strWaehrung)
            dicParams.Add("Datum", dDate.Value)
            dicParams.Add("Waehrung", strFWWaehrung)
            ' Keeps the foreign currency fixed in the dialog, so the user cannot change the
            ' currency being asked for.
            dicParams.Add("chkWaehrungReadOnly", True)

            Dim res As DialogResult = oForm.ShowAndFill(oRowIdent, True, dicParams, Parent?.Form)
            Select Case res
                ' A row is saved only when the currency is filled and the rate is positive, and
                ' only if no rate for that date and pair already exists. An existing rate wins and
                ' is returned after an info message. In every other OK case the unsaved row is
                ' still wrapped and returned.
                Case DialogResult.OK
                    Dim oRow As New clRowData(oRowIdent)
                    oRow.SetFieldData(oForm.GetFieldData)
                    oRow.Status = clRowData.enRowStatus.enPreparedForAdding

                    If IsNotEmpty(oRow.FieldData("H2801").ValueString) Then
                        If oRow.FieldData("H2802").ValueDecimal > 0 Then
                            Dim oEx As clExchangeRate = GetExchangeRate(DataBlock, oRow.FieldData("H2803").ValueDate, strExchangeRateSource, strWaehrung, strFWWaehrung)
                            If oEx IsNot Nothing Then
                                ShowInfo(_T("Für diesen Tag ist schon ein Wechselkurs hinterlegt. Das System benutzt den bereits vorhandenen Kurs."))
                                Return oEx
                            Else
                                oRow.Save(DataBlock)
                            End If
                        End If
                    End If

                    Return New clExchangeRate(DataBlock, oRow)
                ' Retry skips creating a row and falls back to the latest stored rate from up to
                ' 30 days before the requested date.
                Case DialogResult.Retry
                    Return GetExchangeRate(DataBlock, dDate.Value, strExchangeRateSource, strWaehrung, strFWWaehrung, -30)
                ' Ignore saves nothing and looks up an exact-date rate using whatever source,
                ' currencies and date the user left in the form.
                Case DialogResult.Ignore
                    Dim oRow As New clRowData(oRowIdent)
                    oRow.SetFieldData(oForm.GetFieldData)
                    oRow.Status = clRowData.enRowStatus.enPreparedForAdding

                    Return GetExchangeRate(DataBlock, oRow.FieldData("H2803").ValueDate, oRow.FieldData("H2804").ValueString, oRow.FieldData("H2801").ValueString, oRow.FieldData("H2805").ValueString, 0)
                Case Else
                    Return Nothing
            End Select
        End If
    End Function
End Class

Public Class WrongTargetCurrencyException : Inherits System.Exception
    Public Sub New()
    End Sub

    Public Sub New(ByVal strMessage As String)
        MyBase.New(strMessage)
    End Sub
End Class

Public Class ExchangeRateArgumentException : Inherits System.Exception
    Public Sub New()
    End Sub

    Public Sub New(ByVal strMessage As String)
        MyBase.New(strMessage)
    End Sub
End Class
