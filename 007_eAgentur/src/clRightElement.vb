''' <summary>
''' One entry of the rights table (RS): the value of a right for one user or group, optionally
''' limited to one element (e.g. a mandator or product key). Level tells how far the entry ranks
''' when the entries of default, groups and user are merged in clRight.
''' </summary>
Public Class clRightElement
    Public Name As String
    Public Username As String
    Public Level As Integer
    Public Value As clRightsManagement.enRightsState = clRightsManagement.enRightsState.enDefault
    Public Element As String
    ''' <summary>The stored row; Nothing for an entry that was never saved.</summary>
    Public Row As clRowData

    Public Sub New()
    End Sub

    Public Sub New(ByVal DataBlock As clDataBlock, ByVal rd As clRowData)
        Row = rd
        Name = mdTypes.MakeText(rd.FieldData(xtbl.RS.Key).Value)
        Username = mdTypes.MakeText(rd.FieldData(xtbl.RS.Username).Value)
        Value = CType(mdTypes.MakeInt(rd.FieldData(xtbl.RS.Value).Value), clRightsManagement.enRightsState)
        Element = mdTypes.MakeText(rd.FieldData(xtbl.RS.Element).Value)
    End Sub

    ''' <summary>
    ''' A placeholder for a known right that has no entry yet; it stays Default.
    ''' </summary>
    Public Sub New(ByVal oBase As clRightsManagement.clBaseRight)
        Name = oBase.Name
    End Sub

    Private Function PrepareRow(ByVal DataBlock As clDataBlock) As clRowData
        If Row Is Nothing Then
            Row = New clRowData(xtbl.RS.Table)
            Row.Status = clRowData.enRowStatus.enPreparedForAdding
            Row.SetAutoCounterKey(xtbl.RS.Table, DataBlock)
            Row.SetFieldData("99999", xtbl.RS.Table.DefaultOwner)
        End If
        Row.SetFieldData(xtbl.RS.Username, Username)
        Row.SetFieldData(xtbl.RS.Key, Name)
        Row.SetFieldData(xtbl.RS.Value, CInt(Value))
        Row.SetFieldData(xtbl.RS.Element, If(mdTools.IsEmpty(Element), Nothing, Element))
        Return Row
    End Function

    Public Sub Save(ByVal DataBlock As clDataBlock)
        PrepareRow(DataBlock).Save(DataBlock)
    End Sub

    Public Sub SaveBulk(ByVal oBulk As clRowObjectsBulk)
        ' Only the counter key of a new row needs a data block here; the bulk saves with its own.
        Using oLease As clDataBlockPool.Lease = clDataBlockPool.Acquire("clRightElement.SaveBulk")
            PrepareRow(oLease.DataBlock).SaveBulk(oBulk)
        End Using
    End Sub

    Public Sub DeleteBulk(ByVal oBulk As clRowObjectsBulk)
        If Row IsNot Nothing Then Row.DeleteBulk(oBulk)
    End Sub
End Class
