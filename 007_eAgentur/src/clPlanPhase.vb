' Wraps a data-block row as a plan phase with a Name property, and gives rows about to be added
' the default name "Neue Phase".
Imports eAgentur.clDataBlock

Public Class clPlanPhase
    Inherits clRowObjectsBase

    Sub New()
        ' Empty instance.
        MyBase.New()

    End Sub
    Sub New(ByVal DataBlock As clDataBlock)
        ' Empty instance.
        MyBase.New(DataBlock)

    End Sub

    Sub New(ByVal DataBlock As clDataBlock, oRow As clRowData)
        MyBase.New(DataBlock, oRow)
        ' Only rows in the prepared-for-adding status get the default name; rows in any other
        ' status keep what the base constructor set.
        If (oRow.Status = clRowData.enRowStatus.enPreparedForAdding) Then
            ' Standards setzen
            Me.Name = "Neue Phase"
        End If

    End Sub

    <FieldID("P3800")>
    Public Property Name As String

End Class
