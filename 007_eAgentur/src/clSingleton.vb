''' <summary>
''' The one instance of a class, made on first use (thread-safe)
''' </summary>
Public NotInheritable Class clSingleton(Of T As New)

    Private Shared ReadOnly moInstance As New Lazy(Of T)(Function() New T(), Threading.LazyThreadSafetyMode.ExecutionAndPublication)

    Private Sub New()
    End Sub

    Public Shared ReadOnly Property Instance As T
        Get
            Return moInstance.Value
        End Get
    End Property

End Class
