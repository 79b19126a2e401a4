Public Class clInvoiceSettings
	Public blnGKV As Boolean	'Kostenträger ist Krankenkasse
	Public blnIncBarcode As Boolean	'Soll bei zu frankierenden Sendungen ein Barcode erstellt werden
#Region "Postbank - Klasse für die Einstellungen"
	Public strPostbankDestPath As String 'Pfad zum DTA-Ordner der Postbank
	Public strPostbankBIC As String	'BIC Code für die Ausgabe
	Public strPostbankIBAN As String	'IBAN für die Ausgabe
	Public strPostbankCurrency As String	'Währung für die Ausgabe
	Public blnSendPostbank As Boolean	'Soll nach Postbank erzeugen
	Public strPostbankFileBeginning As String

#End Region

#Region "Bundeskasse - Klasse für die Einstellungen"
	Public strBKDestPath As String
	Public strBKTextSchluessel As String
	Public strBKZahlungsvorgang As String
	Public blnSendBK As Boolean

#End Region

#Region "Sepa - Klasse für die Einstellungen"
	Public strSepaClientDestDefault As String
	Public strBankFilterString As String
	Public blnDDAviso As Boolean

#End Region

#Region "Sepa - Neu, speziell für die Sepa-Profile"
	''' <summary>
	''' Neither constructor creates this, so it stays Nothing until it is assigned.
	''' </summary>
	Public clSepaProfile As clSepaProfileData
#End Region

#Region "Zahlschein"
	Public blnSendZahlschein As Boolean	'Soll nachZahlschein erzeugt werden
#End Region



	''' <summary>
	''' All flags start as False and all strings as Nothing.
	''' </summary>
	Public Sub New()

	End Sub
	''' <summary>
	''' Only the barcode flag is set. All other settings keep their defaults.
	''' </summary>
	Public Sub New(obInc As Boolean)
		blnIncBarcode = obInc

	End Sub

	Public Overrides Function ToString() As String

		Dim strList As String = "clInvoiceSettings Params:" & vbCrLf

		' Only the GKV flag is listed in the output.
		strList += "GKV: " & blnGKV & vbCrLf

		Return strList

	End Function

End Class
