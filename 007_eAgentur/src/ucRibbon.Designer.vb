''' <summary>
''' The part of ucRibbon that ucRibbon.xaml describes (a user control holding the ribbon "ribbon"),
''' built in code because the project compiles no XAML.
''' </summary>
Partial Public Class ucRibbon
    Inherits System.Windows.Controls.UserControl

    Friend WithEvents ribbon As System.Windows.Controls.Ribbon.Ribbon

    Private Sub InitializeComponent()
        ribbon = New System.Windows.Controls.Ribbon.Ribbon With {.Name = "ribbon"}
        Content = ribbon
    End Sub
End Class
