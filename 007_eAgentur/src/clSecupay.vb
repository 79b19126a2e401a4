' Connects local payment records to the Secupay payment service through a REST client. It checks
' debit-list entries and bundles them into payout JSON files, sends those files to a middleware
' endpoint and archives the replies. It also registers customers, product contracts, bank-account
' containers and debit payments with the service. Each external ID is kept in an optional
' configured field on the local row and in an interface-relation record that ties the row
' identifier to the client, and lookups usually try the field first and then the relation. For
' payouts, CheckSollTransactionsForPayout sets the Geprüft and Fehler flags that CreatePayOutFile
' filters on. StartPayOut then sends the stored file, and UpdatePayOutStatus reads the archived
' reply through clSecupayPamentInfo to fetch the current state.
Imports System.Net.Http

Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json

Imports mimevel.crypto
Imports mimevel.common.Exceptions

Imports mimevel.apiclient.secupay
Imports mimevel.apiclient.secupay.models
Imports mimevel.apiclient.secupay.payment.vorgang.post
Imports mimevel.apiclient.secupay.payment.post
Imports mimevel.apiclient.secupay.payment.container.post
Imports mimevel.apiclient.secupay.payment.customer.post
Imports mimevel.apiclient.secupay.payment.customer.put
Imports mimevel.apiclient.secupay.payment.contract.clone.post
Imports mimevel.apiclient.secupay.payment.container.delete
Imports mimevel.apiclient.secupay.payment.cancel.post
Imports mimevel.apiclient.secupay.payment.money_transfer.post
Imports mimevel.apiclient.secupay.payment.status.post
Imports eAgentur.Net.BankTools
Imports eAgentur.xtbl
Imports mimevel.apiclient

