' A payment plan row (table 6P) that can react to plan events and load its plan items. On the
' Accepted event for a contract, it makes sure items exist, updating each one and then reordering
' the contract's forecast values. The shared GetItems query joins the ZI and ZP tables, filters by
' this plan and by contract or no contract, and sorts by 6Q835 and then 6Q899.
Imports System.ComponentModel
Imports mimevel.forMSS

<TableID("6P")>
Public Class clPaymentPlan
    Inherits clRowObjectsBase

    Public Sub New()
    End Sub

    Public Sub New(oDataBlock As clDataBlock)
        MyBase.New(oDataBlock)
    End Sub

    Public Sub New(oDataBlock As clDataBlock, oRI As clRowIdentifier)
        MyBase.New(oDataBlock, oRI)
    End Sub

    Public Sub New(oDataBlock As clDataBlock, oRow As clRowData)
        MyBase.New(oDataBlock, oRow)
    End Sub

    Public Enum PaymentPlanEvent
        <Description("Annahme")>
        Accepted = 1
        <Description("Fälligstellungslauf")>
        Acceleration = 2
    End Enum


    <FieldID("6P802")>
    Public Property Name As String

    ''' <summary>
    ''' Only Accepted is handled. Acceleration falls through the Select and does nothing.
    ''' </summary>
    Public Sub TriggerEvent(oEvent As PaymentPlanEvent, Optional oContract As clContract = Nothing)
        Select Case oEvent
            Case PaymentPlanEvent.Accepted

                If oContract Is Nothing Then Throw New ArgumentException("oContract must be set for accept event")

                Dim lst As List(Of clPaymentPlanItem) = GetItems(DataBlock, Identifier, oContract)
                ' When the contract has no items yet, ActivatePaymentPlan is called and the list
                ' is read again, so the new items are updated too.
                If lst.Count = 0 Then
                    ' generate payment plan if not existing yet
                    oContract.ActivatePaymentPlan()
                End If

                ' activate rates
                lst = GetItems(DataBlock, Identifier, oContract)
                ' If activation still produced no items, the method leaves before
                ' ReOrderPaymentPlanValues.
                If lst.Count = 0 Then Exit Sub
                For Each item As clPaymentPlanItem In lst
                    item.Update(oEvent)
                Next
                mdPaymentPlanForecast.ReOrderPaymentPlanValues(DataBlock, oContract)

        End Select
    End Sub

    Public Function GetItems(Optional oContract As clContract = Nothing) As List(Of clPaymentPlanItem)
        Return GetItems(DataBlock, Identifier, oContract)
    End Function

    Public Shared Function GetItems(oDataBlock As clDataBlock, riPaymentPlan As clRowIdentifier, Optional oContract As clContract = Nothing) As List(Of clPaymentPlanItem)
        Dim res As New List(Of clPaymentPlanItem)
        ' Returns an empty list for Nothing or for an identifier from another table.
        If riPaymentPlan Is Nothing OrElse riPaymentPlan.TableID <> "6P" Then Return res
        Dim oSelect As New clSQLQueryNew(xtbl.ZI.Table, enSqlFlags.None)
        oSelect.From.AddTable(xtbl.ZP.Table, JOIN_TYPE.INNER_JOIN)
        oSelect.Fields.AddRange(xtbl.ZI.Table.Fields)
        oSelect.Where.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(riPaymentPlan))
        ' With a contract, only items whose 6Q620 holds its key are returned. Without one, only
        ' items with an empty or null 6Q620 are returned.
        If oContract IsNot Nothing Then
            oSelect.Where.AddSimplePart("6Q620", oContract.Key)
        Else
            oSelect.Where.Parts.Add(New clSQLQueryNew.clConditionEmptyOrNull("6Q620"))
        End If
        oSelect.Sort.Add(New clSQLQueryNew.clSortList.clSortListEntry("6Q835", True, False, clSQLQueryNew.clSortList.enSortNullBehaviour.enDefault))
        oSelect.Sort.Add(New clSQLQueryNew.clSortList.clSortListEntry("6Q899", True, False, clSQLQueryNew.clSortList.enSortNullBehaviour.enDefault))
        res.AddRange(oSelect.GetRows(Of clPaymentPlanItem)(oDataBlock, Function(db As clDataBlock, rd As clRowData) New clPaymentPlanItem(db, rd)))
        Return res
    End Function

End Class
