' Maps a row of table "P2" that links a plan to one of its parts and records that part's owner.
' The three properties are bound to their columns through FieldID attributes, and the constructors
' pass the data block and optional row on to clRowObjectsBase.
Imports System.ComponentModel
Imports eAgentur.Controllers
Imports eAgentur.Interfaces
Imports eAgentur.Meldewesen
Imports eAgentur.PersistantAttributes

Public Class clPlanStructure
    Inherits clRowObjectsBase

    Public Overrides ReadOnly Property TableID As String
        Get
            Return "P2"
        End Get
    End Property

    Public Sub New()
    End Sub

    Public Sub New(ByVal DataBlock As clDataBlock)
        MyBase.New(DataBlock)
    End Sub

    Public Sub New(ByVal DataBlock As clDataBlock, ByVal oRow As clRowData)
        MyBase.New(DataBlock, oRow)
    End Sub


#Region "Public"

    <FieldID("P26P0")>
    Public Property PlanID As String

    <FieldID("P26P1")>
    Public Property PlanPartID As String

    <FieldID("P27P1")>
    Public Property PlanPartOwner As String

#End Region

#Region "Public Shared"

    ''' <summary>
    ''' Creates a new row with GetRowForAddNew. The first row supplies only the plan key, and the
    ''' second row supplies both the part key and its owner. Nothing is saved here, so the caller
    ''' must persist the returned object.
    ''' </summary>
    Public Shared Function CreateRelation(oDatablock As clDataBlock,
                                            rdPL As clRowData, rdPP As clRowData) As clPlanStructure
        Dim oPlanStructure As New clPlanStructure(oDatablock, clRowData.GetRowForAddNew(oDatablock, eAgentur.xtbl.PN.Table, Nothing))

        oPlanStructure.PlanID = rdPL.Key
        oPlanStructure.PlanPartID = rdPP.Key
        oPlanStructure.PlanPartOwner = rdPP.Owner

        Return oPlanStructure

    End Function

#End Region

End Class
