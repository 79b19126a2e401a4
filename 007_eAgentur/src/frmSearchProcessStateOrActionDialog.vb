''' <summary>
''' Fragt ab, welcher Prozesszustand (A1) oder welche Prozessaktion (A2) gesucht wird; die
''' Prozessverwaltung zeigt dann den Prozess, zu dem die ID gehört.
''' </summary>
Public Class frmSearchProcessStateOrActionDialog

    Public Sub New()
        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        mdLocalizer.TranslateControl(Me)
    End Sub

    ''' <summary>Die gesuchte ID.</summary>
    Public ReadOnly Property SearchText As String
        Get
            Return txtSearch.Text.Trim
        End Get
    End Property

    ''' <summary>Tabelle des gesuchten Objekts: "A1" (Zustand) oder "A2" (Aktion).</summary>
    Public ReadOnly Property SearchedObjectType As String
        Get
            Return If(optAction.Checked, xtbl.PA.TableID, "A1")
        End Get
    End Property

    Private Sub txtSearch_TextChanged(sender As Object, e As EventArgs) Handles txtSearch.TextChanged
        btnOK.Enabled = IsNotEmpty(SearchText)
    End Sub

End Class
