' Static helpers behind a payment file dialog. They rewrite transaction purposes from a pattern,
' change the payment type, check and set the execution date, and split the checked transactions
' into several saved files. The last helper builds the file path. Each string result is a message
' for the user, and "" means there is nothing to report.
Imports mimevel.forMSS
Imports eAgentur.Net.BankTools
Imports eAgentur.BankTools
Public Class clPaymentFileWorker

    ''' <summary>
    ''' Transactions without a clSollTransaction get the pattern itself as their purpose. The others
    ''' get a purpose calculated from the pattern.
    ''' </summary>
    Friend Shared Function ChangeDescriptions(Datablock As clDataBlock, oForm As clFormWrapper, mPaymentFile As clPaymentFile, strPattern As String) As String
        Dim toSave As New clRowObjectsBulk
        Using bar As clProgressCallback = New clProgressCallback(mPaymentFile.Transactions.Count, oForm)
            For Each trans As clPaymentTransaction In mPaymentFile.Transactions
                bar.IncrementQuick(1)
                ' Cancelling returns "" at once, and nothing queued so far is saved.
                If bar.UserTerminated Then Return ""
                Dim soll As clSollTransaction = TryCast(trans.SollTrans, clSollTransaction)
                If soll Is Nothing Then
                    trans.Purpose = {strPattern}

                Else
                    ' generate description
                    Dim desc As String = soll.CalculateDescription(Datablock, strPattern, Nothing, Nothing, Nothing)
                    ' A non-empty result from CalculateDescription is treated as a message and
                    ' ends the whole run, so no queued transactions are saved.
                    If Not String.IsNullOrEmpty(desc) Then
                        Return desc
                    Else
                        toSave.AddSave({soll})
                        trans.Purpose = {soll.TransactionDescription}
                    End If
                End If
            Next
            ' Saving happens in one bulk call, and only after every transaction has been
            ' processed.
            toSave.Save(Datablock, Nothing, Nothing, True, Nothing)
        End Using
        Return ""
    End Function

    Public Shared Function ChangeType(mPaymentFile As clPaymentFile, newType As mdBankToolGlobal.enZahlungsverkehrsart) As String
        ' The new type is stored before the check. LEER skips CheckTransactions.
        mPaymentFile.PaymentType = newType
        If mPaymentFile.PaymentType = mdBankToolGlobal.enZahlungsverkehrsart.LEER Then
            Return ""
        Else
            Return mPaymentFile.CheckTransactions()
        End If
    End Function

    Public Shared Function CheckExecutionDate(mPaymentfile As clPaymentFile) As String
        ' The count of bank work days from today is negative for a past date, so debits with such
        ' a date are rejected. Transfers are rejected when the count is 0.
        Dim leftDays As Integer = mdBankToolGlobal.CountBankWorkDays(Date.Today, mPaymentfile.ExecutionDate)
        If (mPaymentfile.PaymentType = mdBankToolGlobal.enZahlungsverkehrsart.SEPA_LASTSCHRIFT OrElse mPaymentfile.PaymentType = mdBankToolGlobal.enZahlungsverkehrsart.SEPA_LASTSCHRIFT) Then
            If leftDays < 0 Then Return _T("Das Buchungsdatum liegt in der Vergangenheit", Nothing)
        End If
        If mPaymentfile.PaymentType = mdBankToolGlobal.enZahlungsverkehrsart.SEPA_UEBERWEISUNG Then
            If leftDays = 0 Then Return _T("Überweisungen lt. Finanzamt nicht noch am Tag des Transfers möglich", Nothing)
        End If
        Return ""
    End Function

    Public Shared Function SetExecutionDate(oPaymentFile As clPaymentFile, dDate As Date) As String
        oPaymentFile.ExecutionDate = dDate
        Dim leftDays As Integer = mdBankToolGlobal.CountBankWorkDays(Date.Today, oPaymentFile.ExecutionDate)
        ' For example, a count of 3 gives "Noch 3 Bankarbeitstage". A count of 1 gives "Morgen",
        ' and a count of 0 or less is reported as no date.
        If leftDays <= 0 Then
            Return _T("Kein Ausführungsdatum angegeben", Nothing)
        ElseIf leftDays = 1 Then
            Return _T("Morgen", Nothing)
        Else
            Return _TF("Noch {0} Bankarbeitstage", leftDays)
        End If
    End Function

    Public Shared Function SaveFiles(Datablock As clDataBlock, oPaymentFile As clPaymentFile, strZahlFirma As String, strFilenameTarget As String, bCreateReport As Boolean) As List(Of clSollTransactionList)
        Dim list As clPaymentTransaction() = oPaymentFile.CheckedTransactions.ToArray
        Dim res As New List(Of clSollTransactionList)
        Dim bResult As Boolean = False
        ' Splits the list into chunks of DTAMaxRecords. For example, 250 transactions with a
        ' maximum of 100 give chunks of 100, 100 and 50. An empty list has an upper bound of -1,
        ' so no file is made.
        For nOffset As Integer = 0 To list.GetUpperBound(0) Step Settings.DBProps.DTAMaxRecords.Value
            ' create new paymentFile
            Dim newFile As New clPaymentFile(oPaymentFile)
            newFile.Transactions.Clear()
            For i As Integer = nOffset To Min(nOffset + Settings.DBProps.DTAMaxRecords.Value - 1, list.GetUpperBound(0))
                newFile.Transactions.Add(list(i))
            Next
            If newFile.Transactions.Count = 0 Then Continue For
            ' create transaction list
            Dim newTransactionList As New clSollTransactionList(Datablock)
            newTransactionList.PaymentFile = newFile
            newTransactionList.Produkt = strZahlFirma
            ' CreateTransaction assigns the TransactionID that makes each chunk's file name
            ' unique.
            newTransactionList.CreateTransaction(Datablock)

            ' save to file
            Dim strNewTargetFile As String = strFilenameTarget & "_" & newTransactionList.TransactionID.ToString() & "." & newFile.GetFileNameSuffix()
            ' The transaction list is saved only when SaveFile returns an object. It is added to
            ' the result either way.
            If Not newTransactionList.SaveFile(Datablock, strNewTargetFile, bResult, Nothing) Is Nothing Then
                newTransactionList.SaveTransaction(Datablock)
            End If
            res.Add(newTransactionList)
        Next
        Return res
    End Function

    Friend Shared Function GetPath(mPaymentFile As clPaymentFile) As String
        ' The timestamp, which is down to the second, goes into the name, so paths built in
        ' different seconds do not collide.
        Return Settings.DBProps.PaymentPath.FixedPathValue & BeautifyName(mPaymentFile.GetFileNamePrefix() & "_" & mPaymentFile.FileNameIdentifier & "_" & Format(Date.Now, "yyyyMMddHHmmss", Nothing), False)
    End Function
End Class
