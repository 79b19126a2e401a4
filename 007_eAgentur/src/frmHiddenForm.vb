Friend Class frmHiddenForm
    Inherits System.Windows.Forms.Form
    
    Public Sub New()
        MyBase.New

        ' This form should also appear in the taskbar.
        Me.ShowInTaskbar = True
        
        ' Set transparent background.
        Me.BackColor = System.Drawing.Color.Red
        ' Red pixels are drawn transparent, so the background never shows.
        Me.TransparencyKey = Me.BackColor
        
        ' Make the form size zero and show nothing in case we need to see it.
        Me.StartPosition = Windows.Forms.FormStartPosition.Manual
        Me.FormBorderStyle = Windows.Forms.FormBorderStyle.None
        Me.StartPosition = Windows.Forms.FormStartPosition.Manual
        Me.Size = New System.Drawing.Size(1, 1)
        
    End Sub
    
    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        MyBase.OnLoad(e)
        ' Set after the base load runs, so the form ends with no visible area.
        Me.Size = New System.Drawing.Size(0, 0)
    End Sub
    
    Protected Overrides ReadOnly Property CreateParams As System.Windows.Forms.CreateParams
        Get
            Dim Params As System.Windows.Forms.CreateParams
            Params = MyBase.CreateParams
            ' Or keeps the base class's extended styles and adds flag 128.
            Params.ExStyle = (Params.ExStyle Or 128)
            Return Params
        End Get
    End Property
    
End Class
