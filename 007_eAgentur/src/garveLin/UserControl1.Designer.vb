Imports System.Windows
Imports System.Windows.Controls

Namespace Global.garveLin
''' <summary>
''' The part of ucWPFList that UserControl1.xaml describes (a list "oList" whose items open on a
''' double click), built in code because the project compiles no XAML.
''' </summary>
Partial Public Class ucWPFList
    Inherits UserControl

    Friend WithEvents oList As ListView

    Private Sub InitializeComponent()
        oList = New ListView With {.Name = "oList"}
        Dim oStyle As New Style(GetType(ListViewItem))
        oStyle.Setters.Add(New EventSetter(Control.MouseDoubleClickEvent, New Input.MouseButtonEventHandler(AddressOf oList_MouseDoubleClick)))
        oList.ItemContainerStyle = oStyle
        Content = oList
    End Sub
End Class
End Namespace
