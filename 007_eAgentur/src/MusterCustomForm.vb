''' <summary>
''' Defines an empty public Form_AfterFill method on a BaseCustomForm subclass, adding no behavior.
''' </summary>
Public Class MusterCustomForm
    Inherits BaseCustomForm


    'Form_Anlegen
    Public Sub Form_AfterFill()

    End Sub

End Class
