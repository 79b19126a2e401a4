' Turns a church-tax attribute (KiStAM) response into a clKiStAMResponseDocument, which holds a
' list of clKiStAMResult entries, header values and the source file name. The response can come as
' semicolon-separated records or as an HTML page. The CSV path handles records by type number:
' types 1 and 2 give the header, and each type 4 or 5 line gives one result. The HTML path strips
' the head and <br> tags so the page reads as XML and resolves the HTML 4.01 DTD to an embedded
' resource. It then walks body elements in document order, where headings switch a section state
' that decides how each later table is read.
Imports System.IO
Imports System.Xml
Imports System.Xml.Linq
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports mimevel.common
Namespace Global.eAgentur.Meldewesen

Public Class clKistAMHtmlParser
    ''' <summary>
    ''' Each match is one field, starting at line start or after a semicolon. A field is either
    ''' quoted, where semicolons inside stay in the value and doubled quotes are kept as two
    ''' characters, or unquoted up to the next quote or semicolon. Whitespace around a field is
    ''' dropped, and the space after the doubled quote is ignored under IgnorePatternWhitespace.
    ''' </summary>
    Private Shared regexSplitCSV As New Regex("(?:^|;)(?:\s*""(?<value>(?>[^""]+|"""" )*)""\s*|\s*(?<value>[^"";]*)\s*)", RegexOptions.ExplicitCapture Or RegexOptions.IgnorePatternWhitespace)
    ''' <summary>
    ''' Reads the whole file as text and keeps its path as the document's Dateiname.
    ''' </summary>
    Public Shared Function ParseCsvResponseFile(fileName As String) As clKiStAMResponseDocument
        Return ParseCsvResponse(File.ReadAllText(fileName), fileName)
    End Function
    Public Shared Function ParseCsvResponse(csv As String, strDateiname As String) As clKiStAMResponseDocument
        Dim oDocument As clKiStAMResponseDocument = Nothing
        Dim strVerfahrenskennung As String = ""

        ' Splits on CRLF or LF; empty or whitespace-only lines are skipped below, so a trailing
        ' newline adds no record.
        Dim alLines As String() = csv.Split({ControlChars.CrLf, ControlChars.Lf}, StringSplitOptions.None)

        For Each strLine In alLines
            If strLine.Trim() = "" Then
                Continue For
            End If

            ' A line with fewer fields than its case indexes makes that index throw.
            Dim fields As String() = SplitCSVLine(strLine)
            Dim strRecordTypeNr As String = fields(0)
            Dim oErgebnis As clElmaKiStAM.clKiStAMResult = Nothing

            Select Case strRecordTypeNr
                Case "1"
                    ' Kept until the type 2 record creates the document.
                    strVerfahrenskennung = fields(2)
                Case "2"
                    oDocument = New clKiStAMResponseDocument(fields(1), strVerfahrenskennung, strDateiname)
                Case "6"
                    ' Stores the record number itself as Error and stops reading, so later lines
                    ' are ignored. It needs an earlier type 2 record, since it writes to
                    ' oDocument.
                    oDocument.Error = strRecordTypeNr
                    oDocument.ErrorMessage = fields(1)
                    Exit For
                Case "3"
                    Throw New Exceptions.MimevelException("Unerwarteter Satztyp 3: Derzeit werden nur Antworten auf kombinierte KiStAM-Anfragen oder Anfragen nach dem KiStA-Merkmal anhand IDNr unterstützt")
                Case "4"
                    oErgebnis = New clElmaKiStAM.clKiStAMResult()
                    oErgebnis.OrdBegriff = fields(2)
                    ' A non-empty value here is a numeric error code and takes precedence over any
                    ' rate. For example, 6 sets ErrorCode 6 with the text about delayed
                    ' processing. Integer.Parse throws on non-numeric text.
                    Dim strKennKirchensteuerpflicht As String = fields(7).Trim()
                    If Not String.IsNullOrEmpty(strKennKirchensteuerpflicht) Then
                        oErgebnis.ErrorCode = Integer.Parse(strKennKirchensteuerpflicht)
                        oErgebnis.GrundFuerFehlendenSteuersatz = GetErrorCodeText(oErgebnis.ErrorCode)
                    Else
                        ' The rate is parsed with a dot as decimal separator. When both the code
                        ' and the rate are empty, the result carries only OrdBegriff.
                        Dim strAusweishinweis As String = fields(8).Trim()

                        If strAusweishinweis <> "" Then
                            oErgebnis.IdDerSteuererhebendenOrganisation = fields(9)
                            oErgebnis.Kirchensteuersatz = Decimal.Parse(strAusweishinweis, CultureInfo.InvariantCulture)
                        End If
                    End If
                Case "5"
                    oErgebnis = New clElmaKiStAM.clKiStAMResult()
                    oErgebnis.OrdBegriff = fields(2)

                    ' Same scheme as type 4 but at fields 19 to 22. Here the IdNr from field 20 is
                    ' also taken, and only when a rate is present.
                    Dim strKennKirchensteuerpflicht As String = fields(19).Trim()
                    If Not String.IsNullOrEmpty(strKennKirchensteuerpflicht) Then
                        oErgebnis.ErrorCode = Integer.Parse(strKennKirchensteuerpflicht)
                        oErgebnis.GrundFuerFehlendenSteuersatz = GetErrorCodeText(oErgebnis.ErrorCode)
                    Else
                        Dim strAusweishinweis As String = fields(21).Trim()

                        If strAusweishinweis <> "" Then
                            oErgebnis.IdDerSteuererhebendenOrganisation = fields(22)
                            oErgebnis.Kirchensteuersatz = Decimal.Parse(strAusweishinweis, CultureInfo.InvariantCulture)
                            oErgebnis.IdNr = fields(20)
                        End If
                    End If
                Case Else
                    ' Unknown record types do not stop parsing; they become a result flagged with
                    ' ErrorCode 1 and the raw line as reason.
                    oErgebnis = New clElmaKiStAM.clKiStAMResult()
                    oErgebnis.ErrorCode = 1
                    oErgebnis.GrundFuerFehlendenSteuersatz = "CSV Import: Unbekanntes Satzelement " & strLine
            End Select

            ' Type 1, 2 and 6 records leave oErgebnis Nothing and add no result.
            If oErgebnis IsNot Nothing Then
                If oDocument Is Nothing Then
                    Throw New Exceptions.MimevelException("Fehlerhaftes Antwort-Datei-Format. Satztypen > 2 vor Satztyp 2 gefunden.")
                Else
                    oDocument.Add(oErgebnis)
                End If
            End If
        Next

        Return oDocument
    End Function
    ''' <summary>
    ''' Maps the codes the CSV uses for a missing rate to their message; any other number, e.g. 3,
    ''' yields "Unbekannter Fehlercode 3".
    ''' </summary>
    Private Shared Function GetErrorCodeText(errorCode As Integer) As String
        Select Case errorCode
            Case 1
                Return "Keine IdNr. ermittelt; Anfrage beim Leistungsempfänger erforderlich"
            Case 5
                Return "Regelanfrage ist zu diesem Zeitpunkt nicht zulässig"
            Case 6
                Return "Die Bearbeitung der Anfrage verzögert sich"
            Case 7
                Return "Anfragedatum ist nicht zulässig"
            Case Else
                Return "Unbekannter Fehlercode " & errorCode
        End Select
    End Function
    Private Shared Function SplitCSVLine(strLine As String) As String()
        Return regexSplitCSV.Matches(strLine).Cast(Of Match)() _
                .Select(Function(oMatch) oMatch) _
                .Select(Function(oMatch As Match) oMatch.Groups("value").Captures(0).Value) _
                .ToArray()
    End Function
    Public Shared Function ParseHtmlFile(fileName As String) As clKiStAMResponseDocument
        Return ParseHtml(File.ReadAllText(fileName), fileName)
    End Function
    ''' <summary>
    ''' Both header values come from rows of the first table in body, found by their th heading. The
    ''' body walk then builds one result per qualifying h1. The table lookup throws if the body has
    ''' no table.
    ''' </summary>
    Public Shared Function ParseHtml(html As String, strDateiname As String) As clKiStAMResponseDocument
        Dim settings As New XmlReaderSettings()
        ' DTD parsing must be allowed because the DOCTYPE is resolved through XHtmlUrlResolver,
        ' which serves an embedded resource instead of the DTD's location.
        settings.DtdProcessing = DtdProcessing.Parse
        settings.XmlResolver = New XHtmlUrlResolver()

        Dim headRegex As New Regex("<head>.*?</head>", RegexOptions.Singleline)
        ' The head section and <br> tags are removed because they would not parse as well-formed
        ' XML. Singleline lets the lazy match span lines.
        html = headRegex.Replace(html, "").Replace("<br>", "")

        Dim oXmlReader As XmlReader = XmlReader.Create(New StringReader(html), settings)
        ' Skips the declaration and DOCTYPE so ReadFrom reads the root element.
        oXmlReader.MoveToContent()

        Dim oXMLDocument As XElement = DirectCast(XNode.ReadFrom(oXmlReader), XElement)
        ' Labels and variables are paired crosswise here and in the next statement, and the
        ' constructor takes Anfragekennzeichen first. As a result, the Anfragekennzeichen row
        ' still lands in the document's Anfragekennzeichen field. A missing row gives Nothing.
        Dim strVerfahrenskennung As String = oXMLDocument.Descendants(XName.Get("body")).Descendants(XName.Get("table")).Select(Function(oTR) oTR).First() _
            .Descendants(XName.Get("tr")).Where(Function(oTR) oTR.Descendants(XName.Get("th")).Value = "Anfragekennzeichen").Select(Function(oTR) oTR.Descendants(XName.Get("td")).Value).FirstOrDefault()

        Dim strAnfragekennzeichen As String = oXMLDocument.Descendants(XName.Get("body")).Descendants(XName.Get("table")).Select(Function(oTR) oTR).First() _
            .Descendants(XName.Get("tr")).Where(Function(oTR) oTR.Descendants(XName.Get("th")).Value = "Verfahrenskennung").Select(Function(oTR) oTR.Descendants(XName.Get("td")).Value).FirstOrDefault()

        Dim oErgebnisListe As New clKiStAMResponseDocument(strVerfahrenskennung, strAnfragekennzeichen, strDateiname)

        Dim oErgebnis As clElmaKiStAM.clKiStAMResult = Nothing
        Dim enumCurrentSection As KiStaMResponseTableSection = KiStaMResponseTableSection.None

        ' Descendants yields elements in document order, so each heading sets the state before the
        ' tables that follow it.
        For Each oBodyNode In oXMLDocument.Descendants(XName.Get("body")).Descendants().Select(Function(oTR) oTR)
            ' Each h1 other than "Daten der Anfrage" starts a new result, adds it to the list at
            ' once, and later tables fill it. "Daten der Anfrage" clears the current result.
            ' Tables in the handled sections need a current result, which only such an h1
            ' provides.
            If oBodyNode.Name = "h1" Then
                If oBodyNode.Value <> "Daten der Anfrage" Then
                    oErgebnis = New clElmaKiStAM.clKiStAMResult()
                    oErgebnisListe.Add(oErgebnis)
                    enumCurrentSection = KiStaMResponseTableSection.None
                Else
                    oErgebnis = Nothing
                End If
            ElseIf oBodyNode.Name = "h2" Then
                If oBodyNode.Value = "Anfrage" Then
                    enumCurrentSection = KiStaMResponseTableSection.Anfrage_Block
                ElseIf oBodyNode.Value = "Antwort" Then
                    enumCurrentSection = KiStaMResponseTableSection.Antwort
                Else
                    ' An unknown h2 resets the section so its tables are skipped, while an unknown
                    ' h3 below only logs and keeps the current section.
                    Trace.WriteLine("unexpected node " & oBodyNode.ToString())
                    enumCurrentSection = KiStaMResponseTableSection.None
                End If
            ElseIf oBodyNode.Name = "h3" Then
                If oBodyNode.Value = "Angaben zur Anfrage" Then
                    enumCurrentSection = KiStaMResponseTableSection.Anfrage_Angaben_zur_Anfrage
                ElseIf oBodyNode.Value = "Angaben zum Kontoinhaber" Then
                    enumCurrentSection = KiStaMResponseTableSection.Anfrage_Angaben_zum_Kontoinhaber
                ElseIf oBodyNode.Value = "Adresse" Then
                    enumCurrentSection = KiStaMResponseTableSection.Anfrage_Adresse
                ElseIf oBodyNode.Value = "Identifikationsnummer" Then
                    enumCurrentSection = KiStaMResponseTableSection.Anfrage_Identifikationsnummer
                Else
                    Trace.WriteLine("unexpected node " & oBodyNode.ToString())
                End If
            ElseIf oBodyNode.Name = "table" Then
                ' Only these three sections read tables. Tables under Anfrage_Block, the
                ' account-holder or address sections, or None are ignored.
                Select Case enumCurrentSection
                    Case KiStaMResponseTableSection.Anfrage_Angaben_zur_Anfrage
                        oErgebnis.OrdBegriff = oBodyNode.Descendants(XName.Get("tr")).Where(Function(oTR) oTR.Descendants(XName.Get("th")).Value = "Ordnungskriterium").Select(Function(oTR) oTR.Descendants(XName.Get("td")).Value).FirstOrDefault()
                    Case KiStaMResponseTableSection.Anfrage_Identifikationsnummer
                        oErgebnis.IdNr = oBodyNode.Descendants(XName.Get("tr")).Where(Function(oTR) oTR.Descendants(XName.Get("th")).Value = "Identifikationsnummer").Select(Function(oTR) oTR.Descendants(XName.Get("td")).Value).FirstOrDefault()
                    Case KiStaMResponseTableSection.Antwort
                        Dim strKirchensteuersatz As String = oBodyNode.Descendants(XName.Get("tr")).Where(Function(oTR) oTR.Descendants(XName.Get("th")).Value = "Kirchensteuersatz").Select(Function(oTR) oTR.Descendants(XName.Get("td")).Value).FirstOrDefault()

                        ' A value like 9 % or 8,5 % is cut at the percent sign and parsed with
                        ' German culture, giving 9 or 8.5. Text without a percent sign is kept as
                        ' the reason, and the rate is set to Nothing. Trim turns a missing row
                        ' into an empty string, which takes the else branch.
                        If Trim(strKirchensteuersatz).Contains("%") Then
                            strKirchensteuersatz = strKirchensteuersatz.Split("%"c)(0).Trim()
                            oErgebnis.Kirchensteuersatz = Decimal.Parse(strKirchensteuersatz, CultureInfo.GetCultureInfo("de"))
                        Else
                            oErgebnis.Kirchensteuersatz = Nothing
                            oErgebnis.GrundFuerFehlendenSteuersatz = strKirchensteuersatz
                        End If

                        ' Overwrites any IdNr from the Identifikationsnummer section, and sets
                        ' Nothing if the answer table lacks that row.
                        oErgebnis.IdNr = oBodyNode.Descendants(XName.Get("tr")).Where(Function(oTR) oTR.Descendants(XName.Get("th")).Value = "Identifikationsnummer").Select(Function(oTR) oTR.Descendants(XName.Get("td")).Value).FirstOrDefault()
                        oErgebnis.IdDerSteuererhebendenOrganisation = oBodyNode.Descendants(XName.Get("tr")).Where(Function(oTR) oTR.Descendants(XName.Get("th")).Value = "Identifikation der steuererhebenden Organisationseinheit").Select(Function(oTR) oTR.Descendants(XName.Get("td")).Value).FirstOrDefault()
                End Select
            End If
        Next

        Return oErgebnisListe
    End Function

    ''' <summary>
    ''' Maps the HTML 4.01 Transitional public identifier or its DTD URL to a fixed URN, and
    ''' GetEntity answers that URN with an embedded resource.
    ''' </summary>
    Private Class XHtmlUrlResolver
        Inherits XmlUrlResolver

        Private Const ENTITIES_URN As String = "urn:XHTMLEntities"
        ''' <summary>
        ''' Resource bytes, loaded on the first request and then shared by all instances.
        ''' </summary>
        Private Shared gmXmlEntitiesBytes As Byte()

        Public Overrides Function GetEntity(ByVal absoluteUri As Uri, ByVal role As String, ByVal ofObjectToReturn As Type) As Object
            If absoluteUri.AbsoluteUri = ENTITIES_URN Then
                If gmXmlEntitiesBytes Is Nothing Then
                    Dim xmlEntitiesReader As Stream = Me.GetType().Assembly.GetManifestResourceStream("garveLin.Meldewesen.xhtml-entities.ent")
                    ReDim gmXmlEntitiesBytes(xmlEntitiesReader.Length - 1)
                    xmlEntitiesReader.Read(gmXmlEntitiesBytes, 0, xmlEntitiesReader.Length)
                End If

                ' Each call gets its own read-only stream over the shared bytes, so readers never
                ' share a position.
                Return New MemoryStream(gmXmlEntitiesBytes, False)
            Else
                ' Any other entity URI yields Nothing instead of being fetched by the base class.
                Return Nothing
            End If
        End Function

        Public Overrides Function ResolveUri(ByVal baseUri As Uri, ByVal relativeUri As String) As Uri
            ' The public identifier is compared ignoring case, the URL exactly.
            If relativeUri.Equals("-//W3C//DTD HTML 4.01 Transitional//EN", StringComparison.OrdinalIgnoreCase) _
                    OrElse relativeUri.Equals("http://www.w3.org/TR/html4/loose.dtd") Then
                Return New Uri(ENTITIES_URN)
            Else
                Return MyBase.ResolveUri(baseUri, relativeUri)
            End If
        End Function
    End Class

    ''' <summary>
    ''' Section state set by h2 and h3 headings in ParseHtml; it decides how the following tables
    ''' are read.
    ''' </summary>
    Public Enum KiStaMResponseTableSection
        None
        Anfrage_Block
        Anfrage_Angaben_zur_Anfrage
        Anfrage_Angaben_zum_Kontoinhaber
        Anfrage_Adresse
        Anfrage_Identifikationsnummer
        Antwort
    End Enum

End Class

''' <summary>
''' Error and ErrorMessage are set only by a CSV type 6 record, while the read-only fields are fixed
''' by the constructor.
''' </summary>
Public Class clKiStAMResponseDocument
    Inherits List(Of clElmaKiStAM.clKiStAMResult)

    Public [Error] As String
    Public ErrorMessage As String
    Public ReadOnly Verfahrenskennung As String
    Public ReadOnly Anfragekennzeichen As String

    Public ReadOnly Dateiname As String
    ''' <summary>
    ''' Private, leaving the three-argument constructor as the only way to create a document from
    ''' outside.
    ''' </summary>
    Private Sub New()
    End Sub

    Public Sub New(strAnfragekennzeichen As String, strVerfahrenskennung As String, strDateiname As String)
        Me.Anfragekennzeichen = strAnfragekennzeichen
        Me.Verfahrenskennung = strVerfahrenskennung
        Me.Dateiname = strDateiname
    End Sub

End Class
End Namespace
