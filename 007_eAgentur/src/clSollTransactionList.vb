' Groups open payment entries (Sollbuchungen) for one payment run, keeps their running total and
' product list, and turns them into a bank payment file plus a CSV copy and a PDF note. Entries
' come in through AddSollbuchung, and CreateMasterBuchungen can merge some of them into master
' entries. CreateFile checks the posting key's bank data and fills PaymentFile with one
' transaction per active entry. Entries that do not fit go into a new list, which is returned.
' CheckFile, SaveTransaction and SaveFile then validate the file, mark the entries as charged and
' write the files. The payment-ID lock taken in CreateTransaction is shared by these steps and
' released by whichever of them runs first. The type and status texts are cached in shared
' dictionaries.
Imports System.ComponentModel
Imports System.IO
Imports eAgentur.Net.BankTools
Imports System.Windows.Forms
Imports mimevel
Imports mimevel.common.csharp

Public Class clSollTransactionList
    Inherits clManagedClass
    Implements ICheckableRow

    ''' <summary>
    ''' Holds the stored file records returned by SaveFile. PaymentFile is filled on every
    ''' successful return. CSVFile is filled only when a transaction set exists and the payment type
    ''' is not already CSV. PDFFile is filled only when a report of the payment-file category
    ''' exists.
    ''' </summary>
    Class clSaveFileResult
        Public PaymentFile As clFile
        Public CSVFile As clFile
        Public PDFFile As clFile
    End Class


    ''' <summary>
    ''' The transaction set this list is filed under. It is Nothing until CreateTransaction reserves
    ''' a new one or FillTransactionSet loads an existing one. SaveTransaction and SaveFile both
    ''' rely on it.
    ''' </summary>
    Private moTransactionSet As clSollTransactionSet
    ''' <summary>
    ''' Lock returned by GetNextTransactionID. Every release site also sets this field to Nothing,
    ''' so the later release sites skip it and the lock is released only once.
    ''' </summary>
    Private moPaymentIdLock As clSessionInfo.clLockAction
    ''' <summary>
    ''' The SEPA sequence of the first direct-debit entry handled by CreateFile. Later entries with
    ''' a different sequence go to the overflow list, so one file carries only one sequence.
    ''' </summary>
    Public MandateSequence As String

    ''' <summary>
    ''' Holds top-level entries only. Entries with a ParentID are attached to their master's Childs
    ''' in AddSollbuchung and never appear here directly.
    ''' </summary>
    Public Sollbuchungen As New clBindingListView(Of clSollTransaction)
    ''' <summary>
    ''' Starts as True so a new list is selected. SaveFile clears it once the files are written.
    ''' </summary>
    Public Property Checked As Boolean = True Implements ICheckableRow.Checked
    ''' <summary>
    ''' Like Zahlstatus, Zahlsperre and Zahlungsart, this reads the first entry without a count
    ''' check, so it needs a non-empty list.
    ''' </summary>
    Public ReadOnly Property Gesellschaft As String
        Get
            Return Sollbuchungen(0).Gesellschaft
        End Get
    End Property
    Private _Produkt As String
    Public Property Produkt As String
        Get
            Return _Produkt
        End Get
        Set(ByVal value As String)
            _Produkt = value
        End Set
    End Property
    ''' <summary>
    ''' Splits the comma-separated Produkt text, sorts the parts and returns the first one trimmed.
    ''' For example, "A1, B2" gives "A1". Null or empty Produkt gives Nothing. This value is used as
    ''' the owner for lookups, row identifiers and file names throughout the class.
    ''' </summary>
    Public Function GetFirstProduct() As String
        If String.IsNullOrEmpty(Produkt) Then Return Nothing
        Dim arrProduct() As String = Produkt.Split({CChar(",")}, StringSplitOptions.RemoveEmptyEntries)
        Array.Sort(arrProduct)
        Return arrProduct(0).Trim
    End Function
    Public ReadOnly Property Zahlstatus As String
        Get
            Return Sollbuchungen(0).Zahlstatus
        End Get
    End Property
    ''' <summary>
    ''' When the list is empty, the prefix is derived from PaymentFile.PaymentType instead, so
    ''' PaymentFile must be set for that case.
    ''' </summary>
    Public ReadOnly Property DateiTyp As String
        Get
            If Sollbuchungen IsNot Nothing AndAlso Sollbuchungen.Count > 0 Then
                Return Sollbuchungen(0).DateiTyp
            Else
                Return clPaymentFile.GetFileNamePrefix(PaymentFile.PaymentType)
            End If
        End Get
    End Property
    Public ReadOnly Property Zahlsperre As Boolean
        Get
            Return Sollbuchungen(0).Zahlsperre
        End Get
    End Property
    ''' <summary>
    ''' Returns -1 when no transaction set has been created or loaded yet.
    ''' </summary>
    Friend ReadOnly Property TransactionID As Integer
        Get
            If moTransactionSet Is Nothing Then Return -1
            Return moTransactionSet.TransactionID
        End Get
    End Property

    Public Sub New(ByVal oDataBlock As clDataBlock)
        MyBase.New(oDataBlock)
    End Sub


    ''' <summary>
    ''' Returns 0 for an empty list. CreateFile uses this value to build the posting-key identifier,
    ''' and the transaction set stores it as Gegenkonto.
    ''' </summary>
    Public ReadOnly Property Konto As Integer
        Get
            If Sollbuchungen IsNot Nothing AndAlso Sollbuchungen.Count > 0 Then
                Return Sollbuchungen(0).GegenKonto
            End If
            Return 0
        End Get
    End Property
    ''' <summary>
    ''' Looks up the display text for the first entry's TransactionType, using the first product as
    ''' the owner filter.
    ''' </summary>
    Public ReadOnly Property Art As String
        Get
            Return GetArt(DataBlock, GetFirstProduct, Sollbuchungen(0).TransactionType)
        End Get
    End Property
    ''' <summary>
    ''' Shared cache of the type texts, keyed by the integer row key. It is filled on the first call
    ''' to GetArt.
    ''' </summary>
    Private Shared Art_Lookup As Dictionary(Of Integer, String)
    ''' <summary>
    ''' On the first call, loads every row of the SY table for strOwner into the shared dictionary.
    ''' All later calls read only that cache, whatever strOwner they pass. A duplicate row key makes
    ''' Dictionary.Add throw while the cache is being built. A type with no matching row returns
    ''' Nothing.
    ''' </summary>
    Private Shared Function GetArt(Datablock As clDataBlock, strOwner As String, nType As Integer) As String
        If Art_Lookup Is Nothing Then
            Art_Lookup = New Dictionary(Of Integer, String)
            Dim oQuery = New clSQLQueryNew(enSqlFlags.None)
            oQuery.From.Table = xtbl.SY.Table
            oQuery.Fields.Add("66000")
            oQuery.Fields.Add("66001")
            oQuery.Where.AddSimplePart("66999", strOwner)

            For Each oRow In Datablock.GetDataEngine().GetListNew(oQuery).Rows
                Art_Lookup.Add(MakeInt(oRow.Key), oRow.FieldData("66001").ValueString)
            Next
        End If
        If Art_Lookup.ContainsKey(nType) Then
            Return Art_Lookup(nType)
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Resolves the first entry's TransactionState to its text. CreateFile compares this text with
    ''' "gezahlt" before building a file.
    ''' </summary>
    Public ReadOnly Property Status As String
        Get
            Return GetStatus(DataBlock, GetFirstProduct, CInt(Sollbuchungen(0).TransactionState))
        End Get
    End Property
    Private Shared StatusState_Lookup As Dictionary(Of Integer, String)
    ''' <summary>
    ''' Same caching pattern as GetArt, but over the SS table. The cache is built once from the
    ''' first owner passed in, and unknown states return Nothing.
    ''' </summary>
    Private Shared Function GetStatus(Datablock As clDataBlock, strOwner As String, nType As Integer) As String
        If StatusState_Lookup Is Nothing Then
            StatusState_Lookup = New Dictionary(Of Integer, String)
            Dim oQuery = New clSQLQueryNew(enSqlFlags.None)
            oQuery.From.Table = xtbl.SS.Table
            oQuery.Fields.Add("67000")
            oQuery.Fields.Add("67001")
            oQuery.Where.AddSimplePart("67999", strOwner)

            For Each oRow In Datablock.GetDataEngine().GetListNew(oQuery).Rows
                StatusState_Lookup.Add(MakeInt(oRow.Key), oRow.FieldData("67001").ValueString)
            Next
        End If
        If StatusState_Lookup.ContainsKey(nType) Then
            Return StatusState_Lookup(nType)
        End If
        Return Nothing
    End Function


    ''' <summary>
    ''' Kept in step by AddSollbuchung and RemoveSollbuchungen. Child entries attached to a master
    ''' are not added to it.
    ''' </summary>
    <ColumnStyle("Summe", "N2", -1, "")>
    Public Property Total As Decimal
    <ColumnStyle("Währung", "", -1, "")>
    Public ReadOnly Property Currency As String
        Get
            If Sollbuchungen IsNot Nothing AndAlso Sollbuchungen.Count > 0 Then
                Return Sollbuchungen(0).TransactionCurrency
            Else
                Return PaymentFile.Transactions(0).Currency
            End If
        End Get
    End Property
    <ColumnStyle("Anzahl", "N0", -1, "")>
    Public ReadOnly Property Count As Integer
        Get
            Return Sollbuchungen.Count
        End Get
    End Property
    Public ReadOnly Property Zahlungsart As Boolean
        Get
            Return Sollbuchungen(0).Zahlungsart
        End Get
    End Property
    ''' <summary>
    ''' Prefers the first entry's TransactionSet number, where 0 means none and yields Nothing. With
    ''' no entries it uses the held set's Key, and otherwise returns "". For example, TransactionSet
    ''' 57 gives "57". CheckFile and CreateTransaction branch on whether this value is empty.
    ''' </summary>
    Public ReadOnly Property Transaktion As String
        Get
            If Sollbuchungen IsNot Nothing AndAlso Sollbuchungen.Count > 0 Then
                Dim nTransaktion = Sollbuchungen(0).TransactionSet
                If nTransaktion = 0 Then Return Nothing
                Return nTransaktion.ToString
            ElseIf moTransactionSet IsNot Nothing Then
                Return moTransactionSet.Key
            Else
                Return ""
            End If
        End Get
    End Property

    ''' <summary>
    ''' Groups entries that have a KontoVerbindung and returns only groups with two or more members.
    ''' ToLookup is evaluated at once, so the groups are fixed before callers change Sollbuchungen.
    ''' For payouts, the key is KontoVerbindung|PaymentMethod|OPOS. For direct debits, entries whose
    ''' usage record has a mandate reference are keyed by that reference first, so two entries with
    ''' the same reference, connection, method and OPOS flag fall into one group.
    ''' </summary>
    Private Function GetMasterAggregate() As IEnumerable(Of IGrouping(Of String, clSollTransaction))
        If Me.Zahlungsart Then
            Return Sollbuchungen.Where(Function(g) IsNotEmpty(g.KontoVerbindung)).
                ToLookup(Function(k) k.KontoVerbindung + "|" + MakeText(k.PaymentMethod) + "|" + MakeText(k.OPOS)).
                Where(Function(g) g.Count > 1)
        Else
            Return Sollbuchungen.Where(Function(g) IsNotEmpty(g.KontoVerbindung)).
                ToLookup(Function(k)
                             ' In the new bank-account-usage mode, loads the usage record once per
                             ' entry and stores it on the entry. A second call, such as Check
                             ' followed by Create, reuses it instead of loading it again.
                             If Settings.DBProps.UseNewBankAccountUsage.Value AndAlso IsNotEmpty(k.ZweckKontoID) AndAlso k.ZweckKonto Is Nothing Then
                                 k.ZweckKonto = k.GetBankAccountUsage()
                             End If
                             If IsNotEmpty(k.ZweckKonto?.MandateReference) Then
                                 ' The contract and participation numbers lead the key only when
                                 ' aggregating per contract is enabled and the entry has a
                                 ' contract number. Otherwise, entries sharing a mandate reference
                                 ' merge across contracts.
                                 Return If(Settings.DBProps.AggregatePaymentsPerContract.Value AndAlso IsNotEmpty(k.VertragsNr), MakeText(k.VertragsNr) + "|" + MakeText(k.BeteiligungsNr) + "|", "") + MakeText(k.ZweckKonto.MandateReference) + "|" + k.KontoVerbindung + "|" + MakeText(k.PaymentMethod) + "|" + MakeText(k.OPOS)
                             Else
                                 Return MakeText(k.VertragsNr) + "|" + MakeText(k.BeteiligungsNr) + "|" + MakeText(k.ZweckKontoID) + "|" + k.KontoVerbindung + "|" + MakeText(k.PaymentMethod) + "|" + MakeText(k.OPOS)
                             End If
                         End Function).
                Where(Function(g) g.Count > 1)
        End If

    End Function
    ''' <summary>
    ''' True when at least one group of two or more entries would be merged by
    ''' CreateMasterBuchungen.
    ''' </summary>
    Public Function CheckMasterBuchungen() As Boolean
        Return GetMasterAggregate.Any
    End Function
    ''' <summary>
    ''' Returns the total number of child entries across all masters created. For each group, an
    ''' existing type-101 entry becomes the master and the other members become its children. If
    ''' there is none, a new master is built from the whole group. The members are then removed from
    ''' the list and the master is added, so Total is adjusted by both steps.
    ''' </summary>
    Public Function CreateMasterBuchungen() As Integer
        Dim nCount As Integer = 0
        For Each oGroup In GetMasterAggregate()

            Dim oMaster As clSollTransactionMaster
            Dim oBuchung = oGroup.Where(Function(s) s.TransactionType = 101).FirstOrDefault
            If oBuchung IsNot Nothing Then
                oMaster = New clSollTransactionMaster(DataBlock, oBuchung.Row)
                oMaster.AddChilds(oGroup.Where(Function(s) Not s.TransactionType = 101))
            Else
                oMaster = New clSollTransactionMaster(DataBlock, oGroup)
            End If
            oMaster.Save()
            nCount += oMaster.Childs.Count
            oGroup.ToList.ForEach(AddressOf RemoveSollbuchungen)
            AddSollbuchung(oMaster)
        Next
        Return nCount
    End Function


    ''' <summary>
    ''' An entry with a ParentID is attached to the matching master already in the list. If no such
    ''' master is found, the entry is not added anywhere. Top-level entries raise Total and extend
    ''' Produkt with their FondsID. For example, adding F1, then F2, then F1 again gives "F1, F2",
    ''' because a FondsID already contained in the text is not appended again.
    ''' </summary>
    Public Sub AddSollbuchung(ByVal oSB As clSollTransaction)
        If IsNotEmpty(oSB.ParentID) Then
            Dim oMaster = TryCast(Sollbuchungen.FirstOrDefault(Function(s) s.Key = oSB.ParentID), clSollTransactionMaster)
            If oMaster IsNot Nothing Then
                oMaster.Childs.Add(oSB)
            End If
        Else
            Sollbuchungen.Add(oSB)
            Total += oSB.TransactionValue
            If String.IsNullOrEmpty(Produkt) Then
                Produkt = oSB.FondsID
            ElseIf Not Produkt.Contains(oSB.FondsID) Then
                Produkt += ", " + oSB.FondsID
            End If
        End If
    End Sub
    ''' <summary>
    ''' Reverses the Total part of a top-level add. Produkt is left unchanged.
    ''' </summary>
    Public Sub RemoveSollbuchungen(ByVal oSB As clSollTransaction)
        Sollbuchungen.Remove(oSB)
        Total -= oSB.TransactionValue
    End Sub
    <ColumnStyle("Key", "", 0, "")>
    Public ReadOnly Property AggregateKey As String
        Get
            Return GetAggregateKey()
        End Get
    End Property


    ''' <summary>
    ''' Set to True by CheckFile.
    ''' </summary>
    Public Property Geprüft As Boolean = False
    Public PaymentFile As clPaymentFile
    Public ReadOnly Property Dateiname As String
        Get
            Return FileDesignation
        End Get
    End Property
    ''' <summary>
    ''' Empty until SaveFile sets it from the beautified aggregate key. The file records created
    ''' afterwards use it as their designation.
    ''' </summary>
    Private Property FileDesignation As String
    Public Property Fehler As String
    Public Property HasWarnings As Boolean
    ''' <summary>
    ''' Any non-empty Fehler counts as an error, including warnings written there by CheckFile.
    ''' </summary>
    Public ReadOnly Property HasError As Boolean
        Get
            Return Not String.IsNullOrEmpty(Fehler)
        End Get
    End Property
    ''' <summary>
    ''' Replaces PaymentFile with a new file built from the active entries. It returns Nothing with
    ''' Fehler set on the first failed check, on user cancellation or on a failed access check. On
    ''' success it returns a new list holding the entries that were left out because of the record
    ''' limit or a differing mandate sequence, so the caller can run that list again.
    ''' </summary>
    Public Function CreateFile(ByVal oProgress As clProgressCallback, ParentForm As mdGlobals.clFormWrapper) As clSollTransactionList
        Dim oSBL As New clSollTransactionList(DataBlock)
        ' Bulk tag checker used inside the loop to test, per target bank country, whether the
        ' payment action is allowed.
        Dim oTagResult As New clTagResultBulk(DataBlock, Nothing, clTagAction.enTagAction.enPaymentAll)
        ' The posting key is identified by the counter account (Konto) and the first product. Its
        ' owner selects the accounting mandator, and its bank account is the ordering account of
        ' the file.
        Dim oTransType As New clFondsTransactionType(DataBlock, New clRowIdentifier(Konto.ToString, GetFirstProduct, xtbl.BT.Table))
        Dim oMandator = New clAccountingMandator(DataBlock, oTransType.Owner)
        PaymentFile = New clPaymentFile()
        Dim oBankAccount = oTransType.BankAccount
        Fehler = ""

        ' A transaction already marked as paid asks the user first. A dialog result of 2000 aborts
        ' with an error, and any other result continues building the file.
        If Status = "gezahlt" Then
            If ShowInfo(ParentForm, _T("Transaktion mit Status ""gezahlt"""), _TF("Die Transaktion  wurde schon auf Status ""gezahlt"" gestellt.", Transaktion), Nothing, Nothing, {_T("Datei nochmals erstellen"), _T("Datei nicht erstellen")}, garveLin.Net.Tools.TaskDialog.TaskDialogIcon.Information, False) = 2000 Then
                Fehler += _T("Fehler: Diese Transaktion wurde schon auf ""gezahlt"" gestellt.")
                Return Nothing
            End If
        End If
        If String.IsNullOrEmpty(oBankAccount.KontoInhaber) Then
            Fehler += _TF("Fehler: Der Kontoinhaber des Buchungsschlüssels ({0}/{1}) ist nicht eingetragen.", oTransType.ID.ToString, oTransType.Owner)
            Return Nothing
        End If
        ' SEPA transfers and direct debits need an IBAN and a BIC on the posting key. The creditor
        ' ID is required only for SEPA direct debits.
        If IsOneOf(DateiTyp, clPaymentFile.GetFileNamePrefix(enZahlungsverkehrsart.SEPA_LASTSCHRIFT), clPaymentFile.GetFileNamePrefix(enZahlungsverkehrsart.SEPA_UEBERWEISUNG), clPaymentFile.GetFileNamePrefix(enZahlungsverkehrsart.SEPA_EIL_UEBERWEISUNG)) Then
            If String.IsNullOrEmpty(oMandator.SepaCreditorID) AndAlso DateiTyp = clPaymentFile.GetFileNamePrefix(enZahlungsverkehrsart.SEPA_LASTSCHRIFT) Then
                Fehler += _TF("Fehler: Die CreditorID des Buchhaltungsmandanten ({0}) ist nicht eingetragen.", oMandator.Key)
                Return Nothing
            End If
            If String.IsNullOrEmpty(oBankAccount.IBAN) Then
                Fehler = _TF("Fehler: Die IBAN des Buchungsschlüssels ({0}/{1}) ist nicht eingetragen.", oTransType.ID.ToString, oTransType.Owner)
                Return Nothing
            End If
            If String.IsNullOrEmpty(oBankAccount.BIC) Then
                Fehler += _TF("Fehler: Die BIC des Buchungsschlüssels ({0}/{1}) ist nicht eingetragen.", oTransType.ID.ToString, oTransType.Owner)
                Return Nothing
            End If

        Else
            ' check legacy zv
            Dim isLegacySEPAInTA As Boolean = False
            ' A DTAZV transfer whose mandator has a creditor ID and whose account has an IBAN and
            ' a BIC skips the account-number and bank-code checks below. Every other non-SEPA type
            ' needs both values.
            If DateiTyp = clPaymentFile.GetFileNamePrefix(enZahlungsverkehrsart.DTAZV_UEBERWEISUNG) AndAlso
                IsNotEmpty(oMandator.SepaCreditorID) AndAlso IsNotEmpty(oBankAccount.IBAN) AndAlso IsNotEmpty(oBankAccount.BIC) Then
                ' DTAZV -> SEPA
                isLegacySEPAInTA = True
            End If

            If Not isLegacySEPAInTA AndAlso String.IsNullOrEmpty(oBankAccount.KontoNr) Then
                Fehler = _TF("Fehler: Die Kontonummer des Buchungsschlüssels ({0}/{1}) ist nicht eingetragen.", oTransType.ID.ToString, oTransType.Owner)
                Return Nothing
            End If
            If Not isLegacySEPAInTA AndAlso String.IsNullOrEmpty(oBankAccount.BLZ) Then
                Fehler += _TF("Fehler: Die Bankleitzahl des Buchungsschlüssels ({0}/{1}) ist nicht eingetragen.", oTransType.ID.ToString, oTransType.Owner)
                Return Nothing
            End If
        End If
        ' The file header values (type, direction, execution date, message ID) come from the first
        ' entry only.
        PaymentFile.BankAccount = oBankAccount.CreateBankAccount
        PaymentFile.PaymentType = Sollbuchungen(0).DateiTypNumeric
        PaymentFile.Zahlungsart = Sollbuchungen(0).Zahlungsart
        PaymentFile.ExecutionDate = Sollbuchungen(0).TransactionDueDate
        ' Provisional message ID. SaveFile overwrites it with the final transaction set ID.
        PaymentFile.MessageId = "6J" & Sollbuchungen(0).TransactionSet & "+" & GetFirstProduct()
        PaymentFile.BatchBooking = Settings.DBProps.SEPABatchBooking.Value
        PaymentFile.WithAddress = Settings.DBProps.SEPAWithAddress.Value
        PaymentFile.WithStructuredAddress = IsDebugFlagTrue("ENABLE_124796_USE_STRUCTURED_ADDRESS_IN_SEPA_ONLY")
        PaymentFile.SepaFormat = Settings.DBProps.SEPAPaymentFormatVersion
        ' Inactive entries are skipped without moving the progress bar. Cancellation is checked
        ' once per active entry and discards the file built so far.
        For Each oB In Sollbuchungen
            If Not oB.Aktiv Then Continue For
            oProgress.IncrementQuick(1)
            If oProgress.UserTerminated Then
                Fehler = _T("Abbruch durch Benutzer")
                Return Nothing
            End If
            Dim oCont As clContract = Nothing
            Dim oTargetDestination As garveLin.Net.BankTools.clBankAccount = Nothing
            ' With a KontoVerbindung, the target account is read from that row. The reference
            ' points to the contract ("20"), the participation ("80") or the connection itself
            ' ("B2"), checked in that order. A connection that has an address is re-referenced to
            ' that address row.
            If IsNotEmpty(oB.KontoVerbindung) Then
                Dim [oR] = DataBlock.QueryRow(New clRowIdentifier(oB.KontoVerbindung, xtbl.KV.Table.DefaultOwner, xtbl.KV.Table))
                If IsNotEmpty(oB.VertragsNr) Then
                    oTargetDestination = New clBankAccountLight(DataBlock, [oR], $"{oB.VertragsNr}//{oB.Owner}", "20").CreateBankAccount
                ElseIf IsNotEmpty(oB.BeteiligungsNr) Then
                    oTargetDestination = New clBankAccountLight(DataBlock, [oR], $"{oB.BeteiligungsNr}//{oB.Owner}", "80").CreateBankAccount
                Else
                    Dim oTempBAL = New clBankAccountLight(DataBlock, [oR], oB.KontoVerbindung, "B2")
                    If IsNotEmpty(oTempBAL.AddressID) Then
                        oTempBAL.Reference = $"{oTempBAL.AddressID}//{xtbl.AD.Table.DefaultOwner}"
                        oTempBAL.ReferenceTable = "B0"
                    End If
                    oTargetDestination = oTempBAL.CreateBankAccount
                End If

            ElseIf Not Settings.DBProps.UseNewBankAccountUsage.Value Then
                oCont = oB.GetContract
                If PaymentFile.Zahlungsart Then
                    oTargetDestination = oCont.BankAccountPayOut.CreateBankAccount
                Else
                    oTargetDestination = oCont.BankAccount.CreateBankAccount
                End If
            End If
            If oTargetDestination Is Nothing Then
                Fehler = _TF("Die Zielbankverbindung ist nicht befüllt. Datensatz:{0} {1}", oB.Identifier.ToString, Coalesce(oB.VertragsNr, oB.BeteiligungsNr))
                Return Nothing
            End If
            ' Checks whether the payment action is allowed for the target bank's country.
            Dim oTagActionCheckResult = oTagResult.CheckAccess(New clTagAction.clTagActionEventArgs() With {
                                                               .Target = New clRowIdentifier(oTargetDestination.BankAddress.CountryCode,
                                                                                             xtbl.LD.Table.DefaultOwner,
                                                                                             xtbl.LD.Table),
                                                               .Action = clTagAction.enTagActionBitNo.enPaymentAll})
            ' On a failed check, a non-OPOS entry is always blocked. For OPOS entries, every open
            ' item that lacks this lock reason gets an approval request and blocks the entry. Once
            ' blocked, the flag never resets. While still unblocked, an item that already has the
            ' reason blocks only if it is itself locked.
            If oTagActionCheckResult.CheckFailed Then
                Dim bLocked = False
                If oB.OPOS Then
                    For Each opos In oB.GetOpos
                        If Not opos.LockReasons.Contains(oTagActionCheckResult.Tag.Type) Then
                            opos.RequestApproval(oTagActionCheckResult.Tag.Type)
                            bLocked = True
                        ElseIf Not bLocked Then
                            bLocked = opos.Locked
                        End If
                    Next
                Else
                    bLocked = True
                End If

                If bLocked Then
                    oTargetDestination.moError.SetError(New MimevelError("BT-10200", oTagActionCheckResult.Message, oTagActionCheckResult.Message))
                    Fehler = _TF("{0} Datensatz:{1} {2}", oTagActionCheckResult.Message, oB.Identifier.ToString, Coalesce(oB.VertragsNr, oB.BeteiligungsNr))
                    Return Nothing
                End If
            End If
            ' Errors already recorded on the target account only raise HasWarnings and do not stop
            ' the file.
            If oTargetDestination.moError.IsError Then HasWarnings = True
            ' Direct debits need a mandate. An existing mandate is loaded by MandatID, and
            ' otherwise a new one is built from the creditor and debtor account data.
            If Not PaymentFile.Zahlungsart Then
                If IsNotEmpty(oB.MandatID) Then
                    oB.Mandate = New clDirectDebitMandate(DataBlock, DataBlock.QueryRow(New clRowIdentifier(oB.MandatID, oB.Owner, xtbl.LM.Table)))
                Else
                    Dim oMTT = New clDirectDebitMandate(DataBlock)
                    oMTT.Owner = oB.Owner
                    oMTT.CreditorID = oMandator.SepaCreditorID
                    oMTT.CreditorBIC = oBankAccount.BIC
                    oMTT.CreditorIBAN = oBankAccount.IBAN
                    oMTT.CreditorName = oBankAccount.KontoInhaber
                    oMTT.DebitorBIC = oTargetDestination.BIC.Value
                    oMTT.DebitorIBAN = oTargetDestination.IBAN.Value
                    oMTT.DebitorName = oTargetDestination.GetHolder.Value
                    ' In the new usage mode, the reference, signed date and usage ID are set only
                    ' when the usage record has a signed date. If there is none, the mandate keeps
                    ' no reference.
                    If Settings.DBProps.UseNewBankAccountUsage.Value Then
                        Dim oBAU = oB.GetBankAccountUsage()
                        If oBAU.MandateSigned.HasValue Then
                            oMTT.MandateReference = patch(Coalesce(oBAU.MandateReference, oB.VertragsNr, oB.BeteiligungsNr))
                            oMTT.MandateSigned = oBAU.MandateSigned.Value
                            oMTT.BankAccountUsageID = oBAU.Identifier
                        End If
                    Else
                        ' The older mode takes the mandate reference and signed date from the
                        ' contract, so entries without a contract number stop the run.
                        If String.IsNullOrEmpty(oB.VertragsNr) Then
                            Fehler = _T("Lastschriften können ohne Zweckbankverbindungen nur für Verträge erstellt werden.")
                            Return Nothing
                        End If
                        If oCont Is Nothing Then
                            oCont = oB.GetContract
                        End If
                        ' The mandate reference is passed through patch so it contains only the
                        ' characters patch allows.
                        oMTT.MandateReference = patch(oCont.VertragsNr)
                        oMTT.MandateSigned = MakeDate(oCont.DateSEPAMandateSigned)
                    End If
                    oMTT.DebitType = oB.DateiTyp
                    oB.Mandate = oMTT
                End If
                oB.Mandate.FormerMandate = clDirectDebitMandate.FindFormerMandate(DataBlock, oB)
                oB.MandateInfo = oB.Mandate.GetMandateInfo
                ' The first mandate sets MandateSequence, for example FRST. Any later entry with a
                ' different sequence is moved to the overflow list and left out of this file.
                If String.IsNullOrEmpty(MandateSequence) Then
                    MandateSequence = oB.MandateInfo.Sequence.ToString
                ElseIf MandateSequence <> oB.MandateInfo.Sequence.ToString Then
                    oSBL.AddSollbuchung(oB)
                    Continue For
                End If
            End If
            ' Once the file holds exactly DTAMaxRecords transactions, every further entry goes to
            ' the overflow list. A limit of 0 sends all entries there.
            If PaymentFile.Transactions.Count = Settings.DBProps.DTAMaxRecords.Value Then
                oSBL.AddSollbuchung(oB)
            Else
                Dim oBAU = New clBankAccountUsage(DataBlock, New clRowIdentifier(oB.ZweckKontoID, xtbl.ZK.Table))
                ' Payouts (Zahlungsart True) are written with the negated entry value. Direct
                ' debits keep the value as it is, and the currency defaults to "EUR".
                Dim oPaymentTrans = New clPaymentTransaction(oTargetDestination,
                                                                 oB.TransactionDueDate,
                                                                 If(PaymentFile.Zahlungsart, -oB.TransactionValue, oB.TransactionValue),
                                                                 Coalesce(oB.TransactionCurrency, "EUR"),
                                                                 {oB.TransactionDescription},
                                                                oB.MandateInfo,
                                                                oBAU.Correspondent,
                                                             oB.CostCalculationType,
                                                                oB.PurposeCode)
                oPaymentTrans.SollTrans = oB
                ' The entry key becomes the EndToEndID. SaveTransaction uses it to find the entry
                ' again for each file transaction.
                oPaymentTrans.EndToEndID = oB.Key
                ' The entry's own cost key wins. Without one, the new usage mode uses shared fees
                ' and the older mode uses the configured DTAZV default.
                oPaymentTrans.KostenverrechnungsschlüsselDTAZV = If(Not oB.CostCalculationType.HasValue, If(Settings.DBProps.UseNewBankAccountUsage.Value, enKostenverrechnungsschlüsselDTAZV.GETEILTE_GEBÜHREN, Settings.DBProps.DTAZVCostCalculationType.Value), oB.CostCalculationType.Value)
                PaymentFile.Transactions.Add(oPaymentTrans)
            End If
        Next

        Return oSBL
    End Function

    ''' <summary>
    ''' Runs the file's own transaction check. Any problem text replaces Fehler, while an existing
    ''' Fehler is otherwise kept. It then marks the list as checked and, when a transaction number
    ''' is known, loads that transaction set.
    ''' </summary>
    Public Sub CheckFile()
        Dim strRest = PaymentFile.CheckTransactions()
        If Not String.IsNullOrEmpty(strRest) Then
            Fehler = _TF("Die Datei kann nicht erstellt werden. Bei den problematischen Buchungen wurde der Haken entfernt." & vbCrLf & vbCrLf & "{0}", strRest)
        ElseIf String.IsNullOrEmpty(Fehler) Then
            Fehler = ""
        End If

        Me.Geprüft = True
        If IsNotEmpty(Transaktion) Then
            FillTransactionSet()
        End If
    End Sub

    ''' <summary>
    ''' Needs moTransactionSet to be present. If Transaktion is empty, CreateTransaction reserves it
    ''' here. If Transaktion is set, CheckFile must already have loaded it through
    ''' FillTransactionSet.
    ''' </summary>
    Public Sub SaveTransaction(ByVal DataBlock As clDataBlock)
        If moTransactionSet Is Nothing Then
            CreateTransaction(DataBlock)
        End If

        Try
            moTransactionSet.Gegenkonto = Konto
            For Each oP In PaymentFile.Transactions
                Dim oSB = Sollbuchungen.BaseList.Find(Function(x) x.Key = oP.EndToEndID)
                ' Only active entries still below Charged are updated, so running this again for
                ' the same file changes nothing.
                If oSB IsNot Nothing AndAlso oSB.Aktiv AndAlso oSB.TransactionState < clSollTransaction.enSollTransactionState.Charged Then
                    oSB.TransactionState = clSollTransaction.enSollTransactionState.Charged
                    oSB.TransactionSet = moTransactionSet.Key
                    If oSB.Mandate IsNot Nothing Then
                        oSB.Mandate.DebitType = DateiTyp
                        ' The mandate is saved if needed, and the returned ID is stored on the
                        ' entry. MandatSequenzStart records whether this debit used the FRST
                        ' sequence.
                        oSB.MandatID = oSB.Mandate.SaveIfNeccessary
                        oSB.MandatSequenzStart = oSB.MandateInfo.Sequence = enSEPASequence.FRST
                    End If
                    oSB.Save()
                    ' Child entries of a type-101 master take over its new state and transaction
                    ' set.
                    If oSB.TransactionType = 101 Then
                        For Each oChild In oSB.GetChilds
                            oChild.TransactionState = oSB.TransactionState
                            oChild.TransactionSet = oSB.TransactionSet
                            oChild.Save()
                        Next
                    End If
                End If
            Next
            moTransactionSet.Save(DataBlock)


        Finally
            ' The lock is released even when saving throws.
            If moPaymentIdLock IsNot Nothing Then
                moPaymentIdLock.ReleaseAction()
                moPaymentIdLock = Nothing
            End If
        End Try
        ' Re-runs FillTransactionSet, which now reads the TransactionSet key just written to the
        ' first entry.
        FillTransactionSet()

    End Sub
    ''' <summary>
    ''' Leaves the held set unchanged when its key differs from Transaktion. In every other case it
    ''' loads the ZV row for Transaktion and the first product, sets the counter account and due
    ''' date, saves it and releases the lock.
    ''' </summary>
    Private Sub FillTransactionSet()
        Try
            If moTransactionSet IsNot Nothing AndAlso moTransactionSet.Key <> Transaktion Then Return
            moTransactionSet = New clSollTransactionSet(DataBlock, DataBlock.QueryRow(New clRowIdentifier(Transaktion, GetFirstProduct(), xtbl.ZV.Table)))
            moTransactionSet.Gegenkonto = Konto
            If Sollbuchungen.Count > 0 Then moTransactionSet.DateDue = Sollbuchungen(0).TransactionDueDate
            moTransactionSet.Save(DataBlock)

        Finally
            If moPaymentIdLock IsNot Nothing Then
                moPaymentIdLock.ReleaseAction()
                moPaymentIdLock = Nothing
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Needs moTransactionSet, because it reads TransactionID without a check. It writes the
    ''' payment file under the final transaction ID, then copies it to the archive and writes the
    ''' CSV and PDF companions. It returns Nothing when writing fails or the archive copy of the
    ''' payment file fails. The ByRef flag ensures the missing-report message is shown only once per
    ''' caller.
    ''' </summary>
    Public Function SaveFile(ByVal DataBlock As clDataBlock, ByVal strPath As String, ByRef bNoRC_PaymentFileErrorShown As Boolean, Optional dNavigatorDate As Nullable(Of DateTime) = Nothing) As clSaveFileResult
        Dim oResult As New clSaveFileResult
        ' The navigator date defaults to today and names the default output folder.
        If dNavigatorDate Is Nothing Then dNavigatorDate = DateTime.Today
        Dim oReports = GetReportsFromCategory(DataBlock, enReportCategory.enRC_PaymentFile)
        ' Replaces the provisional message ID from CreateFile with the saved transaction set ID.
        PaymentFile.MessageId = "6J" & moTransactionSet.TransactionID & "+" & GetFirstProduct()
        PaymentFile.FileNameIdentifier = BeautifyName(GetAggregateKey(CInt(moTransactionSet.TransactionID)))
        FileDesignation = PaymentFile.FileNameIdentifier
        Dim [oF] As clFile = GetPaymentBaseFile()
        [oF].FileType = PaymentFile.GetFileNameSuffix()
        'Special use Case because GUI needs files to store in a physical path
        If clArchiveStorage.GetArchiveStorageProvider(enArchiveStorageTarget.Payment).IsRealFilesystem Then
            ' Without a path, the folder is the payment root followed by the navigator date as
            ' yyyyMMdd.
            If IsEmpty(strPath) Then
                strPath = Settings.DBProps.PaymentPath.FixedPathValue + dNavigatorDate.Value.ToString("yyyyMMdd")
            End If
            Try
                ' In case of fullpath is provided we cut the last part as we already constructed the final filename including extension.
                If IsNotEmpty(New clFileName(strPath).Extension) Then
                    strPath = strPath.Substring(0, strPath.LastIndexOf("."c))
                End If
            Catch ex As Exception
                LogException("clSollTransactionList.SaveFile", ex)
            End Try
            [oF].File = strPath + System.IO.Path.DirectorySeparatorChar + FileDesignation + "." + PaymentFile.GetFileNameSuffix()
        Else
            [oF].File = clArchiveStorage.DefaultStorage.FormatFinalStorageFileName([oF].Identifier, String.Empty, PaymentFile.GetFileNameSuffix())
        End If
        [oF].DMSType = "PaymentFile"

        Dim bRetVal = False
        ' The storage provider is chosen from the target file name, and Commit may return a
        ' different final name, which is then stored.
        Dim oArchive As IArchiveStorageProvider = clArchiveStorage.GetArchiveStorageProvider([oF].File)
        Using stm As Stream = oArchive.OpenFileStream([oF].File, [oF].Identifier, FileAccess.Write)
            bRetVal = CType(PaymentFile.GetPaymentReaderWriter(), clStdFileReaderWriter).WriteFile(stm, Nothing)
            [oF].File = oArchive.Commit(stm, [oF].File)
            ' On a real filesystem, the configured payment root in the stored path is replaced by
            ' the %PaymentPath% placeholder.
            If clArchiveStorage.GetArchiveStorageProvider(enArchiveStorageTarget.Payment).IsRealFilesystem Then
                [oF].File = [oF].File.Replace(Settings.DBProps.PaymentPath.FixedPathValue, "%PaymentPath%" + System.IO.Path.DirectorySeparatorChar)
            End If
        End Using

        ' A failed write releases the lock and returns Nothing, leaving Checked True.
        If Not bRetVal Then
            If moPaymentIdLock IsNot Nothing Then
                moPaymentIdLock.ReleaseAction()
                moPaymentIdLock = Nothing
            End If
            Return Nothing
        End If
        oResult.PaymentFile = [oF]
        If moTransactionSet IsNot Nothing Then
            moTransactionSet.PaymentFile = [oF]
            ' Archive copies go to a yyyyMM\dd folder under the default archive path, but only
            ' when the archive is a real filesystem. Otherwise the empty path disables all three
            ' copies.
            Dim strCopyPath As String =
                If(clArchiveStorage.GetArchiveStorageProvider(enArchiveStorageTarget.Archive).IsRealFilesystem(),
                FixPath(clArchiveStorage.DefaultArchivePath + System.IO.Path.DirectorySeparatorChar + Date.Now.ToString("yyyyMM") + System.IO.Path.DirectorySeparatorChar + Date.Now.ToString("dd") + "\"),
                "")
            Dim nPaymentTypeBak As enZahlungsverkehrsart
            Try
                ' File.Copy without overwrite throws if the copy already exists. Here that makes
                ' SaveFile return Nothing even though the payment file was written, and the lock
                ' is still released by Finally.
                If clArchiveStorage.GetStorageSpec(moTransactionSet.PaymentFile.File).StorageProvider.IsRealFilesystem AndAlso IsNotEmpty(strCopyPath) Then
                    Dim oFName = New clFileName(FixPath(moTransactionSet.PaymentFile.File))
                    If Not Directory.Exists(strCopyPath) Then
                        Directory.CreateDirectory(strCopyPath)
                    End If
                    File.Copy(FixPath(moTransactionSet.PaymentFile.File), strCopyPath + oFName.FileName + "." + oFName.Extension)
                End If
            Catch ex As Exception
                LogError("clSollTransactionList:SaveFile:SaveCopyPaymentFile", ex.Message, ex.StackTrace)
                Return Nothing
            Finally
                If moPaymentIdLock IsNot Nothing Then
                    moPaymentIdLock.ReleaseAction()
                    moPaymentIdLock = Nothing
                End If
            End Try

            moTransactionSet.FileType = DateiTyp
            moTransactionSet.Gegenkonto = Konto
            ' The stored amount flips the sign for payouts, matching the negated values written by
            ' CreateFile.
            moTransactionSet.Amount = PaymentFile.TotalValue * If(PaymentFile.Zahlungsart, -1, 1)
            moTransactionSet.Currency = Currency
            moTransactionSet.DateDue = PaymentFile.ExecutionDate
            moTransactionSet.Count = PaymentFile.Transactions.Count
            ' The payment type is switched temporarily to the matching CSV type, so the same
            ' writer produces the CSV. It is restored below.
            nPaymentTypeBak = PaymentFile.PaymentType
            If Not IsOneOf(PaymentFile.PaymentType, enZahlungsverkehrsart.CSV_UEBERWEISUNG, enZahlungsverkehrsart.CSV_LASTSCHRIFT) Then
                PaymentFile.PaymentType = If(PaymentFile.Zahlungsart, enZahlungsverkehrsart.CSV_UEBERWEISUNG, enZahlungsverkehrsart.CSV_LASTSCHRIFT)
                Dim oFCSV As clFile = GetPaymentBaseFile() ' Calculate File Name also for CSV Format
                oFCSV.FileType = PaymentFile.GetFileNameSuffix()
                'Special use Case because GUI needs files to store in a physical path
                If clArchiveStorage.GetStorageSpec(moTransactionSet.PaymentFile.File).StorageProvider.IsRealFilesystem Then
                    ' Uses strPath as resolved above for the payment file, so the CSV lands in the
                    ' same folder with a CSV suffix.
                    oFCSV.File = strPath + System.IO.Path.DirectorySeparatorChar + FileDesignation + "." + PaymentFile.GetFileNameSuffix()
                Else
                    oFCSV.File = clArchiveStorage.DefaultStorage.FormatFinalStorageFileName(oFCSV.Identifier, String.Empty, PaymentFile.GetFileNameSuffix())
                End If
                oFCSV.DMSType = "PaymentFileCSV"
                Dim oArchive2 As IArchiveStorageProvider = clArchiveStorage.GetArchiveStorageProvider(oFCSV.File)
                Using stm As Stream = oArchive2.OpenFileStream(oFCSV.File, oFCSV.Identifier, FileAccess.Write)
                    CType(PaymentFile.GetPaymentReaderWriter(), clStdFileReaderWriter).WriteFile(stm, Nothing)
                    oFCSV.File = oArchive2.Commit(stm, oFCSV.File)
                    If clArchiveStorage.DefaultStorage.IsRealFilesystem Then
                        oFCSV.File = oFCSV.File.Replace(Settings.DBProps.PaymentPath.FixedPathValue, "%PaymentPath%" + System.IO.Path.DirectorySeparatorChar)
                    End If
                End Using

                ' safe csv to ArchivePath
                moTransactionSet.CSVFile = oFCSV
                ' Unlike the payment-file copy, a failed CSV copy is only logged.
                Try
                    If clArchiveStorage.GetStorageSpec(moTransactionSet.CSVFile.File).StorageProvider.IsRealFilesystem AndAlso IsNotEmpty(strCopyPath) Then
                        Dim oFName = New clFileName(moTransactionSet.CSVFile.File)
                        File.Copy(FixPath(moTransactionSet.CSVFile.File), strCopyPath + oFName.FileName + "." + oFName.Extension)
                    End If
                Catch ex As Exception
                    LogError("clSollTransactionList:SaveFile:SaveCopyCSV", ex.Message, ex.StackTrace)
                End Try
                oResult.CSVFile = moTransactionSet.CSVFile
            End If
            PaymentFile.PaymentType = nPaymentTypeBak
            ' Only the first report of the payment-file category is used. It is printed to PDF
            ' with PaymentFile as its data source.
            If oReports.Count >= 1 Then
                moTransactionSet.PDFFile = GetPaymentBaseFile()
                If clArchiveStorage.GetStorageSpec(moTransactionSet.PaymentFile.File).StorageProvider.IsRealFilesystem Then
                    moTransactionSet.PDFFile.File = strPath + System.IO.Path.DirectorySeparatorChar + FileDesignation + ".pdf"
                Else
                    moTransactionSet.PDFFile.File = clArchiveStorage.DefaultStorage.FormatFinalStorageFileName(moTransactionSet.PDFFile.Identifier, String.Empty, "pdf")
                End If
                moTransactionSet.PDFFile.DMSType = "PaymentTransactionNote"

                Dim oPJ As New clPrintJob(DataBlock, oReports(0).Identifier)
                oPJ.ExternalDataSource = PaymentFile
                oPJ.Output = "Datei: PDF Export"
                oPJ.ExportFileName = moTransactionSet.PDFFile.File
                oPJ.LoadAndRunReport(False)
                oPJ.ShowFile = False
                oPJ.PrintReport()
                ' Stores the PDF path with the same %PaymentPath% placeholder as the payment file.
                If clArchiveStorage.GetArchiveStorageProvider(enArchiveStorageTarget.Payment).IsRealFilesystem Then
                    moTransactionSet.PDFFile.File = oPJ.ExportFileName.Replace(Settings.DBProps.PaymentPath.FixedPathValue, "%PaymentPath%" + System.IO.Path.DirectorySeparatorChar)
                End If

                ' save copy of the transaction note to archive path
                Try
                    If clArchiveStorage.GetStorageSpec(oPJ.ExportFileName).StorageProvider.IsRealFilesystem AndAlso IsNotEmpty(strCopyPath) Then
                        Dim oFName = New clFileName(oPJ.ExportFileName)
                        File.Copy(FixPath(oPJ.ExportFileName), strCopyPath + oFName.FileName + "." + oFName.Extension)
                    End If
                Catch ex As Exception
                    LogError("clSollTransactionList:SaveFile:SaveCopyPDF", ex.Message, ex.StackTrace)
                End Try

                oResult.PDFFile = moTransactionSet.PDFFile
            ElseIf Not bNoRC_PaymentFileErrorShown Then
                ShowError(_T("Der Begleitzettel konnte nicht erstellt werden. Es wurde kein Bericht der Kategorie ""Begleitzettel Zahlungsverkehr"" gefunden.", "Der Begleitzettel konnte nicht erstellt werden. Es wurde kein Bericht der Kategorie ""Begleitzettel Zahlungsverkehr"" gefunden. Sie können diesen Bericht ""Begleitzettel Zahlungsverkehr"" im Dialog ""neuen Bericht erstellen"" mit dem Reiter ""Contoso Vorlagen"" herunterladen."))
                bNoRC_PaymentFileErrorShown = True
            End If
            ' Saves the file links, amount, count and dates on the set, and releases the lock if
            ' it is still held.
            moTransactionSet.Save(DataBlock)
            If moPaymentIdLock IsNot Nothing Then
                moPaymentIdLock.ReleaseAction()
                moPaymentIdLock = Nothing
            End If
        End If
        ' Cleared even when no transaction set was held, so the list is not selected for sending
        ' again.
        Me.Checked = False  ' Damit es nicht nochmal weggeschickt wird
        Return oResult
    End Function

    ''' <summary>
    ''' Each call creates a new FI row from the autocounter. The row carries the current
    ''' FileDesignation and, when a set is held, links to that set's key, owner and table. A flag
    ''' field is set on the row unless a debug flag disables it.
    ''' </summary>
    Private Function GetPaymentBaseFile() As clFile
        Dim [oF] As New clFile(DataBlock, DataBlock.GetNewRowWithAutocounter(xtbl.FI.Table))
        [oF].Designation = FileDesignation
        If moTransactionSet IsNot Nothing Then
            [oF].TargetID = moTransactionSet.Key
            [oF].TargetOwner = moTransactionSet.Owner
            [oF].TargetTable = moTransactionSet.TableID
        End If

        If Not IsDebugFlagTrue("DISABLE_#126336_DONT_SYNC_PAYMENTFILES") Then
            [oF].SetField("7Q899", True)
        End If

        Return [oF]
    End Function

    ''' <summary>
    ''' Acts only when no transaction number is known yet. It reserves the next ID under a lock,
    ''' which stays held until SaveTransaction, FillTransactionSet or SaveFile releases it, and
    ''' loads the set row for that ID and the first product.
    ''' </summary>
    Public Sub CreateTransaction(ByVal DataBlock As clDataBlock)
        If String.IsNullOrEmpty(Transaktion) Then
            moPaymentIdLock = clSollTransactionSet.GetNextTransactionID(DataBlock)
            moTransactionSet = New clSollTransactionSet(DataBlock, DataBlock.QueryRow(New clRowIdentifier(moPaymentIdLock.Tag, GetFirstProduct(), xtbl.ZV.Table)))
        End If

    End Sub


    ''' <summary>
    ''' Looks up bank accounts for active entries only, as CreateFile does.
    ''' </summary>
    Friend Sub FindBankAccounts(ByVal DataBlock As clDataBlock)
        For Each oS In Sollbuchungen
            If Not oS.Aktiv Then Continue For
            oS.FindBankAccount(DataBlock)
        Next
    End Sub

    ''' <summary>
    ''' Keeps ASCII letters, digits and the listed punctuation, spells out umlauts and ß, and turns
    ''' every other character into "-". For example, "Müller &amp; Co" becomes "Mueller---Co".
    ''' </summary>
    Private Function patch(strin As String) As String
        Dim strOut = ""
        For Each c In MakeText(strin)
            Select Case c
                Case "a"c To "z"c
                    strOut += c
                Case "A"c To "Z"c
                    strOut += c
                Case "0"c To "9"c
                    strOut += c
                Case "'"c, "/"c, ":"c, "("c, ")"c, "."c, ","c, "-"c, "+"c, "?"c
                    strOut += c
                Case "ä"c
                    strOut += "ae"
                Case "ö"c
                    strOut += "oe"

                Case "ü"c
                    strOut += "ue"
                Case "Ä"c
                    strOut += "Ae"
                Case "Ö"c
                    strOut += "Oe"

                Case "Ü"c
                    strOut += "Ue"
                Case "ß"c
                    strOut += "ss"
                Case Else
                    strOut += "-"c
            End Select
        Next

        Return strOut
    End Function

    ''' <summary>
    ''' DTAZV files and the three SEPA types use their configured file-name template when one is
    ''' set. Otherwise the first entry builds the key, using the SECUPAY variant when PaymentFile
    ''' has a SECUPAY type. An empty list falls back to date_product_type_transaction_currency built
    ''' from PaymentFile, with the currency defaulting to "EUR".
    ''' </summary>
    Private Function GetAggregateKey(Optional nTransaction As Integer = 0) As String
        Dim oZV As enZahlungsverkehrsart
        If Sollbuchungen IsNot Nothing AndAlso Sollbuchungen.Count > 0 Then
            oZV = Sollbuchungen(0).DateiTypNumeric
        Else
            oZV = PaymentFile.PaymentType
        End If
        If oZV = enZahlungsverkehrsart.DTAZV_UEBERWEISUNG AndAlso IsNotEmpty(Settings.DBProps.DTAZVFileNameTemplate.Value) Then
            Dim strFileName = GetAggregateDescription(Settings.DBProps.DTAZVFileNameTemplate.Value, nTransaction)

            Return strFileName
        ElseIf (oZV = enZahlungsverkehrsart.SEPA_LASTSCHRIFT OrElse oZV = enZahlungsverkehrsart.SEPA_UEBERWEISUNG OrElse oZV = enZahlungsverkehrsart.SEPA_EIL_UEBERWEISUNG) AndAlso IsNotEmpty(Settings.DBProps.SEPAFileNameTemplate.Value) Then
            Dim strFileName = GetAggregateDescription(Settings.DBProps.SEPAFileNameTemplate.Value, nTransaction)
            Return strFileName

        ElseIf Sollbuchungen IsNot Nothing AndAlso Sollbuchungen.Count > 0 Then

            If PaymentFile IsNot Nothing AndAlso (PaymentFile.PaymentType = enZahlungsverkehrsart.SECUPAY_PAYIN OrElse PaymentFile.PaymentType = enZahlungsverkehrsart.SECUPAY_PAYOUT) Then
                Return Sollbuchungen(0).GetAggregate(PaymentFile.PaymentType, nTransaction)
            End If
            Return Sollbuchungen(0).GetAggregate(nTransaction)
        Else
            Return PaymentFile.ExecutionDate.ToString("yyyyMMdd") + "_" + GetFirstProduct() + "_" + DateiTyp + "_" + nTransaction.ToString + "_" + Coalesce(PaymentFile.Transactions(0).Currency, "EUR")
        End If
    End Function

    ''' <summary>
    ''' Runs the template as a single-line script and resolves each field name through the callback.
    ''' NOW and TRANSID are built in. Mapped fields of table "21" are read from the product record,
    ''' named by the whole Produkt text, or marked product_notexists when that record is missing.
    ''' Any other field yields notfound(field).
    ''' </summary>
    Private Function GetAggregateDescription(strPattern As String, nTransaction As Integer) As String
        Return MakeText(clSingleLineScript.GetScript(DataBlock, strPattern, "frmZahlungsVorbereitung.btnCalc").Execute(DataBlock, Function(field As String)
                                                                                                    Dim fme = FieldMap.FieldLookup(field)
                                                                                                    If fme Is Nothing Then
                                                                                                        Select Case field
                                                                                                            Case "NOW" : Return Date.Now
                                                                                                            Case "TRANSID" : Return nTransaction
                                                                                                        End Select
                                                                                                    Else
                                                                                                        field = fme.FieldID
                                                                                                        Select Case fme.Table.TableID
                                                                                                            Case "21"
                                                                                                                If DataBlock.GetDataEngine().CheckIDExists(New clRowIdentifier(Produkt, Produkt, xtbl.PR.Table)) Then
                                                                                                                    Return New clFonds(DataBlock, Produkt).GetField(field)
                                                                                                                Else
                                                                                                                    Return Produkt & "(product_notexists)"
                                                                                                                End If
                                                                                                        End Select
                                                                                                    End If
                                                                                                    Return "notfound(" & field & ")"
                                                                                                End Function))
    End Function

    ''' <summary>
    ''' Returns False only for DTAZV transfers in the new usage mode when at least one entry has no
    ''' cost key. The type is taken from PaymentFile first, then from the first entry. A list with
    ''' neither returns True.
    ''' </summary>
    Friend Function CheckCostCalculationType() As Boolean
        Dim oZV As enZahlungsverkehrsart
        If Me.PaymentFile IsNot Nothing Then
            oZV = Me.PaymentFile.PaymentType
        ElseIf Me.Sollbuchungen.Count > 0 Then
            oZV = Me.Sollbuchungen(0).DateiTypNumeric
        Else
            Return True
        End If

        If oZV = enZahlungsverkehrsart.DTAZV_UEBERWEISUNG AndAlso Settings.DBProps.UseNewBankAccountUsage.Value Then
            If GetCostCalculationTypeStats().CountUnset > 0 Then
                Return False
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Counts of entries per DTAZV cost key, filled by GetCostCalculationTypeStats. CountUnset
    ''' covers entries with no key.
    ''' </summary>
    Public Class clCostCalculationTypeStats
        Public CountUnset As Integer = 0
        Public CountGeteilt As Integer = 0
        Public CountAuftraggeber As Integer = 0
        Public CountEmpfaenger As Integer = 0
    End Class

    ''' <summary>
    ''' Counts over BaseList, one pass per category. The four counts add up to the BaseList size
    ''' because every entry either has no key or one of the three checked values.
    ''' </summary>
    Friend Function GetCostCalculationTypeStats() As clCostCalculationTypeStats
        Dim oCCTS As New clCostCalculationTypeStats
        oCCTS.CountUnset = Me.Sollbuchungen.BaseList.FindAll(Function(x) Not x.CostCalculationType.HasValue).Count
        oCCTS.CountGeteilt = Me.Sollbuchungen.BaseList.FindAll(Function(x) x.CostCalculationType.HasValue AndAlso x.CostCalculationType.Value = enKostenverrechnungsschlüsselDTAZV.GETEILTE_GEBÜHREN).Count
        oCCTS.CountAuftraggeber = Me.Sollbuchungen.BaseList.FindAll(Function(x) x.CostCalculationType.HasValue AndAlso x.CostCalculationType.Value = enKostenverrechnungsschlüsselDTAZV.ALL_GEBÜHREN_TO_AUFTRAGGEBER).Count
        oCCTS.CountEmpfaenger = Me.Sollbuchungen.BaseList.FindAll(Function(x) x.CostCalculationType.HasValue AndAlso x.CostCalculationType.Value = enKostenverrechnungsschlüsselDTAZV.ALL_GEBÜHREN_TO_EMPFÄNGER).Count
        Return oCCTS
    End Function

    ''' <summary>
    ''' Assigns the given key only to entries that have none, so existing choices are kept. It saves
    ''' them together in one bulk operation.
    ''' </summary>
    Friend Sub SetCostCalculationType(nKostenverrechnungschluessel As enKostenverrechnungsschlüsselDTAZV)
        Dim oBulk = New clRowObjectsBulk
        For Each oB In Me.Sollbuchungen.BaseList.FindAll(Function(x) Not x.CostCalculationType.HasValue)
            oB.CostCalculationType = nKostenverrechnungschluessel
            oB.SaveBulk(oBulk)
        Next
        oBulk.Save(DataBlock, Nothing, Nothing, True, Nothing)
    End Sub

End Class
