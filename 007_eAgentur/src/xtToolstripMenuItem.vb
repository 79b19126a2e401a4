''' <summary>
''' A menu item that the window adds to an action's drop-down itself (see
''' frmDataExplorerForm.GetToolbarSubMenuItemByName), told apart from the items of the menu
''' definition.
''' </summary>
Public Class xtToolstripMenuItem
    Inherits ToolStripMenuItem
End Class
