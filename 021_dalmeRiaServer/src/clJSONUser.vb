''' <summary>The user of the program's session, as the JSON answers show it.</summary>
Public Class clJSONUser
    Public ReadOnly Property UserID As String
        Get
            Return eAgentur.mdGlobals.User?.UserID
        End Get
    End Property

    Public ReadOnly Property FullName As String
        Get
            Return eAgentur.mdGlobals.User?.FullName
        End Get
    End Property
End Class
