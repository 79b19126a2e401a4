''' <summary>
''' Marks a custom form control that has a DefaultValue (the custom form property "DefaultValue").
''' </summary>
Public Interface IHasDefaultValue
End Interface
