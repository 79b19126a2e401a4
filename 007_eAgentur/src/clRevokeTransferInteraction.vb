' Revokes the transfer of the contract in this task's row. WorkAsync uses the target contracts
' passed in or, when none were passed, builds them from the source contract's recorded transfers.
' It checks them with clUebertragung.CheckRevokeContracts and then passes this instance to
' clUebertragung.RevokeTransfer. Errors from a conflicting transfer, from an exception or from the
' revoke itself are gathered in Progress and shown together in one error dialog.
Imports System.Windows.Forms
Imports eAgentur.xtbl
<TableID("20")>
Public Class clRevokeTransferInteraction : Inherits clInteractionTask

    Public SourceContract As clContract, TargetContracts As List(Of clContract) = Nothing, Log As Object, RevokeCase As clCase, AdditionalData As Dictionary(Of String, Object)

    Public Sub New(ByVal oProgress As clProgressCallback, ByVal ri As clRowIdentifier)
        MyBase.New(oProgress, ri)
        ' This constructor leaves TargetContracts as Nothing, so WorkAsync derives the targets
        ' itself.
        SourceContract = New clContract(DataBlock, MyBase.Row)
    End Sub
    Public Sub New(ByVal oProgress As clProgressCallback, ByVal ri As clRowIdentifier, ByVal lstTargetContracts As List(Of clContract), ByVal oLog As Object, ByVal oRevokeCase As clCase, dictAdditionalData As Dictionary(Of String, Object))
        MyBase.New(oProgress, ri)
        SourceContract = New clContract(DataBlock, MyBase.Row)

        Me.TargetContracts = lstTargetContracts
        Log = oLog
        Me.RevokeCase = oRevokeCase
        Me.AdditionalData = dictAdditionalData
    End Sub

    Protected Overrides Function ProgressMax() As Integer
        Return 10
    End Function

    Protected Overrides Async Function WorkAsync() As Task(Of Boolean)
        Dim bOK As Boolean = True
        Dim strError As String = _T("Error while revoking contract {#1}")
        Dim strError2 As String = _T("")

        If TargetContracts Is Nothing Then
            TargetContracts = New List(Of clContract)
            ' Only transfers with a non-empty target contract number become targets, and each one
            ' is loaded by that number and the transfer's owner.
            clUebertragung.GetUebertragungen(DataBlock, SourceContract.Identifier, False,
                True).Where(Function(oUT As clUebertragung) IsNotEmpty(oUT.ZielVertragsNr)).ToList().ForEach(
                Sub(ByVal oUT As clUebertragung)
                    TargetContracts.Add(New clContract(DataBlock, oUT.ZielVertragsNr, oUT.Owner))
                End Sub)
        End If

        'check for transfer-cancels initiated from target contracts
        If TargetContracts.Count = 1 Then
            ' With a single target, finding more than one transfer when queried from the target's
            ' side is reported as the contract having been reached by two treaty ends.
            If clUebertragung.GetUebertragungen(DataBlock, TargetContracts(0).Identifier, True,
                False).Count > 1 Then
                Progress.AddError(_T("Contract was transfered by principle treaty end as well as by treaty end of the preceeding contract"))
                bOK = False
            End If
        End If


        Try
            If clUebertragung.CheckRevokeContracts(DataBlock, SourceContract, TargetContracts) Then
                bOK = clUebertragung.RevokeTransfer(Me)
            Else
                ' A failed pre-check returns at once and shows no error dialog.
                Return False
            End If
        Catch ex As System.Exception
            strError2 = ex.Message
            Progress.AddError(ex.Message)
            bOK = False
        End Try


        If bOK = False Then
            If Progress.Errors IsNot Nothing AndAlso Progress.Errors.Count > 0 Then
                ' The collected errors follow the exception text after a blank line, one error per
                ' line.
                strError2 &= vbNewLine & vbNewLine & String.Join(vbNewLine, Progress.Errors.ToArray)
            End If
            Dim p As clUserInteraction.clPart = New clUserInteraction.clPart("error") With {.Title = strError, .Message = strError2, .PartType = clUserInteraction.clPart.enInteractionPartType.TextOnly}
            Await Progress.ShowUserActionAsync(New clUserInteraction With {.Parts = {p}, .Style = New clUserInteraction.clStyle With {.Icon = "error"}})
        End If
        Return bOK

    End Function

End Class
