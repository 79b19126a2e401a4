' Builds FATCA XML submission files from a report header, its report parts, their accounts and the
' persons behind each account, plus the reporting company and an optional group company. The
' constructor loads the header and every part; each part loads its own accounts, and each account
' loads its persons. GetFiles then turns each part into a clElmaFATCA request document, at most
' one clFileTransmission per part, and returns them. When AncestorFile is set, the part it belongs
' to is sent as a correction or cancellation that points back to it. GIIN checks and empty-element
' checks feed one error list that is shared by all parts within a single GetFiles call.
Imports eAgentur.Net.Extensions
Imports System.Text.RegularExpressions
Imports Microsoft.Extensions.Logging

Public Class clReportingFATCA

    ''' <summary>
    ''' Built from the reporting company row in the full constructor, so it is Nothing only after
    ''' the parameterless constructor; GetFiles still guards every use of it.
    ''' </summary>
    Public Gesellschaft As clCorporation
    ''' <summary>
    ''' Optional group company; when it is Nothing, GetFiles leaves the intermediary fields empty.
    ''' </summary>
    Public Konzern As clCorporation

    Public Meldung As clFATCA_FI
    Public MeldungsTeile As clFATCA_AIF()
    ''' <summary>
    ''' Distinct product keys of all report parts, in first-seen order.
    ''' </summary>
    Public Fonds As String()

    Public DataBlock As clDataBlock


    ''' <summary>
    ''' Earlier transmission that this run corrects or cancels, or Nothing for a regular submission;
    ''' only the part whose Key equals its MeldungsID gets a correction request type.
    ''' </summary>
    Public AncestorFile As clFileTransmission

    ''' <summary>
    ''' Kind of correction requested; GetFiles checks it against either the enum member or the raw
    ''' values 1100, 1050 and 1060.
    ''' </summary>
    Friend PatchType As eAgentur.Meldewesen.mdReporting.enSubmissionType

#Region "Init"

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Must run before GetFiles, because GetFiles reads DataBlock, Meldung, the companies and
    ''' MeldungsTeile without building them itself.
    ''' </summary>
    Public Sub New(oDataBlock As clDataBlock, oKonzern As clRowData, oGS As clRowData, oMeldungsKopf As clRowData, arrMeldungen As clRowData(), oAncestorFile As clFileTransmission, oPatchType As eAgentur.Meldewesen.mdReporting.enSubmissionType)
        Me.DataBlock = oDataBlock

        If oKonzern IsNot Nothing Then
            Konzern = New clCorporation(oDataBlock, oKonzern)
        End If

        Gesellschaft = New clCorporation(oDataBlock, oGS)

        Meldung = New clFATCA_FI(oDataBlock, oMeldungsKopf)

        ' Moves the running file number up by one; a stored 0 or a negative number restarts at 1,
        ' and 3 becomes 4. The new value is kept only on this in-memory object.
        If Meldung.LieferungDateiNummer < 1 Then
            Meldung.LieferungDateiNummer = 1
        Else
            Meldung.LieferungDateiNummer += 1
        End If

        AncestorFile = oAncestorFile
        PatchType = oPatchType

        ' Passes Nothing as the last-creation date, so no part asks whether only changed accounts
        ' should be sent and every matching account is loaded.
        MeldungsTeile = (From c In arrMeldungen Select New clFATCA_AIF(oDataBlock, c, Nothing, oPatchType)).ToArray

        Fonds = (From m In MeldungsTeile Select m.Produkt Distinct).ToArray

    End Sub
#End Region

