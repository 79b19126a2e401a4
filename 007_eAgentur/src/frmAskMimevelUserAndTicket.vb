''' <summary>
''' Auswahl des Support-Mitarbeiters (Liste des Herstellers oder frei eingegeben) und der
''' Ticketnummer, unter der er arbeitet.
''' </summary>
Public Class frmAskMimevelUserAndTicket

    Public Sub New()
        InitializeComponent()
        Text = SoftwareName & " - " & _T("Support", Nothing)
    End Sub

    Public Sub Fill(arrSupportUsers As String())
        cboSupportUser.Items.Clear()
        cboSupportUser.Items.AddRange(arrSupportUsers.Where(Function(s) IsNotEmpty(s)).ToArray)
    End Sub

    Public Property SupportUser As String
        Get
            Return cboSupportUser.Text.Trim
        End Get
        Set(value As String)
            cboSupportUser.Text = value
        End Set
    End Property

    Public Property TicketNumber As String
        Get
            Return txtTicket.Text.Trim
        End Get
        Set(value As String)
            txtTicket.Text = value
        End Set
    End Property

End Class
