' Builds ELMA request documents and checks them: a KiStAM envelope with one request and the test
' environment, schema rejection of an envelope missing its first child, and a DAC6 report that
' throws with the flag set to True but is built with False. It also parses an HTML answer whose
' cell text holds HTML entities.
Imports System.Xml.Linq
Imports eAgentur.Meldewesen
Imports Xunit

Public Class ElmaTests
    ''' <summary>
    ''' Fixed test values, so every KiStAM test starts from the same envelope.
    ''' </summary>
    Private Shared Function NewKiStAM() As clElmaKiStAM
        Return New clElmaKiStAM("1234567890", "BZ123456789", "12345678901", "Dienstleister", Nothing, Nothing, False, Nothing, Nothing, "EINGANG-1", True, Nothing)
    End Function

    <Fact>
    Public Sub KiStAMEnvelopeIsAcceptedByItsSchema()
        Dim oElma = NewKiStAM()
        oElma.AddKiStAMRequest(clElmaKiStAM.enAbfrageart.KiStAm, clElmaKiStAM.enGrund.Kundenwunsch, True, "SUB-1", "12345678901", #1980-01-31#)

        Dim oDoc As XDocument = oElma.CreateRequestDocument(True)

        Dim nsElemente As XNamespace = "http://www.itzbund.de/elan/elemente"
        ' The environment element must read "TEST", and the KiStAM request must appear exactly
        ' once.
        Assert.Equal("TEST", oDoc.Descendants(nsElemente + "Umgebung").Single.Value)
        Assert.Single(oDoc.Descendants(XName.Get("Anfrage", "http://www.itzbund.de/kista/km/02.00")))
    End Sub

    <Fact>
    Public Sub SchemaRejectsEnvelopeWithoutHeader()
        Dim oDoc As XDocument = NewKiStAM().CreateRequestDocument(True)
        ' Removes the root's first child, which is the header according to the test's name, so
        ' validation has something to reject.
        oDoc.Root.Elements.First.Remove()
        ' Validation returns the problems found, and a non-empty result means the document was
        ' rejected.
        Assert.NotEmpty(clELMA.ValidateXmlAccordingXSD(oDoc, Nothing, clElmaKiStAMEnvelope.cstr_XSDResourcePathElmaKista2))
    End Sub

    <Fact>
    Public Sub DAC6ReportIsWrittenAndItsMissingSchemaReported()
        Dim oElma As New clElmaDAC6(True, "1234567890", "BZ123456789", Nothing, Nothing, False, True, Nothing)
        ' With the envelope in use, this ID becomes the transfer ticket "____00000042".
        oElma.MessageID = "0000000042"
        With oElma.Meldung
            .DisclosureID = "DED20200101ABC123"
            .Erstmeldung = True
            .Disclosing.OrganisationName.Add(New clElmaDAC6.clDAC6_InformationByLanguage With {.Information = "Firma GmbH"})
            .Disclosing.TIN = "1234567890"
            .DisclosureInformation.Hallmarks.Add("DAC6A1")
            .DisclosureInformation.Amount = New clElmaDAC6.clDAC6_Amount With {.Amount = 1000.5D, .CurrencyCode = "EUR"}
        End With

        ' With True the call throws an ELMA exception. The same report is then built with False,
        ' and its content is checked.
        Assert.Throws(Of clELMA.ELMAException)(Function() oElma.CreateRequestDocument(True))
        Dim oDoc As XDocument = oElma.CreateRequestDocument(False)

        Dim dac6 As XNamespace = "urn:eu:taxud:dac6:v1"
        ' Only Erstmeldung is set, so the message type is DAC6NEW.
        Assert.Equal("DAC6NEW", oDoc.Descendants(dac6 + "MessageTypeIndic").Single.Value)
        Assert.Equal("Firma GmbH", oDoc.Descendants(dac6 + "OrganisationName").Single.Value)
        ' The amount 1000.5 was set and "1000" is expected, because the amount is truncated to
        ' whole units.
        Assert.Equal("1000", oDoc.Descendants(dac6 + "Amount").Single.Value)
        Assert.Equal("DAC6A1", oDoc.Descendants(dac6 + "Hallmark").Single.Value)
    End Sub

    <Fact>
    Public Sub HtmlAnswerWithHtmlEntitiesIsRead()
        Dim strHtml = "<!DOCTYPE html PUBLIC ""-//W3C//DTD HTML 4.01 Transitional//EN"" ""http://www.w3.org/TR/html4/loose.dtd"">" &
            "<html><head><title>x</title></head><body><table><tr><th>Anfragekennzeichen</th><td>K&auml;&nbsp;1</td></tr></table></body></html>"
        Dim oAnswer = clKistAMHtmlParser.ParseHtml(strHtml, "antwort.html")
        ' &auml; becomes "ä" and &nbsp; becomes U+00A0, so the non-breaking space is kept rather
        ' than turned into an ordinary space.
        Assert.Equal("Kä" & ChrW(160) & "1", oAnswer.Anfragekennzeichen)
    End Sub
End Class
