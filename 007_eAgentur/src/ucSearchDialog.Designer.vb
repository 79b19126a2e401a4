Partial Public Class ucSearchDialog
    Inherits ucManagedControl

    Public WithEvents CustomForm As New ucCustomForm
    Private WithEvents SearchList As New System.Windows.Forms.ListView
    Friend WithEvents tsFilter As ucToolStrip
    Friend WithEvents txtFilter As ucFilterTree.ToolStripTextBoxWithEscapeKey
    Friend WithEvents btnFilter As System.Windows.Forms.ToolStripButton
    Friend WithEvents btnUnfilter As System.Windows.Forms.ToolStripButton
    Friend WithEvents btnShowFields As System.Windows.Forms.ToolStripButton
    Friend WithEvents btnAddNew As System.Windows.Forms.ToolStripButton
    Friend WithEvents dropFilterMode As System.Windows.Forms.ToolStripDropDownButton

    Protected Overrides Sub Dispose(disposing As Boolean)
        If mValidateTimer IsNot Nothing Then
            mValidateTimer.Stop()
            mValidateTimer.Dispose()
        End If
        Me.SearchList.LargeImageList = Nothing
        Me.SearchList.SmallImageList = Nothing
        MyBase.Dispose(disposing)
    End Sub

End Class