#Region "Exports"

    ''' <summary>
    ''' Each pass of the loop builds one file for one report part. A part is skipped when it has no
    ''' product GIIN, when no correction type can be found, or when XSD checking fails and the user
    ''' does not continue. A failed tax country or TIN check that the user cancels returns only the
    ''' files finished for earlier parts.
    ''' </summary>
    Public Function GetFiles() As List(Of clFileTransmission)
        Dim lstFiles As New List(Of clFileTransmission)
        ' Collects GIIN and empty-element errors for every part, so a later part's XSD message
        ' also lists errors from earlier parts.
        Dim oErrors As New List(Of clError)
        ' Readable error lines for the XSD dialog; like oErrors, it grows across parts.
        Dim lstErrors As New List(Of String)

        For Each oMeldungsTeil As clFATCA_AIF In MeldungsTeile
            Dim oFileTransmission As New clFileTransmission(DataBlock)

            ' The key comes from the table's counter, so each file gets a new key even when a part
            ' is later skipped.
            oFileTransmission.Key = oFileTransmission.Table.GetCounterValue(DataBlock)
            oFileTransmission.Owner = oMeldungsTeil.Owner

            Dim oElmaAccountConfiguration As clKiStAMManager.clElmaAccountConfiguration
            ' Account ID, BZStNr, certificate, password and system choice come from the
            ' configuration for the part's issuer. Different parts can therefore be signed with
            ' different accounts.
            oElmaAccountConfiguration = clKiStAMManager.clElmaAccountConfiguration.GetConfiguration(clReporting.GetIssuerId(DataBlock, oMeldungsTeil.Identifier))

            Dim oElmaFATCA As New eAgentur.Meldewesen.clElmaFATCA(Meldung.LieferungTestMeldung, oElmaAccountConfiguration.KiStAvDL_AccountID, oElmaAccountConfiguration.KiStAvDL_BZStNr, oElmaAccountConfiguration.KiStAvDL_CertPemFileBytes, oElmaAccountConfiguration.KiStAvDL_PemFilePassword, oElmaAccountConfiguration.KiStAvDL_UseTestSystem, oElmaAccountConfiguration.KiStAvDL_Elma5UseElsterLogin, Meldung.Empfaenger, clKiStAMManager.GetSock5Config, mdTools.IsDebugFlagTrue("USE_ELMA_XML_REPORTING_HEADERS", False))
            oElmaFATCA.ContactAnrede = Meldung.InstKontaktAnrede
            oElmaFATCA.ContactVorname = Meldung.InstKontaktVorname

            oElmaFATCA.ContactName = Meldung.InstKontaktName
            oElmaFATCA.ContactTel = Meldung.InstKontaktTel
            oElmaFATCA.ContactFax = Meldung.InstKontaktTelefax
            oElmaFATCA.ContactMail = Meldung.InstKontaktMail
            oElmaFATCA.ContactAbteilung = Meldung.InstKontaktAbteilung
            oElmaFATCA.Period = Meldung.LieferungPeriode
            oElmaFATCA.MeldungLand = "DE"

            ' Uses the GIIN of the company named in the header if one is named, otherwise the
            ' product's GIIN. Either way this value also becomes the prefix of MessageID and
            ' OldMessageID.
            oElmaFATCA.MeldungGIIN = If(String.IsNullOrEmpty(Meldung.Gesellschaft), oMeldungsTeil.oFonds.GetAddress.GIIN, New clCorporation(DataBlock, Meldung.Gesellschaft).Address.GIIN)
            ' A company object is built even when the header names none; ValidateGIIN then falls
            ' back to the product wording if that object's Key is empty.
            ValidateGIIN(oErrors, oElmaFATCA.MeldungGIIN, oMeldungsTeil.oFonds, New clCorporation(DataBlock, Meldung.Gesellschaft))

            oElmaFATCA.CorporationName = If(Gesellschaft Is Nothing, "", Gesellschaft.Address.Firma)
            If Gesellschaft IsNot Nothing Then
                oElmaFATCA.CorporationLand = Gesellschaft.Address.Land

                oElmaFATCA.CorporationGIIN = Gesellschaft.Address.GIIN
                ValidateGIIN(oErrors, oElmaFATCA.CorporationGIIN, Nothing, Gesellschaft)
                ' The address block is street, then CRLF, then postcode and town; the same layout
                ' is used for the intermediary and the institute below.
                oElmaFATCA.CorporationAdresse = Gesellschaft.Address.Strasse & Chr(13) & Chr(10) & Gesellschaft.Address.PLZ & " " & Gesellschaft.Address.Wohnort

                oElmaFATCA.CorporationFilerCategory = Gesellschaft.FilerCategory

                oElmaFATCA.CorporationStrasse = Gesellschaft.Address.Strasse
                oElmaFATCA.CorporationPLZ = Gesellschaft.Address.PLZ
                oElmaFATCA.CorporationOrt = Gesellschaft.Address.Wohnort
            End If

            Dim xSteuerNrGesellschaft As String = ""
            Dim xSteuerNrEndung As String = ""

            ' For the FATCA_LU recipient, the product tax number is split at the first slash. For
            ' example, "12345/678" gives TIN "12345" and extension "678", and a value without a
            ' slash is kept whole with an empty extension. The company tax number is used only if
            ' it contains a slash, with the slashes removed, so "12/34" becomes "1234".
            If Meldung.Empfaenger = "FATCA_LU" Then
                Dim xSteuerNrProdukt As String = oMeldungsTeil.oFonds.GetAddress.SteuerNr

                If xSteuerNrProdukt IsNot Nothing AndAlso xSteuerNrProdukt.Contains("/") Then
                    xSteuerNrEndung = xSteuerNrProdukt.Split("/")(1)
                    xSteuerNrProdukt = xSteuerNrProdukt.Split("/")(0)
                End If

                If Gesellschaft IsNot Nothing AndAlso Gesellschaft.Address IsNot Nothing AndAlso mdTools.IsNotEmpty(Gesellschaft.Address.SteuerNr) AndAlso Gesellschaft.Address.SteuerNr.Contains("/") Then
                    xSteuerNrGesellschaft = Gesellschaft.Address.SteuerNr.Replace("/", "")
                End If

                oElmaFATCA.PersonalIdentificationNumberDepositor = xSteuerNrGesellschaft
                oElmaFATCA.InstitutTIN = xSteuerNrProdukt
                oElmaFATCA.InstitutTaxNoExtension = xSteuerNrEndung
                ' Overrides the "DE" set above; all other recipients keep "DE".
                oElmaFATCA.MeldungLand = "LU"
            Else
                oElmaFATCA.InstitutTIN = oMeldungsTeil.oFonds.GetAddress.SteuerNr
            End If

            oElmaFATCA.IntermediaryName = If(Konzern Is Nothing, "", Konzern.Address.Firma)

            If Konzern IsNot Nothing Then
                oElmaFATCA.IntermediaryLand = Konzern.Address.Land

                oElmaFATCA.IntermediaryTaxNo = Konzern.Address.GIIN
                ValidateGIIN(oErrors, oElmaFATCA.IntermediaryTaxNo, Nothing, Konzern)
                oElmaFATCA.IntermediaryAdresse = Konzern.Address.Strasse & Chr(13) & Chr(10) & Konzern.Address.PLZ & " " & Konzern.Address.Wohnort
            End If

            oElmaFATCA.InstitutAdresse = oMeldungsTeil.oFonds.GetAddress.Strasse & Chr(13) & Chr(10) & oMeldungsTeil.oFonds.GetAddress.PLZ & " " & oMeldungsTeil.oFonds.GetAddress.Wohnort

            oElmaFATCA.Owner = oMeldungsTeil.oFonds.Owner

            oElmaFATCA.InstitutLand = oMeldungsTeil.oFonds.GetAddress.Land
            oElmaFATCA.InstitutName = oMeldungsTeil.oFonds.GetAddress.Firma
            oElmaFATCA.InstitutStrasse = oMeldungsTeil.oFonds.GetAddress.Strasse
            oElmaFATCA.InstitutPLZ = oMeldungsTeil.oFonds.GetAddress.PLZ
            oElmaFATCA.InstitutOrt = oMeldungsTeil.oFonds.GetAddress.Wohnort

            ' Fields have already been filled and the header GIIN checked when this check skips
            ' the part, but nothing is added to the result for it.
            If mdTools.IsEmpty(oMeldungsTeil.oFonds.GetAddress.GIIN) Then
                mdTools.ShowInfo(_TF("Die FATCA Meldung für das Produkt {0} kann nicht erstellt werden, da die GIIN nicht hinterlegt ist.", oMeldungsTeil.oFonds.Key), _T("Die anderen Meldungen werden erstellt."))
                Continue For
            End If

            oElmaFATCA.InstitutGIIN = oMeldungsTeil.oFonds.GetAddress.GIIN
            ValidateGIIN(oErrors, oElmaFATCA.InstitutGIIN, oMeldungsTeil.oFonds, Nothing)

            oElmaFATCA.InstitutFilerCategory = oMeldungsTeil.oFonds.FilerCategory

            ' Builds MessageID as GIIN, then ".", then at most 14 characters of the upper-cased
            ' barcode key after StripChar with the alphanumeric set. Left returns the whole string
            ' when it is shorter than 14 characters.
            oElmaFATCA.MessageID = oElmaFATCA.MeldungGIIN & "." & Left(clStrUtil.StripChar(oFileTransmission.DMSBarcodeKey.ToUpper, "0123456789ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz"), 14)

            ' Only the part that the ancestor file was made for becomes a correction; every other
            ' part is sent as a new report even when AncestorFile is set.
            If AncestorFile IsNot Nothing AndAlso AncestorFile.MeldungsID = oMeldungsTeil.Key Then

                Dim typeOfPatches As String = ""

                ' Test submissions use the codes 12 to 14 and production submissions use 2 to 4.
                ' For example, a test patch gives "FATCA12" and a production cancellation gives
                ' "FATCA3".
                If Meldung.LieferungTestMeldung Then
                    If PatchType = Meldewesen.mdReporting.enSubmissionType.enStornoReport OrElse PatchType = 1100 Then typeOfPatches = "13"
                    If PatchType = Meldewesen.mdReporting.enSubmissionType.enPatchReport OrElse PatchType = 1050 Then typeOfPatches = "12"
                    If PatchType = Meldewesen.mdReporting.enSubmissionType.enPatchCorrectReport OrElse PatchType = 1060 Then typeOfPatches = "14"
                Else
                    If PatchType = Meldewesen.mdReporting.enSubmissionType.enStornoReport OrElse PatchType = 1100 Then typeOfPatches = "3"
                    If PatchType = Meldewesen.mdReporting.enSubmissionType.enPatchReport OrElse PatchType = 1050 Then typeOfPatches = "2"
                    If PatchType = Meldewesen.mdReporting.enSubmissionType.enPatchCorrectReport OrElse PatchType = 1060 Then typeOfPatches = "4"
                End If

                ' Any other PatchType leaves the code empty, and the part is skipped with an error
                ' rather than sent under a wrong request type.
                If mdTools.IsEmpty(typeOfPatches) Then
                    mdTools.ShowError(_T("Es konnte kein Typ für eine Änderung festgestellt werden"))
                    Continue For
                End If

                oElmaFATCA.RequestType = $"FATCA{typeOfPatches}"
                ' Rebuilds the ancestor's message ID by the same scheme, from the current header
                ' GIIN and the ancestor's barcode key, so the request can refer to it.
                oElmaFATCA.OldMessageID = oElmaFATCA.MeldungGIIN & "." & Left(clStrUtil.StripChar(AncestorFile.DMSBarcodeKey.ToUpper, "0123456789ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz"), 14)
                oFileTransmission.ParentID = AncestorFile.Key
            Else
                ' A part with no matching ancestor is a new report: "FATCA11" in test mode,
                ' "FATCA1" in production.
                oElmaFATCA.RequestType = If(Meldung.LieferungTestMeldung, "FATCA11", "FATCA1")
            End If

            ' Each account becomes one account record, and each of its persons becomes one person
            ' entry in that record.
            For Each oAccount As clFATCA_AccReport In oMeldungsTeil.Details
                Dim oAccountRecord As New eAgentur.Meldewesen.clElmaFATCA.clFATCAAccount With {
                    .AccountNumber = oAccount.AccountNo,
                    .Balance = mdTypes.MakeDecimal(oAccount.AccountBalance),
                    .FATCA501PaymentDividends = oAccount.AccountDividend,
                    .FATCA502PaymentInterest = oAccount.AccountInterest,
                    .FATCA503PaymentRedemptions = oAccount.AccountRedemption,
                    .FATCA504PaymentOther = oAccount.AccountOther,
                    .Currency = oAccount.AccountCurrency,
                    .RecordID = oAccount.Key,
                    .AccountTypeClosed = oAccount.AccountClosed,
                    .OldRecordID = oAccount.OldKey
                }

                For Each oAccountPerson As clFATCA_AccountPersons In oAccount.Details
                    ' A person passes when the tax country is exactly "US" or the tax number holds
                    ' two comma-separated values. Otherwise the user chooses: Cancel returns the
                    ' files built so far, and "create anyway" keeps the person.
                    If CheckTaxCountryAndTIN(oAccountPerson.TaxCountry, oAccountPerson.TaxNo) = False Then
                        If mdTools.ShowInfo(Nothing, Nothing, _TF("Beim Personendatensatz ""{0}"" ({1}) muss als Steuerland ""US"" angegeben werden. Alternativ müssen zwei TINs (Steuernummer des Nicht-US-Landes sowie neunstelliger IRS-Code, z. B. ""999999999"" für ""TIN-Struktur ungültig/unbekannt"") kommagetrennt im Steuernummernfeld angegeben werden.", If(oAccountPerson.IsNaturalPerson, oAccountPerson.FirstName & " " & oAccountPerson.LastName, oAccountPerson.CompanyName), oAccountPerson.Key), Nothing, Nothing, New String() {_T("Abbrechen") & "|" & mdTools.enButtons.Button1, _T("Trotzdem erzeugen") & "|" & mdTools.enButtons.Button2}, garveLin.Net.Tools.TaskDialog.TaskDialogIcon.Information) = mdTools.enButtons.Button1 Then Return lstFiles
                    End If

                    oAccountRecord.Persons.Add(New eAgentur.Meldewesen.clElmaFATCA.clFATCAAccount.clFATCAPersons With {
                         .IsHolder = oAccountPerson.IsHolder,
                         .IsNaturalPerson = oAccountPerson.IsNaturalPerson,
                         .AddressCountry = oAccountPerson.AddressCountry,
                         .BirthCity = oAccountPerson.BirthCity,
                         .BirthDate = oAccountPerson.BirthDay,
                         .AddressLine = clStrUtil.Trim(oAccountPerson.AddressLine1 & Chr(13) & Chr(10) & oAccountPerson.AddressLine2),
                         .AddressLine2 = clStrUtil.Trim(oAccountPerson.AddressLine2),
                         .FirstName = oAccountPerson.FirstName,
                         .LastName = oAccountPerson.LastName,
                         .TaxResidencyCountry = oAccountPerson.TaxCountry,
                         .TIN = oAccountPerson.TaxNo,
                         .CompanyName = oAccountPerson.CompanyName,
                         .AcctHolderType = oAccountPerson.AcctHolderType
                    })
                Next

                oElmaFATCA.AddAccountReport(oAccountRecord)
            Next

            Dim listErrors As New List(Of String)
            Dim resultDocumentation As XDocument

            Dim resultDocumentationString As String

            ' The first attempt calls CreateRequestDocument(True). If it throws, the document is
            ' built again with False so the XSD errors and empty elements can be reported.
            Try
                resultDocumentation = oElmaFATCA.CreateRequestDocument(True)

                resultDocumentationString = resultDocumentation.Declaration.ToString & vbNewLine & resultDocumentation.ToString

            Catch ex As Exception
                resultDocumentation = oElmaFATCA.CreateRequestDocument(False)

                resultDocumentationString = resultDocumentation.Declaration.ToString & vbNewLine & resultDocumentation.ToString

                ' The XSD messages go into listErrors, which later becomes the file's Errortext if
                ' the user lets the file be created anyway.
                listErrors = eAgentur.Meldewesen.clELMA.ValidateXmlAccordingXSD(XDocument.Parse(resultDocumentationString), oElmaFATCA.GetXSDRootNamespace(), oElmaFATCA.GetXSDRessourcePath())
                ' Adds one error for each empty element of the fallback document to the shared
                ' oErrors.
                SetErrors(resultDocumentation.Root, oErrors)

                lstErrors.Add(_TF("XSD-Fehler bei Produkt {0}:", oMeldungsTeil.oFonds.ProductName))

                For Each item In oErrors
                    lstErrors.Add(item.Description)
                Next

                ' The "create anyway" choice is offered only when this debug flag is set. Without
                ' it, a part that fails XSD checking is always skipped after the message.
                If mdTools.IsDebugFlagTrue("ADD_OPTION_CREATE_REPORT_WITH_ERRORS", False) Then
                    If mdTools.ShowInfo(Nothing, Nothing, _T("Fehler bei der XSD-Prüfung" & vbNewLine & "Bitte verwenden Sie die Prüfberichte, um genauere Informationen zu den fehlerhaften Daten zu erhalten."), _T("Die Prüfberichte können in den Berichtsvorlagen heruntergeladen werden.") & vbNewLine & vbNewLine & String.Join(vbNewLine, lstErrors.ToArray), _T("Technische Fehlermeldung:") & vbNewLine & String.Join(vbNewLine, listErrors.ToArray), {_T("Abbrechen") & "|" & mdTools.enButtons.Button1, _T("Trotzdem erzeugen") & "|" & mdTools.enButtons.Button2}, garveLin.Net.Tools.TaskDialog.TaskDialogIcon.Information) = mdTools.enButtons.Button1 Then
                        Continue For
                    End If
                Else
                    mdTools.ShowInfo(Nothing, Nothing, _T("Fehler bei der XSD-Prüfung" & vbNewLine & "Bitte verwenden Sie die Prüfberichte, um genauere Informationen zu den fehlerhaften Daten zu erhalten."), _T("Die Prüfberichte können in den Berichtsvorlagen heruntergeladen werden") & vbNewLine & vbNewLine & String.Join(vbNewLine, lstErrors.ToArray), _T("Technische Fehlermeldung:") & vbNewLine & String.Join(vbNewLine, listErrors.ToArray))
                    Continue For
                End If
            End Try

            ' Removes every element named NotImplemented. ToList takes a snapshot first, because
            ' removing nodes while enumerating Descendants would break the enumeration.
            For Each item In resultDocumentation.Descendants().Where(Function(e) (e.Name.LocalName = "NotImplemented")).ToList
                item.Remove()
            Next

            ' Drops every non-empty Info attribute from the elements that carry one, again on a
            ' snapshot list.
            For Each item In resultDocumentation.Descendants().Where(Function(e) mdTools.IsNotEmpty(e.Attribute("Info")?.Value)).ToList()
                item.Attributes().Where(Function(e) e.Name = "Info").Remove()
            Next

            ' Prunes optional elements left without content; see StripOptionals.
            StripOptionals(resultDocumentation.Root)

            oFileTransmission.Type = clFileTransmission.enTransmissionType.enELMAFATCA

            oFileTransmission.DocumentData = resultDocumentationString

            ' For FATCA_LU the name is built from the current timestamp, the period, the institute
            ' GIIN and "T" for test or "P" for production. Other recipients get a name built from
            ' the BZStNr, the account ID and MessageID from character 22 onward, all lower case.
            If Meldung.Empfaenger.IsAnyOf("FATCA_LU") Then
                oFileTransmission.FileName = $"FATCA_{Date.Now.ToString("yyyyMMddHHmmss")}_{Meldung.LieferungPeriode}_{oElmaFATCA.InstitutGIIN}_{If(Meldung.LieferungTestMeldung, "T", "P")}.xml"
            Else
                oFileTransmission.FileName = $"m5_fc_{oElmaAccountConfiguration.KiStAvDL_BZStNr.ToLower}_{oElmaAccountConfiguration.KiStAvDL_AccountID.ToLower}_{oElmaFATCA.MessageID.Substring(22).ToLower}.xml"
            End If

            oFileTransmission.FileType = "xml"

            oFileTransmission.MeldungsID = oMeldungsTeil.Key
            oFileTransmission.MeldungsKopfID = oMeldungsTeil.MeldungsKopfID

            oFileTransmission.Produkt = oMeldungsTeil.Produkt

            ' Starts from the type stored for the header and part. When any ancestor file is set,
            ' the block below replaces it by the test or production variant of the patch type, and
            ' the replacement happens even for parts that did not match the ancestor.
            oFileTransmission.SubmissionType = clReporting.GetSubMissionType(Meldung.Row, oMeldungsTeil.Row)

            If AncestorFile IsNot Nothing Then

                If Meldung.LieferungTestMeldung Then
                    If PatchType = Meldewesen.mdReporting.enSubmissionType.enStornoReport OrElse PatchType = 1100 Then oFileTransmission.SubmissionType = Meldewesen.mdReporting.enSubmissionType.enTestStornoReport
                    If PatchType = Meldewesen.mdReporting.enSubmissionType.enPatchReport OrElse PatchType = 1050 Then oFileTransmission.SubmissionType = Meldewesen.mdReporting.enSubmissionType.enTestPatchReport
                    If PatchType = Meldewesen.mdReporting.enSubmissionType.enPatchCorrectReport OrElse PatchType = 1060 Then oFileTransmission.SubmissionType = Meldewesen.mdReporting.enSubmissionType.enTestPatchCorrectReport
                Else
                    If PatchType = Meldewesen.mdReporting.enSubmissionType.enStornoReport OrElse PatchType = 1100 Then oFileTransmission.SubmissionType = Meldewesen.mdReporting.enSubmissionType.enStornoReport
                    If PatchType = Meldewesen.mdReporting.enSubmissionType.enPatchReport OrElse PatchType = 1050 Then oFileTransmission.SubmissionType = Meldewesen.mdReporting.enSubmissionType.enPatchReport
                    If PatchType = Meldewesen.mdReporting.enSubmissionType.enPatchCorrectReport OrElse PatchType = 1060 Then oFileTransmission.SubmissionType = Meldewesen.mdReporting.enSubmissionType.enPatchCorrectReport
                End If

            End If

            ' Only happens on the path where XSD checking failed and the user chose to create the
            ' file anyway; the file is still returned, with its error text attached.
            If listErrors.Count > 0 Then
                oFileTransmission.Errortext = _T("Fehler bei der Dateierstellung:") & vbNewLine & String.Join(vbNewLine, listErrors.ToArray)
            End If

            lstFiles.Add(oFileTransmission)
        Next

        Return lstFiles
    End Function

    ''' <summary>
    ''' Works bottom-up, so children are pruned before their parent is judged. An element marked
    ''' Optional="true" is removed when it has fewer descendants than MinNodes (default 1) and no
    ''' text; otherwise all its attributes are removed. For example, an empty optional leaf has 0
    ''' &lt; 1 descendants and is removed, while an optional element with text is kept without its
    ''' attributes.
    ''' </summary>
    Private Sub StripOptionals(element As XElement)
        ' ToList takes a copy of the child list, because the recursive call may remove the child
        ' from this element.
        For Each e In element.Elements.ToList()
            StripOptionals(e)
        Next

        If element.@Optional = "true" Then
            If element.Descendants().Count() < mdTypes.MakeInt(mdTools.Coalesce(element.@MinNodes, "1")) AndAlso String.IsNullOrEmpty(element.Value) Then
                element.Remove()
            Else
                element.RemoveAttributes()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Bottom-up walk that reports every element whose Value, meaning all the text of its
    ''' descendants, is empty. An empty parent and its empty children are therefore each reported.
    ''' </summary>
    Private Sub SetErrors(element As XElement, oErrors As List(Of clError))
        For Each e In element.Elements.ToList()
            SetErrors(e, oErrors)
        Next

        ' AndAlso binds tighter than OrElse. Without an ancestor file, every empty element counts;
        ' with one, empty elements whose name contains "ReportingGroup" are skipped.
        If AncestorFile Is Nothing AndAlso String.IsNullOrEmpty(element.Value) OrElse
                AncestorFile IsNot Nothing AndAlso String.IsNullOrEmpty(element.Value) AndAlso Not element.Name.ToString.Contains("ReportingGroup") Then
            oErrors.Add(New clError With {.Description = _TF("XML-Element {0} ist leer", clReportingCRS.GetReadableNodeNames(element.Name.ToString)), .Severity = LogLevel.Error, .AdditionalInfo = ""})
        End If

    End Sub

    ''' <summary>
    ''' Adds an error to oErrors when strGIIN fails the GIIN validator; the validator's message
    ''' becomes AdditionalInfo. Pass a product, a company, or a product plus a company with an empty
    ''' Key.
    ''' </summary>
    Private Sub ValidateGIIN(oErrors As List(Of clError), strGIIN As String, Optional oFonds As clFonds = Nothing, Optional oCorporation As clCorporation = Nothing)
        Dim oValidationRes As New clControlValidatorResult

        ' Product wording is chosen when there is no company, or when the company Key is empty and
        ' a product is given; otherwise the company wording, naming the company Key.
        Dim strDescription As String = If(oCorporation Is Nothing OrElse (mdTools.IsEmpty(oCorporation.Key) AndAlso oFonds IsNot Nothing), _TF("Die GIIN {0} vom Produkt {1} ist nicht korrekt.", strGIIN, oFonds.Owner), _TF("Die GIIN {0} von der Gesellschaft {1} ist nicht korrekt.", strGIIN, oCorporation.Key))

        clControlValidator.ValidateValue(strGIIN, clControlValidatorType.enGIIN, "", strDescription, oValidationRes)

        If oValidationRes.Result <> clControlValidatorResult.enValidationResult.enOK Then
            Dim oError As New clError
            oError.Description = strDescription
            oError.AdditionalInfo = oValidationRes.Message

            oErrors.Add(oError)
        End If
    End Sub

