Partial Public Class ucCustomFormCheckBox
    Inherits System.Windows.Forms.CheckBox

End Class
