Public Interface ISqlCondition
End Interface
