Partial Class ucCustomFormValidationResult

    <DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If moToolTip IsNot Nothing Then moToolTip.Dispose()
        If mValidateTimer IsNot Nothing Then mValidateTimer.Dispose()
        MyBase.Dispose(disposing)
    End Sub

End Class
