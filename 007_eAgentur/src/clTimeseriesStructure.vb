' Row object for table "I1" that links a time series record (table "I0") to an item record (table
' "I2"), each referenced by a key and owner pair, with a sort value. CreateRelation builds a new
' link row from the two rows. ChangeReferencingRecordIDs moves the linked item, and the TD rows
' that match it, to a new owner. The Get methods look the linked rows up again from the stored
' pairs. GetRiskFields picks the risk field names to use from a query on the risk level table.
Option Strict On
Option Explicit On
Imports System.Windows.Forms
Imports eAgentur.Net.Tools
Imports eAgentur.Components.Receipts
Imports System.Xml.Serialization
Imports eAgentur.Components
Imports System.ComponentModel
Imports eAgentur.xtbl


Public Class clTimeSeriesStructure
    Inherits clRowObjectsBase

    Public Overrides ReadOnly Property TableID As String
        Get
            Return "I1"
        End Get
    End Property

    Public Sub New

    End Sub

    Public Sub New(ByVal DataBlock As clDataBlock,
                   ByVal oRI As clRowIdentifier)
        MyBase.New(DataBlock, oRI)
    End Sub

    Public Sub New(ByVal DataBlock As clDataBlock,
                   ByVal oRow As clRowData)

        MyBase.New(DataBlock, oRow)

    End Sub

    ''' <summary>
    ''' The time series is referenced by the field pair I16I0/I17I0 and the item by I16I2/I17I2.
    ''' ChangeReferencingRecordIDs reads the item pair straight from the raw row by these IDs.
    ''' </summary>
    <FieldID("I16I0")>
    Public Property TimeseriesID As String

    <FieldID("I17I0")>
    Public Property TimeseriesOwner As String

    <FieldID("I16I2")>
    Public Property TimeseriesItemID As String

    <FieldID("I17I2")>
    Public Property TimeseriesItemOwner As String

    <FieldID("I1800")>
    Public Property Sort As Integer?

    ''' <summary>
    ''' Copies key and owner from rdTe into the time series pair and from rdTi into the item pair.
    ''' Sort comes from clPlanPart.GetNextSortValue for rdTe's key and owner in table "I0".
    ''' </summary>
    Public Shared Function CreateRelation(ByVal oDatablock As clDataBlock, ByVal rdTe As clRowData, ByVal rdTi As clRowData) As clTimeSeriesStructure
        Dim oResult As New clTimeSeriesStructure(oDatablock, clRowData.GetRowForAddNew(oDatablock, TU.Table)) With
                        {
                            .TimeseriesID = rdTe.Key,
                            .TimeseriesOwner = rdTe.Owner,
                            .TimeseriesItemID = rdTi.Key,
                            .TimeseriesItemOwner = rdTi.Owner,
                            .Sort = clPlanPart.GetNextSortValue(oDatablock, "I0", rdTe.Key, rdTe.Owner, 10000)
                        }

        Return oResult
    End Function

    ''' <summary>
    ''' Only the owner changes; every record keeps its key. The item row and each TD row found below
    ''' are re-keyed with oNewID.Owner.
    ''' </summary>
    Friend Shared Sub ChangeReferencingRecordIDs(ByVal oDatablock As clDataBlock, ByVal oRow As clRowData, ByVal oNewID As clRowIdentifier)
        Dim rdTi As clRowData = oDatablock.QueryRow(New clRowIdentifier(oRow.FieldData("I16I2", Nothing).ValueString, oRow.FieldData("I17I2", Nothing).ValueString, TI.Table))

        'ordner umbennen
        oRow.SetFieldData("I17I2", oNewID.Owner)
        clDataEngine.ChangeRecordID(oDatablock, rdTi, New clRowIdentifier(rdTi.Key, oNewID.Owner, TI.Table))

        ' Selects TD rows whose I3805 equals the item's I2813 and whose I3999 equals the item's
        ' owner.
        Dim oQuery As New clSQLQueryNew(TD.Table)
        oQuery.Where.AddSimplePart("I3805", rdTi.FieldData("I2813", Nothing).ValueInteger)
        oQuery.Where.AddSimplePart("I3999", rdTi.Owner)
        For Each rdTd As clRowData In oQuery.GetRowDataList(oDatablock)
            clDataEngine.ChangeRecordID(oDatablock, rdTd, New clRowIdentifier(rdTd.Key, oNewID.Owner, TD.Table))
        Next
    End Sub
    ''' <summary>
    ''' Looks the time series row up again from the stored key and owner on each call; nothing is
    ''' cached.
    ''' </summary>
    Public Function GetTimeseries() As clPlan
        Return New clPlan(DataBlock, DataBlock.QueryRow(New clRowIdentifier(TimeseriesID, TimeseriesOwner, "I0")))
    End Function

    Public Function GetTimeseriesItem() As clPlanPart
        Return New clPlanPart(DataBlock, DataBlock.QueryRow(New clRowIdentifier(TimeseriesItemID, TimeseriesItemOwner, "I2")))
    End Function

    ''' <summary>
    ''' Returns four or five real field names, depending on whether a query on the risk level table
    ''' finds matching rows for the mandator type.
    ''' </summary>
    Public Shared Function GetRiskFields(oDataBlock As clDataBlock, Optional strMandatorType As String = "") As String()
        Dim strQuery As String = "SELECT *
FROM AIFM_RN_RisikoStufen
WHERE ((RN_MandatorType = @Type OR RN_MandatorType = '') AND RN_ValueFrom IS NOT NULL)
AND NOT EXISTS (SELECT TOP 1 RN_ID FROM AIFM_RN_RisikoStufen WHERE RN_MandatorType = @Type AND RN_FaktorAb IS NOT NULL)"
        ' An empty mandator type falls back to the data block's H0817 value. A row matches when
        ' its type is that value or blank and RN_ValueFrom is set, provided no row of that type
        ' has RN_FaktorAb set. Example: one such row gives the five names including R8807; none
        ' gives four.
        If oDataBlock.DataEngine.GetRowDataList(strQuery, {DBLayer.NewParameter("Type", If(String.IsNullOrEmpty(strMandatorType), oDataBlock("H0817").ValueString, strMandatorType))}, True, True).Count > 0 Then
            Return {oDataBlock.FieldMap("R8804").RealFieldName, oDataBlock.FieldMap("R8807").RealFieldName, oDataBlock.FieldMap("R8808").RealFieldName, oDataBlock.FieldMap("R8813").RealFieldName, oDataBlock.FieldMap("R8815").RealFieldName}
        End If
        Return {oDataBlock.FieldMap("R8804").RealFieldName, oDataBlock.FieldMap("R8808").RealFieldName, oDataBlock.FieldMap("R8813").RealFieldName, oDataBlock.FieldMap("R8815").RealFieldName}

    End Function
End Class
