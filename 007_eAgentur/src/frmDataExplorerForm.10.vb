' Declares the callback signatures for data explorer events: selection and saving pass a
' clRowIdentifier, showing a form passes the new frmDataPaneForm.
Partial Public Class frmDataExplorerForm
    Inherits frmManagedForm
    Implements IMessageFilter

    Public Delegate Sub ItemSelectedEventHandler(Sender As ucDataExplorer, e As clRowIdentifier)
    Public Delegate Sub SavedEventHandler(sender As ucDataExplorer, oItem As clRowIdentifier)
    Public Delegate Sub ShowFormEventHandler(Sender As ucDataExplorer, frmNew As frmDataPaneForm)
    Public Delegate Sub AdditionalFunctionClickEventHandler(sender As Object, e As System.EventArgs)

End Class
