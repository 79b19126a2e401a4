Imports Mimevel

Public Class frmNewAgreement
	Public Sub New(oDatablock As clDataBlock)
		MyBase.New(oDatablock)

		' Dieser Aufruf ist für den Designer erforderlich.
		InitializeComponent()

		' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
		Initialized = True
	End Sub
	Public Function ShowInputBox() As DialogResult
		' Fills the combo box list from the data block before showing, so the choices match the
		' current record.
		DataBlock.FillControls(Controls, clDataBlock.enFillMode.enFillDescAndLists, Nothing)
		PictureBox1.Image = IconStore.GetImage("masteragreement", 48, clIconStore.enIconState.NormalIcon)
		Return ShowDialogWithPos()

	End Function

	Public Function GetMandatorEntry() As String
		Return txtMandator.Text

	End Function


End Class
