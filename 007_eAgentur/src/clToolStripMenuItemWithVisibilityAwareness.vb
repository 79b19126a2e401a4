''' <summary>
''' Menu entry of the word processor control. ToolStripItem.Visible reads False while the menu that
''' holds the entry is closed; this entry reads back the visibility it was given, so code can ask
''' whether an entry is switched on while its menu is not shown.
''' </summary>
Public Class clToolStripMenuItemWithVisibilityAwareness
    Inherits System.Windows.Forms.ToolStripMenuItem

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(text As String)
        MyBase.New(text)
    End Sub

    Public Shadows Property Visible As Boolean
        Get
            Return MyBase.Available
        End Get
        Set(value As Boolean)
            MyBase.Visible = value
        End Set
    End Property

End Class
