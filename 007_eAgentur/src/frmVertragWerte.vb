''' <summary>
''' Explorer page of a contract with its values (table G0): the list of value rows and the custom
''' form "Vertrag_Werte" of the selected one. ListFields and SortFields may be set by the page
''' descriptor.
''' </summary>
Public Class frmVertragWerte
    Inherits frmMasterDetail

    Public Sub New(ByVal ctrDataExplorer As ucDataExplorer)
        MyBase.New(ctrDataExplorer, _T("Werte"), "Vertrag_Werte", "G0", Nothing, Nothing, Nothing, Nothing, Nothing,
                   False, False, True, True, ucMasterDetail.enMasterDetailMode.enGrid, False, -1, Nothing, -1, Nothing, Nothing, Nothing)
    End Sub

    Public Property ListFields As String
        Get
            Return MasterDetail.ListFields
        End Get
        Set(value As String)
            MasterDetail.ListFields = value
        End Set
    End Property

    Public Property SortFields As String
        Get
            Return MasterDetail.SortFields
        End Get
        Set(value As String)
            MasterDetail.SortFields = value
        End Set
    End Property
End Class
