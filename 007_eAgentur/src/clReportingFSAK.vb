' Builds one XML transmission file per FSAK report part from database rows. The constructor wraps
' the company, the optional group, the header row and the part rows in typed row objects, and each
' part loads its own detail rows with nested person rows. GetFiles then walks the parts. For each
' part it fills a clElmaFSAK request with the account settings, the provider and reporter data,
' and one data entry per detail with its persons. It serializes and cleans up the request and
' wraps the result in a clFileTransmission. The nested classes map table fields through TableID
' and FieldID attributes, and the shared ElementOrNothing overloads build optional XML elements.
Imports eAgentur.Meldewesen.clElmaFSAK
Imports System.Text.RegularExpressions
Imports System.Xml
Imports System.Xml.Linq.XNamespace
Imports System.Xml.Linq
Imports eAgentur.Meldewesen

''' <summary>
''' Holds the parsed header, the parts and the DataBlock they were read from. GetFiles needs all of
''' them to be set by the parameterized constructor.
''' </summary>
Public Class clReportingFSAK

    Public Gesellschaft As clCorporation
    Public Konzern As clCorporation

    ''' <summary>
    ''' Header row; it gives the test flag, the reporting period, the contact data and the company
    ''' and group names used for every part.
    ''' </summary>
    Public Meldung As clFSAK_MK
    Public MeldungsTeile() As clFSAK_File

    Public DataBlock As clDataBlock

    Public Sub New()

    End Sub

    ''' <summary>
    ''' oKonzern may be Nothing, and then Konzern stays unset. arrMeldungen must be an array,
    ''' because Enumerable.Select throws on Nothing. Each part constructor runs its own detail
    ''' query, so building this object hits the database once per part.
    ''' </summary>
    Public Sub New(oDataBlock As clDataBlock, oKonzern As clRowData, ByVal oGS As clRowData, ByVal oMeldungsKopf As clRowData, arrMeldungen As clRowData())
        DataBlock = oDataBlock
        If Not IsNothing(oKonzern) Then
            Konzern = New clCorporation(oDataBlock, oKonzern)
        End If

        Gesellschaft = New clCorporation(oDataBlock, oGS)

        Meldung = New clFSAK_MK(oDataBlock, oMeldungsKopf)

        MeldungsTeile = arrMeldungen.Select(Function(oRI) New clFSAK_File(oDataBlock, oRI)).ToArray()
    End Sub

    ''' <summary>
    ''' Walks element and all its descendants recursively, passing the same oErrors list down to
    ''' every level.
    ''' </summary>
    Private Sub SetErrors(element As XElement, oErrors As List(Of clError))
        For Each e In element.Elements().ToList
            SetErrors(e, oErrors)
        Next
    End Sub

    ''' <summary>
    ''' Produces at most one file per report part, in part order. A part is left out when it has no
    ''' details, or when serialization fails and the user is not given the option to continue.
    ''' </summary>
    Public Function GetFiles() As List(Of clFileTransmission)
        Dim oFiles As New List(Of clFileTransmission)
        Dim oErrors As New List(Of clError)

        For Each MeldeTeil In MeldungsTeile
            Dim oFilet As New clFileTransmission(DataBlock)

            ' The counter value is drawn before any check, so a part that is skipped later still
            ' uses up a key.
            oFilet.Key = oFilet.Table.GetCounterValue(DataBlock)
            oFilet.Owner = MeldeTeil.Owner

            ' The ELMA account is chosen per part from the issuer that belongs to the part's
            ' Identifier, so parts of one report can go out under different accounts.
            Dim oAccount = clKiStAMManager.clElmaAccountConfiguration.GetConfiguration(clReporting.GetIssuerId(DataBlock, MeldeTeil.Identifier))

            Dim oELMA As New clElmaFSAK(Meldung.LieferungTestMeldung,
                                        oAccount.KiStAvDL_AccountID,
                                        oAccount.KiStAvDL_BZStNr,
                                        oAccount.KiStAvDL_CertPemFileBytes,
                                        oAccount.KiStAvDL_PemFilePassword,
                                        oAccount.KiStAvDL_Elma5UseElsterLogin,
                                        oAccount.KiStAvDL_UseTestSystem, clKiStAMManager.GetSock5Config, mdTools.IsDebugFlagTrue("USE_ELMA_XML_REPORTING_HEADERS", False))
            Dim oCorpGS As New clCorporation(DataBlock, Meldung.Gesellschaft)

            ' The provider block is filled only when the header names a group; otherwise
            ' Dienstleister keeps whatever clElmaFSAK sets by default.
            If Not IsNothing(Meldung.Konzern) Then
                Dim oCorpKon As New clCorporation(DataBlock, Meldung.Konzern)
                oELMA.Dienstleister = New clElmaFSAK.clNutzerType()
                oELMA.Dienstleister.Bezeichnung = Meldung.Konzern
                oELMA.Dienstleister.Zulassungsnr = oCorpKon.GetFieldData("2A807", Nothing).ValueString
                oELMA.Dienstleister.EMail = oCorpKon.Address.EMail1
                oELMA.Dienstleister.Tel = oCorpKon.Address.Tel1
                ' TryParse writes 0 into Steuernr when the stored tax number is not purely
                ' numeric, for example when it contains slashes.
                Long.TryParse(oCorpKon.Address.SteuerNr, oELMA.Dienstleister.Steuernr)

                Dim strStrasse As String = oCorpKon.Address.Strasse
                Dim strHausNr As String = ""
                Dim strHausNrZu As String = ""
                ' Finds the first whitespace followed by a digit and any letters, digits or
                ' hyphens. For "Hauptstraße 12a" the match is " 12a", so HausNr becomes "12a" and
                ' the street becomes "Hauptstraße".
                Dim oMatch As Match = New Regex("\s\d[0-9a-zA-Z-]*").Match(mdTypes.MakeText(strStrasse))
                If oMatch.Success Then
                    If oMatch.Groups.Count > 1 Then
                        Throw New mimevel.common.Exceptions.MimevelException("More than one possible streetnumber found in Konzern Street")
                    End If
                    strHausNr = oMatch.Groups(0).Value.Trim
                    strStrasse = strStrasse.Replace(strHausNr, "").Trim

                    ' When the pattern search returns a position above zero, the number is split
                    ' there. For example, a result of 2 on "12a" gives HausNr "12" and HausNrZu
                    ' "a". A result of 0 or less leaves the whole number in HausNr.
                    Dim nnn As Integer = strHausNr.IndexOfPattern("[^\d]", False, True)
                    If nnn > 0 Then
                        strHausNrZu = strHausNr.Substring(nnn)
                        strHausNr = strHausNr.Substring(0, nnn)
                    End If
                End If
                oELMA.Dienstleister.Address = New clElmaFSAK.clFSAKAddress() With {.Strasse = strStrasse, .HausNr = strHausNr, .HausNrZu = strHausNrZu, .Ort = oCorpKon.Address.Wohnort, .PLZ = oCorpKon.Address.PLZ, .AddressCountry = oCorpKon.Address.Land}
            End If

            ' A missing value only shows a message; the reporter is still built with a Nothing
            ' Zulassungsnr.
            Dim strZulassungsnr As String = oCorpGS.GetFieldData("2A807", Nothing).ValueString
            If IsNothing(strZulassungsnr) Then
                mdTools.ShowMessage(mdGlobals._T("Your address of TIN A ", Nothing))
            End If

            oELMA.Rechtsnachfolger = Nothing
            oELMA.Melder = New clElmaFSAK.clNutzerType()
            oELMA.Melder.Bezeichnung = Meldung.Gesellschaft
            oELMA.Melder.Zulassungsnr = strZulassungsnr
            ' Unlike the provider's number, the reporter's tax number is reduced to digits before
            ' parsing, so "12/345/678" becomes 12345678.
            Long.TryParse(Regex.Replace(mdTypes.MakeText(oCorpGS.Address.SteuerNr), "[^\d]", ""), oELMA.Melder.Steuernr)
            oELMA.Melder.EMail = Meldung.InstKontaktMail
            oELMA.Melder.Tel = Meldung.InstKontaktTel

            ' Same street and house number split as for the group address, applied to the
            ' reporting company.
            Dim strStrasse0 As String = oCorpGS.Address.Strasse
            Dim strHausNr0 As String = ""
            Dim strHausNrZu0 As String = ""
            Dim oMatch0 As Match = New Regex("\s\d[0-9a-zA-Z-]*").Match(mdTypes.MakeText(strStrasse0))
            If oMatch0.Success Then
                If oMatch0.Groups.Count > 1 Then
                    Throw New mimevel.common.Exceptions.MimevelException("More than one possible streetnumber found in Meldestelle street")
                End If
                strHausNr0 = oMatch0.Groups(0).Value.Trim
                strStrasse0 = strStrasse0.Replace(strHausNr0, "").Trim

                Dim nnn As Integer = strHausNr0.IndexOfPattern("[^\d]", False, True)
                If nnn > 0 Then
                    strHausNrZu0 = strHausNr0.Substring(nnn)
                    strHausNr0 = strHausNr0.Substring(0, nnn)
                End If
            End If
            oELMA.Melder.Address = New clElmaFSAK.clFSAKAddress() With {.Strasse = strStrasse0, .HausNr = strHausNr0, .HausNrZu = strHausNrZu0, .Ort = oCorpGS.Address.Wohnort, .PLZ = oCorpGS.Address.PLZ, .AddressCountry = oCorpGS.Address.Land}

            oELMA.Owner = Meldung.Owner
            ' MessageID is built from the file's barcode key, upper-cased, filtered by StripChar
            ' against the alphanumeric set, and cut to at most 14 characters. The file name later
            ' drops its first two characters, so it needs at least two.
            oELMA.MessageID = mdToolsPrivate.Left(clStrUtil.StripChar(oFilet.DMSBarcodeKey.ToUpper, "0123456789ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz", False), 14)
            strZulassungsnr = Nothing    'nur mal zur laufzeitoptimierung in kleinsten bereich setzen

            ' A part without details produces no file; the loop moves on to the next part.
            If MeldeTeil.Details.Count = 0 Then
                mdTools.ShowMessage(mdGlobals._TF("Für den Meldungsteil {0} existiert kein Meldedatensatz.", New Object() {MeldeTeil.Key}))
                Continue For
            End If

            For Each oMeldung In MeldeTeil.Details

                ' A missing or unknown report type only triggers a message and does not stop
                ' processing.
                If IsNothing(oMeldung.Meldeart) OrElse Not mdTools.IsOneOf(oMeldung.Meldeart, {"FSA", "NV"}) Then
                    mdTools.ShowMessage(mdGlobals._T("Bitte sehen Sie vor jeder Meldungszeile eine Art der Meldung vor. (FSA oder NV)", Nothing))
                End If

                Dim oMeldungsDaten = New clElmaFSAK.clFSAK_MeldungsDaten() With {.FreigestellterBetragGesamt = oMeldung.FSAK_Amount, .MeldePeriode = Meldung.MeldePeriode}
                ' Only "FSA" maps to Meldeart1. "NV", Nothing and any other value all become
                ' Meldeart2.
                oMeldungsDaten.Meldeart = If(oMeldung.Meldeart = "FSA", "Meldeart1", "Meldeart2")
                ' The T in the format string is taken literally, giving for example
                ' "2020-01-31T14:05:00" in a sortable ISO-like form.
                oMeldungsDaten.strDatumAenderung = oMeldung.Modified.ToString("yyyy-MM-ddTHH:mm:ss")
                oMeldungsDaten.Storno = oMeldung.Storno

                For Each oPerson In oMeldung.FsakPersons
                    If IsNothing(oPerson.BirthDay) Then
                        mdTools.ShowMessage(mdGlobals._T("Bitte sehen Sie vor, das Geburtdatum und Geburtort anzugeben. Dieser Satz ist verpflichtend.", Nothing))
                    End If
                    Dim nnn As Integer = -1

                    ' AddressLine1 is split at its first comma into a street part and a postcode
                    ' and city part. "Hauptstr 5b, 12345 Berlin" gives street "Hauptstr", number
                    ' "5b", PLZ "12345" and Ort "Berlin".
                    Dim arr1 As String() = mdTypes.MakeText(oPerson.AddressLine1).Split(","c, 2)
                    Dim arr11() As String = Nothing
                    Dim arr12() As String = Nothing
                    If arr1.Length > 1 Then
                        arr11 = arr1(0).Split(" "c)
                        If arr11.Length > 1 Then
                            nnn = arr11(1).IndexOfPattern("[^\d]", False, True)
                        End If

                        arr12 = arr1(1).Trim.Split(" "c, 2)
                    Else
                        arr12 = arr1(0).Trim.Split(" "c, 2)
                    End If


                    ' The house number is split at the pattern position in the same way as the
                    ' company addresses. Without a second street token both HausNr and HausNrZu
                    ' are empty.
                    oMeldungsDaten.AddPerson(New clElmaFSAK.clFSAKPerson() With {.FirstName = oPerson.FirstName, .IsHolder = oPerson.IsHolder, .BirthCity = oPerson.BirthCity, .BirthDate = oPerson.BirthDay.ToString("yyyy-MM-dd"), .LastName = oPerson.LastName, .IdNr = oPerson.TaxNo,
                                            .Address = New clElmaFSAK.clFSAKAddress() With {.AddressCountry = oPerson.AddressCountry, .Strasse = If(IsNothing(arr11), "", arr11(0)), .hausnr = If(nnn > 0, arr11(1).Substring(0, nnn), If(Not IsNothing(arr11) AndAlso arr11.Length > 1, arr11(1), "")), .HausNrZu = If(nnn > 0, arr11(1).Substring(nnn), ""), .plz = If(arr12.Length > 0, arr12(0), ""), .ort = If(arr12.Length > 1, arr12(1), arr12(0)), .AddrErgaenzung = oPerson.AddressLine2}})
                Next

                oELMA.Meldungen.Add(oMeldungsDaten)
            Next
            Dim oErrorls = New List(Of String)()

            Dim elAn As XDocument
            Dim strDocument As String
            Try
                ' The first attempt uses CreateRequestDocument(True). Any exception leads to a
                ' second build with False, and that result is checked against the bundled XSD
                ' schema, collecting its messages in oErrorls.
                elAn = oELMA.CreateRequestDocument(True)
                strDocument = elAn.Declaration.ToString() & vbNewLine & elAn.ToString()
            Catch ex As Exception
                elAn = oELMA.CreateRequestDocument(False)
                strDocument = elAn.Declaration.ToString() & vbNewLine & elAn.ToString()
                oErrorls = eAgentur.Meldewesen.clELMA.ValidateXmlAccordingXSD(XDocument.Parse(strDocument), "http://www.itzbund.de/ELAN/01", "resource:FS/ELMAFS_000002.xsd")

                SetErrors(elAn.Root, oErrors)
                For Each o In oErrors
                    oErrorls.Add(o.Description)
                Next

                ' With the debug flag set, the user is offered two buttons. Answer 1000 skips to
                ' the next part, and any other answer goes on to build the file with the collected
                ' errors. Without the flag, the errors are shown and the part is always skipped.
                If mdTools.IsDebugFlagTrue("ADD_OPTION_CREATE_REPORT_WITH_ERRORS", False) Then

                    Dim oResult = mdTools.ShowInfo(Nothing, Nothing, mdGlobals._T("Create Report with validation errors", Nothing), mdGlobals._T("There are one or more validationerror.", Nothing), mdGlobals._T("Do you want proceed to generate this file?", Nothing) & vbNewLine & String.Join(vbNewLine, oErrorls.ToArray), {mdGlobals._T("Ja, create report now and sending it in production ", Nothing) & "|1000", mdGlobals._T("No, I have to correct first ", Nothing) & "|2000"}, garveLin.Net.Tools.TaskDialog.TaskDialogIcon.Information, False, -1, -1)
                    If oResult = 1000 Then
                        Continue For
                    End If
                Else
                    mdTools.ShowInfo(Nothing, Nothing, mdGlobals._T("Create Report with validation errors", Nothing), mdGlobals._T("There are one or more validationerror.", Nothing), mdGlobals._T("Unable to create AnalysisReport. Contact support.", Nothing) & vbNewLine & String.Join(vbNewLine, oErrorls.ToArray), Nothing, garveLin.Net.Tools.TaskDialog.TaskDialogIcon.Information, False, -1, -1)
                    Continue For
                End If
            End Try


            ' Removes placeholder elements by local name in any namespace; ToList takes a snapshot
            ' so elements can be removed while looping.
            For Each NoImpl As XElement In elAn.Descendants().Where(Function(e) e.Name.LocalName = "NotImplemented").ToList
                NoImpl.Remove()
            Next

            ' Removes Info attributes only where they carry a non-empty value. strDocument was
            ' captured before these removals, so the stored text at DocumentData does not contain
            ' them.
            For Each NoImpl1 As XElement In elAn.Descendants().Where(Function(e) mdTools.IsNotEmpty(e.Attribute("Info")?.Value)).ToList
                NoImpl1.Attributes().Where(Function(e) e.Name = "Info").Remove()
            Next

            oFilet.Type = clFileTransmission.enTransmissionType.enELMAFSAK

            oFilet.DocumentData = strDocument

            ' The name is put together from the lower-cased account values and the MessageID
            ' without its first two characters. For example, BZStNr "AB", account "X1" and
            ' MessageID "FS12C" give "m5_fs_ab_x1_12c.xml".
            oFilet.FileName = $"m5_fs_{oAccount.KiStAvDL_BZStNr.ToLower}_{oAccount.KiStAvDL_AccountID.ToLower}_{oELMA.MessageID.Substring(2).ToLower}.xml"
            oFilet.FileType = "xml"
            oFilet.MeldungsID = MeldeTeil.Key
            oFilet.SubmissionType = clReporting.GetSubMissionType(Meldung.Row, MeldeTeil.Row)


            ' Errortext is only set on the path where validation errors were collected and the
            ' user chose to go on.
            If oErrorls.Count > 0 Then
                oFilet.Errortext = mdGlobals._T("There are one or more validationerror.", Nothing) + vbNewLine + String.Join(vbNewLine, oErrorls.ToArray)
            End If

            oFiles.Add(oFilet)
        Next
        Return oFiles
    End Function

    ''' <summary>
    ''' Test deliveries get a "TEST_" prefix and the number is padded to three digits. Test delivery
    ''' 7 gives "TEST_fsak_&lt;year of LieferungErstelltAm&gt;_007.xml".
    ''' </summary>
    Public Function GetFilename() As String
        Return If(Meldung.LieferungTestMeldung, "TEST_", "") & "fsak_" & Meldung.LieferungErstelltAm.Year & "_" & Meldung.LieferungDateiNummer.ToString("000") & ".xml"
    End Function

    ''' <summary>
    ''' Returns Nothing when there is neither a value nor a non-empty default. Otherwise it returns
    ''' a copy of a new element holding the value or the default. XElement writes a Boolean in XML
    ''' form, as "true" or "false".
    ''' </summary>
    Friend Shared Function ElementOrNothing(keyword As String, value As Boolean?, Optional defaultvalue As String = "") As XElement
        If Not value.HasValue AndAlso defaultvalue = "" Then
            Return Nothing
        ElseIf value.HasValue Then
            Return New XElement(New XElement(keyword, value.Value))
        Else
            Return New XElement(New XElement(keyword, defaultvalue))
        End If
    End Function

    Friend Shared Function ElementOrNothing(keyword As String, value As Decimal?, Optional defaultvalue As String = "") As XElement
        If Not value.HasValue AndAlso defaultvalue = "" Then
            Return Nothing
        ElseIf value.HasValue Then
            Return New XElement(New XElement(keyword, value.Value))
        Else
            Return New XElement(New XElement(keyword, defaultvalue))
        End If
    End Function

    ''' <summary>
    ''' Dates are written as yyyy-MM-dd with no time part; a non-empty default is written as given.
    ''' </summary>
    Friend Shared Function ElementOrNothing(keyword As String, value As Date?, Optional defaultvalue As String = "") As XElement
        If Not value.HasValue AndAlso defaultvalue = "" Then
            Return Nothing
        ElseIf value.HasValue Then
            Return New XElement(New XElement(keyword, value.Value.ToString("yyyy-MM-dd")))
        Else
            Return New XElement(New XElement(keyword, defaultvalue))
        End If
    End Function

    Friend Shared Function ElementOrNothing(keyword As String, value As Integer?, Optional defaultvalue As String = "") As XElement
        If Not value.HasValue AndAlso defaultvalue = "" Then
            Return Nothing
        ElseIf value.HasValue Then
            Return New XElement(New XElement(keyword, value.Value))
        Else
            Return New XElement(New XElement(keyword, defaultvalue))
        End If
    End Function

    ''' <summary>
    ''' An empty string counts as a missing value here, so "" with no default gives Nothing.
    ''' </summary>
    Friend Shared Function ElementOrNothing(keyword As String, value As String, Optional defaultvalue As String = "") As XElement
        If String.IsNullOrEmpty(value) AndAlso defaultvalue = "" Then
            Return Nothing
        ElseIf Not String.IsNullOrEmpty(value) Then
            Return New XElement(New XElement(keyword, value))
        Else
            Return New XElement(New XElement(keyword, defaultvalue))
        End If
    End Function

    ''' <summary>
    ''' Header row of table Q3; each property is filled from the field named in its FieldID
    ''' attribute.
    ''' </summary>
    <TableID("Q3")>
    Public Class clFSAK_MK
        Inherits clRowObjectsBase

        Public Sub New()

        End Sub

        Public Sub New(DataBlock As clDataBlock, oRow As clRowData)
            MyBase.New(DataBlock, oRow)
        End Sub

        <FieldID("Q3801")>
        Public Property LieferungKommentar As String

        <FieldID("Q3903")>
        Public Property LieferungErstelltAm As Date

        <FieldID("Q3802")>
        Public Property LieferungTestMeldung As Boolean

        <FieldID("Q3800")>
        Public Property MeldePeriode As String

        <FieldID("Q3803")>
        Public Property LieferungDateiNummer As Integer

        <FieldID("Q3807")>
        Public Property InstKontaktTel As String

        <FieldID("Q3808")>
        Public Property InstKontaktMail As String

        <FieldID("Q3805")>
        Public Property InstKontaktExtranetID As String

        <FieldID("Q362A")>
        Public Property Gesellschaft As String

        <FieldID("Q332A")>
        Public Property Konzern As String

        ''' <summary>
        ''' New headers get the current time as their creation time, and that time supplies the year
        ''' in GetFilename.
        ''' </summary>
        Public Overrides Sub SetDefaults()
            LieferungErstelltAm = Date.Now
        End Sub
    End Class

    ''' <summary>
    ''' One report part (table Q0); on construction it loads its detail rows so that GetFiles can
    ''' iterate Details.
    ''' </summary>
    <TableID("Q0")>
    Public Class clFSAK_File
        Inherits clRowObjectsBase

        <FieldID("Q0501")>
        Public Property MeldungTyp As String

        <FieldID("Q06P0")>
        Public Property PlanID As String

        ''' <summary>
        ''' Filled only by the parameterized constructor; the empty constructor leaves it empty, and
        ''' GetFiles then skips the part.
        ''' </summary>
        Public Details As New List(Of clFSAK_MD_Details)

        Public Sub New()

        End Sub

        Public Sub New(DataBlock As clDataBlock, oRow As clRowData)
            MyBase.New(DataBlock, oRow)

            ' Selects detail fields left-joined to the person table. Only detail rows whose Q46Q0
            ' equals this part's Key and that belong to the default owner are kept, ordered by
            ' detail key then person key. The hierarchical result gives detail rows with person
            ' rows as SubRows. Key must already be set by the base constructor.
            Using oSubQuery As New clSQLQueryNew(enSqlFlags.None)
                oSubQuery.Fields.AddRange(xtbl.MD.Table.Fields)
                oSubQuery.From.AddTable(xtbl.MS.Table, JOIN_TYPE.LEFT_JOIN)
                oSubQuery.Fields.AddRange(xtbl.MS.Table.Fields)
                oSubQuery.Where.AddSimplePart("Q46Q0", Key)
                oSubQuery.Where.AddSimplePart("Q4999", xtbl.MD.Table.DefaultOwner())

                oSubQuery.Sort.Add(xtbl.MD.Table.KeyField.FieldID, Nothing)
                oSubQuery.Sort.Add(xtbl.MS.Table.KeyField.FieldID, Nothing)

                For Each oRI As clRowData In oSubQuery.GetHierarchicalRowDataList(DataBlock)
                    Details.Add(New clFSAK_MD_Details(DataBlock, oRI))
                Next
            End Using
        End Sub

        ''' <summary>
        ''' Lazy filter on Details by Group; it is evaluated each time the result is enumerated.
        ''' </summary>
        Friend Function GetDetails(strGroup As String) As IEnumerable(Of clFSAK_MD_Details)
            Return Details.Where(Function(Detail) Detail.Group = strGroup)
        End Function

        ''' <summary>
        ''' Returns entries for indices 1 to nMinCount. Each index holds the first detail of the
        ''' group, or a new empty detail when the group has none. An nMinCount of 0 or less gives an
        ''' empty dictionary.
        ''' </summary>
        Friend Function GetDetails(strGroup As String, nMinCount As Integer) As Dictionary(Of Integer, clFSAK_MD_Details)
            Dim oItems As New Dictionary(Of Integer, clFSAK_MD_Details)
            For i As Integer = 1 To nMinCount
                Dim oDetail As clFSAK_MD_Details = Details.Where(Function(Detail) Detail.Group = strGroup).FirstOrDefault()

                If oDetail Is Nothing Then
                    oDetail = New clFSAK_MD_Details(DataBlock)
                End If
                oItems.Add(i, oDetail)
            Next
            Return oItems
        End Function
    End Class

    ''' <summary>
    ''' One report line (table Q4) with its amount, report type, cancel flag and the persons
    ''' attached to it.
    ''' </summary>
    <TableID("Q4")>
    Public Class clFSAK_MD_Details
        Inherits clRowObjectsBase

        Public FsakPersons As New List(Of clFSAK_MS_Persons)

        <FieldID("Q4800")>
        Public Property [Group] As String

        <FieldID("Q46Q0")>
        Public Property MeldungID As String

        <FieldID("Q4802")>
        Public Property FSAK_Amount As Decimal

        <FieldID("Q4907")>
        Public Property Modified As Date

        <FieldID("Q4144")>
        Public Property Meldeart As String

        <FieldID("Q4803")>
        Public Property Storno As Boolean

        Public Sub New()

        End Sub

        Public Sub New(oDataBlock As clDataBlock)
            MyBase.New(oDataBlock)
        End Sub

        ''' <summary>
        ''' Each SubRow from the hierarchical query becomes one person. A detail without person rows
        ''' yields an empty FsakPersons, and GetFiles then adds a data entry with no persons.
        ''' </summary>
        Public Sub New(DataBlock As clDataBlock, oRow As clRowData)
            MyBase.New(DataBlock, oRow)
            For Each oRow2 As clRowData In oRow.SubRows
                FsakPersons.Add(New clFSAK_MS_Persons(DataBlock, oRow2))
            Next
        End Sub
    End Class

    ''' <summary>
    ''' Person row (table Q6); GetFiles reads names, holder flag, tax number, birth data and both
    ''' address lines from it.
    ''' </summary>
    <TableID("Q6")>
    Public Class clFSAK_MS_Persons
        Inherits clRowObjectsBase

        Public Sub New()

        End Sub

        Public Sub New(DataBlock As clDataBlock, oRow As clRowData)
            MyBase.New(DataBlock, oRow)
        End Sub

        <FieldID("Q6001")>
        Public Property IsHolder As Boolean

        <FieldID("Q6002")>
        Public Property TaxNo As String

        <FieldID("Q6003")>
        Public Property TaxCountry As String

        <FieldID("Q6004")>
        Public Property FirstName As String

        <FieldID("Q6005")>
        Public Property LastName As String

        <FieldID("Q6006")>
        Public Property IsNaturalPerson As Boolean

        <FieldID("Q6010")>
        Public Property AddressCountry As String

        <FieldID("Q6011")>
        Public Property AddressLine1 As String

        <FieldID("Q6012")>
        Public Property AddressLine2 As String

        <FieldID("Q6013")>
        Public Property BirthDay As Date

        <FieldID("Q6014")>
        Public Property BirthCity As String
    End Class
End Class
