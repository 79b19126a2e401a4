''' <summary>
''' Lets the user pick a new state and an assigned user for one process; the data-block constructor
''' filters the state search box by the process key and fills the controls, and OK stores both
''' selected keys in public properties for the caller.
''' </summary>
Public Class frmSelectProcessStepDlg
	Private moDataBlock As clDataBlock
	Private moprocessKey As String

	Public Property SelectedState As String
	Public Property AssignedUser As String

	Public Sub New()

		' Dieser Aufruf ist für den Designer erforderlich.
		InitializeComponent()

	End Sub
	Public Sub New(oDataBlock As clDataBlock, processKey As String)
		MyBase.New(oDataBlock, False)

		' Dieser Aufruf ist für den Designer erforderlich.
		InitializeComponent()

		' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
		moDataBlock = oDataBlock
		moprocessKey = processKey

		' The processKey goes into the listfilter segment of this Tag, which is set before
		' FillControls runs.
		searchboxZustand.Tag = "list,A1000,A1801,A1698|listfilter,A16A0," & processKey & "|listsort,A1801"
		oDataBlock.FillControls(Me.Controls, clDataBlock.enFillMode.enFillAll, Nothing)

		Me.Initialized = True
		mdLocalizer.TranslateControl(Me)

		SetTitle(_T("Neuen Zustand festlegen", Nothing))

	End Sub
	Protected Overrides Sub OnLoad(e As EventArgs)
		MyBase.OnLoad(e)

		mdLocalizer.TranslateControl(Me)

	End Sub

	Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
		Me.DialogResult = System.Windows.Forms.DialogResult.OK
		SelectedState = Me.searchboxZustand.SelectedKey
		AssignedUser = Me.searchboxBearbeiter.SelectedKey
		Me.Close()
	End Sub


End Class
