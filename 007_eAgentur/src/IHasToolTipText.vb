''' <summary>
''' Lets any implementer expose tooltip text through one property.
''' </summary>
Public Interface IHasToolTipText
    Property ToolTipText As String
End Interface
