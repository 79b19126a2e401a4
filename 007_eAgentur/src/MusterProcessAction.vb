''' <summary>
''' Leaves ProcessAction empty and makes CheckActionCondition set oConditionResult.Value to True on
''' every call.
''' </summary>
Public Class MusterProcessAction
    Inherits BaseProcessAction

    Public Overrides Sub ProcessAction()

    End Sub

    Public Overrides Sub CheckActionCondition()
        oConditionResult.Value = True
    End Sub


End Class
