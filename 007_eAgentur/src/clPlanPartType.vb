''' <summary>
''' Row object for a plan part type that holds one Name property tagged with field ID P5800, and
''' gives new rows a placeholder name.
''' </summary>
Public Class clPlanPartType
    Inherits clRowObjectsBase


    Private _Name As String
    <FieldID("P5800")> Public Property Name() As String
        Get
            Return _Name
        End Get
        Set(value As String)
            _Name = value
        End Set
    End Property

    Public Sub New()
        MyBase.New
    End Sub

    Public Sub New(DataBlock As clDataBlock)
        MyBase.New(DataBlock)
    End Sub

    Public Sub New(DataBlock As clDataBlock, oRow As clRowData)
        MyBase.New(DataBlock, oRow)

        ' Only rows prepared for adding get the placeholder, so existing rows keep whatever name
        ' the base constructor loaded.
        If oRow.Status = clRowData.enRowStatus.enPreparedForAdding Then
            Name = "Neue Wahrscheinlichkeit"
        End If
    End Sub
End Class
