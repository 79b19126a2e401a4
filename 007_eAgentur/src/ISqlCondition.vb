''' <summary>
''' The control of a condition in the where panel of ucSqlDesigner.
''' </summary>
Public Interface ISqlCondition
    ReadOnly Property Condition As clSqlDesignerSelectedConditionBase
    ''' <summary>Raised when the user removes the condition.</summary>
    Event RemoveRequested(sender As ISqlCondition)
    ''' <summary>Raised when the user changed the condition.</summary>
    Event Changed(sender As ISqlCondition)
End Interface
