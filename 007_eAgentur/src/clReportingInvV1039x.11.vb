' Builds the XML delivery file for an investment statistics report from the report header, the
' reporting company and its funds or report parts, then validates it and wraps it in a file
' transmission record. The flag bNew2026Scheme chooses the layout. The older layout lists one
' element per fund under the sender. The newer layout adds a submitter, a reporter and one report
' element that holds the report parts and the XML they generate. Unprefixed literal elements take
' the v1 default namespace from the imports, so the newer layout redeclares v2 on its root and
' strips leftover v1 declarations from the text. The record is returned only when neither schema
' validation nor the report parts report errors, or when the user keeps a faulty file.
Imports System.Xml.Linq
Imports <xmlns="http://www.bundesbank.de/statistik/invv/v1">
Imports <xmlns:invv="http://www.bundesbank.de/statistik/invv/v1">
Imports <xmlns:bbk="http://www.bundesbank.de/xmw/2003-01-01">
Imports <xmlns:xsi="http://www.w3.org/2001/XMLSchema-instance">

Partial Public Class clReportingInvV1039x

#Region "GetXMLData"

  ''' <summary>
  ''' Runs synchronously. Every exception is handled inside, so callers receive either the filled
  ''' record or Nothing after the errors have been shown or logged.
  ''' </summary>
  Public Async Function GetXMLAsync(Optional oProgress As clProgressCallback = Nothing) As Task(Of clFileTransmission)
    Dim oResult As New clFileTransmission(DataBlock)
    ' The key is read from the table counter before the Try block, so it is assigned even when
    ' building the XML fails later.
    oResult.Key = oResult.Table.GetCounterValue(DataBlock)

    ' Only the newer layout passes this list to each report part's CreateXml, which can add
    ' messages. In the older layout it stays empty.
    Dim Errors As New List(Of String)
    Try

      ' This placeholder is replaced by the document of whichever branch runs. Only its
      ' declaration and content are used afterwards.
      Dim oXmlDoc As New XDocument


      'bie-Header
      If (Not bNew2026Scheme) Then

        'Bis Nov 2025
        Dim xdoc As XDocument = <?xml version="1.0" encoding="ISO-8859-1"?>
                                  <LIEFERUNG-INVV xsi:schemaLocation="http://www.bundesbank.de/statistik/invv/v1 BbkXmwInvv_2015.xsd" version="1.0" erstellzeit=<%= MeldungsKopf.LieferungErstelltAm.ToString("yyyy-MM-ddTHH:mm:ss") %> stufe=<%= If(MeldungsKopf.LieferungTestMeldung, "Test", "Produktion") %> bereich="Statistik">
                                    <%= New XComment("Kopfdaten app://" & MeldungsKopf.Row.Identifier.ToString) %>
                                    <bbk:ABSENDER>
                                      <%= New XComment("Absender app://" & Gesellschaft.Row.Identifier.ToString) %>
                                      <BBK_INSTITUTS_ID><%= Gesellschaft.BundesbankID %></BBK_INSTITUTS_ID>
                                      <bbk:NAME><%= Limit(clReporting.FixString(Gesellschaft.Address.Firma), 80) %></bbk:NAME>
                                      <bbk:STRASSE><%= clReporting.FixString(Gesellschaft.Address.Strasse) %></bbk:STRASSE>
                                      <bbk:PLZ><%= Gesellschaft.Address.PLZ %></bbk:PLZ>
                                      <bbk:ORT><%= clReporting.FixString(Gesellschaft.Address.Wohnort) %></bbk:ORT>
                                      <bbk:LAND><%= Gesellschaft.Address.Land %></bbk:LAND>
                                      <bbk:KONTAKT>
                                        <%= New XComment("Kontaktdaten app://" & MeldungsKopf.Row.Identifier.ToString) %>
                                        <bbk:ANREDE><%= clReporting.FixString(MeldungsKopf.InstKontaktAnrede) %></bbk:ANREDE>
                                        <bbk:VORNAME><%= clReporting.FixString(MeldungsKopf.InstKontaktVorname) %></bbk:VORNAME>
                                        <bbk:ZUNAME><%= clReporting.FixString(MeldungsKopf.InstKontaktName) %></bbk:ZUNAME>
                                        <bbk:ABTEILUNG><%= clReporting.FixString(MeldungsKopf.InstKontaktAbteilung) %></bbk:ABTEILUNG>
                                        <bbk:TELEFON><%= If(mdTools.IsEmpty(MeldungsKopf.InstKontaktTel), String.Empty, MeldungsKopf.InstKontaktTel.Replace(" ", "")) %></bbk:TELEFON>
                                        <bbk:FAX><%= If(mdTools.IsEmpty(MeldungsKopf.InstKontaktTelefax), String.Empty, MeldungsKopf.InstKontaktTelefax.Replace(" ", "")) %></bbk:FAX>
                                        <bbk:EMAIL><%= clReporting.FixString(MeldungsKopf.InstKontaktMail) %></bbk:EMAIL>
                                        <bbk:EXTRANET-ID><%= MeldungsKopf.InstKontaktExtranetID %></bbk:EXTRANET-ID>
                                      </bbk:KONTAKT>
                                    </bbk:ABSENDER>
                                    <%= From w In Fonds Select CreateFondsElement(w) %>
                                  </LIEFERUNG-INVV>

        ' The older layout writes every contact field. Phone and fax have their spaces removed and
        ' become empty elements when missing, and CreateFondsElement adds one element per fund.
        oXmlDoc = xdoc

      Else
        'Lieferung ab 1.12.2025
        Dim xdoc As XDocument = <?xml version="1.0" encoding="UTF-8"?>
                                  <LIEFERUNG-INVV2 xmlns="http://www.bundesbank.de/statistik/invv/v2" xmlns:invv="http://www.bundesbank.de/statistik/invv/v2" xsi:schemaLocation="http://www.bundesbank.de/statistik/invv/v2 BbkXmwInvv_2026.xsd" version="1.0" erstellzeit=<%= MeldungsKopf.LieferungErstelltAm.ToString("yyyy-MM-ddTHH:mm:ss") %> stufe=<%= If(MeldungsKopf.LieferungTestMeldung, "Test", "Produktion") %>>
                                    <%= New XComment("Kopfdaten app://" & MeldungsKopf.Row.Identifier.ToString) %>
                                    <bbk:ABSENDER>
                                      <%= New XComment("Absender app://" & Gesellschaft.Row.Identifier.ToString) %>
                                      <BBK_INSTITUTS_ID><%= Gesellschaft.BundesbankID %></BBK_INSTITUTS_ID>
                                      <bbk:NAME><%= Limit(clReporting.FixString(Gesellschaft.Address.Firma), 80) %></bbk:NAME>
                                      <bbk:STRASSE><%= clReporting.FixString(Gesellschaft.Address.Strasse) %></bbk:STRASSE>
                                      <bbk:PLZ><%= Gesellschaft.Address.PLZ %></bbk:PLZ>
                                      <bbk:ORT><%= clReporting.FixString(Gesellschaft.Address.Wohnort) %></bbk:ORT>
                                      <bbk:LAND><%= Gesellschaft.Address.Land %></bbk:LAND>
                                      <%= If(Einreicher.Equals(Gesellschaft), Nothing, GetAbsenderKontakt()) %>
                                    </bbk:ABSENDER>
                                    <%= GetEinreicher() %>
                                    <MELDUNG erstellzeit=<%= MeldungsKopf.LieferungErstelltAm.ToString("yyyy-MM-ddTHH:mm:ss") %>>
                                      <%= New XComment("Allgemein 10390 app://" & Gesellschaft.Row.Identifier.ToString) %>
                                      <bbk:MELDER>
                                        <BBK_INSTITUTS_ID><%= Gesellschaft.BundesbankID %></BBK_INSTITUTS_ID>
                                        <bbk:NAME><%= clReporting.FixString(Limit(Gesellschaft.Address.Firma, 150)) %></bbk:NAME>
                                        <bbk:STRASSE><%= clReporting.FixString(Limit(Gesellschaft.Address.Strasse, 80)) %></bbk:STRASSE>
                                        <bbk:PLZ><%= mdTypes.MakeText(Limit(Gesellschaft.Address.PLZ, 20)) %></bbk:PLZ>
                                        <bbk:ORT><%= clReporting.FixString(Limit(Gesellschaft.Address.Wohnort, 80)) %></bbk:ORT>
                                        <bbk:LAND><%= mdTypes.MakeText(Gesellschaft.Address.Land) %></bbk:LAND>
                                        <bbk:KONTAKT>
                                          <%= New XComment("Kontakt 10390 app://" & MeldungsKopf.Row.Identifier.ToString) %>
                                          <bbk:ZUNAME><%= clReporting.FixString(MeldungsKopf.InstKontaktName) %></bbk:ZUNAME>
                                          <bbk:TELEFON><%= If(mdTools.IsEmpty(MeldungsKopf.InstKontaktTel), String.Empty, MeldungsKopf.InstKontaktTel.Replace(" ", "")) %></bbk:TELEFON>
                                          <bbk:EMAIL><%= MeldungsKopf.InstKontaktMail %></bbk:EMAIL>
                                          <%= clInvV_1039x.ElementOrNothing("bbk:EXTRANET-ID", MeldungsKopf.InstKontaktExtranetID) %>
                                        </bbk:KONTAKT>
                                      </bbk:MELDER>
                                      <%= clInvV_1039x.ElementOrNothing("bbk:KOMMENTAR", clReporting.FixString(MeldungsKopf.LieferungKommentar)) %>
                                      <bbk:MELDETERMIN><%= MeldungsKopf.LieferungPeriode.Replace("M", "-") %></bbk:MELDETERMIN>
                                      <%= From w In MeldungsTeile Select CreateMeldungsteilElement(w) %>
                                      <%= From w In MeldungsTeile Select w.CreateXml(Errors) %>
                                    </MELDUNG>
                                  </LIEFERUNG-INVV2>

        ' In the newer layout, sender contact data is added only when the submitter differs from
        ' the company. Optional elements come from ElementOrNothing, and the reporter's name is
        ' limited to 150 characters instead of 80. The period has "M" replaced by "-", so
        ' "2025M11" becomes "2025-11".
        oXmlDoc = xdoc
      End If


      ' XDocument.ToString leaves out the XML declaration, so it is prepended explicitly,
      ' separated by CRLF.
      Dim sResult As String = oXmlDoc.Declaration.ToString & vbCrLf & oXmlDoc.ToString

      If bNew2026Scheme Then
        'Sonderbehandlung da die XMLNamespaces beim Erstellen nicht ordentlich rauskommen
        sResult = sResult.Replace("xmlns:invv=""http://www.bundesbank.de/statistik/invv/v1""", "")
        sResult = sResult.Replace("xmlns=""http://www.bundesbank.de/statistik/invv/v1""", "")
      End If

      ' The record gets its transmission type, the final text including the namespace cleanup, the
      ' header key and a submission type derived from the header row.
      oResult.Type = clFileTransmission.enTransmissionType.enBbkInvv
      oResult.DocumentData = sResult

      oResult.MeldungsKopfID = MeldungsKopf.Key
      oResult.SubmissionType = clReporting.GetSubMissionType(MeldungsKopf.Row, Nothing)

      ' The stored string itself is validated, so the schema check sees exactly what would be
      ' transmitted.
      Dim oSchemaResult As clXMLValidator = CheckContent(sResult)

      ' Success requires both a clean schema result and an empty list of report-part errors.
      ' Either kind of error leads to the message below.
      If oSchemaResult.NoErrors Then
        If (Errors Is Nothing) OrElse (Errors.Count = 0) Then
          Return oResult
        End If
      End If

      ' Schema errors come first, followed by report-part errors, each separated by a blank line.
      Dim msg = String.Join(vbCrLf & vbCrLf, oSchemaResult.Errors.Concat(Errors).ToArray)

      ' The error text is set before the user decides, so a record returned despite errors still
      ' carries the messages.
      oResult.Errortext = _T("Fehler bei der Dateierstellung:") & vbCrLf & msg

      ' Only with this debug flag can the user keep a faulty file. The answer value 1000 returns
      ' the record, and any other answer falls through to the trace and Nothing.
      If mdTools.IsDebugFlagTrue("ADD_OPTION_CREATE_REPORT_WITH_ERRORS") Then
        If mdTools.ShowInfo(mdForm.GetRunningMainForm, _T("Datei erzeugen"), _T("Die XML-Datei konnte nicht erstellt werden. Es traten folgende Fehler auf:"), msg, , {"Datei mit Fehlern erzeugen", "Abbrechen"}) = 1000 Then
          Return oResult
        End If
      Else
        ' Without the flag the errors are only displayed, and the method continues to the trace
        ' and returns Nothing.
        mdTools.ShowError(mdForm.GetRunningMainForm, _T("Die XML-Datei konnte nicht erstellt werden. Es traten folgende Fehler auf:"), msg)
      End If

      ' Both the generated text and the combined messages are traced, so a rejected file can be
      ' inspected afterwards.
      mdTracer.Trace(sResult, )
      mdTracer.Trace(msg, )

    Catch ex As System.NullReferenceException
      ' A null reference while building is reported to the user as incomplete data. The message
      ' points to the check reports and notes that securities need shares, currency and purchase
      ' price.
      mdTools.ShowInfo(Nothing, Nothing,
                       _T("Fehler bei der XSD-Prüfung" & vbCrLf &
                          "Bitte verwenden Sie die Prüfberichte, um genauere Informationen zu den fehlerhaften Daten zu erhalten." & vbCrLf &
                          "Alternativ können die Details angezeigt werden."),
                       _T("Die Prüfberichte können in den Berichtsvorlagen heruntergeladen werden"),
                       _T("Hinweis: Bei Wertpapieren müssen Anteile, Währung und Kaufpreis in den Details angegeben werden."))
      mdTracer.Trace(ex.ToString)
    Catch ex As ArgumentException
      ' An ArgumentException is shown as a missing mandatory entry, with its message and full
      ' details.
      mdTools.ShowError(Nothing, _T("Fehlende Pflichtangabe.") & vbCrLf & ex.Message, ex.ToString)
    Catch ex As Exception
      ' Any other exception is only logged. The user sees no message and the method returns
      ' Nothing.
      mdLogger.SilentlyIgnoreException(ex)
    End Try

    Await Task.CompletedTask

    ' Reached by every failure path: validation errors without keeping the file, and all three
    ' caught exception types.
    Return Nothing

  End Function

#End Region

End Class
