''' <summary>
''' Text alignment of the custom form fields (Alignment of ucCustomFormTextBox, ucSearchBox and
''' the combos); the values are those of HorizontalAlignment, which the text box takes them as.
''' </summary>
Public Enum CustomFormTextBoxTextAlignment
    Left = 0
    Right = 1
    Center = 2
End Enum
