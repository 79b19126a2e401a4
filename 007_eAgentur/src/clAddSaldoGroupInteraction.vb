' Runs a two-step user dialog that creates a new transaction-type group for the owner row given by
' RowIdentifer.Key. It can also move one transaction type onto that group and, on request, copy
' the type's saldo group references so the copies name the new group. WorkAsync proposes an ID,
' rejects an ID that already exists, then queues every write in one clRowObjectsBulk that is saved
' only at the end. A cancel or duplicate therefore returns before anything is written. After
' success, NewGroup and NewSaldoGroupReferences expose what was created.
Imports System.Collections.Generic
Imports System.Linq
Imports System.Threading.Tasks

<TableID("24")>
Public Class clAddSaldoGroupInteraction
    Inherits clInteractionTask

    ''' <summary>
    ''' Assigned only after both dialogs are confirmed, so it stays Nothing when the task is
    ''' cancelled or rejected.
    ''' </summary>
    Private mNewGroup As clFondsTransactionTypeGroup
    ''' <summary>
    ''' Filled only when a transaction type was chosen and splitting was confirmed; otherwise it
    ''' stays empty.
    ''' </summary>
    Private mlstNewGroups As New List(Of clSaldoGroupReference)

    Public ReadOnly Property NewGroup As clFondsTransactionTypeGroup
        Get
            Return mNewGroup
        End Get
    End Property

    Public ReadOnly Property NewSaldoGroupReferences As List(Of clSaldoGroupReference)
        Get
            Return mlstNewGroups
        End Get
    End Property

    Public Sub New(oProgress As clProgressCallback, ri As clRowIdentifier)
        MyBase.New(oProgress, ri)
    End Sub

    ''' <summary>
    ''' Matches the two Increment calls in WorkAsync: one after the duplicate check and one after
    ''' the second dialog.
    ''' </summary>
    Protected Overrides Function ProgressMax() As Integer
        Return 2
    End Function

    Protected Overrides Async Function WorkAsync() As Task(Of Boolean)
        ' Proposes the highest existing 6B000 for this owner plus one, but never below 200. For
        ' example, a maximum of 57 gives 200, and a maximum of 340 gives 341.
        Dim strID As String = MakeText(Math.Max(200, MakeInt(DataBlock.GetDom("6B000", enDOMFunction.DOMMax, $"6B999,{RowIdentifer.Key}")) + 1))
        Dim newGr1 As New clUserInteraction.clPart("newSaldoGroupId") With {.Title = _T("neue Buchungstypen-Gruppe anlegen"), .Message = _T("ID"), .PartType = clUserInteraction.clPart.enInteractionPartType.Inputfield, .FieldType = enFieldType.enInt, .Result = strID}
        Dim newGr2 As New clUserInteraction.clPart("newSaldoGroupDesc") With {.Title = _T("neue Buchungstypen-Gruppe anlegen"), .Message = _T("Bezeichnung"), .PartType = clUserInteraction.clPart.enInteractionPartType.Inputfield, .FieldType = enFieldType.enString}
        ' The ID field is prefilled with the proposal and may be edited; only Cancel aborts the
        ' task.
        Dim answer As DialogResult = Await Progress.ShowUserActionAsync(New clUserInteraction() With {.Parts = New clUserInteraction.clPart() {newGr1, newGr2}, .Style = New clUserInteraction.clStyle() With {.Icon = "info"}})
        If answer = DialogResult.Cancel Then
            SuccessTitle = _T("Fehler beim Erstellen der neuen Gruppe")
            Progress.Terminate()
            Return False
        End If

        ' Rejects an ID already used by this owner, reporting the existing row's key and its 6B800
        ' name.
        Dim sglSelect As New clSQLQueryNew(xtbl.BG.Table, enSqlFlags.None)
        sglSelect.Where.AddSimplePart("6B999", RowIdentifer.Key)
        sglSelect.Where.AddSimplePart("6B000", MakeInt(newGr1.Result))
        Dim sglrd As clRowData = sglSelect.GetFirstRowData(DataBlock)
        If sglrd IsNot Nothing Then
            ErrorTitle = _T("Fehler beim erstellen der neuen Buchungstypen-Gruppe")
            Progress.AddError(_TF("Die Buchungstypen-Gruppe {0} ist bereits unter dem Namen ""{1}"" in der Datenbank vorhanden", sglrd.Key, sglrd.FieldData("6B800").ValueString))
            Progress.Terminate()
            Return False
        End If
        Progress.Increment()
        'Neue Buchungstypen-Gruppe in allen Buchungs-Table übernehmen, Buchungstyp kann übernommen werden oder umgestellt werden.
        Dim changeAcc As New clUserInteraction.clPart("changeAccountingType") With {.Title = _T("Buchungschlüssel umstellen"), .Message = _T("folgenden Buchungsschlüssel auf die neue Gruppe umstellen:"), .PartType = clUserInteraction.clPart.enInteractionPartType.ListOption, .List = $"list,61|listfilter,61999,{RowIdentifer.Key}"}
        Dim splitAcc As New clUserInteraction.clPart("splitAccountingTypeGroup") With {.Title = _T("Buchungschlüssel umstellen"), .Message = _T("Soll die neue Gruppe in allen bisherigen Salden der zu ändernden Gruppe eingetragen werden (Gruppe splitten)?"), .PartType = clUserInteraction.clPart.enInteractionPartType.Inputfield, .FieldType = enFieldType.enBool}

        answer = Await Progress.ShowUserActionAsync(New clUserInteraction() With {.Parts = New clUserInteraction.clPart() {changeAcc, splitAcc}, .Style = New clUserInteraction.clStyle() With {.Icon = "info"}})
        If answer = DialogResult.Cancel Then
            ErrorTitle = _T("Fehler beim Erstellen der neuen Gruppe")
            Progress.Terminate()
            Return False
        End If
        Progress.Increment()
        ' A value of 0 or less skips both the type change and the split, whatever the split answer
        ' was.
        Dim fttIDTochange As Integer = MakeInt(changeAcc.Result)
        Dim bSplit As Boolean = MakeBool(splitAcc.Result)
        Dim rodBulk As New clRowObjectsBulk()
        ' The group is queued before the type that points to it, so the bulk holds the group ahead
        ' of its user.
        mNewGroup = New clFondsTransactionTypeGroup(DataBlock)
        mNewGroup.ID = MakeInt(newGr1.Result)
        mNewGroup.Name = newGr2.Result
        mNewGroup.Owner = RowIdentifer.Key

        mNewGroup.SaveBulk(rodBulk)

        If fttIDTochange > 0 Then
            'neue Buchungstypen-gruppe in buchungstyp übernehmen
            Dim fttNew As New clFondsTransactionType(DataBlock, fttIDTochange, RowIdentifer.Key) With {.Gruppe = mNewGroup.ID}

            fttNew.SaveBulk(rodBulk)

            If bSplit Then
                ' A second instance is loaded so that Gruppe is read apart from fttNew, whose
                ' Gruppe was already set to the new ID.
                Dim ftt As New clFondsTransactionType(DataBlock, fttIDTochange, RowIdentifer.Key)

                'alte Buchungstyp-Version suchen
                'finde alle Umstellungen auf die alte Buchungstyp-Version
                Dim fromAccApprSelect As New clSQLQueryNew(xtbl.SG.Table, enSqlFlags.None)
                fromAccApprSelect.Where.AddSimplePart("6D999", RowIdentifer.Key)
                fromAccApprSelect.Where.AddSimplePart("6D66B", ftt.Gruppe)

                For Each saldoGr As clRowData In fromAccApprSelect.GetRowDataList(DataBlock)
                    ' Each matching row is cloned under a fresh SG counter key, and only the clone
                    ' gets the new group. The old references stay, so the new group is added
                    ' alongside the old one.
                    Dim sgNew As New clSaldoGroupReference(DataBlock, saldoGr.CloneForAddNew(xtbl.SG.Table.GetCounterValue(DataBlock)))
                    sgNew.Group = MakeInt(newGr1.Result)
                    sgNew.SaveBulk(rodBulk)
                    mlstNewGroups.Add(sgNew)
                Next
            End If
        End If

        ' Single save of everything queued above: the group, the changed type and any cloned
        ' references.
        rodBulk.Save(DataBlock)
        SuccessTitle = _TF("Erstellung der Buchungstypen-Gruppe {0} abgeschlossen", mNewGroup.ID)
        Return True
    End Function

End Class
