Imports System.Data.Common

''' <summary>
''' Helpers shared by the services that create an accounting owner (product, issuer, distributor)
''' </summary>
Public Class clAccountingCreateService

    ''' <summary>
    ''' A new, unsaved address row with the next counter key
    ''' </summary>
    Public Shared Function GetNewAccountingAddressRow(ByVal oDataBlock As clDataBlock) As clRowData
        Dim oRow As New clRowData(New clRowIdentifier(xtbl.AD.Table.GetCounterValue(oDataBlock), xtbl.AD.Table))
        oRow.Status = clRowData.enRowStatus.enPreparedForAdding
        Return oRow
    End Function

    ''' <summary>
    ''' The accounting mandator (xTbl: MN) of an owner, a new unsaved one when it has none
    ''' </summary>
    Public Shared Function GetOrCreateAccountingMandator(ByVal oDataBlock As clDataBlock, ByVal strOwner As String) As clAccountingMandator
        Dim oID As New clRowIdentifier(strOwner, xtbl.MN.Table)
        If oDataBlock.GetDataEngine().CheckUniqueID(oID) Then
            Return New clAccountingMandator(oDataBlock, New clRowData(oID) With {.Status = clRowData.enRowStatus.enPreparedForAdding})
        End If
        Return New clAccountingMandator(oDataBlock, oDataBlock.QueryRow(oID, False))
    End Function

    ''' <summary>
    ''' A new, unsaved copy of the accounting mandator of strSourceOwner for strNewOwner
    ''' </summary>
    Public Shared Function CloneAccountingMandator(ByVal oDataBlock As clDataBlock, ByVal strSourceOwner As String, ByVal strNewOwner As String) As clAccountingMandator
        Dim oSource As clRowData = oDataBlock.QueryRow(New clRowIdentifier(strSourceOwner, xtbl.MN.Table), False)
        Return New clAccountingMandator(oDataBlock, oSource.CloneForAddNew(strNewOwner))
    End Function

    ''' <summary>
    ''' Copies the rows of strSourceOwner in each table to strNewOwner, as new and unsynchronised rows
    ''' </summary>
    Public Shared Sub CopyOwnerRows(ByVal oDataBlock As clDataBlock, ByVal arrTables As IEnumerable(Of mdFieldmap.TableMap.Entry), ByVal strSourceOwner As String, ByVal strNewOwner As String)
        For Each oTable In arrTables
            Dim oSQL As New clSQLQueryNew(oTable, enSqlFlags.None)
            oSQL.Where.AddSimplePart(oTable.OwnerField, strSourceOwner)
            Dim oBulk As New clRowObjectsBulk
            For Each oRow In oSQL.GetRows(oDataBlock)
                oRow.Status = clRowData.enRowStatus.enPreparedForAdding
                oRow.ReplicationDate = Date.MinValue
                oRow.Changed = True
                oRow.Owner = strNewOwner
                oRow.SaveBulk(oBulk)
            Next
            oBulk.Save(oDataBlock)
        Next
    End Sub

End Class
