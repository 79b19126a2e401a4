' A split container whose automatic scaling is kept from resizing its child controls.
Imports eAgentur
Namespace Global.garveLin
Public Class FontScalingAwareSplitContainer
    Inherits SplitContainer

    Protected Overrides ReadOnly Property ScaleChildren As Boolean
        Get
            ' Returning False makes a scale pass, such as font scaling, skip the child controls.
            Return False
        End Get
    End Property

End Class
End Namespace
