''' <summary>
''' Turns the per-record errors from a bulk payment-transaction run into displayable clPaymentError
''' rows and shows them. Each ShowErrors overload wraps every error-map entry, keyed by an open-item
''' (clOposTransaction) or a target (clSollTransaction) transaction, and hands the list to
''' ShowErrorsInt. ShowErrorsInt optionally asks the user, then opens the "Payment_Errors" custom
''' form, falling back to the error object's own dialog when there is nothing to list.
''' clPaymentError gives both transaction kinds one common set of columns for that form.
''' </summary>
Public Class clSollTransactionWorker

    Public Shared Sub ShowErrors(ByVal oDataBlock As clDataBlock, oParent As mdGlobals.clFormWrapper, ByVal oDueDate As Date, ByVal oErrors As clMassError(Of clOposTransaction), Optional bSkipUserQuestion As Boolean? = False)
        Dim lstPaymentErrors As New List(Of clPaymentError)
        For Each entry In oErrors.Errors
            lstPaymentErrors.Add(New clPaymentError(oDataBlock, entry.Key, entry.Value))
        Next entry
        ShowErrorsInt(Of clOposTransaction)(oDataBlock, oParent, oDueDate, lstPaymentErrors, oErrors, bSkipUserQuestion)
    End Sub

    Public Shared Sub ShowErrors(ByVal oDataBlock As clDataBlock, oParent As mdGlobals.clFormWrapper, ByVal oDueDate As Date, ByVal oErrors As clMassError(Of clSollTransaction), Optional bSkipUserQuestion As Boolean? = False)
        Dim lstPaymentErrors As New List(Of clPaymentError)
        For Each entry In oErrors.Errors
            lstPaymentErrors.Add(New clPaymentError(oDataBlock, entry.Key, entry.Value))
        Next entry
        ShowErrorsInt(Of clSollTransaction)(oDataBlock, oParent, oDueDate, lstPaymentErrors, oErrors, bSkipUserQuestion)
    End Sub

    Private Shared Sub ShowErrorsInt(Of T)(ByVal oDataBlock As clDataBlock, oParent As mdGlobals.clFormWrapper, ByVal oDueDate As Date, lstPaymentErrors As List(Of clPaymentError), ByVal oErrors As clMassError(Of T), Optional bSkipUserQuestion As Boolean? = False)
        ' The prompt is skipped only when bSkipUserQuestion is True; False and Nothing both show
        ' it. The list opens only on Button1, the first button ("Gesamtliste anzeigen"); the
        ' second button closes without showing anything.
        If bSkipUserQuestion OrElse mdTools.ShowInfo(oParent, mdGlobals._T("Erstellung des Zahlungsverkehrs", Nothing), mdGlobals._T("Bei der Erstellung des Zahlungsverkehrs sind Fehler aufgetreten.", Nothing), Nothing, Nothing, {mdGlobals._T("Gesamtliste anzeigen", Nothing), mdGlobals._T("Dialog schließen", Nothing)}, garveLin.Net.Tools.TaskDialog.TaskDialogIcon.Warning, False, -1, -1) = enButtons.Button1 Then
            ' The form opens when there is at least one record error or one general message.
            ' Otherwise the mass-error object shows its own dialog.
            If (lstPaymentErrors.Count > 0 OrElse oErrors.ErrorMessages.Count > 0) Then
                Dim oParams As New Dictionary(Of String, Object)
                oParams.Add("ErrorMessages", (From oError In oErrors.ErrorMessages Select oError.Description).ToList())
                oParams.Add("PaymentErrors", lstPaymentErrors)
                oParams.Add("DueDate", oDueDate)
                ' The form receives the general message texts, the record errors and the due date
                ' as parameters. Its row source is the TR table rows if the data block holds them,
                ' otherwise the MN table rows.
                mdTools.Use(New frmCustomFormDialog(oDataBlock, "Payment_Errors", mdGlobals._T("Datensätze mit Fehlern", Nothing), "", False, False, Nothing, False, False)).ShowAndFill(If(oDataBlock.Rows.ContainsKey(xtbl.TR.Table), oDataBlock.Rows(xtbl.TR.Table), oDataBlock.Rows(xtbl.MN.Table)), False, oParams, oParent.Form)
            Else
                oErrors.ShowDialog(oParent, mdGlobals._T("Bei der Erstellung des Zahlungsverkehrs sind Fehler aufgetreten.", Nothing))
            End If

        End If
    End Sub
End Class

