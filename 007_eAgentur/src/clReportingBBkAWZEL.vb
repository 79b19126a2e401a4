''' <summary>
''' Builds the Bundesbank AWZEL XML delivery for one report header. The constructor wraps the
''' header, the company and each report line row. GetXMLASync then assembles a LIEFERUNG-AWZEL
''' document with one MELDUNG per report line, validates it against two XSD schemas and packs it
''' into a file transmission. Each MELDUNG is filled by the nested clBBkZx, which loads its plan
''' item rows, matches them against xtbl.PG rows by belegart and kennzahl, and turns booking data at
''' the last day of the delivery period into amounts in thousands. A zero booking sum marks a line
''' as Fehlanzeige, and the header's Storno flag flips the sign of every reported amount;
''' CreateMissingReports is a separate shared step that adds missing report lines for AWZEL plans.
''' </summary>
Public Class clReportingBBkAWZEL
    Inherits clReportingBBk

    ''' <summary>
    ''' Target namespace of every AWZEL element; CheckContent registers both schemas under it, and
    ''' the XML literals below repeat the same URI.
    ''' </summary>
    Public Const BBKAWZELNamespace As String = "http://www.bundesbank.de/xmw/2003-01-01"

    ''' <summary>
    ''' One wrapper per report line row passed to the constructor; this order decides the order of
    ''' the MELDUNG elements, and the first entry supplies the plan used for the file name.
    ''' </summary>
    Public MeldungsTeile() As clBBkZx

    Sub New(oDataBlock As clDataBlock, oKonzern As clRowData, oGS As clRowData, oMeldungsKopf As clRowData, arrMeldungen As clRowData())
        Me.DataBlock = oDataBlock
        ' Konzern stays unset when no group row is given.
        If (oKonzern IsNot Nothing) Then
            Me.Konzern = New clCorporation(oDataBlock, oKonzern)
        End If
        Me.Gesellschaft = New clCorporation(oDataBlock, oGS)
        Me.Meldung = New clBBk(oDataBlock, oMeldungsKopf)

        ' Every line receives the header's Storno flag rather than its own Q0199 field, so a
        ' cancelled header negates all amounts in all lines.
        Me.MeldungsTeile = (From oRI In arrMeldungen Select New clBBkZx(oDataBlock, oRI, Meldung.Storno)).ToArray()
        ' Fonds lists each product key once, even when several lines share a product.
        Me.Fonds = (From m In MeldungsTeile Select m.Produkt).Distinct().ToArray()

        Meldung.SetDefaults()
    End Sub

    Public Function GetFilename() As String
        ' The plan behind the first report line decides the name pattern; First throws when the
        ' header has no lines, so at least one line is required here.
        Dim row As clRowData = DataBlock.QueryRow(New clRowIdentifier(Me.MeldungsTeile.First.PlanID, xtbl.PL.Table), False)
        ' If the plan's P06Q2 value contains ZABIL, that value itself forms the third name
        ' segment, otherwise the fixed segment Z4 does. Example: a test delivery with Dateinummer
        ' 7 yields AWN.T.Z4.<FirmenNr>.<last day of period as yyyyMMdd>.007.xml.
        If row.FieldData("P06Q2", Nothing).ValueString.ContainsCI("ZABIL") Then
            Return "AWN." + If(Me.Meldung.LieferungTestMeldung, "T", "P") + "." & row.FieldData("P06Q2", Nothing).ValueString & "." & Me.Gesellschaft.FirmenNr & "." & _
                New clCalcTerms(Meldung.LieferungPeriode, 0).LastDate.ToString("yyyyMMdd") & "." & Me.Meldung.Dateinummer.ToString("000") & ".xml"
        Else
            Return "AWN." + If(Me.Meldung.LieferungTestMeldung, "T", "P") + ".Z4." & Me.Gesellschaft.FirmenNr & "." & _
                New clCalcTerms(Meldung.LieferungPeriode, 0).LastDate.ToString("yyyyMMdd") & "." & Me.Meldung.Dateinummer.ToString("000") & ".xml"
        End If
    End Function

    ''' <summary>
    ''' Returns the validator even when validation threw, so callers read NoErrors and Errors from
    ''' whatever it collected; the exception itself is only shown to the user.
    ''' </summary>
    Public Function CheckContent(ByVal strContent As String) As clXMLValidator
        Dim xmlVali As clXMLValidator = New clXMLValidator()
        Try
            ' Both schemas share one target namespace; the basis schema is added before the AWZEL
            ' schema.
            xmlVali.AddSchema(BBKAWZELNamespace, Me.GetReader("bbk_xmw_basis.xsd"))
            xmlVali.AddSchema(BBKAWZELNamespace, Me.GetReader("BbkXmwAwzel.xsd"))
            xmlVali.Validate(strContent)
        Catch ex As System.Exception
            mdTools.ShowError(mdGlobals._TF("Programmfehler beim Validieren eines XML-Dokuments!" + vbCrLf + "Exception: {0}",
                                            ex.ToString()))
        End Try

        Return xmlVali
    End Function

    ''' <summary>
    ''' Builds one MELDUNG for a single report line: reporter data come from the product's address,
    ''' contact data from the header, and the VDR sections from the line's plan items, shaped by the
    ''' Fehlanzeige check.
    ''' </summary>
    Public Function GetMeldung(strFonds As String, Meldung As clReportingBBk.clBBk, Konzern As clCorporation, Produkt As clFonds, oMeldungsTeil As clBBkZx) As XElement
        ' bFehl is computed once and handed to every section builder, so MELDUNGSREF and the
        ' sections agree on whether this line is a Fehlanzeige.
        Dim bFehl As Boolean = oMeldungsTeil.CheckFehlMeldung()

        ' Embedded expressions that evaluate to Nothing add no content, which is how a section
        ' builder leaves out its VDR block. In MELDETERMIN every M in the period string becomes a
        ' hyphen.
        Dim xmlMeldung = <MELDUNG xmlns="http://www.bundesbank.de/xmw/2003-01-01"
                                   erstellzeit=<%= Meldung.LieferungErstelltAm.ToString("yyyy-MM-ddTHH:mm:ss") %>>
                             <%= New XComment("Allgemein mimevel://" & Produkt.Row.Identifier.ToString() & " | Meldung://" & Meldung.Identifier.Key) %>
                             <MELDEPFLICHTIGER>
                                 <FIRMENNR><%= Produkt.BBkFirmenNr %></FIRMENNR>
                                 <NAME><%= clReporting.FixString(Limit(Produkt.GetAddress().Firma, 80)) %></NAME>
                                 <STRASSE><%= clReporting.FixString(Produkt.GetAddress().Strasse) %></STRASSE>
                                 <PLZ><%= MakeText(Produkt.GetAddress().PLZ) %></PLZ>
                                 <ORT><%= clReporting.FixString(Produkt.GetAddress().Wohnort) %></ORT>
                                 <LAND><%= MakeText(Produkt.GetAddress().Land) %></LAND>
                                 <KONTAKT <%= New XComment("Kontakt mimevel://" & Meldung.Row.Identifier.ToString()) %>>
                                     <ANREDE><%= MakeText(Meldung.InstKontaktAnrede) %></ANREDE>
                                     <VORNAME><%= clReporting.FixString(Meldung.InstKontaktVorname) %></VORNAME>
                                     <ZUNAME><%= clReporting.FixString(Meldung.InstKontaktName) %></ZUNAME>
                                     <ABTEILUNG><%= clReporting.FixString(Meldung.InstKontaktAbteilung) %></ABTEILUNG>
                                     <TELEFON><%= Meldung.InstKontaktTel %></TELEFON>
                                     <FAX><%= Meldung.InstKontaktTelefax %></FAX>
                                     <EMAIL><%= clReporting.FixString(Meldung.InstKontaktMail) %></EMAIL>
                                     <EXTRANET-ID><%= Meldung.InstKontaktExtranetID %></EXTRANET-ID>
                                 </KONTAKT>
                             </MELDEPFLICHTIGER>

                             <MELDETERMIN><%= Meldung.LieferungPeriode.Replace("M", "-") %></MELDETERMIN>
                             <%= If(Not bFehl,
                                 <MELDUNGSREF xmlns="http://www.bundesbank.de/xmw/2003-01-01">endgueltig</MELDUNGSREF>,
                                 <MELDUNGSREF xmlns="http://www.bundesbank.de/xmw/2003-01-01">Fehlanzeige</MELDUNGSREF>) %>

                             <%= oMeldungsTeil.GetVDR04(bFehl) %>
                             <%= oMeldungsTeil.GetVDRPosten(<VDR_08 xmlns="http://www.bundesbank.de/xmw/2003-01-01"></VDR_08>, {1, 2}, "Z8_POSTEN", bFehl) %>
                             <%= oMeldungsTeil.GetVDRPosten(<VDR_10 xmlns="http://www.bundesbank.de/xmw/2003-01-01"></VDR_10>, {3, 4}, "Z10_POSTEN_WP", bFehl) %>
                             <%= oMeldungsTeil.GetVDRPosten(<VDR_11 xmlns="http://www.bundesbank.de/xmw/2003-01-01"></VDR_11>, {3, 4}, "Z11_POSTEN", bFehl) %>
                             <%= oMeldungsTeil.GetVDRPosten(<VDR_12 xmlns="http://www.bundesbank.de/xmw/2003-01-01"></VDR_12>, {1, 2}, "Z12_POSTEN", bFehl) %>
                             <%= oMeldungsTeil.GetVDRPosten(<VDR_13 xmlns="http://www.bundesbank.de/xmw/2003-01-01"></VDR_13>, {1, 2}, "Z13_POSTEN", bFehl) %>
                             <%= oMeldungsTeil.GetVDRBetrag(<VDR_14 xmlns="http://www.bundesbank.de/xmw/2003-01-01"></VDR_14>, "Z14_POSTEN", bFehl) %>
                             <%= oMeldungsTeil.GetVDRBetrag(<VDR_15 xmlns="http://www.bundesbank.de/xmw/2003-01-01"></VDR_15>, "Z15_POSTEN", bFehl) %>
                         </MELDUNG>

        ' Prüfung auf leere Meldungen
        For Each e In xmlMeldung.Elements()
            ' Only direct children are checked; the element is returned as soon as a VDR section
            ' or MELDUNGSREF is found, otherwise Nothing, which adds no element to the delivery.
            If e.Name.ToString().Contains("VDR") OrElse e.Name.ToString().Contains("MELDUNGSREF") Then
                Return xmlMeldung
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Adds a report line under the current header (Q3000 of oDataBlock) for each AWZEL plan that
    ''' has none yet; lstPossibleProducts restricts the plans, and Nothing means all plans.
    ''' </summary>
    Public Shared Sub CreateMissingReports(oDataBlock As clDataBlock, lstPossibleProducts As List(Of clRowIdentifier), oProgress As clProgressCallback)
        'Meldungen anlegen, falls in der Zwischenzeit Produkte hinzugefügt wurden 
        Dim query As New clSQLQueryNew(enSqlFlags.None)
        query.Fields.AddRange(xtbl.PL.Table.Fields)
        query.Where.AddSimplePart("P06Q2", "AWZEL")

        ' An empty list means no product is allowed, so nothing is created and the progress dialog
        ' is never opened; Nothing falls through and processes every plan.
        If lstPossibleProducts IsNot Nothing AndAlso lstPossibleProducts.Count = 0 Then
            Exit Sub
        End If

        'Bisher vorhanden Produkte / Meldungen
        Dim lst As List(Of clRowData) = query.GetRowDataList(oDataBlock)

        ' The dialog opens before the loop so Increment can report each plan; ProgressMax counts
        ' all AWZEL plans, including those filtered out below.
        oProgress.ShowDialog(mdForm.GetRunningMainForm())

        oProgress.ProgressMax = lst.Count

        For Each orData As clRowData In lst
            oProgress.Increment(1, mdGlobals._T("Meldungen ZBS-AWZEL werden angelegt", Nothing) & " | " & orData.FieldData("P0621", Nothing).ValueString)
            ' A plan is allowed when one of the given identifiers has the same key as the plan
            ' row.
            If lstPossibleProducts Is Nothing OrElse lstPossibleProducts.Exists(Function(riProduct) riProduct.Key = orData.Key) Then

                ' Counts AIFM_ML_Meldungen rows for this header and plan; only a count of zero
                ' leads to an insert, so running the method again adds no duplicates.
                If MakeInt(oDataBlock.DataEngine.GetValueFromQuery("SELECT COUNT(*) FROM AIFM_ML_Meldungen WHERE ML_MeldungsKopfID = @MeldungskopfID AND ML_PlanID = @PlanID", False, New Data.Common.DbParameter() {DBLayer.NewParameter("MeldungsKopfID", oDataBlock("Q3000").ValueString), DBLayer.NewParameter("PlanID", orData.FieldData("P0000", Nothing).ValueString)}, True)) = 0 Then

                    ' The new xtbl.ML row links header (Q06Q3) and plan (Q06P0) and is saved at
                    ' once, one save per missing line.
                    Dim rdReportLine As clRowData = clRowData.GetRowForAddNew(oDataBlock, xtbl.ML.Table, Nothing)
                    rdReportLine.SetFieldData("Q06Q3", oDataBlock("Q3000"), False)
                    rdReportLine.SetFieldData("Q06P0", orData.FieldData("P0000", Nothing), False)
                    rdReportLine.Save(oDataBlock, Nothing, Nothing)

                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns a filled transmission when validation passes or when the user keeps an invalid file;
    ''' returns Nothing after a rejected validation or a NullReferenceException while building.
    ''' </summary>
    Public Async Function GetXMLASync(Optional oProgress As clProgressCallback = Nothing) As Task(Of clFileTransmission)
        Dim oTransmission As New clFileTransmission(Me.DataBlock)
        ' The key is drawn from the table counter before building starts, so it is taken even when
        ' the method later returns Nothing.
        oTransmission.Key = oTransmission.Table.GetCounterValue(Me.DataBlock)
        Try
            ' Each report line contributes the result of GetMeldung, and Nothing results add no
            ' element; stufe follows the header's test flag, as the file name does.
            Dim xmlDoc As XDocument = <?xml version="1.0" encoding="UTF-8"?>
                                      <LIEFERUNG-AWZEL xmlns:xsi="http://www.w3.org/2001/XMLSchema-instance" xmlns="http://www.bundesbank.de/xmw/2003-01-01"
                                          xsi:schemaLocation="http://www.bundesbank.de/xmw/2003-01-01 BbkXmwAwzel.xsd"
                                          version="1.0"
                                          erstellzeit=<%= Meldung.LieferungErstelltAm.ToString("yyyy-MM-ddTHH:mm:ss") %>
                                          stufe=<%= If(Meldung.LieferungTestMeldung, "Test", "Produktion") %>
                                          bereich="Statistik">
                                          <%= New XComment("Kopfdaten mimevel://" & Meldung.Row.Identifier.ToString()) %>
                                          <%= GetAbsender() %>
                                          <%= GetComment() %>
                                          <%= From m In MeldungsTeile Select GetMeldung(m.Produkt, Meldung, Konzern, New clFonds(DataBlock, m.Produkt), m) %>
                                      </LIEFERUNG-AWZEL>

            ' XDocument.ToString leaves out the XML declaration, so it is written in front
            ' explicitly, followed by a line break.
            Dim strXML As String = xmlDoc.Declaration.ToString() & vbCrLf & xmlDoc.ToString()
            oTransmission.Type = clFileTransmission.enTransmissionType.enBbkAWZEL
            oTransmission.DocumentData = strXML
            oTransmission.MeldungsKopfID = Me.DataBlock("Q3000").ValueString
            oTransmission.SubmissionType = clReporting.GetSubMissionType(Meldung.Row, Nothing)

            ' Validation runs on the exact string that was stored in DocumentData.
            Dim xmlVali As clXMLValidator = CheckContent(strXML)
            If xmlVali.NoErrors Then
                Return oTransmission
            End If

            ' Errors are separated by a blank line, both in the dialog and in Errortext.
            Dim strErrors As String = String.Join(vbCrLf & vbCrLf, xmlVali.Errors.ToArray())
            oTransmission.Errortext = mdGlobals._T("Fehler bei der Dateierstellung:", Nothing) & vbCrLf & strErrors

            ' With this debug flag the user may keep the invalid file; a dialog result of 1000
            ' returns the transmission together with its Errortext.
            If mdTools.IsDebugFlagTrue("ADD_OPTION_CREATE_REPORT_WITH_ERRORS", False) Then
                If mdTools.ShowInfo(mdForm.GetRunningMainForm(), mdGlobals._T("Datei erzeugen", Nothing),
                                    mdGlobals._T("Die XML-Datei konnte nicht erstellt werden. Es traten folgende Fehler auf:", Nothing) & vbCrLf & strErrors,
                                    Nothing, Nothing, {"Datei mit Fehlern erzeugen", "Abbrechen"},
                                    garveLin.Net.Tools.TaskDialog.TaskDialogIcon.Information, False, -1, -1) = 1000 Then
                    Return oTransmission
                End If
            Else
                ' Without the flag the errors are only shown; the XML and the errors are then
                ' traced and the method ends with Nothing.
                mdTools.ShowError(mdForm.GetRunningMainForm(), mdGlobals._T("Die XML-Datei konnte nicht erstellt werden. Es traten folgende Fehler auf:", Nothing), strErrors, Nothing, Nothing)
            End If

            mdTracer.Trace(strXML, "", "")
            mdTracer.Trace(strErrors, "", "")
        Catch ex As NullReferenceException
            mdTools.ShowInfo(Nothing, Nothing,
                             mdGlobals._T("Fehler bei der XSD-Prüfung" & vbCrLf & "Bitte verwenden Sie die Prüfberichte, um genauere Informationen zu den fehlerhaften Daten zu erhalten." & vbCrLf & "Alternativ können die Details angezeigt werden.", Nothing),
                             mdGlobals._T("Die Prüfberichte können in den Berichtsvorlagen heruntergeladen werden", Nothing),
                             mdGlobals._T("Hinweis: Bei Wertpapieren müssen Anteile, Währung und Kaufpreis in den Details angegeben werden.", Nothing),
                             Nothing, garveLin.Net.Tools.TaskDialog.TaskDialogIcon.Information, False, -1, -1)
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Wraps one report line row; the FieldID attributes map each property to a field of that row.
    ''' </summary>
    <TableID("Q0")>
    Public Class clBBkZx
        Inherits clRowObjectsBase

        <FieldID("Q0501")> Public Property MeldungTyp As String
        <FieldID("Q06P0")> Public Property PlanID As String
        <FieldID("Q06Q3")> Public Property MeldungsKopfID As String
        <FieldID("Q0209")> Public Property GesellschaftISIN As String
        <FieldID("Q0210")> Public Property GesellschaftName As String
        <FieldID("Q0211")> Public Property GesellschaftSitzland As String
        <FieldID("Q0500")> Public Property Produkt As String
        ''' <summary>
        ''' Storno holds the row's own field, while amount signs use mbStorno, which the constructor
        ''' takes from the header.
        ''' </summary>
        <FieldID("Q0199")> Public Property Storno As Boolean

        Public mbStorno As Boolean
        Public oFonds As clFonds
        Public arrAufbau As List(Of clRowData)

        ''' <summary>
        ''' Delivery period, built from the first Q3800 value of this line's header; its LastDate is
        ''' the booking date that every amount query filters on.
        ''' </summary>
        Public ReadOnly Property LieferungZeitraum As clCalcTerms
            Get
                ' A Static local in an instance property is kept per instance, so the lookup runs
                ' once per line object and later changes to the header are not picked up.
                Static oCT As clCalcTerms = Nothing
                If oCT Is Nothing Then
                    oCT = New clCalcTerms(MakeText(clDataEngine.GetDom(DataBlock, "Q3800", enDOMFunction.DOMFirst, New clRowIdentifier(MeldungsKopfID, Me.Owner, xtbl.MK.Table), True)), 0)
                End If
                Return oCT
            End Get
        End Property

        Public Sub New()
        End Sub

        ''' <summary>
        ''' The clFonds is built from the row's Q0500 product key.
        ''' </summary>
        Public Sub New(DataBlock As clDataBlock, oRow As clRowData, Storno As Boolean)
            MyBase.New(DataBlock, oRow)
            Me.oFonds = New clFonds(DataBlock, oRow.FieldData("Q0500", Nothing).ValueString)
            Me.mbStorno = Storno
        End Sub

        ''' <summary>
        ''' Sums booking amounts of all Z-type plan items reached from this line through header,
        ''' plan, plan structure and booking key, on the period's last day; True means the line is a
        ''' Fehlanzeige.
        ''' </summary>
        Public Function CheckFehlMeldung() As Boolean
            Dim strSQL As String = "SELECT SUM(BD_BuchungsSumme)
