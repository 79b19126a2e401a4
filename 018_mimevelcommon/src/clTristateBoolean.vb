''' <summary>
''' Wraps a TriState that starts as UseDefault, so an unset value stays distinct from True and
''' False.
''' </summary>
Public Class clTristateBoolean

    Private mTristate As TriState = TriState.UseDefault

    Public Property Value As TriState
        Get
            Return mTristate
        End Get
        Set(value As TriState)
            mTristate = value
        End Set
    End Property

End Class