''' <summary>
''' Wraps exactly one transaction, either open-item or target, set by the matching constructor.
''' Every property reads from the open-item transaction when it exists and otherwise from the target
''' transaction. So the transaction passed in must not be Nothing, or every property read fails.
''' </summary>
Public Class clPaymentError
    Inherits clManagedClass
    Private moOposTransaction As clOposTransaction
    Private moSollTransaction As clSollTransaction

    Public ReadOnly Property Holding As String
        Get
            If moOposTransaction IsNot Nothing Then
                Return moOposTransaction.BeteiligungsNr
            Else
                Return moSollTransaction.BeteiligungsNr
            End If
        End Get
    End Property
    Public ReadOnly Property ContractID As String
        Get
            If moOposTransaction IsNot Nothing Then
                Return moOposTransaction.VertragsNr
            Else
                Return moSollTransaction.VertragsNr
            End If
        End Get
    End Property
    Public ReadOnly Property Searchname As String
        Get
            If moOposTransaction IsNot Nothing Then
                Return moOposTransaction.Suchname
            Else
                ' Target transactions carry no search name, so the data block's caption for the
                ' transaction's target record is used instead.
                Return DataBlock.GetRecordCaption(moSollTransaction.Target)
            End If
        End Get
    End Property
    Public ReadOnly Property BookingDate As Date
        Get
            If moOposTransaction IsNot Nothing Then
                Return moOposTransaction.BuchungsDatum
            Else
                Return moSollTransaction.TransactionDueDate
            End If
        End Get
    End Property
    Public ReadOnly Property TotalSum As Decimal
        Get
            If moOposTransaction IsNot Nothing Then
                Return moOposTransaction.SummeGesamt
            Else
                Return moSollTransaction.TransactionValue
            End If
        End Get
    End Property

    Public ReadOnly Property OpenSum As Decimal
        Get
            If moOposTransaction IsNot Nothing Then
                Return moOposTransaction.SummeOffen
            Else
                ' A target transaction has no separate open amount, so OpenSum equals TotalSum for
                ' it.
                Return moSollTransaction.TransactionValue
            End If
        End Get
    End Property

    Public ReadOnly Property Currency As String
        Get
            If moOposTransaction IsNot Nothing Then
                Return moOposTransaction.Currency
            Else
                Return moSollTransaction.TransactionCurrency
            End If
        End Get
    End Property
    Public ReadOnly Property BookingText As String
        Get
            If moOposTransaction IsNot Nothing Then
                Return moOposTransaction.BuchungsText
            Else
                Return moSollTransaction.TransactionDescription
            End If
        End Get
    End Property
    Public ReadOnly Property Transaction As Integer
        Get
            If moOposTransaction IsNot Nothing Then
                Return moOposTransaction.Transaction
            Else
                Return moSollTransaction.TransactionSet
            End If
        End Get
    End Property

    Public ReadOnly Property AccountingMandator As String
        Get
            If moOposTransaction IsNot Nothing Then
                Return moOposTransaction.Owner
            Else
                Return moSollTransaction.Owner
            End If
        End Get
    End Property

    ''' <summary>
    ''' TargetID, TargetTable and TargetOwner expose the parts of Target as grid columns, because
    ''' Target itself is marked NoColumn.
    ''' </summary>
    Public ReadOnly Property TargetID As String
        Get
            Return Target.Key
        End Get
    End Property

    Public ReadOnly Property TargetTable As String
        Get
            Return Target.TableID
        End Get
    End Property

    Public ReadOnly Property TargetOwner As String
        Get
            Return Target.Owner
        End Get
    End Property

    <mdColumnStyle.NoColumn>
    Public ReadOnly Property Target As clRowIdentifier
        Get
            If moOposTransaction IsNot Nothing Then
                Return moOposTransaction.Target
            Else
                Return moSollTransaction.Target
            End If
        End Get
    End Property

    <mdColumnStyle.NoColumn>
    Public ReadOnly Property SourceObject As clRowObjectsBase
        Get
            If moOposTransaction IsNot Nothing Then
                Return moOposTransaction
            Else
                Return moSollTransaction
            End If
        End Get
    End Property

    <mdColumnStyle.NoColumn>
    Public Property Errors As clError()

    Public ReadOnly Property Message() As String
        Get
            ' Joins the error descriptions with ", ", adding non-empty AdditionalInfo in
            ' parentheses. For example, errors "A" with info "x" and "B" without info give "A (x),
            ' B". Nothing or no errors gives "".
            Dim lstErrors As New List(Of String)
            If Errors IsNot Nothing AndAlso Errors.Length > 0 Then
                For Each oError In Errors
                    Dim strMessage As String = oError.Description
                    If mdTools.IsNotEmpty(oError.AdditionalInfo) Then
                        strMessage &= " (" & oError.AdditionalInfo & ")"
                    End If
                    lstErrors.Add(strMessage)
                Next oError
            End If
            If lstErrors.Count > 0 Then
                Return String.Join(", ", lstErrors)
            End If
            Return ""
        End Get
    End Property

    Public Sub New(oDataBlock As clDataBlock, ByVal oOposTransaction As clOposTransaction, ByVal oErrors As clError())
        MyBase.New(oDataBlock)
        moOposTransaction = oOposTransaction
        Me.Errors = oErrors
    End Sub

    Public Sub New(oDataBlock As clDataBlock, ByVal oSollTransaction As clSollTransaction, ByVal oErrors As clError())
        MyBase.New(oDataBlock)
        moSollTransaction = oSollTransaction
        Me.Errors = oErrors
    End Sub
End Class
