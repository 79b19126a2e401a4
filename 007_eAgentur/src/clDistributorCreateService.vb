''' <summary>
''' Creates a distributor (Vertriebsfirma, xTbl: AF) as a new accounting owner
''' </summary>
Public Class clDistributorCreateService
    Inherits clAccountingCreateService

    ''' <summary>
    ''' Firm is written into the new distributor's FirmaName field; Mode decides whether the
    ''' CopyElement distributor is copied or only the checked default entries are saved.
    ''' </summary>
    Public Class clDistributorCreateParameters
        Inherits clAccountingCreateParameters
        Public Firm As String
        Public Mode As enDistributorCreateMode
    End Class

    ''' <summary>
    ''' enNewFromPredefined saves the checked default elements for the new owner; enCopy clones the
    ''' AF row of CopyElement and copies its rows.
    ''' </summary>
    Public Enum enDistributorCreateMode
        enNewFromPredefined = 0
        enCopy = 1
    End Enum

    ''' <summary>
    ''' Creates the distributor: a copy of another one with the rows of the chosen default tables, or
    ''' a new one with the checked default entries. Returns its identifier, Nothing on error.
    ''' </summary>
    Public Shared Function AddDistributor(parent As mdGlobals.clFormWrapper, DataBlock As clDataBlock, oParam As clDistributorCreateParameters) As clRowIdentifier
        ' The row starts as a new AF row keyed by AccountingOwner; in copy mode it is replaced by
        ' a clone of the source distributor's row.
        Dim oRow As New clRowData(New clRowIdentifier(oParam.AccountingOwner, xtbl.AF.Table))
        oRow.Status = clRowData.enRowStatus.enPreparedForAdding
        ' The transaction is declared outside the Try so that the Catch block can roll it back.
        Dim LocalTransaction As clExecLayer.clSqlTransaction = Nothing
        Try
            LocalTransaction = DataBlock.ExecLayer.TryBeginTrans()
            ' The progress total is one step for each default element plus two more.
            Using progress As New clProgressCallback(oParam.DefaultElements.Count + 2, parent)
                If oParam.Mode = enDistributorCreateMode.enCopy Then
                    oRow = DataBlock.QueryRow(New clRowIdentifier(oParam.CopyElement, xtbl.AF.Table), False).CloneForAddNew(oParam.AccountingOwner)
                    ' The tables come from the rows of every default element, checked or not. The
                    ' AF table is left out because the distributor row itself is written by
                    ' oRow.Save further down.
                    Dim arrTables = oParam.DefaultElements.SelectMany(Function(e) e.Rows.Select(Function(r) r.Table)).Distinct().Where(Function(t) t IsNot xtbl.AF.Table).ToList()
                    CopyOwnerRows(DataBlock, arrTables, oParam.CopyElement, oParam.AccountingOwner)
                    CloneAccountingMandator(DataBlock, oParam.CopyElement, oParam.AccountingOwner).Save(DataBlock)
                Else
                    For Each oElement In oParam.DefaultElements
                        progress.IncrementQuick(1)
                        ' Only checked elements are saved. Unchecked ones still count as a
                        ' progress step.
                        If oElement.Checked Then oElement.Save(DataBlock, oParam.AccountingOwner)
                    Next
                    GetOrCreateAccountingMandator(DataBlock, oParam.AccountingOwner).Save(DataBlock)
                End If
                ' Both modes reach this line, so the firm name from the parameters always replaces
                ' any copied name.
                oRow.SetFieldData(xtbl.AF.FirmaName, oParam.Firm, False)
                progress.Increment(1)
                ' Cancellation is checked before the AF row is saved, so the rollback discards
                ' everything this method has written so far.
                If progress.UserTerminated Then
                    DataBlock.ExecLayer.RollbackTrans(LocalTransaction)
                    Return Nothing
                End If
                oRow.Save(DataBlock)
            End Using
            DataBlock.ExecLayer.CommitTrans(LocalTransaction)
            Return oRow.Identifier
        Catch ex As Exception
            DataBlock.ExecLayer.RollbackTrans(LocalTransaction)
            mdTools.ShowError(ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The checks run in order and the first one that fails decides the result. An empty key only
    ''' gives a warning, and the uniqueness and character checks are skipped for it. A key that is
    ''' already used is an error even if its characters are valid.
    ''' </summary>
    Public Shared Function ValidateKey(oDatablock As clDataBlock, strKey As String) As clControlValidatorResult
        Dim oResult As New clControlValidatorResult
        If String.IsNullOrEmpty(strKey) Then
            oResult.Result = clControlValidatorResult.enValidationResult.enWarn
            oResult.Message = mdGlobals._T("Bitte Kürzel eingeben.", Nothing)
        ElseIf Not oDatablock.GetDataEngine().CheckUniqueID(New clRowIdentifier(strKey, xtbl.AF.Table)) Then
            oResult.Result = clControlValidatorResult.enValidationResult.enError
            oResult.Message = mdGlobals._T("Das Kürzel ist bereits vergeben.", Nothing)
        ElseIf clCounter.ValidateKey(strKey, xtbl.AF.TableID) = False Then
            oResult.Result = clControlValidatorResult.enValidationResult.enError
            oResult.Message = mdGlobals._T("Das Kürzel enthält ungültige Zeichen.", Nothing)
        Else
            oResult.Result = clControlValidatorResult.enValidationResult.enOK
            oResult.Message = String.Empty
        End If
        Return oResult
    End Function

    ''' <summary>
    ''' The default entries of a distributor; its own master data come first and are checked
    ''' </summary>
    Friend Shared Function GetDefaults() As clBindingListView(Of clDefaultEntries.clDefaultElement)
        Dim result As New clBindingListView(Of clDefaultEntries.clDefaultElement)
        ' Elements with an empty group or with the AF entity as group are kept, and all others are
        ' dropped. Clones of AF-group elements get an empty group and are checked by default.
        For Each oElement In clDefaultEntries.LoadDefaults(mdFieldmap.enOwnerType.enOwnerVertrieb, False)
            If mdTools.IsEmpty(oElement.Group) OrElse xtbl.AF.Table.Entity.Equals(oElement.Group) Then
                Dim oCopy = oElement.Clone
                If xtbl.AF.Table.Entity.Equals(oCopy.Group) Then
                    oCopy.Group = String.Empty
                    oCopy.Checked = True
                End If
                result.Add(oCopy)
            End If
        Next
        Return result
    End Function

End Class
