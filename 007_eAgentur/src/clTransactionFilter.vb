''' <summary>
''' Carries optional date bounds, a creator, an all-creators switch and a selected transaction
''' identifier.
''' </summary>
Public Class clTransactionFilter

    Public Property From As Date?
    Public Property Until As Date?
    Public Property Creator As String
    Public Property FilterAllCreators As Boolean = False
    Public Property SelectTransactionIdentifier As clRowIdentifier = Nothing

End Class
