' Builds one BBk AUSWI delivery for a single report part. The constructor wraps the group,
' company, header and part rows, and makes the part's product the only fund. GetFilename derives
' the file name from the plan, the product and the period. GetXMLAsync wraps the POSTEN elements
' from GetPosten in a LIEFERUNG-AUSWI document and stores it in a new file transmission. When the
' AUSWI schema resource is found, it also validates the text against that schema and the basis
' schema. Meldung must be created before MeldungsTeil, because the part reads its cancellation
' flag from the header.
Imports <xmlns="http://www.bundesbank.de/xmw/2003-01-01">

''' <summary>
''' BBk AUSWI report: one delivery file for each report part (one product). Its MELDUNG lists the
''' plan postings of the part with the amounts booked for them on the last day of the period, in
''' thousands like the other BBk forms.
''' </summary>
Public Class clReportingBBkAUSWI
    Inherits clReportingBBk

    ''' <summary>
    ''' The report part this delivery is built for: its Key selects the plan postings, its
    ''' cancellation flag sets the sign of every amount, and its product is the reporting firm.
    ''' </summary>
    Public MeldungsTeil As clReportingBBkAWZEL.clBBkZx

    Public Sub New(oDataBlock As clDataBlock, oKonzern As clRowData, oGS As clRowData, oMeldungsKopf As clRowData, rdMeldungsTeil As clRowData)
        Me.DataBlock = oDataBlock
        If oKonzern IsNot Nothing Then Me.Konzern = New clCorporation(oDataBlock, oKonzern)
        Me.Gesellschaft = New clCorporation(oDataBlock, oGS)
        Me.Meldung = New clBBk(oDataBlock, oMeldungsKopf)
        ' Meldung must already exist here, because the part takes the header's Storno flag as its
        ' own cancellation flag.
        Me.MeldungsTeil = New clReportingBBkAWZEL.clBBkZx(oDataBlock, rdMeldungsTeil, Meldung.Storno)
        ' Fonds becomes a one-element array holding only the part's product.
        Me.Fonds = {MeldungsTeil.Produkt}
        Meldung.SetDefaults()
    End Sub

    ''' <summary>
    ''' AWN.(T|P).(form of the plan).(BBk firm number of the product).(period end).(file number).xml
    ''' </summary>
    Public Function GetFilename() As String
        ' The plan row is looked up by the part's PlanID, and its field P06Q2 supplies the form
        ' segment of the name.
        Dim rdPlan As clRowData = DataBlock.QueryRow(New clRowIdentifier(MeldungsTeil.PlanID, xtbl.PL.Table), False)
        ' The file number is padded to three digits and the period end is written as yyyyMMdd. For
        ' example, a production file with number 7 starts with "AWN.P." and ends in ".007.xml".
        Return "AWN." & If(Meldung.LieferungTestMeldung, "T", "P") & "." & rdPlan.FieldData("P06Q2", Nothing).ValueString & "." & MeldungsTeil.oFonds.BBkFirmenNr & "." &
            New clCalcTerms(Meldung.LieferungPeriode, 0).LastDate.ToString("yyyyMMdd") & "." & Meldung.Dateinummer.ToString("000") & ".xml"
    End Function

    ''' <summary>
    ''' For each plan posting of this part, sums the booked amounts that match it and converts the
    ''' sum to thousands. It returns one POSTEN per posting whose value is not zero, in query order.
    ''' </summary>
    Private Function GetPosten() As IEnumerable(Of XElement)
        Dim query As New clSQLQueryNew(xtbl.PP.Table, enSqlFlags.None)
        query.Fields.AddRange(xtbl.PP.Table.Fields)
        ' The inner joins drop any posting that has no matching PN, PL or ML row. Only PP fields
        ' are selected.
        query.From.AddTable(xtbl.PN.Table, mdPublicEnums.JOIN_TYPE.INNER_JOIN)
        query.From.AddTable(xtbl.PL.Table, mdPublicEnums.JOIN_TYPE.INNER_JOIN)
        query.From.AddTable(xtbl.ML.Table, mdPublicEnums.JOIN_TYPE.INNER_JOIN)
        query.Where.AddSimplePart("Q0000", MeldungsTeil.Key)
        Dim lstPosten As New List(Of XElement)
        For Each rdPP As clRowData In query.GetRowDataList(DataBlock)
            ' One amount query runs per posting, so the number of queries grows with the number of
            ' postings.
            Dim qryBetrag As New clSQLQueryNew(xtbl.BD.Table, enSqlFlags.None)
            qryBetrag.Fields.Add("60004")
            qryBetrag.Where.AddSimplePart("60661", rdPP.FieldData("P1802", Nothing))
            ' Only bookings dated exactly on the last day of the part's reporting period count;
            ' bookings earlier in the period do not.
            qryBetrag.Where.AddSimplePart("60005", MeldungsTeil.LieferungZeitraum.LastDate)
            qryBetrag.Where.AddSimplePart("60999", rdPP.FieldData("P1999", Nothing))
            ' A posting with no matching bookings sums to 0 and is dropped by the check below.
            Dim nBetrag As Decimal = qryBetrag.GetRowDataList(DataBlock).Sum(Function(rdBD) rdBD.FieldData("60004", Nothing).ValueDecimal)
            ' A cancellation reverses the sign; an amount that rounds to zero thousands is left out.
            Dim strNumber As String = clReportingBBkAWZEL.clBBkZx.ParseThousandValue(New Decimal(If(MeldungsTeil.mbStorno, -1, +1)) * nBetrag)
            ' An empty result from ParseThousandValue also skips the posting. MakeInt turns the
            ' string back into a number so that a formatted zero is caught too.
            If strNumber = String.Empty OrElse MakeInt(strNumber) = 0 Then Continue For
            ' The label goes through clReporting.FixString. betragsref repeats the P1802 reference
            ' that was used to find the amounts.
            lstPosten.Add(<POSTEN bezeichnung=<%= clReporting.FixString(rdPP.FieldData("P1800", Nothing).ValueString) %>>
                              <BETRAG betragsref=<%= rdPP.FieldData("P1802", Nothing).ValueString %>><%= strNumber %></BETRAG>
                          </POSTEN>)
        Next
        ' If this list is empty, the document is marked "Fehlanzeige" instead of "endgueltig".
        Return lstPosten
    End Function

    ''' <summary>
    ''' Returns the transmission, or Nothing after showing an error when schema validation fails.
    ''' All work runs on the calling thread; the only Await unwraps an already finished task.
    ''' </summary>
    Public Async Function GetXMLAsync(Optional oProgress As clProgressCallback = Nothing) As Task(Of clFileTransmission)
        Dim oTransmission As New clFileTransmission(Me.DataBlock)
        ' The counter value is taken before the document is built, so it is used up even when
        ' validation fails later.
        oTransmission.Key = oTransmission.Table.GetCounterValue(Me.DataBlock)
        Dim oProdukt As clFonds = MeldungsTeil.oFonds
        ' The list is built once, so MELDUNGSREF and the POSTEN content are based on the same
        ' postings.
        Dim lstPosten = GetPosten()
        ' Both creation-time attributes use the same header timestamp. MELDETERMIN replaces every
        ' "M" in the period with "-". The company name is cut to 80 characters before FixString is
        ' applied.
        Dim xmlDoc As XDocument = <?xml version="1.0" encoding="UTF-8"?>
                                  <LIEFERUNG-AUSWI xmlns:xsi="http://www.w3.org/2001/XMLSchema-instance"
                                      xsi:schemaLocation="http://www.bundesbank.de/xmw/2003-01-01 BbkXmwAuswi.xsd"
                                      version="1.0"
                                      erstellzeit=<%= Meldung.LieferungErstelltAm.ToString("yyyy-MM-ddTHH:mm:ss") %>
                                      stufe=<%= If(Meldung.LieferungTestMeldung, "Test", "Produktion") %>
                                      bereich="Statistik">
                                      <%= New XComment("Kopfdaten mimevel://" & Meldung.Row.Identifier.ToString()) %>
                                      <%= GetAbsender() %>
                                      <%= GetComment() %>
                                      <MELDUNG erstellzeit=<%= Meldung.LieferungErstelltAm.ToString("yyyy-MM-ddTHH:mm:ss") %>>
                                          <%= New XComment("Allgemein mimevel://" & oProdukt.Row.Identifier.ToString() & " | Meldung://" & MeldungsTeil.Key) %>
                                          <MELDEPFLICHTIGER>
                                              <FIRMENNR><%= oProdukt.BBkFirmenNr %></FIRMENNR>
                                              <NAME><%= clReporting.FixString(Limit(oProdukt.GetAddress().Firma, 80)) %></NAME>
                                          </MELDEPFLICHTIGER>
                                          <MELDETERMIN><%= Meldung.LieferungPeriode.Replace("M", "-") %></MELDETERMIN>
                                          <MELDUNGSREF><%= If(lstPosten.Any(), "endgueltig", "Fehlanzeige") %></MELDUNGSREF>
                                          <%= lstPosten %>
                                      </MELDUNG>
                                  </LIEFERUNG-AUSWI>
        ' XDocument.ToString leaves out the declaration, so the declaration is written first,
        ' followed by a CRLF.
        Dim strXML As String = xmlDoc.Declaration.ToString() & vbCrLf & xmlDoc.ToString()
        oTransmission.Type = clFileTransmission.enTransmissionType.enBbkAUSWI
        oTransmission.DocumentData = strXML
        oTransmission.MeldungsKopfID = Meldung.Key
        ' The submission type is taken from the header row, not from the part.
        oTransmission.SubmissionType = clReporting.GetSubMissionType(Meldung.Row, Nothing)

        ' The schema ships as a resource beside the basis schema; without it the file is not checked.
        Dim oSchema = GetReader("BbkXmwAuswi.xsd")
        ' The check depends only on the AUSWI schema resource. If it is missing, the unchecked
        ' transmission is returned.
        If oSchema Is Nothing Then Return Await Task.FromResult(oTransmission)
        Dim xmlVali As New clXMLValidator()
        ' Both schemas are registered under the same target namespace, with the basis schema added
        ' first.
        xmlVali.AddSchema("http://www.bundesbank.de/xmw/2003-01-01", GetReader("bbk_xmw_basis.xsd"))
        xmlVali.AddSchema("http://www.bundesbank.de/xmw/2003-01-01", oSchema)
        xmlVali.Validate(strXML)
        If xmlVali.NoErrors Then Return oTransmission
        ' The validation errors are joined with a blank line between them and kept in Errortext
        ' for the dialog.
        oTransmission.Errortext = _T("Fehler bei der Dateierstellung:") & vbCrLf & String.Join(vbCrLf & vbCrLf, xmlVali.Errors.ToArray())
        mdTools.ShowError(mdForm.GetRunningMainForm(), _T("Die XML-Datei konnte nicht erstellt werden. Es traten folgende Fehler auf:"), oTransmission.Errortext, Nothing, Nothing)
        ' On validation errors the caller receives Nothing, not the transmission that holds the
        ' error text.
        Return Nothing
    End Function

End Class
