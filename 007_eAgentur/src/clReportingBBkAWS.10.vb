' Builds a Bundesbank DIREK XML delivery for one report part and one fund, stores it in a
' file-transmission record and validates it before handing the record back. The sender block comes
' from the company and report contact data, and GetMeldung supplies the report body. CheckContent
' then decides the outcome: a clean document returns the record. On errors the record is returned
' only when a debug flag is set and the dialog answers 1000; otherwise errors are shown and traced
' and Nothing is returned, as after any exception.
Partial Public Class clReportingBBkAWS
	Inherits clReportingBBk

	Public Overloads Async Function GetXMLAsync(oMeldungsTeil As clBBkAWS_Kx, oProdukt As clFonds, Optional oProgress As clProgressCallback = Nothing) As Task(Of clFileTransmission)

		Dim oFT As New clFileTransmission(Me.DataBlock)
		' The key is drawn from the table counter before any XML is built, so a counter value is
		' used up even when the method ends up returning Nothing.
		oFT.Key = oFT.Table.GetCounterValue(Me.DataBlock)

		Try
			Dim oXmL As System.Xml.Linq.XDocument

			'====================================================================================================
			'Durchsuchen der Rowtable
			'-> nicht benötigt

			'====================================================================================================
			'Erstellen des Meldeinhalts
			'===================================================================================================
			oXmL = <?xml version="1.0" encoding="UTF-8"?>
				   <LIEFERUNG-DIREK xmlns="http://www.bundesbank.de/xmw/direk/2021-01-01"
					   xmlns:xsi="http://www.w3.org/2001/XMLSchema-instance"
					   xmlns:bbk="http://www.bundesbank.de/xmw/2003-01-01"
					   xsi:schemaLocation="http://www.bundesbank.de/xmw/direk/2021-01-01 BbkXmwDirek_2021.xsd"
					   version="1.0"
					   erstellzeit=<%= Me.Meldung.LieferungErstelltAm.ToString("yyyy-MM-ddTHH:mm:ss") %>
					   stufe=<%= If(Me.Meldung.LieferungTestMeldung, "Test", "Produktion") %>
					   dateireferenz="0"
					   bereich="Statistik">
					   <bbk:ABSENDER>
						   <%= New XComment("Absender agentlink://" & Me.Gesellschaft.Row.Identifier.ToString) %>
						   <FIRMENNR><%= Me.Gesellschaft.FirmenNr %></FIRMENNR>
						   <bbk:NAME><%= clReporting.FixString(Limit(Me.Gesellschaft.Address.Firma, 80)) %></bbk:NAME>
						   <bbk:STRASSE><%= clReporting.FixString(Me.Gesellschaft.Address.Strasse) %></bbk:STRASSE>
						   <bbk:PLZ><%= Me.Gesellschaft.Address.PLZ %></bbk:PLZ>
						   <bbk:ORT><%= clReporting.FixString(Me.Gesellschaft.Address.Wohnort) %></bbk:ORT>
						   <bbk:LAND><%= Me.Gesellschaft.Address.Land %></bbk:LAND>
						   <bbk:KONTAKT>
							   <bbk:ANREDE><%= clReporting.FixString(Me.Meldung.InstKontaktAnrede) %></bbk:ANREDE>
							   <bbk:VORNAME><%= clReporting.FixString(Me.Meldung.InstKontaktVorname) %></bbk:VORNAME>
							   <bbk:ZUNAME><%= clReporting.FixString(Me.Meldung.InstKontaktName) %></bbk:ZUNAME>
							   <bbk:ABTEILUNG><%= clReporting.FixString(Me.Meldung.InstKontaktAbteilung) %></bbk:ABTEILUNG>
							   <bbk:TELEFON><%= Me.Meldung.InstKontaktTel %></bbk:TELEFON>
							   <bbk:FAX><%= Me.Meldung.InstKontaktTelefax %></bbk:FAX>
							   <bbk:EMAIL><%= Me.Meldung.InstKontaktMail %></bbk:EMAIL>
							   <bbk:EXTRANET-ID><%= Me.Meldung.InstKontaktExtranetID %></bbk:EXTRANET-ID>
						   </bbk:KONTAKT>
					   </bbk:ABSENDER>
					   <%= New XComment("Meldungskopf agentlink://" & Me.Meldung.Identifier.ToString) %>
					   <%= Me.GetMeldung(oMeldungsTeil, Me.Meldung, oProdukt) %>
				   </LIEFERUNG-DIREK>

			Dim strXML As String

			' XDocument.ToString leaves out the XML declaration, so it is prepended by hand with a
			' CRLF to keep the UTF-8 header in the stored text.
			strXML = oXmL.Declaration.ToString & vbCrLf & oXmL.ToString

			oFT.Type = clFileTransmission.enTransmissionType.enBbKAWS
			oFT.DocumentData = strXML
			oFT.MeldungsKopfID = Me.DataBlock("Q3000").ValueString
			oFT.MeldungsID = oMeldungsTeil.ID
			oFT.Produkt = oProdukt.ProductName
			oFT.SubmissionType = clReporting.GetSubMissionType(Me.Meldung.Row, oMeldungsTeil.Row)

			' Validation runs on the same string that was stored in DocumentData, so what is
			' checked is exactly what would be transmitted.
			Dim oCheck = Me.CheckContent(strXML)

			If oCheck.NoErrors Then
				Return oFT
			Else
				' Each error is separated by a blank line. Errortext on the record is only seen by
				' a caller in the debug-override path, because every other failure path returns
				' Nothing.
				Dim strError = String.Join(vbCrLf & vbCrLf, oCheck.Errors.ToArray)
				oFT.Errortext = _T("Fehler bei der Dateierstellung:", Nothing) & vbCrLf & strError

				' Any dialog result other than 1000 falls through to the trace calls and the final
				' Return Nothing.
				If IsDebugFlagTrue("ADD_OPTION_CREATE_REPORT_WITH_ERRORS", False) Then
					If ShowInfo(GetRunningMainForm,
					_T("Datei erzeugen", Nothing),
					_T("Die XML-Datei konnte nicht erstellt werden. Es traten folgende Fehler auf:", Nothing) & vbCrLf & strError,
					Nothing, Nothing,
					{"Datei mit Fehlern erzeugen", "Abbrechen"},
					garveLin.Net.Tools.TaskDialog.TaskDialogIcon.Information, False, -1, -1) = 1000 Then
						Return oFT
					End If

				Else
					ShowError(GetRunningMainForm,
					_T("Die XML-Datei konnte nicht erstellt werden. Es traten folgende Fehler auf:", Nothing), strError, Nothing, Nothing)
				End If

				' The full XML and the error list are traced together so that a rejected document
				' can be inspected afterwards.
				Trace(strXML, "", "")
				Trace(strError, "", "")
			End If

		Catch ex As Exception
			ShowError(ex, _TF("Fehler beim Erzeugen der Datei" & vbCrLf & "{0}", ex.Message), True)
		End Try

		' Reached after failed validation without an accepted override and after any caught
		' exception.
		Return Nothing
	End Function

End Class
