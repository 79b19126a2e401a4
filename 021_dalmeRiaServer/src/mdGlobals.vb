' Holds the navigation list and user shared by every session's JSON.
Imports eAgentur

Module mdGlobals

    Public Property Navigation As New List(Of clJSONPage)

    Public Property User As New clJSONUser

End Module
