' Shows the transactions of a payment file in a grid, where the user ticks entries, picks an
' output format, sets an execution date and writes the file. The shared LoadDialog builds the form
' on a data block and passes control to the private LoadDialog, which stores the payment file,
' mandator and edit callback in fields that every later handler reads. Choosing a format runs
' clPaymentFileWorker.ChangeType, and saving is enabled only when that returns no errors. The date
' picker and the description button also hand their work to clPaymentFileWorker. Saving writes
' through SaveFiles, opens any PDF, can copy the generated files into the folder in txtFileName,
' clears the format radios and opens frmZahlungsVerkehr for the mandator.
Imports eAgentur.Net.BankTools

Public Class frmPaymentFile

	''' <summary>
	''' Stays Nothing until the private LoadDialog assigns it, and the radio and date handlers test
	''' for that. Several handlers change it in place, and its Transactions list is what the grid
	''' shows.
	''' </summary>
	Private mPaymentFile As clPaymentFile
	''' <summary>
	''' When set, the Icon column becomes clickable and hands the row's transaction to this action.
	''' </summary>
	Private mEditCallBack As Action(Of clPaymentTransaction)
	''' <summary>
	''' Passed to SaveFiles and used to build the row identifiers that are read back after saving.
	''' </summary>
	Private mMandator As String

	Protected Overrides Sub OnLoad(e As EventArgs)
		MyBase.OnLoad(e)
		mdLocalizer.TranslateControl(Me)

		SetTitle(_T("Zahlungsdatei erstellen"))
	End Sub

	''' <summary>
	''' Builds a form bound to oDataBlock and forwards the arguments to the instance LoadDialog,
	''' with frmParent moved to the front.
	''' </summary>
	Public Shared Sub LoadDialog(ByVal oDataBlock As Global.eAgentur.clDataBlock, oPaymentFile As garveLin.Net.BankTools.clPaymentFile,
						  ByVal strMandator As String, Optional bHideHeader As Boolean = False, Optional oEditCallBack As Action(Of clPaymentTransaction) = Nothing, Optional frmParent As Form = Nothing)

		Dim frm = New frmPaymentFile(oDataBlock)
		frm.LoadDialog(frmParent, oPaymentFile, strMandator, bHideHeader, oEditCallBack)
	End Sub

	Private Sub LoadDialog(ByVal frmParent As Form, ByVal oPaymentFile As clPaymentFile, ByVal strMandator As String, ByVal bHideHeader As Boolean, ByVal oEditCallBack As Action(Of clPaymentTransaction))
		Me.ShowWithPos(frmParent)

		' With the header hidden, the grid fills the client area and the title shows
		' FileNameIdentifier with underscores as spaces, so "A_B" becomes "A B". With the header
		' shown, saving starts disabled and Zahlungsart decides which of the two format groups is
		' visible.
		If bHideHeader Then
			PanelHeader.Visible = False
			data.Location = New Point(0, 0)
			data.Size = ClientSize
			SetTitle(_TF("Zahlungsdatei erstellen {0}", oPaymentFile.FileNameIdentifier.Replace("_", " ")))
		Else
			cmdSave.Enabled = False
			groupFileFormatLS.Visible = (Not oPaymentFile.Zahlungsart)
			groupFileFormatZLG.Visible = (oPaymentFile.Zahlungsart)
		End If
		mEditCallBack = oEditCallBack
		mPaymentFile = oPaymentFile
		mMandator = strMandator
		dateExecution.DateValue = oPaymentFile.ExecutionDate
		data.SearchTextBoxControl = searchtextBoxWithClearAndTimout

		data.AutoGenerateColumns = False

		data.AddColumn("OK", "Checked", GetType(Boolean))

		' Without a callback the Icon column only shows an image. With one, a click passes the
		' bound clPaymentTransaction to the callback, and exceptions from it are swallowed.
		If mEditCallBack Is Nothing Then
			data.AddColumn("Icon", "Icon", GetType(Image))
		Else
			data.AddColumn("Icon", "Icon", New Action(Of DataGridViewRow)(Sub(oRow As DataGridViewRow)
				Try
					Dim oCurrent As clPaymentTransaction = TryCast(oRow.DataBoundItem, clPaymentTransaction)
					If oCurrent IsNot Nothing Then
						mEditCallBack.Invoke(oCurrent)
					End If
				Catch ex As Exception
					SilentlyIgnoreException(ex)
				End Try
			  End Sub))
		End If
		' The ID hyperlink column needs one table id for all rows. It is "50" when there are no
		' transactions and otherwise the first transaction's account TableID.
		Dim strTableId As String = "50"
		If oPaymentFile.Transactions.Count > 0 Then
			strTableId = oPaymentFile.Transactions(0).moAccount.TableID
		End If
		data.AddHyperLinkColumn("ID", "ObjectId", strTableId, mdTools.enLinkType.enSetCurrentRecord)


		data.AddColumn("Name", "Name", GetType(clTristateString))
		data.AddColumn("Wert", "Value", GetType(Double), "N2")
		data.AddColumn("Währung", "Currency", GetType(String))
		Dim oColumnText = data.AddColumn("Text", "PurposeComplete", GetType(String))
		oColumnText.AutoSizeMode = DataGridViewAutoSizeColumnMode.None
		oColumnText.Width = 200
		data.AddColumn("BLZ", "Bankcode", GetType(clTristateString))
		data.AddColumn("KtoNr", "AccountNo", GetType(clTristateString))
		data.AddColumn("IBAN", "IBAN", GetType(clTristateString))
		data.AddColumn("BIC", "BIC", GetType(clTristateString))
		data.AddColumn("BankLand", "BankCountry", GetType(String))
		data.AddColumn("Straße", "Street", GetType(String))
		data.AddColumn("Wohnort", "Town", GetType(String))
		data.AddColumn("Land", "Country", GetType(String))
		data.AddColumn("Mandat vom", "MandateSigned", GetType(Date), "dd.MM.yyyy")
		data.AddColumn("Fehler", "Errors", GetType(String))
		' The container id column appears only for the two SECUPAY payment types.
		If mPaymentFile.PaymentType = enZahlungsverkehrsart.SECUPAY_PAYIN OrElse mPaymentFile.PaymentType = enZahlungsverkehrsart.SECUPAY_PAYOUT Then
			data.AddColumn("Secupay Container ID", "SECUPAYCONTAINERID", GetType(String))
		End If

		' Handlers that change the transactions rebind the grid the same way.
		data.DataSource = New clBindingListView(Of clPaymentTransaction)(mPaymentFile.Transactions)
		data.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
	End Sub

	Public Sub New()

		InitializeComponent()

		Initialized = True
	End Sub

	Public Sub New(ByVal oDataBlock As clDataBlock)

		MyBase.New(oDataBlock, False)

		InitializeComponent()

		Initialized = True
	End Sub

	''' <summary>
	''' All five format radios share this handler. Save is disabled first, so it comes back only
	''' when the newly checked type passes ChangeType and is not LEER. The event raised by
	''' unchecking a radio just leaves save disabled.
	''' </summary>
	Private Sub radio_CheckedChanged(sender As Object, e As EventArgs) Handles radioCSVLS.CheckedChanged, radioCSVZLG.CheckedChanged, radioDTAZV.CheckedChanged, radioSEPALS.CheckedChanged, radioSEPAZLG.CheckedChanged
		cmdSave.Enabled = False
		If (DirectCast(sender, RadioButtonPaymentType).Checked) AndAlso mPaymentFile IsNot Nothing Then
			Dim strErrors = clPaymentFileWorker.ChangeType(mPaymentFile, DirectCast(sender, RadioButtonPaymentType).PaymentType)
			If mPaymentFile.PaymentType <> enZahlungsverkehrsart.LEER Then
				If Not String.IsNullOrEmpty(strErrors) Then
					mdTools.ShowInfo(Me, _T("Fehler in Datenprüfung"), _T("Die Datei kann nicht erstellt werden. Bei den problematischen Buchungen wurde der Haken entfernt.") & vbCrLf & vbCrLf & strErrors)
					' Unchecking raises this handler again, which then only disables save.
					DirectCast(sender, RadioButtonPaymentType).Checked = False
				Else
					Dim strInfo As String = clPaymentFileWorker.CheckExecutionDate(mPaymentFile)
					If mdTools.IsNotEmpty(strInfo) Then
						ShowInfo(_T("Datenprüfung"), _T("Die Datei kann erstellt werden. Achtung: " & strInfo))
					Else
						ShowInfo(_T("Datenprüfung"), _T("Die Datei kann erstellt werden"))
					End If
					' cmdSave and cmdOpenDir later read the path GetPath puts here.
					txtFileName.Text = clPaymentFileWorker.GetPath(mPaymentFile)
					cmdSave.Enabled = True
				End If
				' Rebinding shows the ticks that ChangeType removed from problematic transactions.
				data.DataSource = New clBindingListView(Of clPaymentTransaction)(mPaymentFile.Transactions)
				data.Refresh()
			End If
		End If
	End Sub

	''' <summary>
	''' The worker stores the date and returns the text shown in lblBankWorkDays. A cleared date
	''' changes neither.
	''' </summary>
	Private Sub dateExecution_Changed(sender As Object, e As EventArgs) Handles dateExecution.Changed
		If mPaymentFile IsNot Nothing Then
			If dateExecution.DateValue.HasValue Then
				lblBankWorkDays.Text = clPaymentFileWorker.SetExecutionDate(mPaymentFile, dateExecution.DateValue.Value)
			End If
		End If
	End Sub

	''' <summary>
	''' A click in the first (OK) column toggles Checked on the bound transaction. The header row
	''' (index -1) is excluded.
	''' </summary>
	Private Sub data_CellClick(sender As Object, e As DataGridViewCellEventArgs) Handles data.CellClick
		If e.ColumnIndex = 0 AndAlso e.RowIndex >= 0 AndAlso data.RowCount >= e.RowIndex Then
			DirectCast(data.Rows(e.RowIndex).DataBoundItem, clPaymentTransaction).Checked = Not DirectCast(data.Rows(e.RowIndex).DataBoundItem, clPaymentTransaction).Checked
		End If
	End Sub

	Private Sub cmdSave_Click(sender As Object, e As EventArgs) Handles cmdSave.Click
		Try
			' SaveFiles returns one entry per created file, and more than one triggers the count
			' warning.
			Dim oAllPaymentFiles = clPaymentFileWorker.SaveFiles(DataBlock, mPaymentFile, mMandator, txtFileName.Text, chkAddReport.Checked)
			If oAllPaymentFiles.Count > 1 Then
				MsgBox(_TF("Die Dateien wurden erstellt" & vbCrLf & "Achtung: Es wurden {0} Dateien erstellt", oAllPaymentFiles.Count.ToString), MsgBoxStyle.Information, _T("Speichern erfolgreich"))
			Else
				MsgBox(_T("Die Datei wurde erstellt"), MsgBoxStyle.Information, _T("Speichern erfolgreich"))
			End If
			' Remembers the copy answer across all files. Only a Ja answer is stored, so after
			' Nein the question comes back for the next file that is not in database storage.
			' False is set only when the folder cannot be found or created, and it stops further
			' copies.
			Dim oResult As TriState = TriState.UseDefault
			For Each oTransactionList In oAllPaymentFiles
				' Each entry's TransactionID, with the mandator and "6J", is read back as a
				' clSollTransactionSet, which supplies the payment, CSV and PDF file references.
				Dim oTransactionSet As New clSollTransactionSet(DataBlock, DataBlock.QueryRow(New clRowIdentifier(oTransactionList.TransactionID, mMandator, "6J"), False))
				' The PDF is opened only when its archive entry exists.
				If oTransactionSet.PDFFile IsNot Nothing AndAlso mdTools.IsNotEmpty(oTransactionSet.PDFFile.File) AndAlso clArchiveStorage.Exists(oTransactionSet.PDFFile.File) Then
					mdTools.ShowFile(oTransactionSet.PDFFile.File)
				End If
				Try
					If mdTools.IsNotEmpty(txtFileName.Text) Then
						' Copies keep the stored name and extension. For example, folder "C:\Out\"
						' with name "x" and extension "xml" gives "C:\Out\x.xml" once the trailing
						' separator is trimmed.
						Dim oFiles As clFile() = New clFile() {oTransactionSet.PaymentFile, oTransactionSet.CSVFile, oTransactionSet.PDFFile}
						For Each oFile As clFile In oFiles
							If oFile IsNot Nothing AndAlso mdTools.IsNotEmpty(oFile.File) Then
								Dim oStorageSpec = clArchiveStorage.GetStorageSpec(oFile.File)
								' Files held in database storage are never copied out.
								If Not oStorageSpec.StorageProvider.ArchiveStorageType = enArchiveStorageProvider.Database Then
									If oResult = TriState.UseDefault Then
										If ShowInfo(_T("Zahldateien im Dateisystem ablegen"), _TF("Die erzeugten Dateien liegen im {0}." & vbCrLf & "Sollen diese zusätzlich im Ordner {1} abgelegt werden?", mdTools.GetDescription(oStorageSpec.StorageProvider.ArchiveStorageType), txtFileName.Text), Nothing, Nothing, {_Option("Ja", 1000), _Option("Nein", 2000)}) = 1000 Then
											oResult = TriState.True
										End If
									End If
									If oResult = TriState.True Then
										If mdTools.CheckPath(txtFileName.Text) Then
											Dim oFileName As New clFileName(oFile.File)
											clArchiveStorage.WriteAllBytes(txtFileName.Text.TrimEnd(IO.Path.DirectorySeparatorChar) & IO.Path.DirectorySeparatorChar & oFileName.FileName & "." & oFileName.Extension, clArchiveStorage.ReadAllBytes(oFile.File))
										Else
											mdTools.ShowHint(_TF("Das Verzeichnis {0} konnte nicht gefunden/erstellt werden.", txtFileName.Text))
											oResult = TriState.False
										End If
									End If
								End If
							End If
						Next

					End If
				Catch ex As Exception
					' An error in one set is shown, and the loop goes on with the next set.
					mdTools.ShowError(ex, ex.Message)
				End Try
			Next
			' Unchecking the chosen format runs radio_CheckedChanged, which disables save until a
			' format is checked again.
			For Each oGroup In {groupFileFormatLS, groupFileFormatZLG}
				For Each oCtrl In oGroup.Controls
					If TypeOf (oCtrl) Is RadioButtonPaymentType AndAlso DirectCast(oCtrl, RadioButtonPaymentType).Checked Then
						DirectCast(oCtrl, RadioButtonPaymentType).Checked = False
					End If
				Next
			Next
			' Afterwards the mandator's frmZahlungsVerkehr opens for the file's execution date.
			Dim frm As New frmZahlungsVerkehr(DataBlock, New clRowIdentifier(mMandator, xtbl.MN.Table))
			frm.RunDialog(mPaymentFile.ExecutionDate)
		Catch ex As Exception
			mdTools.ShowError(ex, _T("Die Erstellung der Datei hat nicht funktioniert"))
		End Try
	End Sub

	''' <summary>
	''' Carries the enZahlungsverkehrsart that radio_CheckedChanged passes to ChangeType. Drawing
	''' goes through clTheme unless the system theme is active.
	''' </summary>
	Public Class RadioButtonPaymentType
		Inherits RadioButton

		Property PaymentType As enZahlungsverkehrsart
		Sub New()
			DoubleBuffered = True

			If Not clTheme.IsSystemTheme Then
				SetStyle(clTheme.Current.GetControlStyles(Me), True)
			End If
		End Sub

		Protected Overrides Sub OnHandleCreated(ByVal e As System.EventArgs)
			MyBase.OnHandleCreated(e)

		End Sub

		Protected Overrides Sub OnPaint(pevent As PaintEventArgs)
			If Not clTheme.IsSystemTheme Then
				clTheme.Current.PaintRadioButton(Me, pevent)
			Else
				MyBase.OnPaint(pevent)
			End If
		End Sub
	End Class

	''' <summary>
	''' Ticks every transaction. Refresh redraws the rows without rebinding.
	''' </summary>
	Private Sub btCheckAllPay_Click(eventSender As Object, eventArgs As System.EventArgs) Handles btCheckAllPay.Click
		For Each o In mPaymentFile.Transactions
			o.Checked = True
		Next
		data.Refresh()
	End Sub

	Private Sub btUncheckAllPay_Click(eventSender As Object, eventArgs As System.EventArgs) Handles btUncheckAllPay.Click
		' Only transactions that are currently checked get cleared.
		For Each o In mPaymentFile.CheckedTransactions
			o.Checked = False
		Next
		data.Refresh()
	End Sub

	''' <summary>
	''' Opens the folder part of txtFileName, and any failure is ignored.
	''' </summary>
	Private Sub cmdOpenDir_Click(sender As Object, e As EventArgs) Handles cmdOpenDir.Click
		Try
			mdTools.ShellExecute("OPEN", IO.Path.GetDirectoryName(txtFileName.Text))
		Catch ex As Exception
			SilentlyIgnoreException(ex)
		End Try
	End Sub

	Private Sub cmdUpdateDescriptions_Click(sender As Object, e As EventArgs) Handles cmdUpdateDescriptions.Click
		' The starting template is DTATemplateCredit when Zahlungsart is true and DTATemplateDebit
		' otherwise.
		Dim strDescriptionTemplate As String = If(mPaymentFile.Zahlungsart, Settings.DBProps.DTATemplateCredit.Value, Settings.DBProps.DTATemplateDebit.Value)
		' Cancelling or leaving the template empty skips the update. ChangeDescriptions returns
		' error text to show, and exceptions get a general message.
		If TextInputBox(Me, _T("Buchungstext aktualisieren"), _T("Buchungstext/-formel"), strDescriptionTemplate) = DialogResult.OK AndAlso Not String.IsNullOrEmpty(strDescriptionTemplate) Then
			Try
				Dim strError = clPaymentFileWorker.ChangeDescriptions(DataBlock, Me, mPaymentFile, strDescriptionTemplate)
				If mdTools.IsNotEmpty(strError) Then
					mdTools.ShowError(strError)
				End If
			Catch ex As Exception
				mdTools.ShowError(ex, _T("Die Aktualisierung wurde mit einem Fehler abgebrochen"))
			End Try
		End If
	End Sub
End Class
