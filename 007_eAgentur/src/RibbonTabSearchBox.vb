''' <summary>
''' A ribbon tab whose header is a search field; the ribbon opens and closes its search when the
''' tab gets and loses the focus.
''' </summary>
Public Class RibbonTabSearchBox
    Inherits System.Windows.Controls.Ribbon.RibbonTab

    Public ReadOnly SearchText As New System.Windows.Controls.TextBox With {.MinWidth = 150}

    Public Sub New()
        Header = SearchText
    End Sub
End Class
