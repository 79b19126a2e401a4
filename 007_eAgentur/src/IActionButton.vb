''' <summary>
''' Describes a button by a process action, caption text and image.
''' </summary>
Public Interface IActionButton
    Property Action As clProcessAction
    Property Text As String
    Property Image As Image
End Interface
