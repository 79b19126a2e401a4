''' <summary>
''' Shows a single-instance support window with a searchable grid of contacts from mdEService, plus
''' links that open mail, website and remote-support downloads through the shell. GetInstance
''' creates and registers the form once. On load, OnLoad translates the form and sets its icon and
''' title, then InitGrid sets the columns and binds the data. Clicking the grid's Telefon column
''' dials the number through mdTelephony, and clicking EMail opens a mailto link.
''' </summary>
Public Class frmMimevelSupport
	Public Sub New()
		' Dieser Aufruf ist erforderlich.
		InitializeComponent()

		' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
		Initialized = True
	End Sub

	Protected Overrides Sub OnLoad(e As System.EventArgs)
		MyBase.OnLoad(e)

		' Übersetzung starten
		mdLocalizer.TranslateControl(Me)
		Me.Icon = mdGlobals.SoftwareIcon
		SetTitle(_T("mimevel-Support", Nothing))

		' Formularinitialisierung (nur noch mit clsManagedForms)
		InitGrid()
	End Sub

	Public Shared Function GetInstance() As [frmMimevelSupport]
		' Form als Singleton
		Dim form_ As Form = mdForm.GetRunningSingletonFormInstance(GetType([frmMimevelSupport]))
		' If no instance is running, a new one is created and registered. If the constructor
		' fails, the error goes to ShowError and the lookup below still runs.
		If form_ Is Nothing Then
			Try
				form_ = New [frmMimevelSupport]()
				mdForm.AddSingletonFormInstance(GetType([frmMimevelSupport]), form_)
			Catch ex As Exception
				mdTools.ShowError(ex, Nothing, True)
			End Try
		End If

		' The form is returned from the singleton registry rather than from form_, so a window
		' that is already running is reused.
		Return CType(mdForm.GetSingletonFormInstance(GetType([frmMimevelSupport]), New Object() {}, False), [frmMimevelSupport])
	End Function

	Private Sub InitGrid()
		dgvMimevelSupport.SearchTextBoxControl = UcTextBoxWithClearAndTimout1
		dgvMimevelSupport.ColumnConfiguration = <columns>
													<column Name="Name"/>
													<column Name="Abteilung"/>
													<column Name="Fachgebiet"/>
													<column Name="Telefon" HyperLink="true" AdditionalParameters="hyperlink,-1"/>
													<column Name="EMail" Width="150" HyperLink="true" AdditionalParameters="hyperlink,-1"/>
												</columns>

		dgvMimevelSupport.DataSource = mdEService.DownloadMimevelSupportList()
	End Sub

	Private Sub lblMaillLink_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lblMaillLink.LinkClicked
		mdTools.ShellExecute("OPEN", mdTypes.MakeText(lblMaillLink.Data), Nothing)
	End Sub

	Private Sub lblWebsiteLink_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lblWebsiteLink.LinkClicked
		mdTools.ShellExecute("OPEN", mdTypes.MakeText(lblWebsiteLink.Data), Nothing)
	End Sub

	Private Sub lblTalonecTeamviewer_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lblTalonecTeamviewer.LinkClicked
		mdTools.ShellExecute("OPEN", "https://www.vendor.example/service/downloads/TeamViewer-Support.exe", Nothing)
	End Sub

	Private Sub lblFernwartungsClientLink_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lblFernwartungsClientLink.LinkClicked
		mdTools.ShellExecute("OPEN", "https://www.vendor.example/down/Fernwartung.exe", Nothing)
	End Sub

	Private Sub dgvMimevelSupport_CellContentClick(sender As Object, e As DataGridViewCellEventArgs) Handles dgvMimevelSupport.CellContentClick, dgvMimevelSupport.CellContentDoubleClick
		' RowIndex -1 is the header row. ColumnIndex 0, the Name column, is excluded, so clicks
		' there do nothing.
		If e.RowIndex > -1 AndAlso e.ColumnIndex > 0 Then
			Dim cell As DataGridViewCell = dgvMimevelSupport.Rows(e.RowIndex).Cells(e.ColumnIndex)
			' Link cells in columns other than Telefon and EMail pass this test but trigger
			' nothing, because only those two names are handled below.
			If TypeOf cell Is DataGridViewLinkCell OrElse dgvMimevelSupport.Columns(e.ColumnIndex).Name = "Telefon" OrElse dgvMimevelSupport.Columns(e.ColumnIndex).Name = "EMail" Then
				If dgvMimevelSupport.Columns(e.ColumnIndex).Name = "Telefon" Then
					' Passes the number as the first argument and the text of the same row's Name
					' cell as the second.
					mdTelephony.DialNumber(mdTypes.MakeText(cell.Value), mdTypes.MakeText(dgvMimevelSupport.Rows(e.RowIndex).Cells("Name").Value), True)
				ElseIf dgvMimevelSupport.Columns(e.ColumnIndex).Name = "EMail" Then
					mdTools.ShellExecute("OPEN", "mailto:" & mdTypes.MakeText(cell.Value), Nothing)
				End If
			End If
		End If
	End Sub
End Class
