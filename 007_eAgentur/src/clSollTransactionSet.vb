' Represents a stored payment set row (table 6J) that bundles a generated payment file with
' optional CSV and PDF files, and builds individual soll transactions from selected open items
' (OPOS). CreateSollTrans and its overloads all lead to CreateSollTrans_Int, which runs
' CreateSollTrans_IntAsync on a worker thread. That method validates each checked OPOS and may
' split it across several bank account usages; outside test mode it then creates one soll
' transaction per resulting OPOS through CreateSingleSollTrans and writes them in one bulk save.
' The three file properties cache loaded clFile objects in private fields, and every Save overload
' saves those cached files before the row itself. SubmitToBank, ShowFolder and DeleteFiles act on
' an existing set: they send its file through a FinTS session, package or reveal its files, or
' move the files aside and detach the set's soll transactions.
Imports System.IO
Imports System.Threading
Imports System.Data.Common
Imports eAgentur.Net.Tools
Imports ICSharpCode.SharpZipLib
Imports mimevel.common
Imports mimevel.common.Exceptions

Public Class clSollTransactionSet
    Inherits clRowObjectsBase

    ''' <summary>
    ''' Every FieldID attribute below starts with this table identifier.
    ''' </summary>
    Public Overrides ReadOnly Property TableID As String
        Get
            Return "6J"
        End Get
    End Property

    ''' <summary>
    ''' Caches for the objects behind CSVFile, PDFFile and PaymentFile. Each stays Nothing until a
    ''' property getter loads it or a setter assigns it. Only caches that are not Nothing are saved
    ''' by SaveFiles and SaveFilesBulk.
    ''' </summary>
    Private moCSVFile As clFile
    Private moPDFFile As clFile
    Private moPaymentFile As clFile
    ''' <summary>
    ''' Cached result of the Issuer lookup; the getter computes it again whenever mbIssuerSet is
    ''' False.
    ''' </summary>
    Private mstrIssuer As String
    Private mbIssuerSet As Boolean = False

    Public Sub New()
    End Sub

    Public Sub New(DataBlock As clDataBlock)
        MyBase.New(DataBlock)
    End Sub

    Public Sub New(DataBlock As clDataBlock, oRow As clRowData)
        MyBase.New(DataBlock, oRow)
    End Sub

    ''' <summary>
    ''' Transaction number of the set. GetNextTransactionID derives new values from the maximum of
    ''' this field and of field 65006.
    ''' </summary>
    <FieldID("6J000")>
    Public Property TransactionID As Integer
    ''' <summary>
    ''' Account number that is combined with Owner to build the clFondsTransactionType from which
    ''' SubmitToBank and CanTransmit read the bank connection.
    ''' </summary>
    <FieldID("6J661")>
    Public Property Gegenkonto As Integer
    ''' <summary>
    ''' Sequence ID of the payment file, kept in step with the cache by the PaymentFile setter.
    ''' FileNamePDF and FileNameCSV play the same role for PDFFile and CSVFile.
    ''' </summary>
    <FieldID("6J802")>
    Public Property FileName As String
    <FieldID("6J810")>
    Public Property FileNamePDF As String
    <FieldID("6J811")>
    Public Property FileNameCSV As String
    <FieldID("6J804")>
    Public Property Amount As Decimal?
    <FieldID("6J664")>
    Public Property Currency As String
    <FieldID("6J803")>
    Public Property Count As Integer
    <FieldID("6J809")>
    Public Property DateDue As Date?
    <FieldID("6J808")>
    Public Property DateBooking As Date?
    <FieldID("6J807")>
    Public Property DateSubmit As Date?
    <FieldID("6J812")>
    Public Property SubmittedBy As String
    <FieldIDGetOnly("6J904")>
    Public Property CreatedBy As String
    <FieldID("6J806")>
    Public Property DateDeleted As Date?
    ''' <summary>
    ''' Payment format code. SubmitToBank maps SEPA_LS, SEPA_COR1_LS, SEPA_ZLG and DTAZV_ZLG to
    ''' FinTS tasks, CanTransmit accepts only the three SEPA codes, and ShowFolder uses it in the
    ''' fallback archive names.
    ''' </summary>
    <FieldID("6J801")>
    Public Property FileType As String
    ''' <summary>
    ''' Loads the payment file by its sequence ID on the first read while FileName is set. The
    ''' setter stores the object in the cache and writes its SequenceID into FileName, or clears
    ''' FileName when given Nothing. Going through this property therefore keeps the stored field
    ''' and the cache in step, and a cleared name stops later reloads.
    ''' </summary>
    Public Property PaymentFile As clFile
        Get
            If IsNotEmpty(FileName) AndAlso moPaymentFile Is Nothing Then
                moPaymentFile = clFile.GetFileBySequenceID(DataBlock, FileName)
            End If
            Return moPaymentFile
        End Get
        Set(value As clFile)
            moPaymentFile = value
            If value Is Nothing Then
                FileName = Nothing
            Else
                FileName = value.SequenceID
            End If
        End Set
    End Property

    ''' <summary>
    ''' Same lazy-load and sync pattern as PaymentFile, backed by FileNameCSV and moCSVFile.
    ''' </summary>
    Public Property CSVFile As clFile
        Get
            If IsNotEmpty(FileNameCSV) AndAlso moCSVFile Is Nothing Then
                moCSVFile = clFile.GetFileBySequenceID(DataBlock, FileNameCSV)
            End If
            Return moCSVFile
        End Get
        Set(value As clFile)
            moCSVFile = value
            If value Is Nothing Then
                FileNameCSV = Nothing
            Else
                FileNameCSV = value.SequenceID
            End If
        End Set
    End Property

    ''' <summary>
    ''' Same lazy-load and sync pattern as PaymentFile, backed by FileNamePDF and moPDFFile.
    ''' </summary>
    Public Property PDFFile As clFile
        Get
            If IsNotEmpty(FileNamePDF) AndAlso moPDFFile Is Nothing Then
                moPDFFile = clFile.GetFileBySequenceID(DataBlock, FileNamePDF)
            End If
            Return moPDFFile
        End Get
        Set(value As clFile)
            moPDFFile = value
            If value Is Nothing Then
                FileNamePDF = Nothing
            Else
                FileNamePDF = value.SequenceID
            End If
        End Set
    End Property

    ''' <summary>
    ''' Reads the first value of field 2162A among rows whose fields 21000 and 21999 both equal this
    ''' set's Owner, and converts it with MakeText.
    ''' </summary>
    Public ReadOnly Property Issuer As String
        Get
            If Not mbIssuerSet Then
                mstrIssuer = MakeText(DataBlock.GetDomFirst("2162A", New String()() {New String() {"21000", Owner}, New String() {"21999", Owner}}))
            End If

            Return mstrIssuer
        End Get
    End Property

    ''' <summary>
    ''' Every Save overload saves the cached file objects first, so the files are stored before the
    ''' row that refers to them by sequence ID. Files that were never read or assigned are not
    ''' touched.
    ''' </summary>
    Friend Overrides Function Save(oDataBlock As clDataBlock, Optional strUserName As String = Nothing, Optional oSaveSession As clDataBlock.clSaveSession = Nothing) As String
        SaveFiles()
        Return MyBase.Save(oDataBlock, strUserName, oSaveSession)
    End Function

    Public Overrides Function Save(Optional strUserName As String = Nothing, Optional oSaveSession As clDataBlock.clSaveSession = Nothing) As String
        SaveFiles()
        Return MyBase.Save(strUserName, oSaveSession)
    End Function

    Public Overrides Function Save(oDataBlock As clDataBlock) As String
        SaveFiles()
        Return MyBase.Save(oDataBlock)
    End Function

    Public Overrides Function Save(arrAdditionalFields As IEnumerable) As String
        SaveFiles()
        Return MyBase.Save(arrAdditionalFields)
    End Function

    ''' <summary>
    ''' The files are queued into the same bulk saver ahead of the row, so a single Save on that
    ''' saver writes both.
    ''' </summary>
    Public Overrides Sub SaveBulk(oBulkSaver As clRowObjectsBulk)
        SaveFilesBulk(oBulkSaver)
        MyBase.SaveBulk(oBulkSaver)
    End Sub

    ''' <summary>
    ''' Reads the backing fields rather than the properties, so saving never triggers a lazy load.
    ''' </summary>
    Private Sub SaveFiles()
        For Each oFile In {moCSVFile, moPDFFile, moPaymentFile}
            If oFile IsNot Nothing Then
                oFile.Save()
            End If
        Next
    End Sub

    Private Sub SaveFilesBulk(oBulkSaver As clRowObjectsBulk)
        For Each oFile In {moCSVFile, moPDFFile, moPaymentFile}
            If oFile IsNot Nothing Then
                oFile.SaveBulk(oBulkSaver)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Picks a transaction number one above the highest value found in field 65006 and in this
    ''' table's 6J000, then reserves it with a payment-ID lock. Example: maxima 41 and 57 give 58.
    ''' If the lock on 58 fails, that lock is released and 59 is tried, and so on until a lock
    ''' succeeds. The returned lock carries the reserved number as its value.
    ''' </summary>
    Public Shared Function GetNextTransactionID(DataBlock As clDataBlock) As clSessionInfo.clLockAction
        Dim nNewTransactionID As Integer = Max(MakeInt(clDataEngine.GetDom(DataBlock, "65006", enDOMFunction.DOMMax, "", 1)),
                                      MakeInt(clDataEngine.GetDom(DataBlock, "6J000", enDOMFunction.DOMMax, "", 1))) + 1
        Dim oLock As New clSessionInfo.clLockAction(DataBlock.DataEngine, clSessionInfo.enLockAction.enPaymentId, _
                                                    Settings.UID, User.UserID & "-" & Now.Ticks.ToString, nNewTransactionID.ToString)
        ' Each failed attempt releases the old lock object and creates a new one for the next
        ' number, tagged with the user ID and the current ticks.
        While Not oLock.LockAction(8)
            nNewTransactionID += 1
            oLock.ReleaseAction()
            oLock = New clSessionInfo.clLockAction(DataBlock.DataEngine, clSessionInfo.enLockAction.enPaymentId, _
                                                    Settings.UID, User.UserID & "-" & Now.Ticks.ToString, nNewTransactionID.ToString)
        End While

        Return oLock
    End Function

    ''' <summary>
    ''' Returns the identifier of DummyRow, with its table ID replaced when strTableId is given.
    ''' CreateSollTrans_IntAsync uses it as the link target for error entries.
    ''' </summary>
    Public Shared Function GetDummyLinkId(Optional strTableId As String = "") As clRowIdentifier
        Dim oResult As clRowIdentifier = DummyRow.Identifier
        If IsNotEmpty(strTableId) Then oResult.TableID = strTableId
        Return oResult
    End Function

    ''' <summary>
    ''' Sends the stored payment file to the bank. It throws when the four-eyes setting is on and
    ''' the current user created the row. It shows an error and returns when no bank connection is
    ''' configured, when FileType has no matching task, or when the bank response is not a success.
    ''' DateSubmit and SubmittedBy are stamped and the row saved only after success.
    ''' </summary>
    Public Sub SubmitToBank()

        If Settings.DBProps.SecondSetOfEyesSendPayments.Value AndAlso User.UserID = Row.CreatedBy Then
            Throw New MimevelException(_TF("Direkte Übermittlung an Bank" & vbNewLine &
                          "Für diese Aktion ist das 4-Augen-Prinzip aktiviert. " &
                          "Die Übertragung der Datei zur Bank muss von einer anderen Person erfolgen. Der Ersteller ({0}) der Datei darf die Übertragung zur Bank nicht selbst ausführen." & vbNewLine &
                          "Bitte beauftragen Sie einen Kollegen mit der Übertragung zur Bank.", User.UserID))
        End If

        ' The bank configuration comes from account Gegenkonto of Owner.
        Dim oTransactionType As New clFondsTransactionType(DataBlock, Gegenkonto, Owner)

        Dim hasBankConnectivity As Boolean = False
        Dim hasVoP As Boolean = False
        ' A FinTS contact file counts as a bank connection only when the field map contains field
        ' 61808.
        If FieldMap.ContainsKey("61808") AndAlso IsNotEmpty(oTransactionType.FintsContactFile) Then
            hasBankConnectivity = True
        End If

        ' Without a contact file, the credentials of the finance bank account count as the
        ' connection. Only these credentials supply the verificationOfPayee setting, so hasVoP
        ' stays False when a contact file is used.
        If Not hasBankConnectivity Then
            If oTransactionType.FinanceBankAccount?.Credentials IsNot Nothing Then
                hasBankConnectivity = True
                hasVoP = mdTypes.MakeBool(oTransactionType.FinanceBankAccount.Credentials.GetSetting("verificationOfPayee"))
            End If
        End If

        If Not hasBankConnectivity Then
            ShowError(_TF("Für das Konto {0} im Buchhaltungsmandant {1} ist keine Banking-Konfiguration vorhanden.", Gegenkonto, Owner))
            Return
        End If

        Dim oSession As New clFinTSSession(oTransactionType)
        ' The fetch task is only an initial value: each recognised FileType overwrites it, and
        ' every other type returns before the session runs.
        Dim nTask As clFinTSSession.enTaskType = clFinTSSession.enTaskType.enFetchMT940
        Select Case FileType
            Case "SEPA_LS"
                nTask = clFinTSSession.enTaskType.enSubmitSEPACDD
            Case "SEPA_COR1_LS"
                nTask = clFinTSSession.enTaskType.enSubmitSEPACD1
            Case "SEPA_ZLG"
                ' Credit transfers use the verification-of-payee task when the credentials enable
                ' it, and the plain SEPA credit transfer task otherwise.
                nTask = If(hasVoP, clFinTSSession.enTaskType.enSubmitSEPACTV, clFinTSSession.enTaskType.enSubmitSEPACCT)
            Case "DTAZV_ZLG"
                nTask = clFinTSSession.enTaskType.enSubmitDTAZV
            Case Else
                ShowError(_TF("Der Typ {0} kann aktuell nicht übermittelt werden.", FileType))
                Return
        End Select

        Dim strFilename As String = String.Empty

        ' The bank session needs a local path. A file already on the local filesystem is used
        ' directly; otherwise archive storage materialises it through AsFile.
        If clArchiveStorage.IsLocalFilesystem(FixPath(PaymentFile.File)) Then
            strFilename = FixPath(PaymentFile.File)
        Else
            strFilename = clArchiveStorage.GetStorageSpec(PaymentFile.File).AsFile()
        End If

        Dim strResult As String = MakeText(oSession.RunBankConnect(nTask, strFilename, Nothing))
        ' Only a response that begins with [EBICS_OK] OK, compared without regard to case, counts
        ' as success. Any other text is shown to the user, and nothing is stamped.
        If Not mdTypes.MakeText(strResult).StartsWithCI("[EBICS_OK] OK") Then
            ShowError(_TF("Die Übermittlung des Auftrags ist fehlgeschlagen. {0}", strResult))
            Return
        End If

        ' Once DateSubmit is set, both CanTransmit and CanDelete return False for this set.
        DateSubmit = Now
        SubmittedBy = User.UserID
        Save()

        ShowInfo(CType(Nothing, clFormWrapper), _T(""), _TF("Die Übermittlung des Auftrags {0} zur Bank war erfolgreich.", TransactionID))
    End Sub

    ''' <summary>
    ''' Loads the soll transactions whose field 65006 holds this set's Key. Unless bIncludeMaster is
    ''' set, rows whose 65666 equals 101 are left out. The owner filter is the product list of the
    ''' parent corporation when ImportAssignForMultipleProductsAtOnce is on and a corporation is
    ''' found; otherwise it is Owner alone. The progress maximum is set to the row count before the
    ''' rows are wrapped.
    ''' </summary>
    Public Function GetSollTransactions(oDataBlock As clDataBlock, oProgress As clProgressCallback, bIncludeMaster As Boolean) As List(Of clSollTransaction)

        Dim oQry As New clSQLQueryNew()

        oQry.From.Table = eAgentur.xtbl.SB.Table
        oQry.Where.AddSimplePart("65006", Key)
        If Not bIncludeMaster Then oQry.Where.AddSimplePart("65666", 101, enClause_Operator.Clause_NotEqual)

        If Settings.DBProps.ImportAssignForMultipleProductsAtOnce.Value Then
            Dim oParentCorp As clCorporation = clFonds.GetCorporation(DataBlock, Owner)
            If oParentCorp IsNot Nothing Then
                oQry.Where.Parts.Add(New clSQLQueryNew.clConditionIn(DataBlock.FieldMap.Item("65999"), oParentCorp.GetProducts.ToArray()))
            Else
                oQry.Where.AddSimplePart("65999", Owner)
            End If
        Else
            oQry.Where.AddSimplePart("65999", Owner)
        End If

        Dim oReturn As New List(Of clSollTransaction)

        Dim oResult As DataTable = DataBlock.GetDataEngine.GetDataTableFromQuery(oQry.GetSQL)
        oProgress.ProgressMax = oResult.Rows.Count
        For Each oRow As DataRow In oResult.Rows
            oProgress.IncrementQuick()
            oReturn.Add(New clSollTransaction(DataBlock, New clRowData(oRow)))
        Next

        Return oReturn
    End Function

    ''' <summary>
    ''' Open-item transactions linked to this set's identifier, queried without further filters.
    ''' </summary>
    Public Function GetOPOSTransactions(oDataBlock As clDataBlock) As IEnumerable(Of clOposTransaction)
        Return clOposTransaction.QueryOpos(oDataBlock, False, Nothing, Nothing, Nothing, Identifier)
    End Function

    ''' <summary>
    ''' Dry run of payment file creation. An empty selection is a fatal error. A cancelled due-date
    ''' prompt returns the error collector unchanged. Otherwise the core runs with bTestMode True,
    ''' which skips every save guarded by that flag, so the collected errors are the result.
    ''' </summary>
    Public Shared Function SimulatePaymentFile(oDataBlock As clDataBlock, Parent As clFormWrapper, oOposTransactions As IEnumerable(Of clOposTransaction)) As clMassError(Of clOposTransaction)
        Dim dDueDate As Date?
        Dim oError As New clMassError(Of clOposTransaction)

        If Not oOposTransactions.Any Then
            oError.Fatal(_T(""))
            Return oError
        Else
            dDueDate = clOpos.AskDueDate()

            If Not dDueDate.HasValue Then Return oError

            CreateSollTrans_Core(oDataBlock, Parent, oError, dDueDate.Value, oOposTransactions, Nothing, Nothing, Nothing, Nothing, Nothing, True, Nothing)
        End If

        Return oError
    End Function

    ''' <summary>
    ''' Public entry point without a preset bank account or text pattern; it forwards to the
    ''' overload that shows progress on Parent.
    ''' </summary>
    Public Shared Function CreateSollTrans(oDataBlock As clDataBlock,
                                            Parent As clFormWrapper,
                                            oError As clMassError(Of clOposTransaction),
                                            dDueDate As Date,
                                            oOposTransactions As IEnumerable(Of clOposTransaction),
                                            Optional arrBookkeepingMandatorAccounts As clDoubleKeyDictionary(Of String, String, Integer) = Nothing,
                                            Optional nDefaultUsageBit As Integer? = Nothing,
                                            Optional nDefaultCurrencySelector As clOpos.enCurrencySelector? = Nothing,
                                            Optional bTestMode As Boolean = False,
                                            Optional dictPurposeCodes As Dictionary(Of String, String) = Nothing) As clSollTransaction()
        Return CreateSollTrans_Core(oDataBlock, Parent, oError,
            dDueDate, oOposTransactions, arrBookkeepingMandatorAccounts, nDefaultUsageBit, nDefaultCurrencySelector, Nothing, Nothing, bTestMode, dictPurposeCodes)
    End Function


    ''' <summary>
    ''' Erzeugt die SollTransactions
    ''' </summary>
    Friend Shared Function CreateSollTrans_Core(oDataBlock As clDataBlock,
                                                Parent As clFormWrapper,
                                                oError As clMassError(Of clOposTransaction),
                                                dDueDate As Date,
                                                oOposTransactions As IEnumerable(Of clOposTransaction),
                                                Optional arrBookkeepingMandatorAccounts As clDoubleKeyDictionary(Of String, String, Integer) = Nothing,
                                                Optional nDefaultUsageBit As Integer? = Nothing,
                                                Optional nDefaultCurrencySelector As clOpos.enCurrencySelector? = Nothing,
                                                Optional oBankAccount As clBankAccountLight = Nothing,
                                                Optional strTextPattern As String = Nothing,
                                                Optional bTestMode As Boolean = False,
                                                Optional dictPurposeCodes As Dictionary(Of String, String) = Nothing) As clSollTransaction()
        ' Interactive overload: exchange-rate lookups are tied to Parent, and the progress dialog
        ' is sized to the number of checked OPOS. That matches the one step per checked item that
        ' the worker adds.
        Dim oExchange As New clExchangeRateManager(oDataBlock, Parent)
        ' The Using block disposes the progress only after CreateSollTrans_Int returns, and that
        ' method waits for the worker thread to finish.
        Using oProgress As New clProgressCallback(oOposTransactions.Count(Function(o) o.Checked), Parent)
            Return CreateSollTrans_Int(oDataBlock, oProgress, oExchange, oError,
                                       dDueDate, oOposTransactions, arrBookkeepingMandatorAccounts, nDefaultUsageBit, nDefaultCurrencySelector,
                                       oBankAccount, strTextPattern, bTestMode, dictPurposeCodes)
        End Using
    End Function

    ''' <summary>
    ''' Overload for callers that already run a progress callback; its exchange-rate manager gets no
    ''' parent form.
    ''' </summary>
    Friend Shared Function CreateSollTrans_Core(oDataBlock As clDataBlock,
                                                oProgress As clProgressCallback,
                                                oError As clMassError(Of clOposTransaction),
                                                dDueDate As Date,
                                                oOposTransactions As IEnumerable(Of clOposTransaction),
                                                Optional arrBookkeepingMandatorAccounts As clDoubleKeyDictionary(Of String, String, Integer) = Nothing,
                                                Optional nDefaultUsageBit As Integer? = Nothing,
                                                Optional nDefaultCurrencySelector As clOpos.enCurrencySelector? = Nothing,
                                                Optional oBankAccount As clBankAccountLight = Nothing,
                                                Optional strTextPattern As String = Nothing,
                                                Optional bTestMode As Boolean = False,
                                                Optional dictPurposeCodes As Dictionary(Of String, String) = Nothing) As clSollTransaction()
        Dim oExchange As New clExchangeRateManager(oDataBlock, Nothing)
        Return CreateSollTrans_Int(oDataBlock, oProgress, oExchange, oError,
                                   dDueDate, oOposTransactions, arrBookkeepingMandatorAccounts, nDefaultUsageBit, nDefaultCurrencySelector,
                                   oBankAccount, strTextPattern, bTestMode, dictPurposeCodes)

    End Function

    ''' <summary>
    ''' Erzeugt die SollTransactions
    ''' </summary>
    Private Shared Function CreateSollTrans_Int(oDataBlock As clDataBlock,
                                                oParentProgress As clProgressCallback,
                                                oExchange As clExchangeRateManager,
                                                oError As clMassError(Of clOposTransaction),
                                                dDueDate As Date,
                                                oOposTransactions As IEnumerable(Of clOposTransaction),
                                                Optional arrBookkeepingMandatorAccounts As clDoubleKeyDictionary(Of String, String, Integer) = Nothing,
                                                Optional nDefaultUsageBit As Integer? = Nothing,
                                                Optional nDefaultCurrencySelector As clOpos.enCurrencySelector? = Nothing,
                                                Optional oBankAccount As clBankAccountLight = Nothing,
                                                Optional strTextPattern As String = Nothing,
                                                Optional bTestMode As Boolean = False,
                                                Optional dictPurposeCodes As Dictionary(Of String, String) = Nothing) As clSollTransaction()
        ' Runs the async creation on a dedicated thread and blocks until that thread signals. The
        ' event is set after the inner Try, so the wait ends even when the worker throws. In that
        ' case the exception is logged and added to the progress, and oResult keeps its initial
        ' empty array.
        Try
            Dim oResult As clSollTransaction() = {}
            Dim oFinished As New ManualResetEvent(False)
            Dim oWorker As New Thread(Sub()
                                          Try
                                              ' .Result blocks the worker thread, not the caller,
                                              ' until the async method has finished, including its
                                              ' awaited prompts.
                                              oResult = CreateSollTrans_IntAsync(oDataBlock, oParentProgress, oExchange, oError,
                                                                                 dDueDate, oOposTransactions, arrBookkeepingMandatorAccounts, nDefaultUsageBit, nDefaultCurrencySelector,
                                                                                 oBankAccount, strTextPattern, bTestMode, dictPurposeCodes).Result
                                          Catch ex As Exception
                                              LogException("clSollTransactionSet.CreateSollTrans_Int", ex)
                                              oParentProgress.AddException(ex)
                                          End Try
                                          oFinished.Set()
                                      End Sub)
            oWorker.Start()
            oFinished.WaitWithEvents(-1)
            Return oResult
        Catch ex As Exception
            LogException("clSollTransactionSet.CreateSollTrans_Int", ex)
            oParentProgress.AddException(ex)
        End Try

        Return {}
    End Function

    ''' <summary>
    ''' Builds one unsaved soll transaction for an OPOS. It returns Nothing when the OPOS lacks a
    ''' source fonds transaction or a bank account usage, or when no exchange rate is found. It
    ''' throws WrongTargetCurrencyException when no payout currency can be determined. Contract data
    ''' comes from the source transaction and payment data from the bank account usage.
    ''' </summary>
    Private Shared Function CreateSingleSollTrans(oDataBlock As clDataBlock,
                                                  oOpos As clOpos,
                                                  dDueDate As Date,
                                                  oExchange As clExchangeRateManager,
                                                  oError As clMassError(Of clOposTransaction),
                                                  Optional strTextPattern As String = Nothing,
                                                  Optional dictBankAccountPurposeCodeMapping As Dictionary(Of String, String) = Nothing) As clSollTransaction
        Dim oReturn As New clSollTransaction(oDataBlock)

        Dim oSourceFondsTrans As clFondsTransaction_new = oOpos.GetSourceTrans(oDataBlock)
        Dim oBankAccountUsage As clBankAccountUsage = oOpos.BankAccountUsage
        If oSourceFondsTrans Is Nothing OrElse oBankAccountUsage Is Nothing Then
            Return Nothing
        End If

        oOpos.FillRowFromProperties()
        oSourceFondsTrans.FillRowFromProperties()
        oBankAccountUsage.FillRowFromProperties()

        oReturn.AddressID = oSourceFondsTrans.AddressID
        oReturn.VertragsNr = oSourceFondsTrans.VertragsNr
        oReturn.BeteiligungsNr = oSourceFondsTrans.BeteiligungsNr
        oReturn.TargetID = oSourceFondsTrans.TargetID
        oReturn.TargetOwner = oSourceFondsTrans.TargetOwner
        ' Vertrieb is set from the source transaction here, then overwritten further down from the
        ' owner of the bank account usage.
        oReturn.Vertrieb = Coalesce(oSourceFondsTrans.Vertrieb, Settings.UID)
        oReturn.Owner = oOpos.Owner
        oReturn.TransactionDueDate = dDueDate
        oReturn.TransactionState = clSollTransaction.enSollTransactionState.Due
        oReturn.TransactionType = 100
        oReturn.NoOfRate = 1
        oReturn.TransactionSet = 0
        oReturn.FondsID = oSourceFondsTrans.Owner
        oReturn.TransactionCurrency = oOpos.GetCurrency(oDataBlock, oBankAccountUsage)
        If IsEmpty(oReturn.TransactionCurrency) Then
            Throw New WrongTargetCurrencyException(_TF("Es konnte keine Auszahlungswährung ermittelt werden (OPOS ID: {0})", oOpos.Key))
        Else
            ' The payout value is found in one of three ways. With the same currency, OpenAmount
            ' is taken as is. A stored foreign value in the payout currency is reused when the
            ' whole amount is still open. Otherwise an exchange rate converts OpenAmount. Example
            ' for the second way: OpenAmount -250, source value 250 EUR, foreign value 275 USD and
            ' payout currency USD give -275, with the sign taken from the open amount.
            If oSourceFondsTrans.Currency = oReturn.TransactionCurrency Then
                oReturn.TransactionValue = oOpos.OpenAmount
            ElseIf oSourceFondsTrans.ForeignValue IsNot Nothing AndAlso IsNotEmpty(oSourceFondsTrans.ForeignCurrency) AndAlso oSourceFondsTrans.ForeignCurrency = oReturn.TransactionCurrency AndAlso Math.Abs(oOpos.OpenAmount) = Math.Abs(oSourceFondsTrans.Value.Value) Then
                oReturn.TransactionValue = Math.Sign(oOpos.OpenAmount) * Math.Abs(oSourceFondsTrans.ForeignValue.Value)
            Else
                Dim oExchangeRate As clExchangeRate
                ' A rate already stored on the source transaction is reused when it targets the
                ' payout currency.
                If (oSourceFondsTrans.ForeignRate IsNot Nothing OrElse oSourceFondsTrans.ForeignValue IsNot Nothing) AndAlso IsNotEmpty(oSourceFondsTrans.ForeignCurrency) AndAlso oSourceFondsTrans.ForeignCurrency = oReturn.TransactionCurrency Then
                    oExchangeRate = oSourceFondsTrans.GetExchangeRate()
                Else
                    ' Otherwise a rate for the due date is fetched, from the accounting mandator's
                    ' currency to the payout currency. The two calculate-exchange-rate selectors
                    ' require the rate source stored on the source transaction and throw when it
                    ' is empty. All other cases use the mandator's configured source.
                    Dim oAcquireSource As New clAccountingMandator(oDataBlock, oOpos.Owner)
                    Dim strExchangeRateSource As String = ""
                    If oOpos.CurrencySelector.HasValue Then
                        If oOpos.CurrencySelector.Value = clOpos.enCurrencySelector.enCustomerAndFondsAndCalcExchangeRate OrElse oOpos.CurrencySelector.Value = clOpos.enCurrencySelector.enCustomerAndHomeAndCalcExchangeRate Then
                            strExchangeRateSource = oSourceFondsTrans.ForeignSource
                            If IsEmpty(strExchangeRateSource) Then
                                Throw New MimevelException(_T(""))
                            End If
                        End If
                    End If
                    If IsEmpty(strExchangeRateSource) Then strExchangeRateSource = oAcquireSource.ExchangeRateSource
                    oExchangeRate = oExchange.GetRate(dDueDate, strExchangeRateSource, oAcquireSource.Currency, oReturn.TransactionCurrency)

                    ' A missing rate is recorded as a fatal error, and no transaction is built for
                    ' this OPOS.
                    If oExchangeRate Is Nothing Then
                        oError.Fatal(_TF("Fehlender Wechselkurs von {0} nach {1} für das Ausführungsdatum {2:d}", oAcquireSource.Currency, oReturn.TransactionCurrency, dDueDate))
                        Return Nothing
                    End If

                    ' The fetched rate, together with the converted full value, is written into
                    ' the source transaction object so its foreign data matches the payout.
                    oSourceFondsTrans.ForeignCurrency = oReturn.TransactionCurrency
                    oSourceFondsTrans.ForeignRate = oExchangeRate.Rate
                    oSourceFondsTrans.ForeignTrade = oExchangeRate.DateValid
                    oSourceFondsTrans.ForeignSource = oExchangeRate.Source
                    oSourceFondsTrans.ForeignValue = RoundKfmDec(oExchangeRate.Convert(MakeDecimal(oSourceFondsTrans.Value), oSourceFondsTrans.ForeignCurrency))
                End If
                oReturn.TransactionValue = RoundKfmDec(oExchangeRate.Convert(oOpos.OpenAmount, oReturn.TransactionCurrency))
            End If
            oReturn.AutoGenerated = True
            oReturn.OPOS = True
            oReturn.ZweckKontoID = oBankAccountUsage.Key
            oReturn.ZweckKonto = oBankAccountUsage
            oReturn.ZahlungsZweck = oOpos.UsageType
            oReturn.KontoVerbindung = oBankAccountUsage.KontoVerbindung
            ' The purpose code is looked up by bank connection key. CreateSollTrans_IntAsync
            ' passes a map that stays empty when no purpose-code countries are configured, and the
            ' transaction then has no code.
            If dictBankAccountPurposeCodeMapping.ContainsKey(oBankAccountUsage.KontoVerbindung) Then
                oReturn.PurposeCode = dictBankAccountPurposeCodeMapping.Item(oBankAccountUsage.KontoVerbindung)
            End If
            oReturn.Vertrieb = Coalesce(oBankAccountUsage.Owner, Settings.UID)

            oReturn.CostCalculationType = oBankAccountUsage.CostCalculationType

            oReturn.CalculateDescription(oDataBlock, strTextPattern, oOpos, oSourceFondsTrans, oBankAccountUsage)
            Return oReturn
        End If
    End Function

    ''' <summary>
    ''' On a real filesystem, Explorer opens with the payment file selected. Otherwise each file is
    ''' read from archive storage and zipped in memory under its Designation and FileType. The zip
    ''' is written to a temporary folder as 6J000_ followed by FileType and .zip, then opened. When
    ''' no file could be read, a hint is shown instead.
    ''' </summary>
    Public Sub ShowFolder()
        Try
            If clArchiveStorage.DefaultStorage.IsRealFilesystem Then
                ShellExecute("OPEN", "explorer.exe", "/SELECT," & FixPath(PaymentFile?.File))
            Else
                Dim oFiles As New Dictionary(Of String, Byte())
                For Each oFile In {PaymentFile, CSVFile, PDFFile}
                    If oFile IsNot Nothing Then
                        Try
                            ' A file that cannot be read, or whose name is already in the
                            ' dictionary, is reported on its own, and the remaining files are
                            ' still packed.
                            oFiles.Add(Coalesce(oFile.Designation & "." & oFile.FileType, "6J000_" & FileType & "." & oFile.FileType), clArchiveStorage.ReadAllBytes(FixPath(oFile.File)))
                        Catch ex As Exception
                            ShowError(ex, Nothing, True)
                        End Try
                    End If
                Next

                If oFiles.Count > 0 Then
                    Dim openStream As New MemoryStream()
                    ' Finish writes the zip directory before Close; the memory stream's bytes are
                    ' then taken with ToArray.
                    Dim zipstream As ICSharpCode.SharpZipLib.Zip.ZipOutputStream = StreamZip(openStream, oFiles)
                    zipstream.Finish()
                    zipstream.Close()

                    Dim oFIR As New FileInfo(TemporaryFile.CreateByExt("zip").FileName)
                    ' Only the folder of the generated temporary name is kept; the file name is
                    ' replaced by a fixed name built from FileType.
                    oFIR = New FileInfo(oFIR.FullName.Replace(oFIR.Name, "6J000_" & FileType & ".zip"))
                    clArchiveStorage.WriteAllBytes(oFIR.FullName, openStream.ToArray())

                    StartProcessOnFile(oFIR.FullName)
                Else
                    ShowHint(_T(""))
                End If
            End If
        Catch ex As Exception
            ShowError(_T(""))
        End Try

    End Sub

    ''' <summary>
    ''' Marks the set as deleted as of today, moves or retires its files, and sets all its soll
    ''' transactions, master rows included, back to Due. Everything is queued in one bulk saver and
    ''' written with a single Save at the end.
    ''' </summary>
    Public Sub DeleteFiles(DataBlock As clDataBlock, parentForm As clFormWrapper)
        DateDeleted = Date.Today

        Dim oBulkSaver As New clRowObjectsBulk

        ' Returns the file object to keep on the set, or Nothing to unlink it. An existing file on
        ' a real filesystem is moved into a Geloescht subfolder beside it, and its stored path is
        ' rewritten. On other storage the file is only flagged Obsolete. A missing file, an empty
        ' path or any exception yields Nothing.
        Dim DeleteMove As Func(Of clFile, clRowObjectsBulk, clFile) =
            Function(oFile As clFile, oBulk As clRowObjectsBulk) As clFile
                Try
                    If oFile IsNot Nothing AndAlso IsNotEmpty(oFile.File) Then
                        If clArchiveStorage.Exists(FixPath(oFile.File)) Then
                            If clArchiveStorage.GetStorageSpec(oFile.File).StorageProvider.IsRealFilesystem Then
                                Dim oldFilename = oFile.File
                                Dim origPath = FixPath(oldFilename)

                                Dim TargetPath As String = Path.GetDirectoryName(origPath) & Path.DirectorySeparatorChar & "Geloescht" & Path.DirectorySeparatorChar
                                CheckPath(TargetPath, True)
                                Dim TargetFile As String = TargetPath & Path.GetFileName(origPath).
                                    Replace(Path.DirectorySeparatorChar & Path.DirectorySeparatorChar, Path.DirectorySeparatorChar)

                                TryRename(origPath, TargetFile)

                                ' The configured payment path in the stored value is replaced by
                                ' the %PaymentPath% placeholder, so the path stays relative to
                                ' that setting.
                                oFile.File = FixPath(TargetFile).Replace(Settings.DBProps.PaymentPath.FixedPathValue, "%PaymentPath%" & Path.DirectorySeparatorChar)

                                ' Verschiebung vermerken, damit Verweise auf den neuen Ort zeigen
                                clDataChangeEvent_File.AddReallyMovedFile(oldFilename, oFile.File)
                            Else
                                oFile.Obsolete = True
                            End If
                            Return oFile
                        End If
                        Return Nothing
                    End If
                Catch ex As Exception
                    LogException(ex.Message, ex)
                End Try
                Return Nothing
            End Function

        ' Reading each property triggers its lazy load first. Assigning the result back updates
        ' the cache and the sequence-ID field together, so a Nothing result also clears FileName,
        ' FileNamePDF or FileNameCSV.
        PaymentFile = DeleteMove(PaymentFile, oBulkSaver)
        PDFFile = DeleteMove(PDFFile, oBulkSaver)
        CSVFile = DeleteMove(CSVFile, oBulkSaver)

        Using oProgress As New clProgressCallback(1000, parentForm)
            'alle offenen Buchungen vom Satz lösen
            For Each oTrans In GetSollTransactions(DataBlock, oProgress.SubProgress(1000), True)
                oTrans.SetField("65006", Nothing)
                oTrans.SetField("65667", clSollTransaction.enSollTransactionState.Due)
                oTrans.SaveBulk(oBulkSaver)
            Next

            ' The set is queued after its transactions. Its SaveBulk also queues the cached files,
            ' which now include the moved or obsolete ones.
            SaveBulk(oBulkSaver)
            oBulkSaver.Save(DataBlock)
        End Using
    End Sub

    ''' <summary>
    ''' A set can be deleted only while it has not been submitted, booked or deleted.
    ''' </summary>
    Friend Function CanDelete() As Boolean
        If DateSubmit.HasValue Then Return False
        If DateBooking.HasValue Then Return False
        If DateDeleted.HasValue Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Requires more than SubmitToBank itself: DTAZV files are not offered, the payment file must
    ''' exist according to FileExist, and credentials count only when not deactivated. The bank
    ''' account here is read through FinanceAccount from the KV table, whereas SubmitToBank uses
    ''' FinanceBankAccount.
    ''' </summary>
    Friend Function CanTransmit() As Boolean
        If DateSubmit.HasValue Then Return False
        If DateDeleted.HasValue Then Return False
        If Not IsOneOf(FileType, "SEPA_LS", "SEPA_COR1_LS", "SEPA_ZLG") Then Return False
        If PaymentFile Is Nothing OrElse IsEmpty(PaymentFile.File) OrElse Not FileExist(FixPath(PaymentFile.File)) Then Return False

        Dim hasBankConnectivity As Boolean = False

        Dim oTransactionType As New clFondsTransactionType(DataBlock, Gegenkonto, Owner)

        If FieldMap.ContainsKey("61808") AndAlso IsNotEmpty(oTransactionType.FintsContactFile) Then
            hasBankConnectivity = True
        End If

        If IsNotEmpty(oTransactionType.FinanceAccount) Then
            Dim oBank As New clBankAccountLight(DataBlock, DataBlock.QueryRow(New clRowIdentifier(oTransactionType.FinanceAccount, eAgentur.xtbl.KV.Table)))
            If oBank.Credentials IsNot Nothing Then
                If Not oBank.Credentials.Deactivated Then hasBankConnectivity = True
            End If
        End If

        Return hasBankConnectivity
    End Function

    ''' <summary>
    ''' Erzeugt die SollTransactions
    ''' </summary>
    Private Shared Async Function CreateSollTrans_IntAsync(oDataBlock As clDataBlock,
                                                           oParentProgress As clProgressCallback,
                                                           oExchange As clExchangeRateManager,
                                                           oError As clMassError(Of clOposTransaction),
                                                           dDueDate As Date,
                                                           oOposTransactions As IEnumerable(Of clOposTransaction),
                                                           Optional arrBookkeepingMandatorAccounts As clDoubleKeyDictionary(Of String, String, Integer) = Nothing,
                                                           Optional nDefaultUsageBit As Integer? = Nothing,
                                                           Optional nDefaultCurrencySelector As clOpos.enCurrencySelector? = Nothing,
                                                           Optional oBankAccount As clBankAccountLight = Nothing,
                                                           Optional strTextPattern As String = Nothing,
                                                           Optional bTestMode As Boolean = True,
                                                           Optional dictPurposeCodes As Dictionary(Of String, String) = Nothing) As Task(Of clSollTransaction())
        ' oReturn collects the created soll transactions, and oOpos collects the OPOS that will
        ' each receive one. A missing account map is replaced by an empty one, so the lookups
        ' further down always have a target.
        Dim oReturn As New List(Of clSollTransaction)
        Dim oOpos As New List(Of clOpos)
        If arrBookkeepingMandatorAccounts Is Nothing Then arrBookkeepingMandatorAccounts = New clDoubleKeyDictionary(Of String, String, Integer)

        Try
            ' Prüfen, ob OPOS mehrfach ausgewählt wurden
            Dim oGroupCandidateList = oOposTransactions.
                    Where(Function(oOposTrans) IsNotEmpty(oOposTrans.OposID)).
                    GroupBy(Function(oGroupTrans) oGroupTrans.OposID)

            Dim oGroupList = oGroupCandidateList.
                    Where(Function(oList) oList.Count > 1)

            ' Duplicates are rejected before any OPOS is saved or split. Items without an OposID
            ' are not part of this check.
            If oGroupList.Any Then
                oError.Fatal(_T(""))
                Return {}
            End If

            ' Gives one progress step per checked OPOS, matching the single IncrementQuick at the
            ' end of each processed item. Items skipped with Continue For do not advance it.
            Using oProgress As clProgressCallback = oParentProgress.SubProgress(oOposTransactions.Count(Function(o) o.Checked))

                oProgress.Start()

                'TagActions bündeln, das muss schneller gehen!
                Dim oTags As New clTagResultBulk(oDataBlock,
                                                 oOposTransactions.
                                                     Where(Function(op) IsNotEmpty(op.BeteiligungsNr) OrElse IsNotEmpty(op.TargetID)).
                                                     Select(Function(op) op.Target).
                                                     Distinct(),
                                                 clTagAction.enTagAction.enPaymentOutDividend Or clTagAction.enTagAction.enPaymentOutReturn Or clTagAction.enTagAction.enPaymentAll)

                'alle OPOS durchlaufen und prüfen welche da überhaupt verarbeitet werden sollen
                For Each oOposTransaction As clOposTransaction In oOposTransactions
                    ' A user cancel is checked before each item and again after it.
                    If oProgress.UserTerminated Then
                        Exit For
                    End If

                    If Not oOposTransaction.Checked Then
                        Continue For
                    End If

                    ' OPOS that already have a soll transaction are reported as invalid and
                    ' skipped.
                    If IsNotEmpty(oOposTransaction.SollBuchungsID) Then
                        oError.Invalid(oOposTransaction, _T(""))
                        Continue For
                    End If

                    Dim oCurOpos As clOpos = oOposTransaction.GetOpos(oDataBlock)
                    Dim oFondsTrans As clFondsTransaction_new = oCurOpos.GetSourceTrans(oDataBlock)

                    ' A fonds transaction without an OposID is linked to its OPOS, and the OPOS is
                    ' saved first so its key exists. In test mode the link is set only in memory.
                    If String.IsNullOrEmpty(oFondsTrans.OposID) Then
                        If Not bTestMode Then
                            oCurOpos.Save()
                        End If
                        oFondsTrans.OposID = oCurOpos.Key
                        If Not bTestMode Then
                            oFondsTrans.Save()
                        End If
                    End If

                    ' The currency selector, and the usage type further down, are asked at most
                    ' once per run. The answer is stored in the parameter and reused for every
                    ' later OPOS that lacks its own value. Cancelling either prompt ends the whole
                    ' run with a fatal error and an empty result.
                    If Not oCurOpos.CurrencySelector.HasValue Then
                        If Not nDefaultCurrencySelector.HasValue Then
                            nDefaultCurrencySelector = Await clOpos.AskCurrencySelectorAsync(oDataBlock, oProgress, oCurOpos.Owner, oProgress.Parent)

                            If Not nDefaultCurrencySelector.HasValue Then
                                oError.Fatal(_T(""))
                                Return {}
                            End If
                        End If
                        oCurOpos.CurrencySelector = nDefaultCurrencySelector
                    End If

                    Dim oSubUsages As List(Of clBankAccountUsage) = Nothing

                    ' An explicit bank account usage on the OPOS takes precedence. Otherwise the
                    ' usages are resolved from its usage type for the due date.
                    If oCurOpos.BankAccountUsageID IsNot Nothing AndAlso Not oCurOpos.BankAccountUsageID.IsEmpty Then
                        oSubUsages = New List(Of clBankAccountUsage)(New clBankAccountUsage() {oCurOpos.BankAccountUsage})
                    Else
                        If Not oCurOpos.UsageType.HasValue Then
                            If Not nDefaultUsageBit.HasValue Then
                                nDefaultUsageBit = Await clOpos.AskUsageTypeAsync(oDataBlock, oProgress, oCurOpos.Owner, oProgress.Parent)

                                If Not nDefaultUsageBit.HasValue Then
                                    oError.Fatal(_T(""))
                                    Return {}
                                End If
                            End If

                            ' An answer of -1 together with a supplied oBankAccount leaves
                            ' UsageType unset. The item then falls through to the fallback bank
                            ' account below.
                            If (Not nDefaultUsageBit.Value = -1 OrElse oBankAccount Is Nothing) Then
                                oCurOpos.UsageType = nDefaultUsageBit
                            End If
                        End If
                        If oCurOpos.UsageType.HasValue Then
                            oSubUsages = clBankAccountUsage.GetBankAccountUsage(oDataBlock, oCurOpos.UsageType.Value, dDueDate, oOposTransaction, oError)
                        End If
                    End If


                    Dim dummyLink As clRowIdentifier = Nothing
                    ' Error entries are linked to a dummy row of table 31 for targets of table 50,
                    ' and to table 19 for all other targets.
                    Select Case oOposTransaction.Target.TableID
                        Case "50"
                            dummyLink = GetDummyLinkId("31")
                        Case Else
                            dummyLink = GetDummyLinkId("19")
                    End Select


                    Dim action As clTagAction.enTagActionBitNo? = Nothing
                    ' Usage types 8 and 9 get an extra tag check for dividend or return payouts.
                    ' Every item also gets the general payment check after it.
                    If oCurOpos.UsageType.HasValue AndAlso oCurOpos.UsageType.Value = 8 Then
                        action = clTagAction.enTagActionBitNo.enPaymentOutDividend
                    End If
                    If oCurOpos.UsageType.HasValue AndAlso oCurOpos.UsageType.Value = 9 Then
                        action = clTagAction.enTagActionBitNo.enPaymentOutReturn
                    End If

                    If action.HasValue Then
                        Dim specificTagAccess = oTags.CheckAccess(New clTagAction.clTagActionEventArgs() With {
                                                                  .Target = oOposTransaction.Target,
                                                                  .Action = action.Value})
                        ' A failed check requests approval once per tag type. The item is skipped
                        ' only if the OPOS is locked afterwards, so a failed check that does not
                        ' lock it lets processing continue.
                        If specificTagAccess.CheckFailed Then
                            If Not oCurOpos.LockReasons.Contains(specificTagAccess.Tag.Type) Then
                                oCurOpos.RequestApproval(specificTagAccess.Tag.Type)
                            End If
                            If oCurOpos.Locked Then
                                oError.Invalid(oOposTransaction, specificTagAccess.Message, dummyLink)
                                Continue For
                            End If
                        End If
                    End If

                    Dim generalTagAccess = oTags.CheckAccess(New clTagAction.clTagActionEventArgs() With {
                                                             .Target = oOposTransaction.Target,
                                                             .Action = clTagAction.enTagActionBitNo.enPaymentAll})

                    If generalTagAccess.CheckFailed Then
                        If Not oCurOpos.LockReasons.Contains(generalTagAccess.Tag.Type) Then
                            oCurOpos.RequestApproval(generalTagAccess.Tag.Type)
                        End If
                        If oCurOpos.Locked Then
                            oError.Invalid(oOposTransaction, generalTagAccess.Message, dummyLink)
                            Continue For
                        End If
                    End If

                    ' The supplied bank account becomes a synthetic usage in two cases: when no
                    ' usage list was resolved, or when the list is empty and the item has no
                    ' contract, participation, target or target owner. Example: after the -1
                    ' answer, UsageType stays unset, oSubUsages stays Nothing, and the fallback
                    ' applies.
                    If oSubUsages Is Nothing OrElse (oSubUsages.Count = 0 AndAlso IsEmpty(oOposTransaction.VertragsNr) AndAlso IsEmpty(oOposTransaction.BeteiligungsNr) AndAlso IsEmpty(oOposTransaction.TargetID) AndAlso IsEmpty(oOposTransaction.TargetOwner)) Then
                        If oBankAccount IsNot Nothing Then
                            If oSubUsages Is Nothing Then
                                oSubUsages = New List(Of clBankAccountUsage)
                            End If
                            Dim oSubUsage As New clBankAccountUsage(oDataBlock)

                            oSubUsage.KontoVerbindung = oBankAccount.Key
                            oSubUsage.Sperrgrund = oBankAccount.Sperrgrund
                            oSubUsages.Add(oSubUsage)
                        End If
                    End If

                    ' With no usage, test mode checks and reports the existing accounts, and
                    ' normal mode marks the item invalid. In both cases the item is not added to
                    ' oOpos.
                    If oSubUsages Is Nothing OrElse oSubUsages.Count = 0 Then
                        If bTestMode Then
                            If Not clBankAccountUsage.CheckExistingBankAccountsAndUsages(oDataBlock, oCurOpos, oOposTransaction, dDueDate, oError) Then
                                Continue For
                            End If
                        Else
                            oError.Invalid(oOposTransaction, _T(""), dummyLink)
                        End If
                    ElseIf oSubUsages.Count = 1 Then
                        ' The usage is validated only when a default usage bit exists that is not
                        ' the -1 fallback answer. A quote other than 100 is accepted only if the
                        ' OPOS already names its usage explicitly. A quote of 100 or no quote sets
                        ' 100, and the usage is stored on the OPOS if it had none.
                        Dim oSubUsage As clBankAccountUsage = oSubUsages(0)

                        If nDefaultUsageBit.HasValue AndAlso (Not nDefaultUsageBit.Value = -1 OrElse oBankAccount Is Nothing) AndAlso
                            Not clBankAccountUsage.CheckBankAccountAndUsage(oDataBlock, oSubUsage.Row, oCurOpos.UsageType.Value, dDueDate, oOposTransaction, oError) Then
                            Continue For
                        End If

                        If oSubUsage.Quote.HasValue AndAlso Not oSubUsage.Quote.Value = 100 Then
                            If Not (oCurOpos.BankAccountUsageID IsNot Nothing AndAlso IsNotEmpty(oCurOpos.BankAccountUsageID.Key)) Then
                                oError.Invalid(oOposTransaction, _T(""), oSubUsage.Identifier)
                                Continue For
                            End If
                        Else
                            oCurOpos.QuotePercentage = 100
                            If oCurOpos.BankAccountUsageID Is Nothing OrElse String.IsNullOrEmpty(oCurOpos.BankAccountUsageID.Key) Then
                                oCurOpos.BankAccountUsage = oSubUsage
                                If Not bTestMode Then
                                    oCurOpos.Save()
                                End If
                            End If
                        End If

                        oOpos.Add(oCurOpos)
                    Else
                        ' With several usages, the open amount is split into one new sub OPOS per
                        ' usage. When the fonds transaction has foreign data, a foreign-currency
                        ' open amount is derived first. It is taken from ForeignValue when the
                        ' whole amount is open, and converted with the transaction's rate
                        ' otherwise.
                        Dim oFondsExchange As clExchangeRate = oFondsTrans.GetExchangeRate()
                        If IsNotEmpty(oFondsTrans.ForeignCurrency) AndAlso oFondsExchange IsNot Nothing Then
                            If Math.Abs(oCurOpos.OpenAmount) = Math.Abs(oFondsTrans.Value.Value) Then
                                ' The foreign amount takes the sign of the open amount whatever
                                ' the sign stored in ForeignValue, because multiplying a value by
                                ' its own sign gives its absolute value.
                                oCurOpos.TempOpenFWAmount = oFondsTrans.ForeignValue.Value * Math.Sign(oCurOpos.OpenAmount) * Math.Sign(oFondsTrans.ForeignValue.Value)
                            Else
                                oCurOpos.TempOpenFWAmount = RoundKfmDec(oFondsExchange.Convert(oCurOpos.OpenAmount, oFondsTrans.ForeignCurrency))
                            End If
                        End If

                        ' nTotalOpenAmount and nTotalFWOpenAmount count down what is still
                        ' unassigned. nSubTotalAmount and nSubTotalFWAmount add up fixed amounts.
                        ' nSubPercentage adds up percentage quotes for the check after the loop.
                        Dim oSubTransactions As New Dictionary(Of clOpos, clBankAccountUsage)
                        Dim nTotalOpenAmount As Decimal = oCurOpos.OpenAmount
                        Dim nTotalFWOpenAmount As Decimal? = oCurOpos.TempOpenFWAmount
                        Dim nSubTotalAmount As Decimal = 0
                        Dim nSubTotalFWAmount As Decimal = 0
                        Dim nSubPercentage As Decimal = 0
                        Dim bUsagesFailed As Boolean = False

                        For Each oSubUsage As clBankAccountUsage In oSubUsages
                            ' A usage without a quote marks the whole split as failed. The loop
                            ' continues, but the item is rejected after it.
                            If oSubUsage.Quote Is Nothing Then
                                bUsagesFailed = True
                                Continue For
                            End If

                            ' Test mode only accumulates the quotes for validation and creates no
                            ' sub OPOS.
                            If bTestMode Then
                                Select Case oSubUsage.QuoteTyp
                                    Case clBankAccountUsage.enQuoteType.enAmount
                                        nSubTotalAmount += RoundKfmDec(oSubUsage.Quote.Value * Math.Sign(oCurOpos.OpenAmount))
                                        If oCurOpos.TempOpenFWAmount IsNot Nothing Then
                                            nSubTotalAmount += RoundKfmDec(oSubUsage.Quote.Value * Math.Sign(oCurOpos.TempOpenFWAmount.Value))
                                        End If
                                    Case clBankAccountUsage.enQuoteType.enPercent
                                        nSubPercentage += oSubUsage.Quote.Value
                                End Select

                                Continue For
                            End If

                            Dim oSubOpos As New clOpos(oDataBlock)

                            ' Each sub OPOS gets a new key from the OP counter and points to the
                            ' original through ParentID. It inherits usage type, currency selector
                            ' and due date.
                            oSubOpos.Key = xtbl.OP.Table.GetCounterValue(oDataBlock)
                            oSubOpos.Owner = oCurOpos.Owner
                            oSubOpos.BankAccountUsage = oSubUsage
                            'Verbindung zum Opos herstellen
                            oSubOpos.ParentID = oCurOpos.Key
                            oSubOpos.UsageType = oCurOpos.UsageType
                            oSubOpos.CurrencySelector = oCurOpos.CurrencySelector
                            oSubOpos.DueDate = oCurOpos.DueDate
                            oSubOpos.Vertrieb = Coalesce(oOposTransaction.Vertrieb, Settings.UID)


                            Select Case oSubUsage.QuoteTyp
                                Case clBankAccountUsage.enQuoteType.enAmount
                                    ' Fixed amounts take the sign of the open amount. Example: a
                                    ' quote of 200 on an open amount of -500 yields -200.
                                    oSubOpos.OpenAmount = RoundKfmDec(oSubUsage.Quote.Value * Math.Sign(oCurOpos.OpenAmount))
                                    nSubTotalAmount += oSubOpos.OpenAmount
                                    If oCurOpos.TempOpenFWAmount IsNot Nothing Then
                                        oSubOpos.TempOpenFWAmount = RoundKfmDec(oSubUsage.Quote.Value * Math.Sign(oCurOpos.TempOpenFWAmount.Value))
                                        nSubTotalFWAmount += oSubOpos.TempOpenFWAmount.Value
                                    End If
                                Case clBankAccountUsage.enQuoteType.enPercent
                                    nSubPercentage += oSubUsage.Quote.Value
                                    ' Percentages apply to what remains after the fixed amounts
                                    ' seen so far, so the order of the usages matters. Example:
                                    ' open 100 with a fixed 30 followed by 60% and 40% yields 30,
                                    ' 42 and 28. The percentage is stored as the sub quote only
                                    ' while no fixed amount precedes it.
                                    oSubOpos.OpenAmount = RoundKfmDec(oSubUsage.Quote.Value * 0.01D * (oCurOpos.OpenAmount - nSubTotalAmount))
                                    If nSubTotalAmount = 0 Then oSubOpos.QuotePercentage = oSubUsage.Quote.Value
                                    If oCurOpos.TempOpenFWAmount IsNot Nothing Then
                                        oSubOpos.TempOpenFWAmount = RoundKfmDec(oSubUsage.Quote.Value * 0.01D * (oCurOpos.TempOpenFWAmount.Value - nSubTotalFWAmount))
                                    End If
                                    ' On the last usage, a share that differs from the remainder
                                    ' by less than 1 is replaced by the full remainder. Example:
                                    ' open 10 split 33.33%, 33.33%, 33.34%; if the last share
                                    ' rounds to 3.33 while 3.34 remain, it becomes 3.34 and the
                                    ' remainder reaches zero. The last usage is recognised only
                                    ' when no earlier share was zero, because zero shares are not
                                    ' added to oSubTransactions.
                                    If oSubTransactions.Count + 1 = oSubUsages.Count AndAlso Math.Abs(nTotalOpenAmount - oSubOpos.OpenAmount) < 1 Then
                                        'Letzter Durchlauf, wenn sich ein wegen Rundung nicht ganz aufgelöster Rest gebildet hat
                                        oSubOpos.OpenAmount = nTotalOpenAmount
                                        If oCurOpos.TempOpenFWAmount IsNot Nothing Then
                                            oSubOpos.TempOpenFWAmount = nTotalFWOpenAmount
                                        End If
                                    End If
                            End Select

                            nTotalOpenAmount -= oSubOpos.OpenAmount
                            If oSubOpos.TempOpenFWAmount IsNot Nothing Then
                                nTotalFWOpenAmount -= oSubOpos.TempOpenFWAmount.Value
                            End If

                            ' A sub OPOS without a stored quote gets its share of the original as
                            ' a percentage, for example 42 of 100 gives 42. This is skipped when
                            ' the original open amount is zero, which avoids a division by zero.
                            If oSubOpos.QuotePercentage Is Nothing AndAlso Not oCurOpos.OpenAmount = 0 Then
                                oSubOpos.QuotePercentage = oSubOpos.OpenAmount / oCurOpos.OpenAmount * 100
                            End If

                            ' Zero shares are dropped and get neither a sub OPOS record nor a
                            ' booking.
                            If Not oSubOpos.OpenAmount = 0 Then
                                oSubTransactions.Add(oSubOpos, oSubUsage)
                            End If
                        Next

                        ' Validation runs in this order: a missing quote, a percentage total other
                        ' than 0 or 100, fixed amounts larger than the open amount, then any
                        ' unassigned remainder in home or foreign currency. The first failing rule
                        ' rejects the item, and nothing has been saved for the split at that
                        ' point.
                        If bUsagesFailed Then
                            oError.Invalid(oOposTransaction, String.Concat(_TF("Fehler bei der Aufteilung der Buchungen zur Beteiligung {0}.", oFondsTrans.BeteiligungsNr),
                                                             vbNewLine, "Bei einer Aufteilung auf mehrere Bankverbindungen, muss jede Zweckbankverbindung einen hinterlegten Quotenwert enthalten. Der betreffende Posten wird nicht verarbeitet."), dummyLink)
                            Continue For
                        End If

                        If Not IsOneOf(nSubPercentage, 0, 100) Then
                            oError.Invalid(oOposTransaction, _T(""), _TF("Die prozentualen Quoten ergaben {0:N2}%.", nSubPercentage), dummyLink)
                            Continue For
                        End If

                        If Math.Abs(oCurOpos.OpenAmount) < Math.Abs(nSubTotalAmount) Then
                            oError.Invalid(oOposTransaction, _T(""), _TF("Zu verteilende Summe: {0:N2}{1}, Summe aus Festbeträgen {2:N2}{1} aufgeteilt werden.", oCurOpos.OpenAmount, oFondsTrans.Currency, nSubTotalAmount), dummyLink)
                            Continue For
                        End If

                        If nTotalOpenAmount <> 0 Then
                            oError.Invalid(oOposTransaction, _T(""), _TF("Der Rest von {0:N2}{1} konnte nicht aufgeteilt werden.", nTotalOpenAmount, oFondsTrans.Currency), dummyLink)
                            Continue For
                        End If

                        If oCurOpos.TempOpenFWAmount IsNot Nothing AndAlso nTotalFWOpenAmount <> 0 Then
                            oError.Invalid(oOposTransaction, _T(""), _TF("Der Rest von {0:N2}{1} konnte nicht aufgeteilt werden.", nTotalFWOpenAmount, oFondsTrans.ForeignCurrency), dummyLink)
                            Continue For
                        End If

                        ' The split is written in one database transaction. It contains a reversal
                        ' of the original fonds transaction for the open amount, the original OPOS
                        ' set to zero, and one fonds transaction plus one sub OPOS per share. On
                        ' any exception the database transaction is rolled back.
                        If Not bTestMode Then
                            Try
                                oDataBlock.ExecLayer.BeginTrans()
                                'Storno des ursprünglichen Postens
                                Dim nMassTransaktion As Integer = If(Math.Sign(oCurOpos.OpenAmount) = Math.Sign(oFondsTrans.Value.Value), 1, -1)

                                Dim oFondsTransClone As clFondsTransaction_new = oFondsTrans.CloneSpecial(clFondsTransaction_new.enFondsTransactionCloneMode.enCloneForStornoPositive)

                                oFondsTransClone.Description = oFondsTrans.Description & String.Format(": Storno wegen Aufteilung auf {0} Posten", oSubTransactions.Count)

                                oFondsTransClone.OposID = oCurOpos.Key
                                oFondsTransClone.Value = nMassTransaktion * -oCurOpos.OpenAmount

                                If oCurOpos.TempOpenFWAmount IsNot Nothing AndAlso oFondsExchange IsNot Nothing Then
                                    oFondsTransClone.ForeignValue = nMassTransaktion * -oCurOpos.TempOpenFWAmount
                                    oFondsTransClone.ForeignRate = oFondsExchange.Rate
                                    oFondsTransClone.ForeignTrade = oFondsExchange.DateValid
                                    oFondsTransClone.ForeignCurrency = oFondsExchange.ForeignCurrency
                                    oFondsTransClone.ForeignSource = oFondsExchange.Source
                                End If
                                oFondsTransClone.Save()

                                oCurOpos.OpenAmount = 0
                                oCurOpos.Save()

                                Dim nCounter As Integer = 0
                                For Each kvSubTransaction In oSubTransactions
                                    Dim oSubOpos As clOpos = kvSubTransaction.Key
                                    Dim oSubFondsTrans As clFondsTransaction_new = oFondsTrans.CloneSpecial(clFondsTransaction_new.enFondsTransactionCloneMode.enCloneForStornoPositive)

                                    oSubFondsTrans.Value = nMassTransaktion * oSubOpos.OpenAmount
                                    If oSubOpos.TempOpenFWAmount IsNot Nothing AndAlso oFondsExchange IsNot Nothing Then
                                        oSubFondsTrans.ForeignValue = nMassTransaktion * oSubOpos.TempOpenFWAmount
                                        oSubFondsTrans.ForeignRate = oFondsExchange.Rate
                                        oSubFondsTrans.ForeignTrade = oFondsExchange.DateValid
                                        oSubFondsTrans.ForeignCurrency = oFondsExchange.ForeignCurrency
                                        oSubFondsTrans.ForeignSource = oFondsExchange.Source
                                    End If
                                    ' Each share gets a new key from the BD counter, its own
                                    ' OposID and a numbered description. The sub OPOS then records
                                    ' that key as its source transaction.
                                    oSubFondsTrans.Key = xtbl.BD.Table.GetCounterValue(oDataBlock)
                                    oSubFondsTrans.OposID = oSubOpos.Key
                                    oSubFondsTrans.Description = oFondsTrans.Description & ": Anteil " & mdTools.Inc(nCounter).ToString
                                    oSubFondsTrans.Save()

                                    oSubOpos.SourceTransactionID = oSubFondsTrans.Key

                                    oSubOpos.Save()
                                    ' The sub OPOS are queued for soll transaction creation in
                                    ' place of the original.
                                    oOpos.Add(oSubOpos)
                                Next

                                oDataBlock.ExecLayer.CommitTrans()
                            Catch ex As Exception
                                oDataBlock.ExecLayer.RollbackTransIfTransRunning()
                            End Try
                        End If
                    End If

                    ' oReturn is still empty at this stage, so a cancel returns no transactions.
                    ' The OPOS links and splits already saved are kept.
                    If oProgress.UserTerminated Then
                        oError.Info(_T(""))
                        Return oReturn.ToArray()
                    End If

                    oProgress.IncrementQuick()
                Next

                ' Outside test mode, one soll transaction is created per collected OPOS. The
                ' progress grows by that count, and one key per OPOS is reserved in a single block
                ' from counter 65. The key index advances only for transactions that are actually
                ' built.
                If Not bTestMode Then
                    oProgress.ProgressMax += oOpos.Count

                    Dim oBulkSaver As New clRowObjectsBulk
                    Dim arrTransKey As String() = clCounter.GetInstance.CounterValueBulk(oDataBlock, "65", oOpos.Count)
                    Dim nBulkIndex As Integer = 0
                    ' When purpose-code countries are configured, the countries of the OPOS bank
                    ' connections are read from the KV table. The user is asked once for each
                    ' country without a code. dictCountryCode then maps each such bank connection
                    ' key to its country's code.
                    Dim colCounty As List(Of String) = clSollTransaction.GetPurposeCodeCountries(oDataBlock)
                    Dim dictCountryCode As New Dictionary(Of String, String)

                    If colCounty.Any Then
                        If dictPurposeCodes Is Nothing Then dictPurposeCodes = New Dictionary(Of String, String)
                        Dim dictCountyBank As New Dictionary(Of String, List(Of String))

                        Dim colBanks As New List(Of String)

                        For Each oBank In oOpos
                            colBanks.Add(oBank.BankAccountUsage.KontoVerbindung)
                        Next

                        ' The bank connection keys are passed as a table-valued parameter that the
                        ' IN subquery reads.
                        Dim arrOptionalParams As New List(Of DbParameter) From
                        {
                            mdGlobals.DBLayer.CreateIdListSqlDataRecord("@ArrayKVIDs", colBanks)
                        }

                        Dim strSQL As New clSQLQueryNew(xtbl.KV.Table, enSqlFlags.None)
                        strSQL.Fields.Add("B2806")
                        strSQL.Fields.Add("B2000")
                        strSQL.Where.Parts.Add(New clSQLQueryNew.clConditionComplex(oDataBlock.FieldMap.Item("B2000").GetSQL & " IN (SELECT Id FROM @ArrayKVIDs)"))
                        strSQL.Where.Parts.Add(New clSQLQueryNew.clConditionIn("B2806", colCounty.ToArray))
                        strSQL.Where.AddSimplePart("B2999", xtbl.KV.Table.DefaultOwner)
                        strSQL.Sort.Add(New clSQLQueryNew.clSortList.clSortListEntry("B2806", True))
                        strSQL.Distinct = True

                        ' Each row holds the country from B2806 in column 0 and the bank key from
                        ' B2000 in column 1, in the order the fields were added.
                        Dim arrTargetCountry As Object(,) = oDataBlock.GetDataEngine.GetListFromQuery(strSQL, arrParams:=arrOptionalParams.ToArray())
                        If arrTargetCountry IsNot Nothing Then
                            For i As Integer = arrTargetCountry.GetLowerBound(0) To arrTargetCountry.GetUpperBound(0)
                                Dim strCountry As String = mdTypes.MakeText(arrTargetCountry(i, 0))

                                ' Countries the caller did not supply are added with an empty
                                ' code, so the loop below prompts for them.
                                If Not dictPurposeCodes.ContainsKey(strCountry) Then
                                    dictPurposeCodes.Add(strCountry, String.Empty)
                                End If

                                If Not dictCountyBank.ContainsKey(strCountry) Then dictCountyBank.Add(strCountry, New List(Of String))
                                dictCountyBank.Item(strCountry).Add(mdTypes.MakeText(arrTargetCountry(i, 1)))
                            Next
                        End If

                        For Each kvPurposeCode In dictPurposeCodes
                            If IsEmpty(kvPurposeCode.Value) Then
                                Dim strPurposeCode As String = Await clSollTransaction.AskPurpopseCodeAsync(oDataBlock, oProgress, oProgress.Parent, kvPurposeCode.Key)
                                ' Declining to choose a code clears oOpos, so no soll transaction
                                ' is created at all. The prompt loop still continues with the
                                ' remaining countries.
                                If IsEmpty(strPurposeCode) Then
                                    oProgress.AddError(_TF("Es wurde kein PurposeCode für das Land {0} ausgewählt.", kvPurposeCode.Key))
                                    oOpos.Clear()
                                Else
                                    dictPurposeCodes(kvPurposeCode.Key) = strPurposeCode
                                End If
                            End If
                        Next

                        ' Flattens the country lists into the map from bank connection key to
                        ' purpose code that CreateSingleSollTrans reads.
                        For Each kvItem In dictCountyBank
                            For Each strItem As String In kvItem.Value
                                dictCountryCode.Add(strItem, dictPurposeCodes.Item(kvItem.Key))
                            Next
                        Next
                    End If

                    For Each oCurrOpos As clOpos In oOpos
                        Dim oSollTrans = CreateSingleSollTrans(oDataBlock, oCurrOpos, dDueDate, oExchange, oError, strTextPattern, dictCountryCode)

                        ' OPOS for which CreateSingleSollTrans returns Nothing are skipped without
                        ' using up a reserved key.
                        If oSollTrans Is Nothing Then Continue For
                        oSollTrans.Key = arrTransKey(mdTools.IncAfter(nBulkIndex))

                        ' The offset account is asked once per owner and currency and cached in
                        ' arrBookkeepingMandatorAccounts. The prompt is preset with the last 65661
                        ' value stored for that owner and currency. Cancelling returns an empty
                        ' result before the bulk save, so none of the queued transactions is
                        ' written.
                        If Not arrBookkeepingMandatorAccounts.ContainsKey(oCurrOpos.Owner, oSollTrans.TransactionCurrency) Then
                            oDataBlock.SetUniqueID(New clRowIdentifier(oCurrOpos.Row.Owner, oCurrOpos.Row.Owner, xtbl.PR.Table))
                            Dim nStartQuere As Integer = MakeInt(oDataBlock.GetDom("65661", enDOMFunction.DOMLast, DomCond("65999", oCurrOpos.Row.Owner, "65664", oSollTrans.TransactionCurrency), Nothing, "65903"))
                            Dim nGegenKonto As Integer? = Await clOpos.AskAccountAsync(oDataBlock, oProgress, oCurrOpos.Owner, oSollTrans.TransactionCurrency, oProgress.Parent, nStartQuere)
                            If Not nGegenKonto.HasValue Then
                                Return {}
                            End If
                            arrBookkeepingMandatorAccounts.Add(oCurrOpos.Owner, oSollTrans.TransactionCurrency, nGegenKonto.Value)
                        End If

                        oSollTrans.GegenKonto = arrBookkeepingMandatorAccounts.Item(oCurrOpos.Owner, oSollTrans.TransactionCurrency)

                        Dim oFondsTrans As clFondsTransaction_new = oCurrOpos.GetSourceTrans(oDataBlock)
                        Dim oPPV As clPaymentPlanValue = oFondsTrans.GetPaymentPlanValue(oDataBlock)
                        ' A payment method on the payment plan value of the source transaction is
                        ' copied onto the soll transaction when present.
                        If oPPV IsNot Nothing AndAlso IsNotEmpty(oPPV.PaymentMethod) Then
                            oSollTrans.PaymentMethod = oPPV.PaymentMethod
                        End If

                        oSollTrans.SaveBulk(oBulkSaver)

                        ' The source fonds transaction is linked back to the new soll transaction
                        ' and queued in the same bulk. The SollBuchungsID check at the top of the
                        ' item loop relies on this link in later runs.
                        oFondsTrans.SollBuchungsID = oSollTrans.Key
                        oFondsTrans.SaveBulk(oBulkSaver)

                        oReturn.Add(oSollTrans)

                        ' A cancel here returns the transactions built so far, but before the bulk
                        ' save, so none of them is stored.
                        If oProgress.UserTerminated Then
                            oError.Info(_T(""))
                            Return oReturn.ToArray()
                        End If
                        oProgress.IncrementQuick()
                    Next


                    If oProgress.UserTerminated Then
                        Return Array.Empty(Of clSollTransaction)()
                    End If

                    ' A single write of all queued soll transactions and fonds transaction
                    ' updates.
                    oBulkSaver.Save(oDataBlock)
                End If

                oProgress.Done()
            End Using
        Catch ex As WrongTargetCurrencyException
            ' A missing payout currency aborts the run. The error is shown, and the transactions
            ' built so far come back unsaved because the bulk save was not reached.
            ShowError(ex, Nothing, True)
            Return oReturn.ToArray()
        End Try


        Return oReturn.ToArray()

    End Function

End Class
