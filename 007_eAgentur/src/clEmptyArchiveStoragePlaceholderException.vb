''' <summary>
''' An exception that can carry, besides its message, a placeholder text in EmptyPlaceHolder; only
''' the two-argument constructor sets it.
''' </summary>
Public Class clEmptyArchiveStoragePlaceholderException
  Inherits Exception

  Public ReadOnly Property EmptyPlaceHolder As String

  Public Sub New()
    MyBase.New()
  End Sub

  Public Sub New(strMessage As String)
    MyBase.New(strMessage)
  End Sub

  Public Sub New(strMessage As String, strEmptyPlaceholder As String)
    MyBase.New(strMessage)
    EmptyPlaceHolder = strEmptyPlaceholder
  End Sub

End Class