''' <summary>
''' Payment authority for Secupay. The constructor reads per-site field IDs and customer-ID prefixes
''' from the web setting, and every other method uses those values together with the shared API
''' client.
''' </summary>
Public Class clSecuPay
    Inherits clPaymentAuthority


    ''' <summary>
    ''' Client resolved per web setting in the constructor. Besides making API calls, it is passed
    ''' to every clInterfaceRelation lookup, so relations are found only for this interface and
    ''' partner.
    ''' </summary>
    Private moApiClient As mimevel.apiclient.secupay.SecuPayClient


    ''' <summary>
    ''' Source contract passed to CloneContract; each product contract created by CreateContract is
    ''' a clone of it.
    ''' </summary>
    Public Const BASE_CONTRACT_ID As String = "me"

    ''' <summary>
    ''' Field IDs are read from settings in the constructor. An empty value means the site does not
    ''' store the ID on the row, so reads fall back to interface relations and writes are skipped.
    ''' </summary>
    Private KV_SecupayContainerFID As String = ""
    Private PR_SecupayContractFID As String = ""
    Private PR_SecupayCustomerFID As String = ""

    ''' <summary>
    ''' Shadows the base member of the same name and starts as an empty string.
    ''' </summary>
    Private Shadows ZV_PurposeFID As String = ""

    Private KU_SecupayCustomerFID As String = ""

    ''' <summary>
    ''' Written into FileType of every transaction set that CreatePayOutFile creates.
    ''' </summary>
    Public Const ZV_Type As String = "SecupayPayout"

    ''' <summary>
    ''' Prefixes that mark relation external IDs as customer IDs. GetCustomerIdForProduct matches
    ''' them and GetContractIdForProduct excludes them.
    ''' </summary>
    Private marrCustomerPrefixs As String()

    ''' <summary>
    ''' Field IDs and the prefix list are fixed here for the lifetime of the instance, so a change
    ''' in settings needs a new instance.
    ''' </summary>
    Public Sub New(oDataBlock As clDataBlock, oWebSetting As clSettings.clWebSetting)
        MyBase.New(oDataBlock, oWebSetting)


        moApiClient = mdRestClients.GetRestClient(Of SecuPayClient)(oWebSetting)
        KV_SecupayContainerFID = MakeText(mWebSetting.GetSetting("bankContainerFieldID"))
        PR_SecupayCustomerFID = MakeText(mWebSetting.GetSetting("produktSecupayFieldID"))
        PR_SecupayContractFID = MakeText(mWebSetting.GetSetting("produktSecupayContractFieldID"))
        KU_SecupayCustomerFID = MakeText(mWebSetting.GetSetting("customerSecupayFieldID"))

        ' The key is checked first so that a missing setting yields only the default prefix.
        ' Example: a value of "PCX;PCY" splits on comma or semicolon and unions with "PCU" to give
        ' {"PCX","PCY","PCU"}. A value that already lists PCU does not duplicate it.
        If (mWebSetting.GetSettingHashMap.ContainsKey("additionalSecupayCustomerPrefixes")) Then
            Dim arrTemp = MakeText(mWebSetting.GetSetting("additionalSecupayCustomerPrefixes")).Split(","c, ";"c)
            marrCustomerPrefixs = arrTemp.Union({"PCU"}).Distinct.ToArray
        Else
            marrCustomerPrefixs = {"PCU"}
        End If

    End Sub

    ''' <summary>
    ''' Sends a previously created payout file and archives the reply as the set's CSVFile.
    ''' DateSubmit acts as a one-time guard: once it is set, any later call throws before anything
    ''' is sent. Returns the raw reply text.
    ''' </summary>
    Public Overrides Function StartPayOut(oSollTransactionSet As clSollTransactionSet) As Object
        If (oSollTransactionSet.DateSubmit.HasValue) Then
            Throw New MimevelException("Der PayOut für den übergebenen Zahlungsverkehr wurde schon ausgelöst.")
        End If

        ' The stored path goes through FixPath before reading, because CreatePayOutFile stores
        ' filesystem paths with a %PaymentPath% placeholder. The file content is sent unchanged as
        ' the request body.
        Dim strJson As String = System.Text.Encoding.UTF8.GetString(ReadAllBytes(FixPath(oSollTransactionSet.PaymentFile.File)))

        ' The action path includes the web setting name, so each site posts to its own middleware
        ' route. MakeText turns the returned object into the text that is archived below.
        Dim strResponse = MakeText(ExecuteMwApiMethod("action/secupay/" & mWebSetting.Name & "/payment/out", System.Text.Encoding.UTF8.GetBytes(strJson), "Application/json"))
        ' Set only after the middleware call returns, so an exception from the call leaves the set
        ' unsent and open to another attempt.
        oSollTransactionSet.DateSubmit = Date.Now

        Dim oCSVFile As clFile = Nothing
        ' An existing CSVFile row is reused and only its path is replaced, so the set keeps a
        ' single reply file reference.
        If (oSollTransactionSet.CSVFile Is Nothing) Then
            oSollTransactionSet.CSVFile = New clFile(DataBlock, DataBlock.GetNewRowWithAutocounter(FI.Table))
        End If
        oCSVFile = oSollTransactionSet.CSVFile

        If clArchiveStorage.GetArchiveStorageProvider(enArchiveStorageTarget.Payment).IsRealFilesystem Then
            ' On a real filesystem the reply goes into a folder per day under the payment path.
            ' The name has the pattern yyyyMMdd_SecupayPayout_<owner>_Erg_HHmmss.json, so the time
            ' part keeps replies from the same day apart.
            Dim strFolder = mdGlobals.Settings.DBProps.PaymentPath.FixedPathValue & Date.Now.ToString("yyyyMMdd")
            If Not DirExist(strFolder) Then System.IO.Directory.CreateDirectory(strFolder)
            Dim strFileName = Date.Now.ToString("yyyyMMdd") & "_SecupayPayout_" & oSollTransactionSet.Owner & "_Erg_" & Date.Now.ToString("HHmmss") & ".json"

            clArchiveStorage.WriteAllBytes(strFolder & IO.Path.DirectorySeparatorChar & strFileName, System.Text.Encoding.UTF8.GetBytes(strResponse))
            ' The stored path swaps the absolute payment base for the %PaymentPath% placeholder,
            ' so the record does not depend on the current base location.
            oCSVFile.File = strFolder.Replace(mdGlobals.Settings.DBProps.PaymentPath.FixedPathValue, "%PaymentPath%") & IO.Path.DirectorySeparatorChar & strFileName
        Else
            ' For non-filesystem storage, the name is derived from the file row identifier, and
            ' the path saved is whatever WriteAllBytes returns.
            oCSVFile.File = clArchiveStorage.WriteAllBytes(clArchiveStorage.DefaultStorage.FormatFinalStorageFileName(oCSVFile.Identifier, , ".json"), System.Text.Encoding.UTF8.GetBytes(strResponse))
        End If

        ' A single save persists both the submit timestamp and the reply file reference.
        oSollTransactionSet.Save()

        Return strResponse
    End Function

    ''' <summary>
    ''' Checks each list item before file creation. It resets Fehler and Geprüft, appends German
    ''' error lines and builds a fresh PaymentFile. It returns True only when no item has errors and
    ''' strError is empty. A user refusal on a paid item or a progress cancellation stops the check
    ''' at once with False.
    ''' </summary>
    Public Overrides Function CheckSollTransactionsForPayout(ByVal oDataSoll As clBindingListView(Of clSollTransactionList), _
                                                   Optional ByVal oProgress As clProgressCallback = Nothing, _
                                                   Optional ByRef strError As String = "") As Boolean

        Dim boXMLOK As Boolean = True
        Dim nPos As Integer = 0

        Dim oVBA As New clVBA(DataBlock, "Test Secupay")

        ' A caller-supplied error ends the check before any item is reset.
        If strError.Length > 0 Then
            Return False
        End If


        ' nPos advances only through IncAfter on the next line. That call also supplies the
        ' current index.
        While nPos < oDataSoll.Count
            Dim oSollListItem As clSollTransactionList = oDataSoll(IncAfter(nPos))
            oSollListItem.Fehler = ""
            oSollListItem.Geprüft = False

            ' Product checks use only the first debit entry's owner as the product key in table
            ' "21". An item without entries would fail at this index.
            Dim prRow As clRowData = DataBlock.GetRow(oSollListItem.Sollbuchungen(0).Owner, oSollListItem.Sollbuchungen(0).Owner, "21", False)

            ' Each product check runs only when its field ID is configured. With neither
            ' configured, no product-level error can arise.
            If IsNotEmpty(PR_SecupayCustomerFID) Then
                If prRow.FieldData(PR_SecupayCustomerFID).Empty Then
                    oSollListItem.Fehler &= "Produkt " & prRow.Owner & "ist nicht als Kunde bei Secupay registriert." & vbNewLine
                End If
            End If

            If IsNotEmpty(PR_SecupayContractFID) Then
                If prRow.FieldData(PR_SecupayContractFID).Empty Then
                    oSollListItem.Fehler &= "Für das Produkt " & prRow.Owner & "ist kein Contract bei Secupay hinterlegt." & vbNewLine
                End If
            End If

            ' An item with product-level errors is marked checked but gets no PaymentFile.
            ' CreatePayOutFile then skips it because Fehler is not empty.
            If (Not oSollListItem.Fehler Is Nothing AndAlso oSollListItem.Fehler.Length > 0) Then
                oSollListItem.Geprüft = True
                Continue While
            End If

            ' For an item already marked "gezahlt", the dialog lets the user continue (first
            ' button) or abort. Choosing the second button returns False for the whole check, not
            ' just for this item.
            If oSollListItem.Status = "gezahlt" Then
                If (ShowInfo(GetRunningMainForm(), _T("Transaktion mit Status ""gezahlt"""), _TF("Die Transaktion  wurde schon auf Status ""gezahlt"" gestellt.", oSollListItem.Transaktion),
                Buttons:={
                _T("Datei nochmals erstellen"),
                _T("Datei nicht erstellen")}) = enButtons.Button2) Then

                    oSollListItem.Fehler &= _T("Fehler: Diese Transaktion wurde schon auf ""gezahlt"" gestellt.")
                    Return False
                End If
            End If

            ' A new PaymentFile is built on every pass, so checking again discards transactions
            ' from an earlier check. CreatePayOutFile selects items by this PaymentType.
            oSollListItem.PaymentFile = New clPaymentFile
            oSollListItem.PaymentFile.PaymentType = mdBankToolGlobal.enZahlungsverkehrsart.SECUPAY_PAYOUT

            ' Each entry advances the progress callback once, and a user cancellation sets Fehler
            ' and aborts the whole check.
            For Each oSollTRX As clSollTransaction In oSollListItem.Sollbuchungen
                oProgress.IncrementQuick()
                If (oProgress.UserTerminated) Then
                    oSollListItem.Fehler = _T("Abbruch durch Benutzer")
                    Return False
                End If

                ' Only the purposes AusschüttungBeendigung and Rücklastschrift pass. A missing or
                ' different purpose appends an error, but the loop goes on so that all problems of
                ' the item are collected.
                If Not oSollTRX.ZahlungsZweck.HasValue Then
                    oSollListItem.Fehler &= "Keine Zahlungszweck ausgewählt." & vbNewLine
                Else
                    Select Case (oSollTRX.ZahlungsZweck.Value)
                        Case clSollTransaction.enZahlungsZweck.AusschüttungBeendigung,
                             clSollTransaction.enZahlungsZweck.Rücklastschrift

                        Case Else
                            oSollListItem.Fehler &= "Zahlungszweck entspricht nicht Ausschüttung oder Rückzahlung" & vbNewLine
                    End Select
                End If

                ' The bank account comes from the entry's KontoVerbindung in the KV table. Its
                ' container ID is taken from the configured field and otherwise from the ExtID of
                ' the account's interface relation.
                Dim oSourceSecupayBankAccount As clBankAccount = Nothing
                If IsNotEmpty(oSollTRX.KontoVerbindung) Then
                    'New Way
                    Dim bankRow As clRowData = DataBlock.QueryRow(New clRowIdentifier(oSollTRX.KontoVerbindung, xtbl.KV.Table.DefaultOwner, KV.Table), False)
                    Dim strSecupayContainer As String = String.Empty
                    If IsNotEmpty(KV_SecupayContainerFID) Then
                        If Not bankRow.FieldData(KV_SecupayContainerFID).Empty Then strSecupayContainer = bankRow.FieldData(KV_SecupayContainerFID).ValueString
                    End If

                    If IsEmpty(strSecupayContainer) Then
                        Dim oRelation = clInterfaceRelation.GetRelation(DataBlock, bankRow.Identifier, moApiClient)
                        If Not oRelation Is Nothing Then strSecupayContainer = oRelation.ExtID
                    End If

                    If IsEmpty(strSecupayContainer) Then
                        oSollListItem.Fehler &= "Keine SecupayID ContainerID bei der Zielbankverbindung hinterlegt." & vbNewLine
                    End If

                    oSourceSecupayBankAccount = New clBankAccountLight(DataBlock, bankRow).CreateBankAccount
                    oSourceSecupayBankAccount.SetSecupayContainerID(strSecupayContainer)

                ElseIf Not mdGlobals.Settings.DBProps.UseNewBankAccountUsage.Value Then
                    If IsEmpty(oSollTRX.KontoVerbindung) Then
                        oSollTRX.FindBankAccount(DataBlock)
                    End If

                    If IsEmpty(oSollTRX.KontoVerbindung) Then
                        oSollListItem.Fehler &= "Keine Bankverbindung für eine Rück- oder Auszahlung gefunden." & vbNewLine
                    End If

                    'Old Way
                    Dim bankRow As clRowData = DataBlock.GetRow(mdGlobals.Settings.UID, oSollTRX.KontoVerbindung, "B2", False)

                    ' Container resolution here follows the same field-then-relation order as the
                    ' branch above, against the B2 row.
                    Dim strSecupayContainer As String = String.Empty
                    If IsNotEmpty(KV_SecupayContainerFID) Then
                        If Not bankRow.FieldData(KV_SecupayContainerFID).Empty Then strSecupayContainer = bankRow.FieldData(KV_SecupayContainerFID).ValueString
                    End If

                    If IsEmpty(strSecupayContainer) Then
                        Dim oRelation = clInterfaceRelation.GetRelation(DataBlock, bankRow.Identifier, moApiClient)
                        If Not oRelation Is Nothing Then strSecupayContainer = oRelation.ExtID
                    End If

                    If IsEmpty(strSecupayContainer) Then
                        oSollListItem.Fehler &= "Keine Secupay Container Id bei der zur Auszahlung verwendeten Bankverbindung hinterlegt." & vbNewLine
                    End If

                    oSourceSecupayBankAccount = New clBankAccountLight(DataBlock, bankRow).CreateBankAccount
                    oSourceSecupayBankAccount.SetSecupayContainerID(strSecupayContainer)

                    ' The payment transaction carries the account with its container ID, due date,
                    ' value, currency, description and mandate info. The remaining constructor
                    ' arguments are fixed to empty text and zero.
                    Dim oPaymentTransaction As New clPaymentTransaction(oSourceSecupayBankAccount, _
                                                                     oSollTRX.TransactionDueDate, _
                                                                     oSollTRX.TransactionValue, _
                                                                     oSollTRX.TransactionCurrency, _
                                                                     {oSollTRX.TransactionDescription}, _
                                                                     oSollTRX.MandateInfo, _
                                                                     "", 0, "")

                    oSollListItem.PaymentFile.Transactions.Add(oPaymentTransaction)
                End If

            Next

            ' Items are marked checked even when they collected errors. The overall result still
            ' turns False through HasError.
            oSollListItem.Geprüft = True
            boXMLOK = boXMLOK AndAlso Not oSollListItem.HasError
        End While

        ' strError is checked again because the caller may pass it in and it is part of the
        ' result.
        Return boXMLOK AndAlso String.IsNullOrEmpty(strError)

    End Function

    ''' <summary>
    ''' For each item that is ticked, checked, free of errors and typed as a Secupay payout, this
    ''' reserves a new transaction set ID under a lock. It marks the item's open entries as Charged,
    ''' builds a JSON basket, asks for a purpose and writes the file linked to the new set. Items
    ''' are processed in order, and an exception releases the current lock and is rethrown, which
    ''' stops the remaining items. Always returns an empty string.
    ''' </summary>
    Public Overrides Function CreatePayOutFile(oDataSoll As clBindingListView(Of clSollTransactionList), dNavigatorDate As Date) As String


        Dim nPos As Integer = 0
        While nPos < oDataSoll.Count
            Dim oSollListItem As clSollTransactionList = oDataSoll(IncAfter(nPos))
            Dim oLock As clSessionInfo.clLockAction = Nothing
            Try
                If (oSollListItem.Checked AndAlso
                      oSollListItem.Geprüft AndAlso
                      IsEmpty(oSollListItem.Fehler) AndAlso
                      oSollListItem.PaymentFile.PaymentType = mdBankToolGlobal.enZahlungsverkehrsart.SECUPAY_PAYOUT) Then

                    ' The returned lock holds the reserved set ID in its Tag. That ID must parse
                    ' as an integer, and the lock is held until the set has been saved.
                    oLock = clSollTransactionSet.GetNextTransactionID(DataBlock)
                    Dim F20_ID As Integer = Integer.Parse(oLock.Tag)

                    Dim nAmount As Decimal = 0
                    ' As in the check, the product row of the first entry stands for the whole
                    ' item. It supplies the set owner and the customer ID sent with the payout.
                    Dim customerSecupayRow As clRowData = DataBlock.GetRow(oSollListItem.Sollbuchungen(0).Owner, oSollListItem.Sollbuchungen(0).Owner, "21", False)
                    Dim oBasket As New JArray

                    ' The set row is queried by the reserved ID under the product's owner in the
                    ' ZV table.
                    Dim oSollSet As New clSollTransactionSet(DataBlock, DataBlock.QueryRow(New clRowIdentifier(F20_ID.ToString, customerSecupayRow.Owner, ZV.Table), False))
                    oSollSet.Currency = oSollListItem.Currency
                    oSollSet.FileType = ZV_Type
                    oSollSet.Count = oSollListItem.Sollbuchungen.Count
                    oSollSet.DateDue = oSollListItem.Sollbuchungen(0).TransactionDueDate
                    oSollSet.Gegenkonto = oSollListItem.Konto

                    For Each oSollTRX In oSollListItem.Sollbuchungen
                        ' Only active entries below Charged are processed. Entries already at
                        ' Charged or a later state are left out of both the basket and the amount,
                        ' although the Count assigned above still includes them.
                        If oSollTRX.Aktiv AndAlso oSollTRX.TransactionState < clSollTransaction.enSollTransactionState.Charged Then

                            ' Each entry is saved as Charged and linked to the set before its
                            ' basket position is built.
                            oSollTRX.TransactionState = clSollTransaction.enSollTransactionState.Charged
                            oSollTRX.TransactionSet = CInt(oSollSet.Key)
                            oSollTRX.Save()
                            ' For a Sammler entry, the children get the same state and set, so the
                            ' grouped entries move together.
                            If oSollTRX.TransactionType = clSollTransaction.enSollTransactionType.Sammler Then
                                For Each oChildTRX In oSollTRX.GetChilds
                                    oChildTRX.TransactionState = oSollTRX.TransactionState
                                    oChildTRX.TransactionSet = oSollTRX.TransactionSet
                                    oChildTRX.Save()
                                Next
                            End If

                            ' refId carries the entry key, so each basket position can be matched
                            ' back to its debit entry.
                            Dim oBasketPosition As New JObject(New JProperty("refId", oSollTRX.Key))
                            oBasketPosition.Add(New JProperty("name", oSollTRX.TransactionDescription))

                            Dim oBankAccount As clRowData = Nothing
                            If IsNotEmpty(oSollTRX.KontoVerbindung) Then
                                'New Way
                                oBankAccount = DataBlock.QueryRow(New clRowIdentifier(oSollTRX.KontoVerbindung, xtbl.KV.Table.DefaultOwner, KV.Table), False)
                            ElseIf Not mdGlobals.Settings.DBProps.UseNewBankAccountUsage.Value Then
                                'Old Way
                                oBankAccount = DataBlock.GetRow(mdGlobals.Settings.UID, oSollTRX.KontoVerbindung, "B2", False)
                            End If

                            ' The row stays Nothing when the entry has no KontoVerbindung and the
                            ' newer account usage is active. That case aborts the whole run with
                            ' an exception.
                            If (oBankAccount Is Nothing) Then
                                Throw New MimevelException($"KV Datensatz zur Sollbuchung {oSollTRX.Key} ist leer")
                            End If

                            ' Unlike the check, the field value is read without an Empty test, and
                            ' an empty value falls through to the relation lookup below.
                            Dim customerSecupayContainerID As String = String.Empty
                            If IsNotEmpty(KV_SecupayContainerFID) Then
                                customerSecupayContainerID = oBankAccount.FieldData(KV_SecupayContainerFID).ValueString
                            End If

                            If IsEmpty(customerSecupayContainerID) Then
                                Dim oRelation = clInterfaceRelation.GetRelation(DataBlock, oBankAccount.Identifier, moApiClient)
                                If Not oRelation Is Nothing Then customerSecupayContainerID = oRelation.ExtID
                            End If

                            If IsEmpty(customerSecupayContainerID) Then
                                Throw New MimevelException($"Fehlende Container ID zur Kontoverbindung {oBankAccount.Identifier.WebFullID} ist leer")
                            End If

                            oBasketPosition.Add(New JProperty("secupayContainerId", customerSecupayContainerID))

                            ' Sent in cents with the sign dropped. Example: -12.34 and 12.34 both
                            ' become 1234.
                            oBasketPosition.Add(New JProperty("total", Math.Abs(MakeInt(oSollTRX.TransactionValue * 100))))


                            ' The set amount adds absolute values in currency units, not cents.
                            ' Example: entries of -12.34 and 5.00 give 17.34.
                            nAmount += Math.Abs(oSollTRX.TransactionValue)

                            If MakeText(customerSecupayContainerID).Length > 0 Then
                                oBasket.Add(oBasketPosition)
                            End If


                        End If
                    Next

                    ' The customer ID is read from the configured product field first and
                    ' otherwise comes from an interface relation whose ExtID carries a customer
                    ' prefix. If neither yields a value, the payout is still written with an empty
                    ' startupSecupayId.
                    Dim customerSecupayId As String = String.Empty
                    'First Try new Way
                    If IsNotEmpty(PR_SecupayCustomerFID) Then
                        customerSecupayId = customerSecupayRow.FieldData(PR_SecupayCustomerFID).ValueString
                    End If

                    'Then Try old Way
                    If IsEmpty(customerSecupayId) Then
                        customerSecupayId = GetCustomerIdForProduct(DataBlock, customerSecupayRow.Identifier)
                    End If


                    Dim oSecupayPayout As New JObject(New JProperty("startupSecupayId", customerSecupayId))
                    Dim oBuilder As New clVBA(DataBlock, "Secupay Create PayOutFile")
                    oSecupayPayout.Add(New JProperty("secupayaction", "new"))
                    ' The purpose comes from ParamInputBox with the prompt "Auszahlungsgrund:",
                    ' once for each processed item.
                    oSecupayPayout.Add(New JProperty("purpose", oBuilder.ParamInputBox(0, "Auszahlungsgrund:", "")))
                    ' orderId is the set key, which ties the service's reply back to this
                    ' transaction set.
                    oSecupayPayout.Add(New JProperty("orderId", oSollSet.Key))
                    oSecupayPayout.Add(New JProperty("currency", oSollSet.Currency))
                    oSecupayPayout.Add(New JProperty("transactions", oBasket))


                    Dim strJSON As String = oSecupayPayout.ToString
                    ' A new file row is created for each set. Its designation uses the navigator
                    ' date, the product key and the current time, while the stored file name is
                    ' the row's FileHash plus ".json".
                    Dim oF10 As New clFile(DataBlock, DataBlock.GetNewRowWithAutocounter(FI.Table))
                    oF10.Designation = dNavigatorDate.ToString("yyyyMMdd") & "_SecupayPayout_" & customerSecupayRow.Key & "_" & Date.Now.ToString("HHmmss")
                    Dim strFileName = oF10.FileHash & ".json"


                    ' The target fields link the file row to the new set.
                    oF10.TargetID = oSollSet.Key
                    oF10.TargetOwner = oSollSet.Owner
                    oF10.TargetTable = oSollSet.TableID

                    oF10.FileType = "json"

                    Dim strFolder As String = ""
                    ' On a real filesystem the file goes into a dated folder under the payment
                    ' path, which is created on demand. Otherwise it goes under the default
                    ' archive path.
                    If clArchiveStorage.GetArchiveStorageProvider(enArchiveStorageTarget.Payment).IsRealFilesystem Then
                        strFolder = mdGlobals.Settings.DBProps.PaymentPath.FixedPathValue & dNavigatorDate.ToString("yyyyMMdd")
                        If Not DirExist(strFolder) Then System.IO.Directory.CreateDirectory(strFolder)
                        oF10.File = strFolder 'Force to use Filesystem
                    Else
                        oF10.File = clArchiveStorage.DefaultArchivePath
                    End If


                    With oF10
                        ' WriteAllBytes returns the path actually used. On a filesystem that path
                        ' is then rewritten with the %PaymentPath% placeholder in place of the
                        ' absolute base.
                        .File &= clArchiveStoragePath.PathSeparatorChar & strFileName
                        .File = clArchiveStorage.WriteAllBytes(.File, System.Text.Encoding.UTF8.GetBytes(strJSON))
                        If clArchiveStorage.GetArchiveStorageProvider(enArchiveStorageTarget.Payment).IsRealFilesystem Then
                            .File = strFolder.Replace(mdGlobals.Settings.DBProps.PaymentPath.FixedPathValue, "%PaymentPath%") & IO.Path.DirectorySeparatorChar & strFileName
                        End If
                        oSollSet.PaymentFile = oF10
                        oSollSet.Amount = nAmount
                        oSollSet.Save()
                    End With

                    ' The lock is released only after the set has been saved. The Catch block
                    ' releases it when anything in between throws.
                    oLock.ReleaseAction()
                End If

            Catch ex As Exception
                If (Not oLock Is Nothing) Then
                    oLock.ReleaseAction()
                End If

                Throw
            End Try
        End While

        Return ""
    End Function

    ''' <summary>
    ''' Finds the customer ID stored in a product's interface relations by querying IR rows for the
    ''' product identifier with this client's interface and partner name. Column C7912 must be
    ''' non-empty and match any customer prefix followed by an underscore. In SQL LIKE, "[_]"
    ''' matches a literal underscore, so "PCU[_]%" matches "PCU_abc" but not "PCUabc". One match
    ''' returns its value, none returns an empty string and several throw.
    ''' </summary>
    Private Function GetCustomerIdForProduct(oDataBlock As clDataBlock, riProduct As clRowIdentifier) As String

        Dim qIR = New clSQLQueryNew(xtbl.IR.Table, enSqlFlags.None)
        qIR.Where.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(riProduct, "C7800", "C7802", "C7801"))
        qIR.Where.AddSimplePart("C7803", moApiClient.InterfaceName)
        qIR.Where.AddSimplePart("C7804", CType(moApiClient, mimevel.apiclient.APIClient).PartnerName)

        qIR.Where.Parts.Add(New clSQLQueryNew.clConditionNotEmpty("C7912"))

        Dim oFilter = New clSQLQueryNew.clFilter(WHERE_CLAUSE_LOGIC.LOGIC_OR)
        For Each strPrefix In marrCustomerPrefixs
            oFilter.AddSimplePart("C7912", strPrefix & "[_]%", enClause_Operator.Clause_Like)
        Next

        qIR.Where.Parts.Add(oFilter)

        Dim courseList As List(Of clRowData) = qIR.GetRowDataList(oDataBlock)


        Dim strResult As String
        If (courseList.Count = 1) Then
            strResult = courseList(0).FieldData("C7912").ValueString
        ElseIf (courseList.Count > 1) Then
            Throw New MimevelException("more than one secupay customerids for product " & riProduct.Key)
        Else
            strResult = String.Empty
        End If

        Return strResult

    End Function
    ''' <summary>
    ''' Uses the same relation query as GetCustomerIdForProduct, but the prefix conditions are NOT
    ''' LIKE combined with AND. Example: with prefixes {"PCU"}, "PCU_1" is excluded while any value
    ''' without a customer prefix matches. The match rules are also the same: one returns its value,
    ''' none an empty string, several throw.
    ''' </summary>
    Private Function GetContractIdForProduct(oDataBlock As clDataBlock, riProduct As clRowIdentifier) As String

        Dim qIR = New clSQLQueryNew(xtbl.IR.Table, enSqlFlags.None)
        qIR.Where.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(riProduct, "C7800", "C7802", "C7801"))
        qIR.Where.AddSimplePart("C7803", moApiClient.InterfaceName)
        qIR.Where.AddSimplePart("C7804", CType(moApiClient, mimevel.apiclient.APIClient).PartnerName)

        qIR.Where.Parts.Add(New clSQLQueryNew.clConditionNotEmpty("C7912"))

        Dim oFilter = New clSQLQueryNew.clFilter(WHERE_CLAUSE_LOGIC.LOGIC_AND)
        For Each strPrefix In marrCustomerPrefixs
            ' The Or combines the LIKE operator with the NOT modifier into a single NOT LIKE
            ' condition.
            oFilter.AddSimplePart("C7912", strPrefix & "[_]%", (enClause_Operator.Clause_Like Or enClause_Operator.Modifier_NOT))
        Next

        qIR.Where.Parts.Add(oFilter)

        Dim courseList As List(Of clRowData) = qIR.GetRowDataList(oDataBlock)


        Dim strResult As String
        If (courseList.Count = 1) Then
            strResult = courseList(0).FieldData("C7912").ValueString
        ElseIf (courseList.Count > 1) Then
            Throw New MimevelException("more than one secupay customerids for product " & riProduct.Key)
        Else
            strResult = String.Empty
        End If

        Return strResult

    End Function


    ''' <summary>
    ''' Finds the relation for the external ID in table "6J" and cancels it as a payout. The result
    ''' is True whenever the call does not throw, and the reply is not inspected.
    ''' </summary>
    Public Overrides Function CancelPayOut(strID As String) As Boolean
        moApiClient.CancelPayment(clInterfaceRelation.GetRelationForExtId(DataBlock, strID, moApiClient, "6J"), PaymentMethod.Secupaypayout, strID, Nothing)

        Return True
    End Function

    ''' <summary>
    ''' Looks up relations in table "65", the table where InitiateInstantPayment registers debit
    ''' payments. Returns the reply as indented JSON text.
    ''' </summary>
    Public Function CancelPayIn(strID As String) As String
        Dim response = moApiClient.CancelPayment(clInterfaceRelation.GetRelationForExtId(DataBlock, strID, moApiClient, "65"), PaymentMethod.Secupaydebits, strID, Nothing)

        Return JsonConvert.SerializeObject(response, Formatting.Indented)
    End Function

    ''' <summary>
    ''' Flat view of the data.result object from a payment reply. It is filled either from JSON text
    ''' or from the CSVFile archived on a transaction set.
    ''' </summary>
    Public Class clSecupayPamentInfo
        Public Property Amount As Double
        Public Property OrderID As String
        Public Property Currency As String
        Public Property Purpose As String
        ''' <summary>
        ''' Stays True until parsing sets it, so a reply that cannot be parsed or is missing reads
        ''' as a demo payment.
        ''' </summary>
        Public Property Demo As Boolean = True

        Public Property ID As String
        Public Property Status As String
        Public Property TransactionStatus As String
        Public Property TransID As String
        Public Property TransferIBAN As String
        Public Property TransferBIC As String
        Public Property TransferPurpose As String
        Public Property TransferAccountOwner As String
        Public Property TransferBankCode As String
        Public Property TransferAccountNumber As String

        Public Sub New(strJson As String)
            SetPropertiesFromJson(strJson)
        End Sub

        ''' <summary>
        ''' Without a CSVFile or a stored path, every property keeps its default and ID stays
        ''' Nothing.
        ''' </summary>
        Public Sub New(oSollTransaction As clSollTransactionSet)
            If (Not (oSollTransaction.CSVFile Is Nothing) AndAlso IsNotEmpty(oSollTransaction.CSVFile.File)) Then
                Dim strJson = System.Text.Encoding.UTF8.GetString(clArchiveStorage.ReadAllBytes(oSollTransaction.CSVFile.File))
                SetPropertiesFromJson(strJson)
            End If
        End Sub

        Private Sub SetPropertiesFromJson(strJson As String)
            Dim oJsonResult As JObject = JObject.Parse(strJson)
            ' Invalid JSON, or a reply without data or result, throws here, outside the Try below.
            Dim oResult As JObject = CType(CType(oJsonResult.GetValue("data"), JObject).GetValue("result"), JObject)

            ' A missing key makes the JValue cast yield Nothing, and reading Value then throws.
            ' The handler shows the error, and properties after the failing key keep their
            ' defaults because assignment stops there.
            Try
                ' Example: an amount of 1234 becomes 12.34.
                Amount = MakeDouble(MakeInt(CType(CType(oResult.GetValue("amount"), JValue).Value, Object))) / 100.0 'Like: cents
                OrderID = MakeText(CType(CType(oResult.GetValue("orderId"), JValue).Value, Object))
                Purpose = MakeText(CType(CType(oResult.GetValue("purpose"), JValue).Value, Object))
                TransID = MakeText(CType(CType(oResult.GetValue("transId"), JValue).Value, Object))
                TransferIBAN = MakeText(CType(CType(oResult.GetValue("transferIBAN"), JValue).Value, Object))
                Demo = MakeBool(CType(CType(oResult.GetValue("demo"), JValue).Value, Object))
                Status = MakeText(CType(CType(oResult.GetValue("status"), JValue).Value, Object))
                TransactionStatus = MakeText(CType(CType(oResult.GetValue("transactionStatus"), JValue).Value, Object))
                TransferAccountOwner = MakeText(CType(CType(oResult.GetValue("transferAccountOwner"), JValue).Value, Object))
                TransferAccountNumber = MakeText(CType(CType(oResult.GetValue("transferAccountNumber"), JValue).Value, Object))
                TransferBIC = MakeText(CType(CType(oResult.GetValue("transferBIC"), JValue).Value, Object))
                TransferBankCode = MakeText(CType(CType(oResult.GetValue("transferBankCode"), JValue).Value, Object))
                TransferPurpose = MakeText(CType(CType(oResult.GetValue("transferPurpose"), JValue).Value, Object))
                Currency = MakeText(CType(CType(oResult.GetValue("currency"), JValue).Value, Object))
                ID = MakeText(CType(CType(oResult.GetValue("id"), JValue).Value, Object))
            Catch ex As Exception
                ShowError(ex)
            End Try


        End Sub
    End Class


    ''' <summary>
    ''' Reads the payment ID from the set's current reply file and fetches the current payout state.
    ''' It archives the new reply as a fresh file row and marks the previous row Obsolete, so each
    ''' update keeps the history of replies. Returns True whenever no exception occurs.
    ''' </summary>
    Public Function UpdatePayOutStatus(ByVal oSollTransactionSet As clSollTransactionSet) As Boolean
        Dim oSecupayPayment As New clSecupayPamentInfo(oSollTransactionSet)

        Dim response = JsonConvert.SerializeObject(moApiClient.GetPayment(PaymentMethod.Secupaypayout, oSecupayPayment.ID), Formatting.Indented)

        Dim oInfo As New clSecupayPamentInfo(response)


        Dim oOldCSVFile As clFile = oSollTransactionSet.CSVFile
        ' The new file row is a clone of the old one under the next FI counter value, so it keeps
        ' the old row's other field values.
        Dim oNewCSVFile = New clFile(DataBlock, oSollTransactionSet.CSVFile.Row.CloneForAddNew(FI.Table.GetCounterValue(DataBlock)))

        oSollTransactionSet.CSVFile.Obsolete = True
        oSollTransactionSet.CSVFile.Save(DataBlock)
        oSollTransactionSet.CSVFile = oNewCSVFile

        ' The old path gives the base name and extension for the new file.
        Dim oFileInfo As New IO.FileInfo(FixPath(oOldCSVFile.File))

        Dim strFileName As String = oFileInfo.FullName.Substring(0, oFileInfo.FullName.Length - oFileInfo.Extension.Length)
        If clArchiveStorage.GetArchiveStorageProvider(enArchiveStorageTarget.Payment).IsRealFilesystem Then
            ' A previous _UPDATE_ suffix is cut off before a new one is appended, so names do not
            ' grow with each update. Example: "x_UPDATE_a.json" becomes "x_UPDATE_b.json", where b
            ' is the new ddMMyyyyHHmmss stamp.
            If (strFileName.LastIndexOf("_UPDATE_") > 0) Then
                strFileName = strFileName.Substring(0, strFileName.LastIndexOf("_UPDATE_"))
            End If
            strFileName &= "_UPDATE_" & Date.Now.ToString("ddMMyyyyHHmmss") & oFileInfo.Extension
        Else
            ' For non-filesystem storage, the name is built from the new file row's identifier.
            strFileName = clArchiveStorage.DefaultArchivePath & oSollTransactionSet.CSVFile.Identifier.WebFullID & oFileInfo.Extension

        End If


        strFileName = clArchiveStorage.WriteAllBytes(strFileName, System.Text.Encoding.UTF8.GetBytes(response))
        If clArchiveStorage.GetArchiveStorageProvider(enArchiveStorageTarget.Payment).IsRealFilesystem Then
            ' Here the base path is replaced by the placeholder followed by a directory separator.
            oSollTransactionSet.CSVFile.File = strFileName.Replace(mdGlobals.Settings.DBProps.PaymentPath.FixedPathValue, "%PaymentPath%" & IO.Path.DirectorySeparatorChar)
        Else
            oSollTransactionSet.CSVFile.File = strFileName
        End If

        oSollTransactionSet.Save()


        Return True
    End Function

    Public Function GetPayOutInformation(strTransactionId As String) As String
        Dim response = moApiClient.GetPayment(PaymentMethod.Secupaypayout, strTransactionId)

        Return JsonConvert.SerializeObject(response, Formatting.Indented)
    End Function
    Public Function GetSecupayDebitTransaction(strTransactionId As String) As String

        Dim response = moApiClient.GetPayment(PaymentMethod.Secupaydebits, strTransactionId)
        Return JsonConvert.SerializeObject(response, Formatting.Indented)
    End Function

    ''' <summary>
    ''' IDs starting with "PCI_" are fetched directly as debit payments. Any other ID is searched
    ''' across payments with a transaction_hash filter and -1 for both numeric arguments.
    ''' </summary>
    Public Function GetPaymentTransaction(strTransactionId As String) As String

        Dim response As Object
        If (strTransactionId.StartsWith("PCI_")) Then
            response = moApiClient.GetPayment(PaymentMethod.Secupaydebits, strTransactionId)
        Else
            response = moApiClient.GetPayments(-1, -1, Nothing, "transaction_hash:" & strTransactionId, Nothing)
        End If
        Return JsonConvert.SerializeObject(response, Formatting.Indented)

    End Function

    ''' <summary>
    ''' Searches payments with a trans_id filter and returns the typed reply instead of JSON text.
    ''' </summary>
    Public Function GetPaymentTransactionsByTaCode(strTACode As String) As mimevel.apiclient.secupay.payments.[get].Response
        Return moApiClient.GetPayments(-1, -1, Nothing, "trans_id:" & strTACode, Nothing)
    End Function

    ''' <summary>
    ''' Creates Customer at Secupay and returns extracted Secupay Customer id from API Call Result
    ''' </summary>
    ''' <returns>Extracted Secupay Customer id from API Call Result</returns>

    Public Function CreateCustomer(oIdentifier As clRowIdentifier) As String
        ' Accepts customer rows (table "10") and product rows (table "21"); any other table
        ' throws. The new ID is written back to the configured field and to the interface relation
        ' through FinalizeCreateCustomer.
        Dim strSecupayId = ""
        Dim oSecupayInterfaceRelation As clInterfaceRelation
        Dim oAddress As clAddress = Nothing

        If oIdentifier.TableID = "10" Then
            Dim oCustomer = New clCustomer(DataBlock, oIdentifier)
            ' A customer that already has an ID in the field, or a relation with an ExtID, is
            ' refused. A missing relation is created before the API call so that
            ' FinalizeCreateCustomer can record the ID on it.
            If (IsNotEmpty(KU_SecupayCustomerFID)) Then
                If IsNotEmpty(oCustomer.GetFieldData(KU_SecupayCustomerFID).ValueString) Then
                    Throw New MimevelException("Customer has already a customerID at secupay.")
                End If
            End If

            oSecupayInterfaceRelation = clInterfaceRelation.GetRelation(DataBlock, oIdentifier, moApiClient)
            If (oSecupayInterfaceRelation Is Nothing) Then
                oSecupayInterfaceRelation = clInterfaceRelation.SetRelation(DataBlock, oIdentifier, moApiClient)
            Else
                If IsNotEmpty(oSecupayInterfaceRelation.ExtID) Then
                    Throw New MimevelException("Customer has already a containerID at secupay.")
                End If
            End If
            oAddress = oCustomer.Address

            Dim oContact = CreateContact(oAddress)

            Dim oCreateCustomerRequest As New payment.customer.post.Request()
            oCreateCustomerRequest.contact = oContact

            strSecupayId = FinalizeCreateCustomer(oSecupayInterfaceRelation, oCreateCustomerRequest)


            If IsNotEmpty(KU_SecupayCustomerFID) Then
                oCustomer.SetField(KU_SecupayCustomerFID, strSecupayId)
                oCustomer.Save()
            End If

        ElseIf oIdentifier.TableID = "21" Then
            ' The product's address row is referenced by field 216B0 of the product row.
            Dim prRow As clRowData = DataBlock.GetRow(oIdentifier)
            Dim adRow As clRowData = DataBlock.QueryRow(New clRowIdentifier(prRow.FieldData("216B0").ValueString, AD.Table), False)
            ' The product path creates a relation without first looking for an existing one or an
            ' existing ID.
            oSecupayInterfaceRelation = clInterfaceRelation.SetRelation(DataBlock, oIdentifier, moApiClient)

            Dim oCreateCustomerRequest As New payment.customer.post.Request()
            oCreateCustomerRequest.contact = CreateContactForPRRow(prRow, adRow)

            strSecupayId = FinalizeCreateCustomer(oSecupayInterfaceRelation, oCreateCustomerRequest)

            If IsNotEmpty(PR_SecupayCustomerFID) Then
                prRow.SetFieldData(PR_SecupayCustomerFID, strSecupayId)
            End If
            ' The product row is saved even when no customer field is configured.
            prRow.Save(DataBlock)

        Else
            Throw New MimevelException("Für die Tabelle " & oIdentifier.TableID & " kann bei Secupay kein Kunde erstellt werden.")
        End If


        Return strSecupayId
    End Function

    ''' <summary>
    ''' Resolves the existing Secupay customer ID and sends the current contact data. Customers take
    ''' the ID from their field or relation, and products take it from their field or the
    ''' customer-prefixed relation query. An empty ID throws before any API call. Afterwards only
    ''' the relation's Submitted time is updated.
    ''' </summary>
    Public Function UpdateCustomer(oIdentifier As clRowIdentifier) As String
        Dim oCreateCustomerRequest = New payment.customer.put.Request()
        Dim strSecupayId = ""

        Dim oSecupayInterfaceRelation As clInterfaceRelation = Nothing
        Dim contact As New JObject(New JProperty("secupayaction", "update"))

        If oIdentifier.TableID = "10" Then
            Dim oCustomer = New clCustomer(DataBlock, oIdentifier)


            If IsNotEmpty(KU_SecupayCustomerFID) Then strSecupayId = oCustomer.GetFieldData(KU_SecupayCustomerFID).ValueString

            oSecupayInterfaceRelation = clInterfaceRelation.GetRelation(DataBlock, oIdentifier, moApiClient)
            If (oSecupayInterfaceRelation Is Nothing) Then
                ' When a customer has an ID in its field but no relation, a relation carrying that
                ' ID is created.
                If IsNotEmpty(strSecupayId) Then oSecupayInterfaceRelation = clInterfaceRelation.SetRelation(DataBlock, oIdentifier, moApiClient, strSecupayId)
            End If

            If Not oSecupayInterfaceRelation Is Nothing AndAlso IsEmpty(strSecupayId) Then
                strSecupayId = oSecupayInterfaceRelation.ExtID
            End If


            oCreateCustomerRequest.contact = CreateContact(oCustomer.Address)

        ElseIf oIdentifier.TableID = "21" Then
            ' On the product path the relation variable stays Nothing, so UpdateCustomer gets no
            ' relation and nothing is timestamped afterwards.
            Dim prRow As clRowData = DataBlock.GetRow(oIdentifier)

            If IsNotEmpty(PR_SecupayCustomerFID) Then strSecupayId = prRow.FieldData(PR_SecupayCustomerFID).ValueString
            If IsEmpty(strSecupayId) Then
                strSecupayId = GetCustomerIdForProduct(DataBlock, prRow.Identifier)
            End If
            Dim adRow As clRowData = DataBlock.QueryRow(New clRowIdentifier(prRow.FieldData("216B0").ValueString, AD.Table), False)
            oCreateCustomerRequest.contact = CreateContactForPRRow(prRow, adRow)
        Else
            Throw New MimevelException("Für die Tabelle " & oIdentifier.TableID & " kann bei Secupay kein Kunde geupdated werden.")
        End If

        If IsEmpty(strSecupayId) Then
            Throw New MimevelException("SecupayId was Empty")
        End If

        moApiClient.UpdateCustomer(oSecupayInterfaceRelation, strSecupayId, oCreateCustomerRequest)

        If Not oSecupayInterfaceRelation Is Nothing Then
            oSecupayInterfaceRelation.Submitted = Date.Now
            oSecupayInterfaceRelation.Save(DataBlock)
        End If


        Return strSecupayId
    End Function

    ''' <summary>
    ''' Maps a local address to the API contact model.
    ''' </summary>
    Private Function CreateContact(oAddress As clAddress) As Contact
        Dim oContact = New Contact()

        oContact.salutation = oAddress.Anrede
        oContact.forename = oAddress.Vorname
        oContact.surname = oAddress.Nachname
        oContact.companyname = oAddress.Firma
        ' Gender is set only for the exact, case-sensitive salutations "Herr" and "Frau". Any
        ' other salutation leaves it unset.
        If IsNotEmpty(oAddress.Anrede) Then
            If oAddress.Anrede.Equals("Herr") Then
                oContact.gender = "male"
            ElseIf oAddress.Anrede.Equals("Frau") Then
                oContact.gender = "female"
            End If
        End If
        oContact.title = oAddress.Titel

        ' Candidates are passed to Coalesce in priority order, with the specific address fields
        ' ahead of the general properties.
        oContact.email = Coalesce(Of String)({oAddress.GetFieldData("B0821").ValueStringNullable, oAddress.EMail1})

        oContact.phone = Coalesce(Of String)({oAddress.GetFieldData("B0815").ValueStringNullable, oAddress.Tel1, oAddress.GetFieldData("B0816").ValueStringNullable, oAddress.GetFieldData("B0818").ValueStringNullable}) 'One hast to be filled

        oContact.mobile = Coalesce(Of String)({oAddress.GetFieldData("B0823").ValueStringNullable, oAddress.MobilTel1})
        oContact.fax = Coalesce(Of String)({oAddress.GetFieldData("B0819").ValueStringNullable, oAddress.Fax1})
        If (oAddress.GebDat.HasValue) Then
            ' The birth date is sent as yyyy-MM-dd.
            oContact.dob = MakeDate(oAddress.GebDat).ToString("yyyy-MM-dd")
        End If
        oContact.urlWebsite = oAddress.Web1
        oContact.nationality = oAddress.GetFieldData("B0608").ValueStringNullable
        oContact.birthplace = oAddress.GetFieldData("B0834").ValueStringNullable

        oContact.address = New models.Address()
        oContact.address.street = oAddress.Strasse
        ' The address has no separate house number, so the whole street line goes into street and
        ' street_number is a single space rather than empty.
        oContact.address.street_number = " "
        oContact.address.city = oAddress.Wohnort
        oContact.address.postal_code = oAddress.PLZ
        oContact.address.country = oAddress.Land

        oContact.address.additional_address_data = oAddress.GetFieldData("B0806").ValueStringNullable

        Return oContact
    End Function

    ''' <summary>
    ''' Builds a contact for a product from its address row. The product's 21000 field becomes the
    ''' company name, and the country defaults to "DE" when the address field is null.
    ''' </summary>
    Private Function CreateContactForPRRow(oPRRow As clRowData, oADRow As clRowData) As Contact
        Dim oContact = New Contact()


        oContact.address = New models.Address
        oContact.address.street = oADRow.FieldData("B0807").ValueString
        oContact.address.street_number = " "
        oContact.address.country = Coalesce(Of String)({oADRow.FieldData("B0808").ValueStringNullable, "DE"})
        oContact.address.city = oADRow.FieldData("B0810").ValueString
        oContact.address.postal_code = oADRow.FieldData("B0809").ValueString

        oContact.phone = oADRow.FieldData("B0817").ValueStringNullable


        oContact.email = oADRow.FieldData("B0822").ValueStringNullable
        oContact.companyname = oPRRow.FieldData("21000").ValueString

        Return oContact
    End Function

    ''' <summary>
    ''' Sends the create request and returns the new ID. An empty ID throws before the relation is
    ''' touched. When a relation is given, it receives the ID and submit time.
    ''' </summary>
    Private Function FinalizeCreateCustomer(oRelation As clInterfaceRelation, oData As mimevel.apiclient.secupay.payment.customer.post.Request) As String


        Dim response As models.ResponseObject = moApiClient.CreateCustomer(oRelation, oData)

        Dim strSecupayId = response.id


        If IsEmpty(strSecupayId) Then
            Throw New MimevelException("SecupayId was Empty")
        End If

        If Not oRelation Is Nothing Then
            oRelation.ExtID = strSecupayId
            oRelation.Submitted = Date.Now
            oRelation.Save(DataBlock)
        End If

        Return strSecupayId
    End Function

    ''' <summary>
    ''' Clones the base contract for a product and stores the new contract ID on the product's
    ''' relation and, when configured, on the product field. Unlike the container and customer
    ''' methods, this does not check for an existing ID, so calling it again overwrites the stored
    ''' contract ID.
    ''' </summary>
    Public Function CreateContract(oPrIdentifier As clRowIdentifier) As String

        Dim prRow As clRowData = DataBlock.GetRow(oPrIdentifier)

        Dim oCreateCloneRequest As New mimevel.apiclient.secupay.payment.contract.clone.post.Request()
        oCreateCloneRequest.project = prRow.FieldData("21001").ValueString
        oCreateCloneRequest.url_push = moApiClient.PaymetPushURL
        oCreateCloneRequest.payment_data = New models.BankAccount(prRow.FieldData("21835").ValueString, prRow.FieldData("21834").ValueString, prRow.FieldData("21011").ValueString)

        ' An empty BIC is sent as null instead of an empty string.
        If IsEmpty(oCreateCloneRequest.payment_data.bic) Then
            oCreateCloneRequest.payment_data.bic = Nothing
        End If

        Dim oInterfaceRelation As clInterfaceRelation = clInterfaceRelation.GetRelation(DataBlock, oPrIdentifier, moApiClient)
        If (oInterfaceRelation Is Nothing) Then
            oInterfaceRelation = clInterfaceRelation.SetRelation(DataBlock, oPrIdentifier, moApiClient)
        End If

        Dim strContractID As String

        Try
            Dim response As models.ResponseObject = moApiClient.CloneContract(oInterfaceRelation, BASE_CONTRACT_ID, oCreateCloneRequest)
            strContractID = response.id
        Catch ex As mimevel.apiclient.APIClientException
            Throw New MimevelException("Error on cloning contract at secupay API")
        End Try

        If IsEmpty(strContractID) Then
            Throw New MimevelException("SecupayId was Empty")
        End If

        oInterfaceRelation.Submitted = Date.Now
        oInterfaceRelation.ExtID = strContractID
        oInterfaceRelation.Save(DataBlock)

        If IsNotEmpty(PR_SecupayContractFID) Then
            prRow.SetFieldData(PR_SecupayContractFID, strContractID)
        End If
        prRow.Save(DataBlock)


        Return strContractID
    End Function

    ''' <summary>
    ''' Creates a container for a bank-account row under a given Secupay customer. It refuses when
    ''' the row field or the relation already holds a container ID. The bank fields B2800, B2802 and
    ''' B2801 are passed as owner, IBAN and BIC, and the ID is stored on the relation and the row
    ''' afterwards.
    ''' </summary>
    Public Function CreateContainer(strCustomerSecupayId As String, oKVIdentifier As clRowIdentifier) As String

        Dim oBankAccountRow As clRowData = DataBlock.GetRow(oKVIdentifier)
        Dim oInterfaceRelation As clInterfaceRelation = clInterfaceRelation.GetRelation(DataBlock, oKVIdentifier, moApiClient)

        If IsNotEmpty(KV_SecupayContainerFID) Then
            If Not IsEmpty(oBankAccountRow.FieldData(KV_SecupayContainerFID).ValueString) Then
                Throw New MimevelException("Bankaccount has already a containerID at secupay.")
            End If
        End If

        If (oInterfaceRelation Is Nothing) Then
            oInterfaceRelation = clInterfaceRelation.SetRelation(DataBlock, oKVIdentifier, moApiClient)
        Else
            If IsNotEmpty(oInterfaceRelation.ExtID) Then
                Throw New MimevelException("Bankaccount has already a containerID at secupay.")
            End If
        End If

        ' The overload receives Nothing for the relation, so this call is not linked to the
        ' relation; the relation gets the ID below.
        Dim strSecupayContainerId As String = CreateContainer(strCustomerSecupayId, oBankAccountRow.FieldData("B2800").ValueString, oBankAccountRow.FieldData("B2802").ValueString, oBankAccountRow.FieldData("B2801").ValueString, Nothing)

        If IsNotEmpty(KV_SecupayContainerFID) Then
            oBankAccountRow.SetFieldData(KV_SecupayContainerFID, strSecupayContainerId)
        End If

        oInterfaceRelation.ExtID = strSecupayContainerId
        oInterfaceRelation.Submitted = Date.Now
        oInterfaceRelation.Save(DataBlock)
        oBankAccountRow.Save(DataBlock)


        Return strSecupayContainerId
    End Function

    ''' <summary>
    ''' Builds the container request with the customer ID and the account under the private
    ''' property. API errors are rethrown as a general message, and an empty returned ID throws.
    ''' </summary>
    Public Function CreateContainer(strCustomerSecupayId As String, strOwner As String, strIBAN As String, Optional strBic As String = "", Optional oRelation As clInterfaceRelation = Nothing) As String

        Dim oCreateConatainerRequest = New mimevel.apiclient.secupay.payment.container.post.Request()
        oCreateConatainerRequest.customer_id = strCustomerSecupayId
        oCreateConatainerRequest.[private] = New models.BankAccount(strIBAN, strBic, strOwner)

        Dim strSecupayContainerId As String

        Try
            Dim response As models.ResponseObject = moApiClient.CreateContainer(oRelation, oCreateConatainerRequest)
            strSecupayContainerId = response.id
        Catch ex As mimevel.apiclient.APIClientException
            Throw New MimevelException("Error on creating a Container at Secupay API")
        End Try

        If IsEmpty(strSecupayContainerId) Then
            Throw New MimevelException("SecupayContainerId is Empty")
        End If

        Return strSecupayContainerId
    End Function

    ''' <summary>
    ''' Creates a debit payment for a product. The contract ID comes from the argument, then the
    ''' product field, then a relation without a customer prefix, and an empty result throws. The
    ''' payment is registered as a relation in table "65", keyed by the transaction ID under the
    ''' product, which CancelPayIn uses later.
    ''' </summary>
    Public Function InitiateInstantPayment(strCustomerSecupayId As String, strContainerId As String, strTransactionId As String, ByRef strPurpose As String, strProdukt As String, strProduktName As String, nAmount As Double, strCurrency As String, Optional strProduktContractId As String = "") As String

        If String.IsNullOrEmpty(strProduktContractId) Then
            Dim produktRow As clRowData = DataBlock.GetRow(strProdukt, strProdukt, "21", False)
            If IsNotEmpty(PR_SecupayContractFID) Then
                strProduktContractId = produktRow.FieldData(PR_SecupayContractFID).ValueString
            End If

            If IsEmpty(strProduktContractId) Then
                strProduktContractId = GetContractIdForProduct(DataBlock, produktRow.Identifier)
            End If
        End If

        If String.IsNullOrEmpty(strProduktContractId) Then
            Throw New MimevelException("Produkt ContractId was empty")
        End If

        Dim oPaymentRequest As New payment.post.PayInRequest
        oPaymentRequest.order_id = strTransactionId
        oPaymentRequest.purpose = strPurpose
        oPaymentRequest.currency = strCurrency
        ' CInt rounds rather than truncates, so 19.99, which may be held as 1998.9999…, still
        ' becomes 1999 cents.
        oPaymentRequest.amount = CInt(nAmount * 100)
        oPaymentRequest.contract = strProduktContractId

        oPaymentRequest.container = strContainerId
        ' The demo flag follows whether the client targets the test system.
        oPaymentRequest.demo = moApiClient.UsesTestSystem

        ' The basket has a single position whose price and total both equal the full amount, with
        ' quantity 1 and no tax.
        Dim oBasket = New models.Basket()
        oBasket.price = oPaymentRequest.amount
        oBasket.total = oPaymentRequest.amount
        oBasket.tax = 0

        oBasket.name = strProduktName
        oBasket.quantity = 1
        oBasket.article_number = strProdukt

        oPaymentRequest.basket.Add(oBasket)
        ' The customer object is fetched from the service by ID before the payment request is
        ' sent.
        oPaymentRequest.customer = moApiClient.GetCustomer(strCustomerSecupayId)

        ' The relation is created before the API call and passed to it, and the returned payment
        ' ID is saved on it afterwards.
        Dim oInterfaceRelation As clInterfaceRelation = clInterfaceRelation.SetRelation(DataBlock, New clRowIdentifier(strTransactionId, strProdukt, "65"), moApiClient)

        Dim strPaymentID As String = ""
        Dim response As models.ResponseObject = moApiClient.CreatePayment(oInterfaceRelation, PaymentMethod.Secupaydebits, oPaymentRequest)
        strPaymentID = response.id

        oInterfaceRelation.ExtID = strPaymentID
        oInterfaceRelation.Submitted = Date.Now
        oInterfaceRelation.Save(DataBlock)

        If IsEmpty(strPaymentID) Then
            Throw New MimevelException("SecupayPaymentId is Empty")
        End If


        Return strPaymentID
    End Function

End Class
