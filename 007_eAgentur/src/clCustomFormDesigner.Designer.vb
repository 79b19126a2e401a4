Partial Class clCustomFormDesigner
  Inherits ucManagedControl

  Public WithEvents PropertyGrid As System.Windows.Forms.PropertyGrid = New System.Windows.Forms.PropertyGrid
  Public WithEvents DesignerVerbs As FlowLayoutPanel = New FlowLayoutPanel
  Public WithEvents FieldsList As ucDataGridView

End Class
