''' <summary>
''' Erzeugt Auflistungen aus einzeln übergebenen Werten.
''' </summary>
Public NotInheritable Class stcCollection
    Private Sub New()
    End Sub

    Public Shared Function Create(Of T)(ParamArray arrValues As T()) As T()
        Return arrValues
    End Function
End Class