#End Region

#Region "Checks"

    ''' <summary>
    ''' Case-sensitive exact match, so "us" or " US" returns False.
    ''' </summary>
    Public Shared Function CheckTaxCountryUS(strTaxCountry As String) As Boolean
        Return strTaxCountry = "US"
    End Function

    ''' <summary>
    ''' True for tax country "US". Otherwise the tax number must contain a comma with at least one
    ''' character on each side. For example, "DE123,999999999" passes, while "123," and ",999" fail.
    ''' </summary>
    Public Shared Function CheckTaxCountryAndTIN(strTaxCountry As String, strTaxNo As String) As Boolean
        If strTaxCountry.Equals("US") Then Return True

        ' A Static local in a Shared method is created once and reused by all calls.
        Static regex As New Regex("^.+,.+$")

        Return regex.IsMatch(strTaxNo)
    End Function

#End Region

#Region "Tables"

    ''' <summary>
    ''' Report header row: delivery period, test flag, running file number, contact details, the
    ''' optional reporting company and the recipient.
    ''' </summary>
    <TableID("Q3")> Public Class clFATCA_FI
        Inherits clRowObjectsBase

        Public Sub New()
        End Sub
        Public Sub New(DataBlock As clDataBlock, oRow As clRowData)
            MyBase.New(DataBlock, oRow)
        End Sub

        <FieldID("Q3801")> Public Property LieferungKommentar As String
        <FieldID("Q3903")> Public Property LieferungErstelltAm As Date
        <FieldID("Q3802")> Public Property LieferungTestMeldung As Boolean
        <FieldID("Q3800")> Public Property LieferungPeriode As String

        ''' <summary>
        ''' A new calculation period object is built from LieferungPeriode on every read.
        ''' </summary>
        Public ReadOnly Property LieferungZeitraum As clCalcTerms
            Get
                Return New clCalcTerms(LieferungPeriode, 0)
            End Get
        End Property

        ''' <summary>
        ''' Laufende Nummer der Folgenummer. Soll diese Datei die vollständige Korrektur senden, so können werte von Dateinummer 2 aufsteigen. Ist diese eine regulaire Übermittlung, so ist der Wert auf in der Regel Dateinummer 1 zu setzen.
        ''' </summary>
        <FieldID("Q3803")> Public Property LieferungDateiNummer As Integer

        <FieldID("Q3811")> Public Property InstKontaktAnrede As String
        <FieldID("Q3812")> Public Property InstKontaktVorname As String
        <FieldID("Q3806")> Public Property InstKontaktName As String
        <FieldID("Q3807")> Public Property InstKontaktTel As String
        <FieldID("Q3809")> Public Property InstKontaktTelefax As String
        <FieldID("Q3808")> Public Property InstKontaktMail As String
        <FieldID("Q3805")> Public Property InstKontaktExtranetID As String
        <FieldID("Q3810")> Public Property InstKontaktAbteilung As String
        <FieldID("Q362A")> Public Property Gesellschaft As String
        <FieldID("Q3815")> Public Property Empfaenger As String

        ''' <summary>
        ''' Stamps the creation time on new header rows.
        ''' </summary>
        Public Overrides Sub SetDefaults()
            LieferungErstelltAm = Date.Now
        End Sub
    End Class

    ''' <summary>
    ''' One report part per product. It loads the product and, through the hierarchical query, the
    ''' accounts together with their persons.
    ''' </summary>
    <TableID("Q0")> Public Class clFATCA_AIF
        Inherits clRowObjectsBase

        Public Sub New()
            Details = New List(Of clFATCA_AccReport)
        End Sub
        ''' <summary>
        ''' When dLastCreate is given, the accounts are counted twice, once in total and once
        ''' changed after that date. The user may then abort, which throws
        ''' clReportingAbortException, or choose to load only the changed accounts.
        ''' </summary>
        Public Sub New(DataBlock As clDataBlock, oRow As clRowData, dLastCreate As Date?, FileType As Meldewesen.mdReporting.enSubmissionType)
            MyBase.New(DataBlock, oRow)

            Details = New List(Of clFATCA_AccReport)

            oFonds = New clFonds(DataBlock, oRow.FieldData("Q0500").ValueString)

            ' -1 marks that no counting took place; it stays -1 when dLastCreate is Nothing.
            Dim iAccountCount As Integer = -1
            Dim iAccountModifiedCount As Integer = -1

            If dLastCreate IsNot Nothing Then

                Dim qryCount As New clSQLQueryNew(xtbl.MD.Table)

                qryCount.Fields.Add(New clSQLQueryNew.clGroupFunctionField("Q4000", clSQLQuery.GROUPFUNC.GROUPFUNC_DOMCount))
                qryCount.From.AddTable(xtbl.MS.Table)
                qryCount.Where.AddSimplePart("Q46Q0", Key)
                qryCount.Where.AddSimplePart("Q4999", xtbl.MD.Table.DefaultOwner)
                iAccountCount = DataBlock.GetDataEngine.GetIntFromQuery(qryCount)

                ' An account counts as changed when either date field is later than dLastCreate;
                ' the OR filter is added on top of the part and owner conditions.
                Dim conditionFilter As New clSQLQueryNew.clFilter(mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_OR)

                conditionFilter.AddSimplePart("Q4907", dLastCreate.Value, mdPublicEnums.enClause_Operator.Clause_GreaterThan)
                conditionFilter.AddSimplePart("Q6907", dLastCreate.Value, mdPublicEnums.enClause_Operator.Clause_GreaterThan)
                qryCount.Where.Parts.Add(conditionFilter)
                iAccountModifiedCount = DataBlock.GetDataEngine.GetIntFromQuery(qryCount)

            End If

            Using qry As New clSQLQueryNew

                qry.Fields.AddRange(xtbl.MD.Table.Fields)
                qry.From.AddTable(xtbl.MS.Table)
                qry.Fields.AddRange(xtbl.MS.Table.Fields)
                qry.Where.AddSimplePart("Q46Q0", Key)
                qry.Where.AddSimplePart("Q4999", xtbl.MD.Table.DefaultOwner)
                qry.Sort.Add(xtbl.MD.Table.KeyField.FieldID)
                qry.Sort.Add(xtbl.MS.Table.KeyField.FieldID)

                If dLastCreate IsNot Nothing Then
                    ' 1000 matches no button, so unless a dialog picked "changed only", no extra
                    ' filter is added.
                    Dim cResult As Integer = 1000

                    ' No changes while accounts exist means the same data would be sent again, so
                    ' the user confirms or aborts.
                    If iAccountModifiedCount = 0 AndAlso iAccountCount > 0 Then
                        cResult = mdTools.ShowInfo(Nothing, _TF("{0}", mdTools.GetDescription(FileType)), _TF("Seit der letzten Meldungserstellung wurden keine zu meldenden Konten angepasst." & vbNewLine & "Soll die {0} mit den gleichen Daten erstellt werden?", mdTools.GetDescription(FileType)), Nothing, Nothing, New String() {_T("Ja") & "|" & mdTools.enButtons.Button1, _T("Abbrechen") & "|" & mdTools.enButtons.Button9})

                        If cResult = mdTools.enButtons.Button9 Then
                            Throw New clReportingAbortException
                        End If
                    ElseIf iAccountCount > iAccountModifiedCount Then
                        cResult = mdTools.ShowInfo(Nothing, _TF("{0}", mdTools.GetDescription(FileType)), _TF("Seit der letzten Meldungserstellung wurden {0} von {1} zu meldenden Konten angepasst." & vbNewLine & "Sollen alle Konten oder nur die geänderten Konten in der {0} enthalten sein?", iAccountModifiedCount, iAccountCount, mdTools.GetDescription(FileType)), Nothing, Nothing, New String() {_T("Alle Konten") & "|" & mdTools.enButtons.Button1, _T("Nur geänderte Konten") & "|" & mdTools.enButtons.Button2, _T("Abbrechen") & "|" & mdTools.enButtons.Button9})

                        If cResult = mdTools.enButtons.Button9 Then
                            Throw New clReportingAbortException
                        End If
                    End If

                    ' The same date filter as the count query, so the loaded rows equal the
                    ' changed count.
                    If cResult = mdTools.enButtons.Button2 Then
                        Dim conditionFilter As New clSQLQueryNew.clFilter(mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_OR)

                        conditionFilter.AddSimplePart("Q4907", dLastCreate.Value, mdPublicEnums.enClause_Operator.Clause_GreaterThan)
                        conditionFilter.AddSimplePart("Q6907", dLastCreate.Value, mdPublicEnums.enClause_Operator.Clause_GreaterThan)
                        qry.Where.Parts.Add(conditionFilter)
                    End If

                End If

                ' Each hierarchical row becomes one account, and its sub-rows become the account's
                ' persons.
                For Each item In qry.GetHierarchicalRowDataList(DataBlock)
                    Details.Add(New clFATCA_AccReport(DataBlock, item))
                Next
            End Using
        End Sub

        ''' <summary>
        ''' The product loaded from field Q0500 of the part row; GetFiles takes its address, GIIN
        ''' and filer category from here.
        ''' </summary>
        Public oFonds As clFonds
        <FieldID("Q0501")> Public Property MeldungTyp As String
        <FieldID("Q06P0")> Public Property PlanID As String
        <FieldID("Q0813")> Public Property Erstmeldung As Boolean
        <FieldID("Q0500")> Public Property Produkt As String
        <FieldID("Q06Q3")> Public Property MeldungsKopfID As String

        ''' <summary>
        ''' Accounts loaded by the constructor; the parameterless constructor leaves the list empty.
        ''' </summary>
        Public Details As List(Of clFATCA_AccReport)
    End Class

    ''' <summary>
    ''' Account row with balance, payments, currency and closed flag. OldKey is sent as OldRecordID
    ''' so a correction can refer to the earlier record.
    ''' </summary>
    <TableID("Q4")> Public Class clFATCA_AccReport
        Inherits clRowObjectsBase

        Public Sub New()
            Details = New List(Of clFATCA_AccountPersons)
        End Sub

        Public Sub New(oDataBlock As clDataBlock)
            MyBase.New(oDataBlock)

            Details = New List(Of clFATCA_AccountPersons)
        End Sub

        ''' <summary>
        ''' Persons come from the sub-rows of the hierarchical query row, in the order given.
        ''' </summary>
        Public Sub New(DataBlock As clDataBlock, oRow As clRowData)
            MyBase.New(DataBlock, oRow)
            Details = New List(Of clFATCA_AccountPersons)

            For Each oSubRow In oRow.SubRows
                Details.Add(New clFATCA_AccountPersons(DataBlock, oSubRow))
            Next
        End Sub
        Public Details As List(Of clFATCA_AccountPersons)

        <FieldID("Q4800")> Public Property Group As String
        <FieldID("Q46Q0")> Public Property MeldungID As String
        <FieldID("Q4203")> Public Property OldKey As String
        <FieldID("Q4204")> Public Property AccountNo As String
        <FieldID("Q4205")> Public Property AccountClosed As Boolean
        <FieldID("Q4206")> Public Property AccountBalance As Decimal?
        <FieldID("Q4207")> Public Property AccountCurrency As String
        <FieldID("Q4208")> Public Property AccountDividend As Decimal?
        <FieldID("Q4209")> Public Property AccountInterest As Decimal?
        <FieldID("Q4211")> Public Property AccountOther As Decimal?
        <FieldID("Q4210")> Public Property AccountRedemption As Decimal?

    End Class

    ''' <summary>
    ''' Person linked to an account. IsNaturalPerson decides whether the name fields or CompanyName
    ''' name the person in messages.
    ''' </summary>
    <TableID("Q6")> Public Class clFATCA_AccountPersons
        Inherits clRowObjectsBase
        Public Sub New()
        End Sub
        Public Sub New(DataBlock As clDataBlock, oRow As clRowData)
            MyBase.New(DataBlock, oRow)
        End Sub

        <FieldID("Q6001")> Public Property IsHolder As Boolean
        <FieldID("Q6002")> Public Property TaxNo As String
        <FieldID("Q6003")> Public Property TaxCountry As String
        <FieldID("Q6004")> Public Property FirstName As String
        <FieldID("Q6005")> Public Property LastName As String
        <FieldID("Q6006")> Public Property IsNaturalPerson As Boolean
        <FieldID("Q6015")> Public Property AcctHolderType As String
        <FieldID("Q6008")> Public Property CompanyName As String
        <FieldID("Q6010")> Public Property AddressCountry As String
        <FieldID("Q6011")> Public Property AddressLine1 As String
        <FieldID("Q6012")> Public Property AddressLine2 As String
        <FieldID("Q6013")> Public Property BirthDay As Date?
        <FieldID("Q6014")> Public Property BirthCity As String
    End Class

#End Region

#Region "ElementsOrNothing"

    ''' <summary>
    ''' Every overload returns Nothing when there is neither a value nor a non-empty default. LINQ
    ''' to XML ignores Nothing as content, so the element simply drops out. A present value wins
    ''' over the default.
    ''' </summary>
    Friend Shared Function ElementOrNothing(keyword As String, value As Boolean?, Optional defaultvalue As String = "") As XElement
        If Not value.HasValue AndAlso defaultvalue = "" Then
            Return Nothing
        ElseIf value.HasValue Then
            ' LINQ to XML writes Boolean values as "true" or "false".
            Return New XElement(<<%= keyword %>><%= value.Value %></>)
        Else
            Return New XElement(<<%= keyword %>><%= defaultvalue %></>)
        End If
    End Function

    Friend Shared Function ElementOrNothing(keyword As String, value As Decimal?, Optional defaultvalue As String = "") As XElement
        If Not value.HasValue AndAlso defaultvalue = "" Then
            Return Nothing
        ElseIf value.HasValue Then
            Return New XElement(<<%= keyword %>><%= value.Value %></>)
        Else
            Return New XElement(<<%= keyword %>><%= defaultvalue %></>)
        End If
    End Function
    Friend Shared Function ElementOrNothing(keyword As String, value As Date?, Optional defaultvalue As String = "") As XElement
        If Not value.HasValue AndAlso defaultvalue = "" Then
            Return Nothing
        ElseIf value.HasValue Then
            ' Dates are written as year-month-day, with no time part.
            Return New XElement(<<%= keyword %>><%= value.Value.ToString("yyyy-MM-dd") %></>)
        Else
            Return New XElement(<<%= keyword %>><%= defaultvalue %></>)
        End If
    End Function

    Friend Shared Function ElementOrNothing(keyword As String, value As Integer?, Optional defaultvalue As String = "") As XElement
        If Not value.HasValue AndAlso defaultvalue = "" Then
            Return Nothing
        ElseIf value.HasValue Then
            Return New XElement(<<%= keyword %>><%= value.Value %></>)
        Else
            Return New XElement(<<%= keyword %>><%= defaultvalue %></>)
        End If
    End Function

    ''' <summary>
    ''' An empty string counts as missing here, so it is either replaced by the default or dropped.
    ''' </summary>
    Friend Shared Function ElementOrNothing(keyword As String, value As String, Optional defaultvalue As String = "") As XElement
        If String.IsNullOrEmpty(value) AndAlso defaultvalue = "" Then
            Return Nothing
        ElseIf Not String.IsNullOrEmpty(value) Then
            Return New XElement(<<%= keyword %>><%= value %></>)
        Else
            Return New XElement(<<%= keyword %>><%= defaultvalue %></>)
        End If
    End Function
#End Region

    ''' <summary>
    ''' Checks an address row for signs of FATCA reporting. Any non-zero B0891 ends the check.
    ''' Missing B0851 or B0856 leads to a prompt that can fill them in, and tax country "US" then
    ''' asks for the classification fields.
    ''' </summary>
    Public Shared Sub CheckReportingObligationFATCA(oRow As clRowData)
        If oRow.FieldData("B0891").ValueInteger <> 0 Then Return

        ' If either value is missing, the user may set B0856 to 2 and B0851 to the current time.
        ' In both cases the check ends here, so the later hints do not appear in the same call.
        If Not oRow.FieldData("B0851").ValueDateNullable.HasValue OrElse Not oRow.FieldData("B0856").ValueIntegerNullable.HasValue Then
            If mdTools.ShowInfo(Nothing, _T("Speichen der Adressdaten"), _T("Es wurden Informationen erfasst (AD_Land / AD_Gebland / AD_Staat), die eine FATCA-Meldepflicht vermuten lassen." & vbNewLine & vbNewLine & "Es wurden jedoch keine Werte bei ""Selbstauskunft"" und ""Status FATCA"" erfasst. Soll bei ""Status FATCA"" der Wert ""Meldepflicht aufgrund Indizien"" und bei ""Selbstauskunft"" das heutige Datum gesetzt werden"), Nothing, Nothing, New String() {_T("Ja"), _T("Nein")}, garveLin.Net.Tools.TaskDialog.TaskDialogIcon.Information) = mdTools.enButtons.Button1 Then
                oRow.SetFieldData("B0856", 2)
                oRow.SetFieldData("B0851", Date.Now)
            End If

            Return
        End If

        ' Reached only when B0851 and B0856 are both set.
        If clReportingFATCA.CheckTaxCountryUS(oRow.FieldData("B0808").ValueString) Then
            If oRow.FieldData("B0851").ValueDateNullable IsNot Nothing AndAlso oRow.FieldData("B0856").ValueIntegerNullable IsNot Nothing Then

                ' A missing classification stops the check with a hint before the GIIN rule is
                ' checked.
                If Not oRow.FieldData("B0853").ValueIntegerNullable.HasValue Then
                    mdTools.ShowHint(_T("Es wurden Informationen erfasst (AD_Land = ""US""), die eine FATCA-Meldepflicht vermuten lassen." & vbNewLine & vbNewLine & "Zudem wurde keine ""Klassifizierung"" erfasst, die für eine FATCA-Meldung jedoch erforderlich ist. Bitte erfassen Sie die notwendige Angabe."))
                    Return
                End If

                ' Classification "FE" needs a GIIN in B0854; other classifications pass without
                ' one.
                If oRow.FieldData("B0853").ValueString.Equals("FE") AndAlso mdTools.IsEmpty(oRow.FieldData("B0854").ValueString) Then
                    mdTools.ShowHint(_T("Es wurden Informationen erfasst (AD_Land = ""US""), die eine FATCA-Meldepflicht vermuten lassen." & vbNewLine & vbNewLine & "Zudem wurde die Klassifizierung ""FE"" gesetzt, aber keine ""GIIN"" erfasst, die für eine FATCA-Meldung jedoch erforderlich ist. Bitte erfassen Sie die notwendige Angabe."))
                    Return
                End If

            ElseIf Not oRow.FieldData("B0851").ValueDateNullable.HasValue OrElse
                    Not oRow.FieldData("B0856").ValueIntegerNullable.HasValue OrElse
                    mdTools.IsEmpty(oRow.FieldData("B0853").ValueString) OrElse mdTools.IsEmpty(oRow.FieldData("B0854").ValueString) Then
                mdTools.ShowHint(_T("Es wurden Informationen erfasst (AD_Land = ""US""), die eine FATCA-Meldepflicht vermuten lassen." & vbNewLine & vbNewLine & "Zudem wurden keine Werte bei ""Selbstauskunft"", ""Status FATCA"", ""Klassifizierung"" und ""GIIN"" erfasst, die für eine FATCA-Meldung jedoch erforderlich sind. Bitte erfassen Sie die notwendigen Angaben."))
            End If

        End If

    End Sub

End Class