From AIFM_MK_MeldungsKopf
INNER Join AIFM_ML_Meldungen ON ML_MeldungsKopfID = MK_ID And ML_Owner = MK_Owner
INNER Join AIFM_PL_Planungen ON PL_ID = ML_PlanID And PL_Owner = ML_Owner
INNER Join AIFM_PN_PlanAufbau ON PN_PlanID = PL_ID And PN_Owner = PL_Owner
INNER Join AIFM_PP_PlanPosten ON PP_ID = PN_PlanPostenID And PP_Owner = PN_PlanPostenOwner
INNER Join Fonds_BD_Buchungsdaten ON BD_BuchungsSchluessel = PP_IstKto And BD_Owner = PP_Owner
WHERE MK_ID = @MeldungsKopfID
    And ML_ID = @MeldungID
    And PP_Typ Like 'Z%'
    And BD_BuchungsDatum = @LieferungZeitraum"

            ' True only for a sum of exactly zero, so positive and negative bookings that cancel
            ' each other also count as Fehlanzeige.
            Dim decWert As Decimal = MakeDecimal(Me.DataBlock.GetDataEngine().GetValueFromQuery(strSQL, False, New Data.Common.DbParameter() {DBLayer.NewParameter("LieferungZeitraum", LieferungZeitraum.LastDate), DBLayer.NewParameter("MeldungsKopfID", Me.MeldungsKopfID), DBLayer.NewParameter("MeldungID", Me.Key)}, True), Nothing)
            Return (decWert = Decimal.Zero)
        End Function

        ''' <summary>
        ''' Builds VDR_04 from three groups of Z4 plan items, DIKAPPOSTEN, TRANSITPOSTEN and
        ''' DIRINVPOSTEN, each with one element per xtbl.PG row whose belegart (P6802 vs P1831) and
        ''' kennzahl (P6801 vs P1832) match.
        ''' </summary>
        Public Function GetVDR04(bFehl As Boolean) As XElement
            Dim oVDR As XElement = <VDR_04 xmlns="http://www.bundesbank.de/xmw/2003-01-01"></VDR_04>
            Dim lstPP As List(Of clRowData) = GetPP()

            ' For a Fehlanzeige the section is emitted empty when there are no plan items at all
            ' or when some item type contains Z4; items that exist with no Z4 type drop the
            ' section.
            If bFehl Then
                If lstPP.Count = 0 Then
                    ' Nothing, da keine PP existieren und oVDR leer ist
                ElseIf (From m As clRowData In lstPP Where m.FieldData("P16P5", Nothing).ValueString.Contains("Z4")).Count = 0 Then
                    Return Nothing
                End If
                Return oVDR
            End If

            ' DIKAP uses xtbl.PG rows with belegart 1 to 4.
            Dim query As New clSQLQueryNew(enSqlFlags.None)
            query.Fields.AddRange(xtbl.PG.Table.Fields)
            query.Where.AddSimplePart("P6802", {1, 2, 3, 4}, mdPublicEnums.enClause_Operator.Clause_IN)
            Dim lst As List(Of clRowData) = query.GetRowDataList(Me.DataBlock)

            For Each rowPG As clRowData In lst
                ' Fresh per xtbl.PG row: items sharing a zahlungszweck (P1833) merge into one
                ' DIKAPPOSTEN, so two items with the same purpose give one element with two BETRAG
                ' children.
                Dim dic As New Dictionary(Of String, XElement)
                For Each data As clRowData In lstPP
                    If data.FieldData("P16P5", Nothing).ValueString = "Z4_DIKAP" Then
                        If data.FieldData("P1831", Nothing).ValueInteger = rowPG.FieldData("P6802", Nothing).ValueInteger Then 'Belegart
                            If data.FieldData("P1832", Nothing).ValueInteger = rowPG.FieldData("P6801", Nothing).ValueInteger Then 'Kennzahl
                                If Not dic.ContainsKey(data.FieldData("P1833", Nothing).ValueString) Then
                                    Dim xml = <DIKAPPOSTEN xmlns="http://www.bundesbank.de/xmw/2003-01-01"></DIKAPPOSTEN>
                                    With xml
                                        ' Clears the xmlns declaration carried by the literal; the
                                        ' element name keeps its namespace, and the attributes are
                                        ' then set from the item.
                                        .RemoveAttributes
                                        .Add(New XAttribute("belegart", data.FieldData("P1831", Nothing).ValueInteger))
                                        ' kennzahl is always written with three digits, e.g. 7
                                        ' becomes 007.
                                        .Add(New XAttribute("kennzahl", FillTo3Digits(data.FieldData("P1832", Nothing).ValueInteger)))
                                        .Add(New XAttribute("zahlungszweck", data.FieldData("P1833", Nothing).ValueString))
                                        ' GetBetrag may return Nothing, which Add ignores, leaving
                                        ' a posten without children.
                                        .Add(GetBetrag(data))
                                        dic.Add(data.FieldData("P1833", Nothing).ValueString, xml)
                                    End With
                                Else
                                    Dim xPosten = dic(data.FieldData("P1833", Nothing).ValueString)

                                    ' Attributes are only added when missing; the amount is
                                    ' appended in every case.
                                    If Not xPosten.Attributes("belegart").Any() Then xPosten.Add(New XAttribute("belegart", data.FieldData("P1831", Nothing).ValueInteger))
                                    If Not xPosten.Attributes("kennzahl").Any() Then xPosten.Add(New XAttribute("kennzahl", FillTo3Digits(data.FieldData("P1832", Nothing).ValueInteger)))
                                    If Not xPosten.Attributes("zahlungszweck").Any() Then xPosten.Add(New XAttribute("zahlungszweck", data.FieldData("P1833", Nothing).ValueString))
                                    xPosten.Add(GetBetrag(data))
                                    dic(data.FieldData("P1833", Nothing).ValueString) = xPosten
                                End If
                            End If
                        End If
                    End If
                Next

                ' Posten whose amounts all came back as Nothing have no child elements and are
                ' left out.
                For Each str As XElement In dic.Values
                    If str.HasElements Then oVDR.Add(str)
                Next
            Next

            'Transit
            query = New clSQLQueryNew(enSqlFlags.None)
            query.Fields.AddRange(xtbl.PG.Table.Fields)
            ' Transit uses belegart 5 and 6; attributes come from the first matching item, and
            ' each further match adds another TRANSIT child.
            query.Where.AddSimplePart("P6802", {5, 6}, mdPublicEnums.enClause_Operator.Clause_IN)
            lst = query.GetRowDataList(Me.DataBlock)

            For Each row In lst
                Dim xml = <TRANSITPOSTEN xmlns="http://www.bundesbank.de/xmw/2003-01-01"></TRANSITPOSTEN>
                With xml
                    .RemoveAttributes()
                    For Each data As clRowData In lstPP
                        If data.FieldData("P16P5", Nothing).ValueString = "Z4_TRANSIT" Then
                            If data.FieldData("P1831", Nothing).ValueInteger = row.FieldData("P6802", Nothing).ValueInteger Then 'Belegart

                                If data.FieldData("P1832", Nothing).ValueInteger = row.FieldData("P6801", Nothing).ValueInteger Then 'Kennzahl
                                    If Not .Attributes("belegart").Any() Then
                                        .Add(New XAttribute("belegart", data.FieldData("P1831", Nothing).ValueInteger))
                                    End If
                                    If Not .Attributes("kennzahl").Any() Then
                                        .Add(New XAttribute("kennzahl", FillTo3Digits(data.FieldData("P1832", Nothing).ValueInteger)))
                                    End If
                                    .Add(GetTransit(data))
                                End If
                            End If
                        End If
                    Next

                End With

                ' HasElements drops the posten when no item matched or no matching item had an
                ' amount.
                If xml.HasElements Then oVDR.Add(xml)
            Next

            'Dirinv
            query = New clSQLQueryNew(enSqlFlags.None)
            query.Fields.AddRange(xtbl.PG.Table.Fields)
            ' DIRINV uses belegart 3 and 4 with Z4_DIRINV items; each match adds a WERTPAPIER
            ' child.
            query.Where.AddSimplePart("P6802", {3, 4}, mdPublicEnums.enClause_Operator.Clause_IN)
            lst = query.GetRowDataList(Me.DataBlock)

            For Each row In lst
                Dim xml = <DIRINVPOSTEN xmlns="http://www.bundesbank.de/xmw/2003-01-01"></DIRINVPOSTEN>
                With xml
                    .RemoveAttributes()
                    For Each data As clRowData In lstPP
                        If data.FieldData("P16P5", Nothing).ValueString = "Z4_DIRINV" Then
                            If data.FieldData("P1831", Nothing).ValueInteger = row.FieldData("P6802", Nothing).ValueInteger Then 'Belegart

                                If data.FieldData("P1832", Nothing).ValueInteger = row.FieldData("P6801", Nothing).ValueInteger Then 'Kennzahl
                                    If Not .Attributes("belegart").Any() Then
                                        .Add(New XAttribute("belegart", data.FieldData("P1831", Nothing).ValueInteger))
                                    End If
                                    If Not .Attributes("kennzahl").Any() Then
                                        .Add(New XAttribute("kennzahl", FillTo3Digits(data.FieldData("P1832", Nothing).ValueInteger)))
                                    End If
                                    .Add(GetDirinv(data))
                                End If
                            End If
                        End If
                    Next

                End With

                If xml.HasElements Then oVDR.Add(xml)
            Next

            ' An empty VDR_04 outside the Fehlanzeige case becomes Nothing, so GetMeldung leaves
            ' it out.
            If oVDR.HasElements Then
                Return oVDR
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' Fills VDR_08 to VDR_13: oVDR is the empty section element from the caller and is filled
        ''' in place, arrBelegarten selects xtbl.PG rows and strPPTyp selects the plan item type.
        ''' </summary>
        Public Function GetVDRPosten(oVDR As XElement, arrBelegarten As Integer(), strPPTyp As String, bFehl As Boolean) As XElement
            Dim lst As List(Of clRowData) = GetPP()

            ' For a Fehlanzeige the empty section appears only if at least one item of type
            ' strPPTyp exists.
            If bFehl Then
                For Each data As clRowData In lst
                    If data.FieldData("P16P5", Nothing).ValueString = strPPTyp Then
                        Return oVDR
                    End If
                Next
                Return Nothing
            End If

            Dim query = New clSQLQueryNew(enSqlFlags.None)
            query.Fields.AddRange(xtbl.PG.Table.Fields)
            query.Where.AddSimplePart("P6802", arrBelegarten, mdPublicEnums.enClause_Operator.Clause_IN)
            Dim lstPG As List(Of clRowData) = query.GetRowDataList(Me.DataBlock)
            For Each row In lstPG
                Dim xml = <POSTEN xmlns="http://www.bundesbank.de/xmw/2003-01-01"></POSTEN>
                With xml
                    .RemoveAttributes()
                    For Each data As clRowData In lst
                        If data.FieldData("P16P5", Nothing).ValueString = strPPTyp Then
                            If data.FieldData("P1831", Nothing).ValueInteger = row.FieldData("P6802", Nothing).ValueInteger Then 'Belegart
                                If data.FieldData("P1832", Nothing).ValueInteger = row.FieldData("P6801", Nothing).ValueInteger Then 'Kennzahl
                                    If Not .Attributes("belegart").Any() Then
                                        .Add(New XAttribute("belegart", data.FieldData("P1831", Nothing).ValueInteger))
                                    End If
                                    If Not .Attributes("kennzahl").Any() Then
                                        .Add(New XAttribute("kennzahl", FillTo3Digits(data.FieldData("P1832", Nothing).ValueInteger)))
                                    End If
                                    ' The child kind follows the type prefix: Z10 items give
                                    ' WERTPAPIER, Z13 items a BETRAG with currency, and all others
                                    ' a BETRAG with country.
                                    If strPPTyp.StartsWith("Z10") Then
                                        .Add(GetWertpapier(data))
                                    ElseIf strPPTyp.StartsWith("Z13") Then
                                        .Add(Me.GetBetragWrg(data))
                                    Else
                                        .Add(GetBetrag(data))
                                    End If
                                End If
                            End If
                        End If
                    Next
                End With
                If xml.HasElements Then oVDR.Add(xml)
            Next
            ' Nothing when no POSTEN received any child.
            If oVDR.HasElements Then Return oVDR

            Return Nothing
        End Function

        ''' <summary>
        ''' For VDR_14 and VDR_15 the amounts of all items of strPPTyp go straight under the
        ''' section, without POSTEN grouping or xtbl.PG matching.
        ''' </summary>
        Public Function GetVDRBetrag(oVDR As XElement, strPPTyp As String, bFehl As Boolean) As XElement
            Dim lst As List(Of clRowData) = GetPP()

            If bFehl Then
                For Each data As clRowData In lst
                    If data.FieldData("P16P5", Nothing).ValueString = strPPTyp Then
                        Return oVDR
                    End If
                Next
                Return Nothing
            End If

            For Each data As clRowData In lst
                If data.FieldData("P16P5", Nothing).ValueString = strPPTyp Then
                    oVDR.Add(GetBetrag(data))
                End If
            Next

            If oVDR.HasElements Then Return oVDR
            Return Nothing
        End Function

        ''' <summary>
        ''' Loads the plan item rows tied to this report line by joining xtbl.PN, xtbl.PL and
        ''' xtbl.ML and filtering on this line's key (Q0000); each call runs a new query.
        ''' </summary>
        Private Function GetPP() As List(Of clRowData)
            Dim query As New clSQLQueryNew(xtbl.PP.Table, enSqlFlags.None)
            query.Fields.AddRange(xtbl.PP.Table.Fields)
            query.From.AddTable(xtbl.PN.Table, mdPublicEnums.JOIN_TYPE.INNER_JOIN)
            query.From.AddTable(xtbl.PL.Table, mdPublicEnums.JOIN_TYPE.INNER_JOIN)
            query.From.AddTable(xtbl.ML.Table, mdPublicEnums.JOIN_TYPE.INNER_JOIN)

            query.Where.AddSimplePart("Q0000", Me.Identifier.Key)
            Return query.GetRowDataList(Me.DataBlock)
        End Function

        ''' <summary>
        ''' Reads one booking row for the item's booking key (P1802) and owner (P1999) at the
        ''' period's last day and turns its amount into a BETRAG in thousands, with country and an
        ''' optional verrkz.
        ''' </summary>
        Private Function GetBetrag(rdPP As clRowData) As XElement
            Dim query = New clSQLQueryNew(xtbl.BD.Table, enSqlFlags.None)
            query.Fields.Add("60004")
            query.Fields.Add("60912")

            query.Where.AddSimplePart("60661", rdPP.FieldData("P1802", Nothing))
            query.Where.AddSimplePart("60005", LieferungZeitraum.LastDate)
            query.Where.AddSimplePart("60999", rdPP.FieldData("P1999", Nothing))
            ' With MaxRecords 1 the loop reads at most one row; when there is none the amount
            ' stays zero and the method returns Nothing.
            query.MaxRecords = 1

            Dim nBetrag As Decimal = Decimal.Zero
            Dim strVerrkz As String = ""
            Using reader As Data.Common.DbDataReader = DataBlock.DataEngine.GetDataReaderFromQuery(query, True, Nothing, True, True, -1)
                While reader.Read()
                    nBetrag = MakeDecimal(reader.GetValue(0), Nothing)
                    strVerrkz = MakeText(reader.GetValue(1))
                End While
            End Using

            ' The sign is flipped for a cancelled header before scaling: 12,345.67 with Storno
            ' becomes -12,345.67, then -12.
            Dim strNumber As String = ParseThousandValue(New Decimal(If(Me.mbStorno, -1, +1)) * nBetrag)

            ' Amounts that round to zero thousands are left out: 499 gives 0.499, rounded to 0, so
            ' MakeInt yields 0 and Nothing is returned.
            If strNumber = String.Empty OrElse MakeInt(strNumber) = 0 Then Return Nothing

            ' verrkz is written only when the booking row has a value in field 60912.
            If IsEmpty(strVerrkz) Then
                Return <BETRAG xmlns="http://www.bundesbank.de/xmw/2003-01-01"
                            land=<%= rdPP.FieldData("P1608", Nothing).ValueString %>
                            betragsref=<%= rdPP.FieldData("P1802", Nothing).ValueString %>><%= strNumber %></BETRAG>
            End If

            Return <BETRAG xmlns="http://www.bundesbank.de/xmw/2003-01-01"
                            land=<%= rdPP.FieldData("P1608", Nothing).ValueString %>
                            betragsref=<%= rdPP.FieldData("P1802", Nothing).ValueString %>
                            verrkz=<%= strVerrkz %>><%= strNumber %></BETRAG>
        End Function


        ''' <summary>
        ''' Same booking lookup as GetBetrag, but it writes the currency (P1808) instead of the
        ''' country.
        ''' </summary>
        Private Function GetBetragWrg(rdPP As clRowData) As XElement
            Dim query = New clSQLQueryNew(xtbl.BD.Table, enSqlFlags.None)
            query.Fields.Add("60004")
            query.Fields.Add("60912")

            query.Where.AddSimplePart("60661", rdPP.FieldData("P1802", Nothing))
            query.Where.AddSimplePart("60005", LieferungZeitraum.LastDate)
            query.Where.AddSimplePart("60999", rdPP.FieldData("P1999", Nothing))
            query.MaxRecords = 1

            Dim nBetrag As Decimal = Decimal.Zero
            Dim strVerrkz As String = ""
            Using reader As Data.Common.DbDataReader = DataBlock.DataEngine.GetDataReaderFromQuery(query, True, Nothing, True, True, -1)
                While reader.Read()
                    ' DBNull values keep the defaults, a zero amount and an empty verrkz.
                    If Not reader.IsDBNull(0) Then nBetrag = reader.GetDecimal(0)
                    If Not reader.IsDBNull(1) Then strVerrkz = reader.GetString(1)
                End While
            End Using

            Dim strNumber As String = ParseThousandValue(New Decimal(If(Me.mbStorno, -1, +1)) * nBetrag)
            ' Unlike GetBetrag, an amount rounding to 0 thousands still yields a BETRAG with text
            ' 0; only an exact zero amount returns Nothing.
            If strNumber = String.Empty Then Return Nothing

            If IsEmpty(strVerrkz) Then
                Return <BETRAG xmlns="http://www.bundesbank.de/xmw/2003-01-01"
                            wrg=<%= rdPP.FieldData("P1808", Nothing).ValueString %>
                            betragsref=<%= rdPP.FieldData("P1802", Nothing).ValueString %>><%= strNumber %></BETRAG>
            End If

            Return <BETRAG xmlns="http://www.bundesbank.de/xmw/2003-01-01"
                            wrg=<%= rdPP.FieldData("P1808", Nothing).ValueString %>
                            betragsref=<%= rdPP.FieldData("P1802", Nothing).ValueString %>
                            verrkz=<%= strVerrkz %>><%= strNumber %></BETRAG>
        End Function


        ''' <summary>
        ''' A TRANSIT element exists only when its amount does; warencode comes from P1834.
        ''' </summary>
        Private Function GetTransit(rdPP As clRowData) As XElement
            Dim xBetrag As XElement = GetBetrag(rdPP)
            If xBetrag Is Nothing Then Return Nothing

            Dim xml As XElement = <TRANSIT xmlns="http://www.bundesbank.de/xmw/2003-01-01"
                                       warencode=<%= rdPP.FieldData("P1834", Nothing).ValueString %>>
                                      <%= xBetrag %>
                                  </TRANSIT>
            Return xml
        End Function

        ''' <summary>
        ''' Builds a WERTPAPIER with ISIN (P1826) and name (P1833), a piece count from share
        ''' bookings with the same booking key, owner and date, and the amount.
        ''' </summary>
        Private Function GetDirinv(rdPP As clRowData) As XElement
            Dim strSQL = "SELECT AB_Anzahl
From Fonds_AB_AnteilsBuchungen
INNER Join Fonds_BD_Buchungsdaten ON BD_ID = AB_BuchungsdatenID And BD_Owner = AB_Owner
WHERE BD_BuchungsSchluessel = @BuchungsSchluessel
And BD_Owner = @Owner
And BD_BuchungsDatum = @LieferungZeitraum"
            ' The count is converted with MakeInt, and no Storno sign is applied to it; if
            ' GetBetrag returns Nothing, the element has no BETRAG.
            Dim nVal As Integer = MakeInt(DataBlock.DataEngine.GetValueFromQuery(strSQL, False, New Data.Common.DbParameter() {DBLayer.NewParameter("BuchungsSchluessel", rdPP.FieldData("P1802", Nothing).ValueString), DBLayer.NewParameter("Owner", rdPP.FieldData("P1999", Nothing).ValueString), DBLayer.NewParameter("LieferungZeitraum", LieferungZeitraum.LastDate)}, True))

            Dim xml As XElement = <WERTPAPIER xmlns="http://www.bundesbank.de/xmw/2003-01-01"
                                       isin=<%= rdPP.FieldData("P1826", Nothing).ValueString %>
                                       bezeichnung=<%= rdPP.FieldData("P1833", Nothing).ValueString %>>
                                      <STUECK><%= nVal %></STUECK>
                                      <%= GetBetrag(rdPP) %>
                                  </WERTPAPIER>
            Return xml
        End Function

        ''' <summary>
        ''' P1836 decides whether the position is reported as nominal (N, AB_Preis in thousands) or
        ''' as pieces (S, AB_Anzahl as a whole number).
        ''' </summary>
        Private Function GetWertpapier(rdPP As clRowData) As XElement
            Dim strSQL As String
            'Anteile in Nominal oder Preis als Nominal
            If rdPP.FieldData("P1836", Nothing).ValueBoolean Then
                strSQL = "SELECT AB_Preis
From Fonds_AB_AnteilsBuchungen
INNER Join Fonds_BD_Buchungsdaten ON BD_ID = AB_BuchungsdatenID And BD_Owner = AB_Owner
WHERE BD_BuchungsSchluessel = @BuchungsSchluessel
And BD_Owner = @Owner
And BD_BuchungsDatum = @LieferungZeitraum"
            Else
                'Anteile in Stück
                strSQL = "SELECT AB_Anzahl
From Fonds_AB_AnteilsBuchungen
INNER Join Fonds_BD_Buchungsdaten ON BD_ID = AB_BuchungsdatenID And BD_Owner = AB_Owner
WHERE BD_BuchungsSchluessel = @BuchungsSchluessel
And BD_Owner = @Owner
And BD_BuchungsDatum = @LieferungZeitraum"
            End If

            Dim dcWert As Decimal = MakeDecimal(DataBlock.DataEngine.GetValueFromQuery(strSQL, False,
                                                       New Data.Common.DbParameter() {DBLayer.NewParameter("BuchungsSchluessel", rdPP.FieldData("P1802", Nothing).ValueString),
                                                                                      DBLayer.NewParameter("Owner", rdPP.FieldData("P1999", Nothing).ValueString),
                                                                                      DBLayer.NewParameter("LieferungZeitraum", LieferungZeitraum.LastDate)}, True), Nothing)
            ' For a cancelled header the value is negated, matching the sign that GetBetrag uses.
            If Me.mbStorno Then
                dcWert *= New Decimal(If(Me.mbStorno, -1, +1))
            End If
            ' Without a reportable amount the whole WERTPAPIER is dropped.
            If GetBetrag(rdPP) Is Nothing Then
                Return Nothing
            End If

            ' Example: a nominal value of 250,000 becomes N with 250, while 40 pieces become S
            ' with 40, since pieces are not scaled to thousands.
            Dim xml As XElement = <WERTPAPIER xmlns="http://www.bundesbank.de/xmw/2003-01-01"
                                       isin=<%= rdPP.FieldData("P1826", Nothing).ValueString %>
                                       bezeichnung=<%= rdPP.FieldData("P1833", Nothing).ValueString %>>
                                      <NOMINAL_STUECK s-oder-n=<%= If(rdPP.FieldData("P1836", Nothing).ValueBoolean, "N", "S") %>><%= If(rdPP.FieldData("P1836", Nothing).ValueBoolean, ParseThousandValue(dcWert), MakeInt(dcWert).ToString()) %></NOMINAL_STUECK>
                                      <%= GetBetrag(rdPP) %>
                                  </WERTPAPIER>
            Return xml
        End Function
        ''' <summary>
        ''' Converts an amount to whole thousands as text, rounded with mdTools.RoundKfmDec; an
        ''' exact zero gives an empty string, which callers treat as no amount.
        ''' </summary>
        Friend Shared Function ParseThousandValue(nValue As Decimal) As String
            If nValue = 0 Then Return String.Empty

            nValue = mdTools.RoundKfmDec(nValue / 1000, 0)

            Return MakeText(nValue)
        End Function
        ''' <summary>
        ''' Left-pads small numbers to three digits, 5 to 005 and 42 to 042; 100 and above stay
        ''' unchanged.
        ''' </summary>
        Friend Function FillTo3Digits(nNumber As Integer) As String
            If nNumber <= 9 Then Return "00" & nNumber
            If nNumber <= 99 Then Return "0" & nNumber
            Return nNumber.ToString()
        End Function
    End Class
End Class
