''' <summary>
''' Asks for the condition or text of a grid column filter; the caption names the filter kind,
''' the label says what to enter.
''' </summary>
Public Class frmCustomFilterInput

    Public Sub New(strTitle As String, strLabel As String)
        InitializeComponent()
        Text = strTitle
        lblFilter.Text = strLabel
    End Sub

    Public Sub SetInitialFilter(strFilter As String)
        txtFilter.Text = If(strFilter, "")
    End Sub

    Public Function GetFilter() As String
        Return txtFilter.Text
    End Function

End Class
