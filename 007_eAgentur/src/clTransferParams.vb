' Holds five transfer parameters, each a clParam whose value comes from a provider function
' evaluated on every read, and all five default to an empty string.
Partial Public Class clTransferParams
    Partial Public Class clParam
        Private mfProvider As Func(Of Object)

        Private Sub New(fProvider As Func(Of Object))
            mfProvider = fProvider
        End Sub
        ''' <summary>Parameter mit festem Wert.</summary>
        Public Sub New(oValue As Object)
            ' Wraps the fixed value in a lambda, so every parameter reads through the same
            ' provider path.
            Me.New(Function() oValue)
        End Sub
        Public ReadOnly Property IsEmpty As Boolean
            Get
                ' Re-reads Value on each call and leaves the emptiness check to IsBad.
                Return IsBad(Value)
            End Get

        End Property
        Public ReadOnly Property Value As Object
            Get
                Return mfProvider.Invoke
            End Get
        End Property
    End Class
    Public Property HKRundungAuf As New clParam(“”)
    Public Property HKRundung As New clParam(“”)
    Public Property QuellHaftkapital As New clParam(“”)
    Public Property QuellFesteStimmen As New clParam(“”)
    Public Property HKUebertr As New clParam(“”)
End Class
