''' <summary>
''' Runs a contract transfer as an interaction task, with its inputs held in public fields. One
''' constructor only loads the transfer type from the task's own row. The other builds the whole
''' input from flat values: the source contract, transfer-type codes read from a "6U" row, shared
''' transfer parameters, and one target per legal successor given as JSON. WorkAsync chooses a
''' clUebertragung routine by the category of TransferType and passes this object to it. On failure,
''' it shows the collected progress errors to the user in one message. ProgressMax scales the
''' progress range with the number of targets.
''' </summary>
<TableID("6U")>
Public Class clTransferContractInteraction
    Inherits clInteractionTask

    ''' <summary>
    ''' WorkAsync passes this object, with these fields, to the clUebertragung routines.
    ''' </summary>
    Public TransferType As clTransferType
    Public SourceContract As clContract
    Public TargetContract As clContract
    Public TargetContracts As New List(Of clContract)
    Public TargetCustomer As clCustomer
    Public NewStatus As String
    Public Transition As Date?
    Public TransitionResult As Date?
    Public TransitionWithdrawal As Date?
    Public OnlyOpos As Boolean
    Public CommercialRegisterEntry As Boolean
    Public AdditionalData As Dictionary(Of String, Object) = Nothing
    Public TransferCase As clCase
    Public TransferTargets As List(Of clTransferTarget)
    Public TransferSources As List(Of clTransferSource)
    Public AgentID As String
    Public ShareType As String
    Public CombinedTransaction As Integer?
    Public SellPrice As Decimal?
    Public AdditionalCostsSeller As Decimal?


    Public Sub New(oProgress As clProgressCallback, ri As clRowIdentifier)
        MyBase.New(oProgress, ri)
        ' TransferType is built from the DataBlock and Row inherited from the base task.
        ' TransferTargets and TransferSources stay Nothing, and TargetContracts starts empty.
        TransferType = New clTransferType(DataBlock, Row)
    End Sub

    Public Sub New(oProgress As clProgressCallback, ri As clRowIdentifier, strDefaultOwner As String, strContractId As String, strContractOwner As String, nContractAmount As Double, lstLegalSuccessor As List(Of Object), nRounding As Integer, nRoundUp As Double, bTransferSecurity As Boolean, nVoice As Integer, strSecurity As String, strSalesAgent As String, dTransition As Date, dTransitionResult As Date, dTransitionWithdrawal As Date, strNewState As String, strTransferType As String, strShareType As String, bCommercialRegisterEntry As Boolean, bOnlyOpos As Boolean)
        MyBase.New(oProgress, ri)
        ' The source contract is identified by its ID, its owner and table ID "20".
        Dim oSourceContract = New clContract(DataBlock, New clRowIdentifier(strContractId, strContractOwner, "20"))
        ' Looks up the transfer-type row under the UA table's default owner. Its fields 6U802 and
        ' 6U803 give integer codes that are cast to the two enums. CType on an enum does not
        ' reject codes that have no member.
        Dim oTransferType = New clRowIdentifier(strTransferType, xtbl.UA.Table.GetDefaultOwner, "6U").GetRow(DataBlock)

        Dim transferTypeAcquisitionType As Integer = oTransferType.FieldData("6U802").ValueInteger
        Dim transferTypeTransferType As Integer = oTransferType.FieldData("6U803").ValueInteger

        Dim enAcquisitionType As clUebertragung.enAcquisitionType = CType(transferTypeAcquisitionType, clUebertragung.enAcquisitionType)
        Dim enTransferPayType As clUebertragung.enTransferPayType = CType(transferTypeTransferType, clUebertragung.enTransferPayType)

        ' A single parameter object is passed to every target, so all targets share the same
        ' instance. The numeric and boolean inputs are stored as text through MakeText.
        Dim oTransferParams = New clTransferParams With {
            .HKRundung = New clTransferParams.clParam(MakeText(nRounding)),
            .HKRundungAuf = New clTransferParams.clParam(MakeText(nRoundUp)),
            .HKUebertr = New clTransferParams.clParam(MakeText(bTransferSecurity)),
            .QuellFesteStimmen = New clTransferParams.clParam(MakeText(nVoice)),
            .QuellHaftkapital = New clTransferParams.clParam(MakeText(strSecurity))
        }

        Dim oTargets As New List(Of clTransferTarget)
        For Each oLegalSuccessor In lstLegalSuccessor
            ' Each element's ToString must yield the JSON of a SubmitObject.
            Dim oLegalSuccessorObject = clSerializer.DeserializeJson(Of SubmitObject)(oLegalSuccessor.ToString())

            ' The successor's address and customer are resolved under strDefaultOwner, with table
            ' IDs "B0" and "10".
            Dim oTargetAddress As New clAddress(DataBlock, New clRowIdentifier(oLegalSuccessorObject.AddressId, strDefaultOwner, "B0"))

            Dim oTargetCustomer = New clCustomer(DataBlock, New clRowIdentifier(oLegalSuccessorObject.CustomerId, strDefaultOwner, "10"))
            ' Amount is Total, and Price is Total plus buyer costs, where Nothing counts as 0.
            ' Share is the quota as a fraction. For Total 1000, AdditionalCostsBuyer 50 and Quota
            ' 25, Amount is 1000, Price is 1050 and Share is 0.25.
            Dim oTarget = New clTransferTarget(oTargetAddress, oTargetCustomer, MakeDecimal(nContractAmount), oTransferParams) With {
                .Amount = MakeDecimal(oLegalSuccessorObject.Total), .BeNr = strSalesAgent,
                .Price = oLegalSuccessorObject.Total + oLegalSuccessorObject.AdditionalCostsBuyer.GetValueOrDefault,
                .ShareString = MakeText(oLegalSuccessorObject.Quota),
                .Share = MakeDouble(oLegalSuccessorObject.Quota) / 100}
            oTargets.Add(oTarget)
        Next

        SourceContract = oSourceContract
        TransferTargets = oTargets
        Transition = dTransition
        TransitionResult = dTransitionResult
        TransitionWithdrawal = dTransitionWithdrawal
        ' The stored TransferType comes from CheckTransferType with category enTransfer and the
        ' two enum values, not from the row read above.
        TransferType = clUebertragung.CheckTransferType(DataBlock, strTransferType, clUebertragung.enTransferCategory.enTransfer, enTransferPayType, enAcquisitionType)
        NewStatus = strNewState
        ' TransferSources is never set here. If the checked type has the combination category,
        ' WorkAsync therefore takes the FinalizeContract branch.
        TransferCase = Nothing
        AdditionalData = Nothing
        ShareType = strShareType
        OnlyOpos = bOnlyOpos
        CommercialRegisterEntry = bCommercialRegisterEntry
    End Sub


    Protected Overrides Function ProgressMax() As Integer
        ' Allows ten steps per target. With 3 targets this gives 30, with Nothing it gives 10, and
        ' with an empty list it gives 0.
        Return 10 * If(TransferTargets Is Nothing, 1, TransferTargets.Count)
    End Function

    ''' <summary>
    ''' JSON shape of one legal successor. The constructor reads only AddressId, CustomerId, Quota,
    ''' Total and AdditionalCostsBuyer.
    ''' </summary>
    Private Class SubmitObject

        Public Property Key As Integer
        Public Property AddressId As String
        Public Property CustomerId As String
        Public Property Name As String
        Public Property Quota As Decimal
        Public Property Bankaccount As String
        Public Property PurchasePrice As Decimal?
        Public Property PurchasePercentage As Decimal?
        Public Property AdditionalCostsSeller As Decimal?
        Public Property AdditionalCostsBuyer As Decimal?
        Public Property Total As Decimal
    End Class

    Protected Overrides Async Function WorkAsync() As Task(Of Boolean)

        ' Generic texts that remain when a branch sets no texts of its own, as for a missing type
        ' or a failed transfer.
        Dim strResultTitle As String = _T("Fehler bei der Übertragung")
        Dim strResultText As String = _T("Fehler bei der Übertragung")

        Dim bWorkSuccess As Boolean = True

        If TransferType Is Nothing Then
            Progress.AddError(_T("Es muss eine Übertragungsart ausgewählt werden."))
            bWorkSuccess = False
        ElseIf TransferType.Category = clUebertragung.enTransferCategory.enCombination Then
            ' A combination with sources merges the contracts. Without sources, it finalizes the
            ' contract and uses the finalization messages.
            If TransferSources IsNot Nothing AndAlso TransferSources.Count > 0 Then
                bWorkSuccess = clUebertragung.CombineContracts(Me)
                If bWorkSuccess = False Then
                    strResultTitle = _T("Fehler bei der Übertrag der Zusammenführung")
                    strResultText = _T("Fehler bei der Übertrag der Zusammenführung:")
                End If
            Else
                bWorkSuccess = clUebertragung.FinalizeContract(Me)
                If bWorkSuccess = False Then
                    strResultTitle = _T("Fehler bei der Beendigung")
                    strResultText = _T("Fehler bei der Beendigung:")
                End If
            End If
        ElseIf TransferType.Category = clUebertragung.enTransferCategory.enReduction Then
            bWorkSuccess = clUebertragung.ReduceContract(Me)
            If bWorkSuccess = False Then
                strResultTitle = _T("Fehler bei der Herabsetzung")
                strResultText = _T("Fehler bei der Herabsetzung:")
            End If
        ElseIf TransferType.Category = clUebertragung.enTransferCategory.enFinalization Then
            bWorkSuccess = clUebertragung.FinalizeContract(Me)
            If bWorkSuccess = False Then
                strResultTitle = _T("Fehler bei der Beendigung")
                strResultText = _T("Fehler bei der Beendigung:")
            End If
        ElseIf TransferType.Category = clUebertragung.enTransferCategory.enTransfer Then
            bWorkSuccess = clUebertragung.TransferContract(Me)
        Else
            ' Reached when the category matches none of the handled values.
            Progress.AddError(_TF("Die Übertragungsart hat keine Kategorie gesetzt."))
            bWorkSuccess = False
        End If


        If Not bWorkSuccess Then
            If Progress.Errors IsNot Nothing AndAlso Progress.Errors.Count > 0 Then
                ' The collected errors follow the text after one blank line, each on its own line.
                strResultText &= vbNewLine & vbNewLine & String.Join(vbNewLine, Progress.Errors.ToArray)
            End If
            Dim oPart2 As New clUserInteraction.clPart("error") With {.Title = strResultTitle, .Message = strResultText, .PartType = clUserInteraction.clPart.enInteractionPartType.TextOnly}
            ' Awaited, so the method returns only after the message interaction has completed.
            Await Progress.ShowUserActionAsync(New clUserInteraction With {.Parts = {oPart2}, .Style = New clUserInteraction.clStyle With {.Icon = "error"}})
        End If


        ' Failure is reported only through this False result and the message shown, not through an
        ' exception.
        Return bWorkSuccess
    End Function

End Class
