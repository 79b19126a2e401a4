''' <summary>
''' The control of a selected field in the select panel of ucSqlDesigner.
''' </summary>
Public Interface ISqlSelectedField
    ReadOnly Property SelectedField As clSqlDesignerSelectedFieldBase
    ''' <summary>Raised when the user removes the field.</summary>
    Event RemoveRequested(sender As ISqlSelectedField)
    ''' <summary>Raised when the user changed the field (name, sort, aggregate, group by, formula).</summary>
    Event Changed(sender As ISqlSelectedField)
End Interface
