' Builds DAC6 disclosure XML files for electronic submission from database rows and checks their
' content. Constructing clReportingDAC6 loads a report header (clDAC6_MK). The header loads its
' disclosures (clDAC6_File), each disclosure loads its details (clDAC6_Details), and each detail
' loads its sub-details (clDAC6_SubDetails), so the whole tree is read up front. GetFiles then
' walks that tree once per disclosure, fills a clElmaDAC6 request, renders and validates the XML,
' and returns one clFileTransmission for each disclosure that is not skipped. The shared Check
' functions and the helpers on the nested classes hold the format and consistency rules used while
' building and checking.
Imports System
Imports System.Collections.Generic
Imports System.Globalization
Imports System.Linq
Imports System.Linq.Expressions
Imports System.Xml.Linq
Imports System.Text.RegularExpressions

Imports eAgentur.Meldewesen.clElmaDAC6

''' <summary>
''' Bundles the reporting company, the optional group and the loaded report tree, and turns them
''' into transmission files through GetFiles.
''' </summary>
Public Class clReportingDAC6

    ''' <summary>
    ''' Company whose address fills the disclosing party of every generated request; always built in
    ''' the constructor from the oGS row.
    ''' </summary>
    Public Gesellschaft As clCorporation
    ''' <summary>
    ''' Group-level corporation; stays Nothing when no group row is passed, and GetFiles does not
    ''' read it.
    ''' </summary>
    Public Konzern As clCorporation
    ''' <summary>
    ''' Report header with its disclosures already loaded; GetFiles iterates its Meldungen list.
    ''' </summary>
    Public Meldung As clDAC6_MK
    Public DataBlock As clDataBlock

    ''' <summary>
    ''' All database loading happens here. The header constructor queries the disclosure rows unless
    ''' arrMeldungen supplies them, and each disclosure in turn queries its details and their
    ''' sub-details.
    ''' </summary>
    Public Sub New(ByVal oDataBlock As clDataBlock,
                   ByVal oKonzern As clRowData,
                   ByVal oGS As clRowData,
                   ByVal oMeldungsKopf As clRowData,
                   Optional ByVal arrMeldungen() As clRowData = Nothing)
        DataBlock = oDataBlock
        ' The group row is optional, so Konzern is only created when one is given, while the
        ' company row is always used.
        If oKonzern IsNot Nothing Then
            Konzern = New clCorporation(oDataBlock, oKonzern)
        End If
        Gesellschaft = New clCorporation(oDataBlock, oGS)
        ' Passing arrMeldungen makes clDAC6_MK use exactly the supplied rows instead of querying
        ' the disclosure table.
        Meldung = New clDAC6_MK(oDataBlock, oMeldungsKopf, arrMeldungen)
    End Sub

    ''' <summary>
    ''' Walks the element tree depth-first, passing the same error list into the call for every
    ''' child; GetFiles applies it to the root of a document that failed to build cleanly.
    ''' </summary>
    Private Overloads Sub SetErrors(ByVal element As System.Xml.Linq.XElement,
                                    ByVal oErrors As List(Of clError))
        ' ToList takes a snapshot of the children before recursing into them.
        For Each child As XElement In element.Elements.ToList
            SetErrors(child, oErrors)
        Next
    End Sub

    ''' <summary>
    ''' Selects which ID rule CheckBZStID applies; None always makes the check fail.
    ''' </summary>
    Public Enum enBZStIDType
        Disclosure = 0
        RefDisclosure = 1
        Arrangement = 2
        None = 3
    End Enum

    ''' <summary>
    ''' Produces one transmission file per disclosure in Meldung.Meldungen. A disclosure whose XML
    ''' cannot be built cleanly, or that fails the additional content checks, is either skipped or
    ''' kept with an error text. Which one happens depends on a debug flag and on the user's choice
    ''' in a dialog. The returned list can therefore be shorter than the disclosure list, or empty.
    ''' </summary>
    Public Function GetFiles() As List(Of clFileTransmission)
        Dim arrFiles As List(Of clFileTransmission) = New List(Of clFileTransmission)
        ' Filled only by SetErrors in the failure path; because it is declared outside the loop,
        ' entries from one disclosure stay in the list while later disclosures are processed.
        Dim arrErrors As List(Of clError) = New List(Of clError)
        ' Declared outside the loop. Once a disclosure is kept despite XSD errors, the flag stays
        ' True for every following disclosure, and those then skip the second error dialog.
        Dim blnXSDError As Boolean = False


        For Each oMeldung As clDAC6_File In Meldung.Meldungen
            Dim oFile As clFileTransmission = Nothing
            Dim strFile As String
            Dim doc As XDocument
            ' Each disclosure gets its own file record; its counter value becomes the file key,
            ' the ELMA message ID and the tail of the file name.
            oFile = New clFileTransmission(Datablock)
            oFile.Key = oFile.Table.GetCounterValue(Datablock)
            oFile.Owner = oMeldung.Owner

            ' Account settings are looked up through the header's company field, a string key
            ' distinct from the Gesellschaft corporation object; an empty value passes Nothing to
            ' GetConfiguration.
            Dim oConf As clKiStAMManager.clElmaAccountConfiguration = clKiStAMManager.clElmaAccountConfiguration.GetConfiguration(If(IsEmpty(Meldung.Gesellschaft), Nothing, New clRowIdentifier(Meldung.Gesellschaft, xtbl.GS.Table)))

            ' The test flag comes from the header, so every disclosure in one run shares it; the
            ' other arguments are taken from the account configuration and the socks settings.
            Dim oELMA As New eAgentur.Meldewesen.clElmaDAC6(Meldung.LieferungTestMeldung,
                                                             oConf.KiStAvDL_AccountID,
                                                             oConf.KiStAvDL_BZStNr,
                                                             oConf.KiStAvDL_CertPemFileBytes,
                                                             oConf.KiStAvDL_PemFilePassword,
                                                             oConf.KiStAvDL_Elma5UseElsterLogin,
                                                             oConf.KiStAvDL_UseTestSystem,
                                                             clKiStAMManager.GetSock5Config(),
                                                             False)
            oELMA.MessageID = oFile.Key

            ' Disclosing-party data comes from the company address; without a company object these
            ' fields keep whatever clElmaDAC6 initialised them to.
            If Me.Gesellschaft IsNot Nothing Then
                With oELMA.Meldung
                    .Disclosing.OrganisationName = New List(Of clDAC6_InformationByLanguage) From {New clDAC6_InformationByLanguage() With {
                                                                                                                                          .Information = Me.Gesellschaft.Address.Firma,
                                                                                                                                          .Language = Nothing
                                                                                                                                          }}
                    ' The same country value serves as TIN issuer, as address country and as the
                    ' only residence country.
                    CType(.Disclosing, clDAC6_PersonOrOrganisation).TIN = Me.Gesellschaft.Address.SteuerNr
                    CType(.Disclosing, clDAC6_PersonOrOrganisation).TINIssuer = Me.Gesellschaft.Address.Land
                    CType(.Disclosing, clDAC6_PersonOrOrganisation).Address.City = Me.Gesellschaft.Address.Wohnort
                    CType(.Disclosing, clDAC6_PersonOrOrganisation).Address.Country = Me.Gesellschaft.Address.Land
                    CType(.Disclosing, clDAC6_PersonOrOrganisation).Address.Postcode = Me.Gesellschaft.Address.PLZ
                    ' The contact e-mail comes from the report header, not from the company
                    ' address.
                    CType(.Disclosing, clDAC6_PersonOrOrganisation).EMailAddress = Me.Meldung.InstKontaktMail
                    CType(.Disclosing, clDAC6_PersonOrOrganisation).ResCountryCodes = New List(Of String) From {
                          Me.Gesellschaft.Address.Land
                          }
                End With
            End If

            ' Copies disclosure-level data. The ID properties already return Nothing for values
            ' that fail CheckBZStID, so malformed IDs are omitted here rather than rejected.
            With oELMA.Meldung

                .MeldungsID = oFile.Key
                .DisclosureID = oMeldung.DisclosureID
                .ArrangementID = oMeldung.ArrangementID
                .RefDisclosureID = oMeldung.RefDisclosureID
                .Erstmeldung = oMeldung.Erstmeldung
                .Korrekturmeldung = oMeldung.Korrekturmeldung
                .Nachmeldung = oMeldung.Nachmeldung
                ' oMeldung.Type is a nullable integer compared with enDAC6Type values. Both
                ' Nothing and AffectedPerson match no case, which leaves the liability block
                ' unset.
                Select Case oMeldung.Type
                    Case clReportingDAC6.enDAC6Type.Intermediary
                        .Liability.Intermediary.Nexus = oMeldung.Nexus
                        .Liability.Intermediary.Capacity = oMeldung.Role
                    Case clReportingDAC6.enDAC6Type.RelevantTaxpayer
                        .Liability.RelevantTaxpayer.Nexus = oMeldung.Nexus
                        .Liability.RelevantTaxpayer.Capacity = oMeldung.Role
                End Select

                .ReceivingCountries = oMeldung.ReceivingCountries
                .MarketableArrangement = oMeldung.MarketableArrangement
                .DisclosureInformation.ImplementingDate = oMeldung.DisclosureImplementingDate
                ' Unit is Nothing whenever Amount is Nothing, so a missing amount also yields a
                ' missing currency.
                .DisclosureInformation.Amount = New clDAC6_Amount() With {.Amount = oMeldung.Amount,
                                                                          .CurrencyCode = oMeldung.Unit}
                .DisclosureInformation.Hallmarks = oMeldung.Hallmarks
                .DisclosureInformation.ConcernedMS = oMeldung.ConcernedMS
                .DisclosureInformation.MainBenefitTest = oMeldung.MainBenefitTest
                ' Hallmark descriptions are added only when not Nothing and are tagged DE and EN;
                ' an empty string is not Nothing and is still added.
                If oMeldung.HallmarkDescriptionDE IsNot Nothing Then .DisclosureInformation.OtherInfo.Add(New clDAC6_InformationByLanguage() With {.Information = oMeldung.HallmarkDescriptionDE, .Language = "DE"})
                If oMeldung.HallmarkDescriptionEN IsNot Nothing Then .DisclosureInformation.OtherInfo.Add(New clDAC6_InformationByLanguage() With {.Information = oMeldung.HallmarkDescriptionEN, .Language = "EN"})
                .DisclosureInformation.DisclosureName = oMeldung.DisclosureName

                ' Disclosure descriptions follow the same rule: one entry per language that is not
                ' Nothing.
                If Not oMeldung.DisclosureDescriptionDE Is Nothing Then
                    .DisclosureInformation.DisclosureDescriptions.Add(New clDAC6_InformationByLanguage() With {.Information = oMeldung.DisclosureDescriptionDE, .Language = "DE"})
                End If
                If Not oMeldung.DisclosureDescriptionEN Is Nothing Then
                    .DisclosureInformation.DisclosureDescriptions.Add(New clDAC6_InformationByLanguage() With {.Information = oMeldung.DisclosureDescriptionEN, .Language = "EN"})
                End If

                ' Each sub-detail becomes either a party or a national provision. A party is an
                ' intermediary, a relevant taxpayer or an affected person, chosen by the parent
                ' detail's Type. Reading oDetail.Type throws for a stored type outside 1 to 3,
                ' which aborts the whole GetFiles call.
                For Each oDetail As clDAC6_Details In oMeldung.Details
                    For Each oSubDetail As clDAC6_SubDetails In oDetail.SubDetails
                        Dim iIndex As Integer = -1
                        ' Same parsing as clDAC6_SubDetails.GetAddress. The line is split once, at
                        ' the first comma, into a street part and a postcode-and-city part. For "A
                        ' 5b, 10000 B" the street part splits on spaces into A and 5b, and the
                        ' trimmed remainder splits at its first space into 10000 and B.
                        Dim strSplit As String() = mdTypes.MakeText(oSubDetail.AddressLine1).Split(CType(","c, Char), 2)
                        Dim strSplitStreet As String() = Nothing
                        Dim strSplitCity As String() = Nothing

                        If strSplit.Length > 1 Then
                            strSplitStreet = strSplit(0).Split(CType(" "c, Char))
                            If strSplitStreet.Length > 1 Then
                                ' iIndex is a position inside the second street token found with a
                                ' non-digit pattern; it only decides how that token is cut into
                                ' two pieces, which are joined again below.
                                iIndex = strSplitStreet(1).IndexOfPattern("[^\d]", False, True)
                            End If
                            strSplitCity = strSplit(1).Trim().Split(CType(" "c, Char), 2)
                        Else
                            ' Without a comma there is no street part and the whole trimmed text
                            ' is read as postcode and city. "10000 B" gives postcode 10000 and
                            ' city B, while a single word gives an empty postcode and that word as
                            ' city.
                            strSplitCity = strSplit(0).Trim().Split(CType(" "c, Char), 2)
                        End If
                        Dim strStreet As String = If(Not Information.IsNothing(strSplitStreet), strSplitStreet(0), "")
                        ' Whatever iIndex is, strSplitStreet2 plus strSplitStreet3 equals the
                        ' whole second street token (5b in the example), or an empty string when
                        ' there is none. Tokens after the second are not used, and Street is only
                        ' the first token.
                        Dim strSplitStreet2 As String = If(iIndex > 0, strSplitStreet(1).Substring(0, iIndex), If((Not IsNothing(strSplitStreet)) AndAlso strSplitStreet.Length > 1, strSplitStreet(1), ""))
                        Dim strSplitStreet3 As String = If(iIndex > 0, strSplitStreet(1).Substring(iIndex), "")
                        Dim strCode As String = If(strSplitCity.Length > 1, strSplitCity(0), "")
                        Dim strCity As String = If(strSplitCity.Length > 1, strSplitCity(1), strSplitCity(0))

                        ' This address object is shared by the organisation variant and the person
                        ' variant of the party built below.
                        Dim oAddress As New clDAC6_Address() With {.Country = oSubDetail.AddressCountry,
                                                                   .Street = strStreet,
                                                                   .Postcode = strCode,
                                                                   .City = strCity,
                                                                   .BuildingIdentifier = strSplitStreet2 + strSplitStreet3}
                        ' Party rows carry neither a provision country nor a provision text, and
                        ' provision rows carry both. A sub-detail with only one of the two fits
                        ' neither branch and is left out of the request.
                        If IsEmpty(oDetail.ProvisionCountry) AndAlso IsEmpty(oSubDetail.ProvisionText) Then
                            If oDetail.Type = clReportingDAC6.enDAC6Type.Intermediary Then
                                ' The organisation and the person variant are both filled from the
                                ' same sub-detail, and IsNaturalPerson is passed along with them.
                                ' Intermediaries take their TIN issuer from the sub-detail's tax
                                ' country, and missing names or birth data become empty strings.
                                ' Residence countries come from splitting AddressCountry on commas
                                ' with empty entries dropped, so "DE,,AT" gives DE and AT; the raw
                                ' value also serves as the name's language.
                                .Intermediaries.Add(New clDAC6_Intermediary() With {
                                                    .IsNaturalPerson = oSubDetail.IsNaturalPerson,
                                                    .Nexus = oSubDetail.Role,
                                                    .Organisation = New clDAC6_PersonOrOrganisation.clDDAC6_Organisation() With {
                                                        .OrganisationName = New List(Of clDAC6_InformationByLanguage) From {
                                                             New clDAC6_InformationByLanguage() With {
                                                             .Information = oSubDetail.CompanyName,
                                                             .Language = oSubDetail.AddressCountry}
                                                        },
                                                    .TIN = oSubDetail.TaxNo,
                                                    .TINIssuer = oSubDetail.TaxCountry,
                                                    .Address = oAddress,
                                                    .ResCountryCodes = If(oSubDetail.AddressCountry Is Nothing, New List(Of String), oSubDetail.AddressCountry.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries).ToList())
                            },
                                                    .Person = New clDAC6_PersonOrOrganisation.clDAC6_Individual() With {
                                    .BirthDate = If(oSubDetail.Birthday IsNot Nothing, oSubDetail.Birthday, ""),
                                    .BirthPlace = If(oSubDetail.BirthCity IsNot Nothing, oSubDetail.BirthCity, ""),
                                    .Address = oAddress,
                                    .FirstName = If(oSubDetail.FirstName IsNot Nothing, oSubDetail.FirstName, ""),
                                    .LastName = If(oSubDetail.LastName IsNot Nothing, oSubDetail.LastName, ""),
                                    .TIN = oSubDetail.TaxNo,
                                    .TINIssuer = oSubDetail.TaxCountry,
                                    .ResCountryCodes = If(oSubDetail.AddressCountry Is Nothing, New List(Of String), oSubDetail.AddressCountry.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries).ToList())
                            }
                                                    })

                            ElseIf oDetail.Type = clReportingDAC6.enDAC6Type.RelevantTaxpayer Then
                                ' Relevant taxpayers differ from intermediaries in three ways. The
                                ' TIN issuer is fixed to DE, the implementing date is passed as a
                                ' yyyy-MM-dd string, and associated enterprises are loaded from
                                ' the sub-detail rows whose parent is this sub-detail.
                                .RelevantTaxpayers.Add(New clDAC6_RelevantTaxpayer() With {
                                                       .IsNaturalPerson = oSubDetail.IsNaturalPerson,
                                                       .TaxpayerImplementingDate = oSubDetail.TaxPayerImplementingDate,
                                                       .Organisation = New clDAC6_PersonOrOrganisation.clDDAC6_Organisation() With {
                                                           .OrganisationName = New List(Of clDAC6_InformationByLanguage) From {
                                                                New clDAC6_InformationByLanguage() With {
                                                                .Information = oSubDetail.CompanyName,
                                                                .Language = oSubDetail.AddressCountry
                                                                }
                                                           },
                                                           .TIN = oSubDetail.TaxNo,
                                                           .TINIssuer = "DE",
                                                           .Address = oAddress,
                                                           .ResCountryCodes = If(oSubDetail.AddressCountry Is Nothing, New List(Of String), oSubDetail.AddressCountry.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries).ToList())
                            },
                                                       .Person = New clDAC6_PersonOrOrganisation.clDAC6_Individual() With {
                                       .BirthDate = If(oSubDetail.Birthday IsNot Nothing, oSubDetail.Birthday, ""),
                                       .BirthPlace = If(oSubDetail.BirthCity IsNot Nothing, oSubDetail.BirthCity, ""),
                                       .Address = oAddress,
                                       .FirstName = If(oSubDetail.FirstName IsNot Nothing, oSubDetail.FirstName, ""),
                                       .LastName = If(oSubDetail.LastName IsNot Nothing, oSubDetail.LastName, ""),
                                       .TIN = oSubDetail.TaxNo,
                                       .TINIssuer = "DE",
                                       .ResCountryCodes = If(oSubDetail.AddressCountry Is Nothing, New List(Of String), oSubDetail.AddressCountry.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries).ToList())
                           },
                                                       .AssociatedEnterprises = oSubDetail.GetAssociatedEnterprises()
                })

                            ElseIf oDetail.Type = clReportingDAC6.enDAC6Type.AffectedPerson Then
                                ' Affected persons have the same shape as taxpayers but carry no
                                ' implementing date and no associated enterprises; DE is again the
                                ' TIN issuer.
                                .AffectedPersons.Add(New clDAC6_AffectedPerson() With {
                                                     .IsNaturalPerson = oSubDetail.IsNaturalPerson,
                                                     .Organisation = New clDAC6_PersonOrOrganisation.clDDAC6_Organisation() With {
                                                         .OrganisationName = New List(Of clDAC6_InformationByLanguage) From {
                                                              New clDAC6_InformationByLanguage() With {
                                                              .Information = oSubDetail.CompanyName,
                                                              .Language = oSubDetail.AddressCountry}
                                                         },
                                                         .TIN = oSubDetail.TaxNo,
                                                         .TINIssuer = "DE",
                                                         .Address = oAddress,
                                                         .ResCountryCodes = If(oSubDetail.AddressCountry Is Nothing, New List(Of String), oSubDetail.AddressCountry.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries).ToList())
                            },
                                                     .Person = New clDAC6_PersonOrOrganisation.clDAC6_Individual() With {
                                   .BirthDate = If(oSubDetail.Birthday IsNot Nothing, oSubDetail.Birthday, ""),
                                   .BirthPlace = If(oSubDetail.BirthCity IsNot Nothing, oSubDetail.BirthCity, ""),
                                   .Address = oAddress,
                                   .FirstName = If(oSubDetail.FirstName IsNot Nothing, oSubDetail.FirstName, ""),
                                   .LastName = If(oSubDetail.LastName IsNot Nothing, oSubDetail.LastName, ""),
                                   .TIN = oSubDetail.TaxNo,
                                   .TINIssuer = "DE",
                                   .ResCountryCodes = If(oSubDetail.AddressCountry Is Nothing, New List(Of String), oSubDetail.AddressCountry.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries).ToList())
                            }})
                            End If
                        ElseIf IsNotEmpty(oDetail.ProvisionCountry) AndAlso IsNotEmpty(oSubDetail.ProvisionText) Then
                            ' Each provision sub-detail adds its own national-provision entry with
                            ' a single text. Several sub-details of one detail therefore produce
                            ' several entries for the same country, not one entry holding several
                            ' languages.
                            .DisclosureInformation.NationalProvisions.Add(New clDAC6_NationalProvision() With {.Country = oDetail.ProvisionCountry,
                                                                                                              .Provisions = New List(Of clDAC6_InformationByLanguage) From {
                                                                                                                    New clDAC6_InformationByLanguage() With {
                                                                                                                    .Information = oSubDetail.ProvisionText,
                                                                                                                    .Language = oSubDetail.ProvisionTextLanguage}
                            }})
                        End If
                    Next
                Next
            End With

            ' Collects every message for this disclosure: schema messages first, then those of the
            ' additional content checks below.
            Dim arrErrorsString As New List(Of String)
            ' The document is first built with True. If that throws, it is rebuilt with False, and
            ' that version is validated against the XSD so the messages can be shown.
            Try
                doc = oELMA.CreateRequestDocument(True)
                ' The file text is the XML declaration, a line break, then the document; this same
                ' text is stored on the file record.
                strFile = doc.Declaration.ToString() & vbNewLine & doc.ToString()
            Catch ex As Exception
                doc = oELMA.CreateRequestDocument(False)
                strFile = doc.Declaration.ToString() & vbNewLine & doc.ToString()
                ' Parses the rebuilt text again and validates it against the schema with the
                ' namespace and resource path shown; each violation comes back as one string.
                arrErrorsString = eAgentur.Meldewesen.clELMA.ValidateXmlAccordingXSD(XDocument.Parse(strFile), "http://www.itzbund.de/ELAN/01", "resource:DC/ELMADC_000002.xsd")
                ' Any descriptions gathered in arrErrors are appended after the schema messages.
                SetErrors(doc.Root, arrErrors)
                For Each oError As clError In arrErrors
                    arrErrorsString.Add(oError.Description)
                Next
                ' With the debug flag set, the user can cancel, which skips this disclosure, or
                ' choose to create the file anyway. The dialog result is compared with 1000, the
                ' value attached to the Abbrechen button. Without the flag the dialog only
                ' informs, and the disclosure is always skipped.
                If mdTools.IsDebugFlagTrue("ADD_OPTION_CREATE_REPORT_WITH_ERRORS", False) Then
                    If mdTools.ShowInfo(Nothing,
                                        Nothing,
                                        mdGlobals._T("Fehler bei der XSD-Prüfung" & vbNewLine &
                                                     "Bitte verwenden Sie die Prüfberichte, um genauere Informationen zu den fehlerhaften Daten zu erhalten." & vbNewLine &
                                                     "Alternativ können die Details angezeigt werden.", Nothing),
                                        mdGlobals._T("Die Prüfberichte können in den Berichtsvorlagen heruntergeladen werden", Nothing),
                                        mdGlobals._T("Technische Fehlermeldung:", Nothing) & vbNewLine & String.Join(vbNewLine, arrErrorsString.ToArray()),
                                        New String() {mdGlobals._T("Abbrechen", Nothing) & "|1000",
                                                      mdGlobals._T("Trotzdem erzeugen", Nothing) & "|2000"},
                                        garveLin.Net.Tools.TaskDialog.TaskDialogIcon.Information,
                                        False,
                                        -1,
                                        -1) = 1000 Then
                        ' Continue For skips all remaining steps, so no file is added for this
                        ' disclosure.
                        Continue For
                    End If
                Else
                    mdTools.ShowInfo(Nothing,
                                     Nothing,
                                     mdGlobals._T("Fehler bei der XSD-Prüfung" & vbNewLine &
                                                  "Bitte verwenden Sie die Prüfberichte, um genauere Informationen zu den fehlerhaften Daten zu erhalten." & vbNewLine &
                                                  "Alternativ können die Details angezeigt werden.", Nothing),
                                     mdGlobals._T("Die Prüfberichte können in den Berichtsvorlagen heruntergeladen werden", Nothing),
                                     mdGlobals._T("Technische Fehlermeldung:", Nothing) & vbNewLine & String.Join(vbNewLine, arrErrorsString.ToArray()),
                                     Nothing,
                                     garveLin.Net.Tools.TaskDialog.TaskDialogIcon.Information,
                                     False,
                                     -1,
                                     -1)
                    Continue For
                End If
                ' Reached only when the user chose to create the file anyway; it records that the
                ' XSD dialog has already been shown, so the error-text dialog below is not shown
                ' again.
                blnXSDError = True
            End Try


            ' From here on the file record is filled even when errors exist; the error text is
            ' attached further down.
            oFile.Type = clFileTransmission.enTransmissionType.enELMADAC6
            oFile.DocumentData = strFile
            ' Example: number BZ1, account ACC and message ID XY123 give m5_dc_bz1_acc_123.xml.
            ' The first two characters of the message ID are dropped, so the ID must be at least
            ' two characters long, and both configuration values must be non-Nothing.
            oFile.FileName = String.Format("m5_dc_{0}_{1}_{2}.xml", oConf.KiStAvDL_BZStNr.ToLower(), oConf.KiStAvDL_AccountID.ToLower(), oELMA.MessageID.Substring(2).ToLower())
            oFile.FileType = "xml"
            oFile.MeldungsID = oMeldung.Key
            oFile.SubmissionType = clReporting.GetSubMissionType(Me.Meldung.Row, oMeldung.Row)

            'Zusätzliche Prüfungen
            If clDAC6_File.IsOtherInfoInvalid(oMeldung.mstrHallmarks, oMeldung.HallmarkDescriptionDE) Then
                ' Triggered in both inconsistent cases that IsOtherInfoInvalid detects; only the
                ' German hallmark description is considered.
                arrErrorsString.Add("Beschreibungen der Hallmarks dürfen nur in Verbindung mit dem Kennzeichen DAC6D1Other angegeben werden")
            End If
            ' Only an amount without a currency triggers this message; a currency without an
            ' amount is accepted.
            If clDAC6_File.ValueHasNoUnit(oMeldung.Amount, oMeldung.Unit) Then
                arrErrorsString.Add("Eine Währung muss angegeben werden, sofern ein Betrag angegeben ist.")
            End If
            ' These checks run once per sub-detail, so a failing detail adds the same message once
            ' for each of its sub-details, and a detail without sub-details is not checked at all.
            For Each oDetail As clDAC6_Details In oMeldung.Details
                For Each oSubDetail As clDAC6_SubDetails In oDetail.SubDetails
                    ' Queries the database again by detail key instead of using the loaded
                    ' objects, so the result reflects the rows stored at this moment.
                    If Not clDAC6_SubDetails.HasGermanDescription(Datablock, oDetail.Key) Then
                        arrErrorsString.Add("Für Rechtsvorschriften ist eine Beschreibung in deutscher Sprache Pflicht")
                    End If
                    ' The enum is converted to its integer, so only RelevantTaxpayer (2) needs a
                    ' date; None (-1) and the other types pass.
                    If Not clDAC6_SubDetails.TaxpayerHasImplementation(CInt(oDetail.Type), oSubDetail.mdTaxPayerImplementingDate) Then
                        arrErrorsString.Add("Relevante Steuerzahler benötigen ein Implementierungsdatum")
                    End If
                Next
            Next
            ' The error text is stored on the file whenever messages exist; the branches below
            ' decide whether the file is still returned.
            If arrErrorsString.Count > 0 Then
                oFile.Errortext = mdGlobals._T("Fehler bei der Dateierstellung:", Nothing) & vbNewLine & String.Join(vbNewLine, arrErrorsString.ToArray())
                ' If the XSD dialog was already shown in this run, the file is kept with its error
                ' text and no further dialog appears.
                If Not blnXSDError Then
                    mdTools.ShowInfo(mdGlobals._T("Fehler bei der Dateierzeugung", Nothing),
                                     oFile.Errortext)
                    ' Same choice as in the XSD path: cancel skips the file and create-anyway
                    ' keeps it with its error text. Without the debug flag the file is always
                    ' skipped after the dialogs.
                    If mdTools.IsDebugFlagTrue("ADD_OPTION_CREATE_REPORT_WITH_ERRORS", False) Then
                        If mdTools.ShowInfo(Nothing,
                                        Nothing,
                                        mdGlobals._T("Fehler bei der XSD-Prüfung" & vbNewLine &
                                                     "Bitte verwenden Sie die Prüfberichte, um genauere Informationen zu den fehlerhaften Daten zu erhalten." &
                                                     "Alternativ können die Details angezeigt werden.", Nothing),
                                        mdGlobals._T("Die Prüfberichte können in den Berichtsvorlagen heruntergeladen werden.", Nothing),
                                        mdGlobals._T("Technische Fehlermeldung:", Nothing) & vbNewLine & String.Join(vbNewLine, arrErrorsString.ToArray()),
                                        New String() {mdGlobals._T("Abbrechen", Nothing) & "|1000",
                                                      mdGlobals._T("Trotzdem erzeugen", Nothing) & "|2000"},
                                        garveLin.Net.Tools.TaskDialog.TaskDialogIcon.Information,
                                        False,
                                        -1,
                                        -1) = 1000 Then
                            Continue For
                        End If
                    Else
                        mdTools.ShowInfo(Nothing,
                                        Nothing,
                                        mdGlobals._T("Fehler bei der XSD-Prüfung" & vbNewLine &
                                                     "Bitte verwenden Sie die Prüfberichte, um genauere Informationen zu den fehlerhaften Daten zu erhalten." &
                                                     "Alternativ können die Details angezeigt werden.", Nothing),
                                        mdGlobals._T("Die Prüfberichte können in den Berichtsvorlagen heruntergeladen werden", Nothing),
                                        mdGlobals._T("Technische Fehlermeldung:", Nothing) & vbNewLine & String.Join(vbNewLine, arrErrorsString.ToArray()),
                                        Nothing,
                                        garveLin.Net.Tools.TaskDialog.TaskDialogIcon.Information,
                                        False,
                                        -1,
                                        -1)
                        Continue For
                    End If
                End If
            End If

            ' Only disclosures that passed every check, or that the user chose to keep, reach this
            ' point.
            arrFiles.Add(oFile)
        Next

        Return arrFiles
    End Function

    ''' <summary>
    ''' True when the text contains at least one non-whitespace character; Nothing, an empty string
    ''' or a string of spaces gives False. The sub-detail name, birth-city and tax-number properties
    ''' use it to turn blank values into Nothing.
    ''' </summary>
    Public Shared Function CheckWhitespaces(ByVal strValue As String) As Boolean
        If strValue Is Nothing Then Return False
        Return Regex.IsMatch(strValue, ".*\S.*")
    End Function

    ''' <summary>
    ''' Accepts exactly 11 characters: the prefix BZ or BX, followed by nine digits or spaces. For
    ''' example, BZ123456789 passes, while BZ12345678 (10 characters) or a lower-case bz fails.
    ''' strNum must not be Nothing, because its length is read directly.
    ''' </summary>
    Public Shared Function CheckBZStNr(ByVal strNum As String) As Boolean

        If strNum.Length <> 11 Then
            Return False
        ElseIf Not (strNum.Substring(0, 2).Equals("BZ") OrElse strNum.Substring(0, 2).Equals("BX")) Then
            Return False
        Else
            ' The pattern is anchored at both ends, so every one of the nine characters must be a
            ' digit or a space; a tail of nine spaces also passes.
            Return Regex.IsMatch(strNum.Substring(2, 9), "^[0-9 ]+$")
        End If
    End Function
    ''' <summary>
    ''' Checks the 17-character layout. Characters 0-1 hold a prefix, character 2 the type letter,
    ''' characters 3-10 a valid yyyyMMdd date, and characters 11-16 six digits or upper-case
    ''' letters. The prefix must be DE only for disclosure IDs, while arrangement IDs are checked
    ''' for the letter A alone. strNum must not be Nothing.
    ''' </summary>
    Public Shared Function CheckBZStID(ByVal strNum As String, type As enBZStIDType) As Boolean
        If strNum.Length <> 17 Then
            Return False
        ElseIf Not DateTime.TryParseExact(strNum.Substring(3, 8), "yyyyMMdd", CultureInfo.InvariantCulture, DateTimeStyles.None, Nothing) Then
            Return False
        ElseIf Not Regex.IsMatch(strNum.Substring(11, 6), "([0-9]|[A-Z]){6}") Then
            Return False
        Else
            Select Case type
                Case enBZStIDType.Disclosure, enBZStIDType.RefDisclosure
                    ' Disclosure and referenced-disclosure IDs share the same rule.
                    Return strNum.Substring(2, 1) = "D" AndAlso strNum.StartsWith("DE")
                Case enBZStIDType.Arrangement
                    Return strNum.Substring(2, 1) = "A"
                Case Else
                    Return False
            End Select
        End If
    End Function

    ''' <summary>
    ''' clDAC6_Details.Type maps the stored codes 1 to 3 onto these values, and None stands for a
    ''' missing value; TaxpayerHasImplementation relies on RelevantTaxpayer being 2.
    ''' </summary>
    Public Enum enDAC6Type
        None = -1
        Intermediary = 1
        RelevantTaxpayer = 2
        AffectedPerson = 3
    End Enum


    ''' <summary>
    ''' Report header row of table Q3; each property is bound to the field named in its FieldID
    ''' attribute, and Meldungen holds the disclosures that belong to this header.
    ''' </summary>
    <TableID("Q3")>
    Public Class clDAC6_MK
        Inherits clRowObjectsBase

        <FieldID("Q3801")> Public Property LieferungKommentar As String
        <FieldID("Q3903")> Public Property LieferungErstelltAm As Date
        <FieldID("Q3802")> Public Property LieferungTestMeldung As Boolean
        <FieldID("Q3800")> Public Property LieferungPeriode As String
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

        Public Meldungen As List(Of clDAC6_File)
        ''' <summary>
        ''' Builds a new clCalcTerms from the period string on every access, with 0 as the second
        ''' argument.
        ''' </summary>
        Public ReadOnly Property LieferungZeitraum As clCalcTerms
            Get
                Return New clCalcTerms(LieferungPeriode, 0)
            End Get
        End Property

        ''' <summary>
        ''' This form starts with an empty disclosure list and loads nothing.
        ''' </summary>
        Public Sub New()
            MyBase.New()
            Meldungen = New List(Of clDAC6_File)
        End Sub
        Public Sub New(ByVal oDatablock As clDataBlock,
                       ByVal oMeldungskopf As clRowData,
                       Optional ByVal arrMeldungen() As clRowData = Nothing)
            MyBase.New(oDatablock, oMeldungskopf)
            Meldungen = New List(Of clDAC6_File)
            Dim arrM As New List(Of clRowData)
            ' Without supplied rows, the disclosures are those rows of table ML whose Q06Q3 field
            ' equals this header's key and whose Q0999 field equals the table's default owner.
            If arrMeldungen Is Nothing Then
                Dim oSql As New clSQLQueryNew(xtbl.ML.Table, enSqlFlags.None)
                oSql.Where.AddSimplePart("Q06Q3", Me.Key)
                oSql.Where.AddSimplePart("Q0999", xtbl.ML.Table.DefaultOwner())
                arrM = oSql.GetRowDataList(Datablock)
            Else
                arrM.AddRange(arrMeldungen)
            End If
            ' Each row becomes a clDAC6_File whose constructor loads its own details and
            ' sub-details, so this loop runs further queries for every disclosure.
            For Each oRow As clRowData In arrM
                Meldungen.Add(New clDAC6_File(Me.Datablock, oRow))
            Next
        End Sub
    End Class


    ''' <summary>
    ''' One disclosure row of table Q0. Raw list, date and ID fields carry an m prefix and are
    ''' exposed through read-only properties that split, check or format them for the request.
    ''' </summary>
    <TableID("Q0")>
    Public Class clDAC6_File
        Inherits clRowObjectsBase

        ''' <summary>
        ''' Delimiter of the comma-separated list fields: hallmarks, receiving countries, concerned
        ''' member states and national exemptions.
        ''' </summary>
        Public Const SEPARATOR As Char = ","c

        <FieldID("Q0501")> Public Property MeldungTyp As String
        <FieldID("Q0813")> Public Property Erstmeldung As Boolean
        <FieldID("Q0214")> Public Property Testmeldung As Boolean
        <FieldID("Q0191")> Public Property Korrekturmeldung As Boolean
        <FieldID("Q0197")> Public Property Nachmeldung As Boolean
        ''' <summary>
        ''' Nullable integer that GetFiles compares directly with enDAC6Type; it is not passed
        ''' through the mapping in clDAC6_Details.Type.
        ''' </summary>
        <FieldID("Q0217")> Public Property Type As Integer?
        <FieldID("Q0221")> Public Property DisclosureName As String
        <FieldID("Q0222")> Public Property DisclosureReason As String
        <FieldID("Q0218")> Public Property DisclosureDescriptionDE As String
        <FieldID("Q0219")> Public Property DisclosureDescriptionEN As String
        <FieldID("Q0226")> Public Property MainBenefitTest As Boolean
        <FieldID("Q0227")> Public Property MarketableArrangement As Boolean
        <FieldID("Q0228")> Public Property Nexus As String
        <FieldID("Q0230")> Public Property Role As String
        <FieldID("Q0224")> Public Property HallmarkDescriptionDE As String
        <FieldID("Q0225")> Public Property HallmarkDescriptionEN As String
        <FieldID("Q0216")> Public Property Amount As Decimal?
        <FieldID("Q0231")> Public Property mstrUnit As String
        <FieldID("Q0220")> Public Property mdDisclosureImplementingDate As Date?
        <FieldID("Q0223")> Public Property mstrHallmarks As String
        <FieldID("Q0229")> Public Property mStrReceivingCountries As String
        <FieldID("Q0215")> Public Property mStrConcernedMS As String
        <FieldID("Q0232")> Public Property mStrArrangementID As String
        <FieldID("Q0233")> Public Property mStrDisclosureID As String
        <FieldID("Q0234")> Public Property mStrRefDisclosureID As String

        ''' <summary>
        ''' Nothing stays Nothing; otherwise the value is split on commas without dropping empty
        ''' entries, so "DE,,AT" gives three items, the middle one empty.
        ''' </summary>
        Public ReadOnly Property ConcernedMS As List(Of String)
            Get
                If mStrConcernedMS Is Nothing Then
                    Return Nothing
                End If
                Return mStrConcernedMS.Split(clDAC6_File.SEPARATOR).ToList()
            End Get
        End Property

        ''' <summary>
        ''' Same splitting rule as ConcernedMS.
        ''' </summary>
        Public ReadOnly Property ReceivingCountries As List(Of String)
            Get
                If mStrReceivingCountries Is Nothing Then
                    Return Nothing
                End If
                Return mStrReceivingCountries.Split(clDAC6_File.SEPARATOR).ToList()
            End Get
        End Property

        ''' <summary>
        ''' Same splitting rule; IsOtherInfoInvalid works on the raw string instead of this list.
        ''' </summary>
        Public ReadOnly Property Hallmarks As List(Of String)
            Get
                If mstrHallmarks Is Nothing Then
                    Return Nothing
                End If
                Return mstrHallmarks.Split(clDAC6_File.SEPARATOR).ToList()
            End Get
        End Property

        ''' <summary>
        ''' Returns Nothing whenever Amount is Nothing, hiding any stored currency; otherwise it
        ''' returns the stored unit, which may itself be Nothing.
        ''' </summary>
        Public ReadOnly Property Unit As String
            Get
                If UnknownAmount Then Return Nothing
                Return mstrUnit
            End Get
        End Property

        ''' <summary>
        ''' Each ID is passed through only when CheckBZStID accepts it for its type, otherwise
        ''' Nothing, so these properties never hand a malformed ID to the request.
        ''' </summary>
        Public ReadOnly Property ArrangementID As String
            Get
                If mStrArrangementID Is Nothing OrElse Not clReportingDAC6.CheckBZStID(Me.mStrArrangementID, enBZStIDType.Arrangement) Then Return Nothing
                Return Me.mStrArrangementID
            End Get
        End Property
        Public ReadOnly Property DisclosureID As String
            Get
                If mStrDisclosureID Is Nothing OrElse Not clReportingDAC6.CheckBZStID(Me.mStrDisclosureID, enBZStIDType.Disclosure) Then Return Nothing
                Return Me.mStrDisclosureID
            End Get
        End Property
        Public ReadOnly Property RefDisclosureID As String
            Get
                If mStrRefDisclosureID Is Nothing OrElse Not clReportingDAC6.CheckBZStID(Me.mStrRefDisclosureID, enBZStIDType.RefDisclosure) Then Return Nothing
                Return Me.mStrRefDisclosureID
            End Get
        End Property

        ''' <summary>
        ''' Formats the date as yyyy-MM-dd with the invariant culture, independent of regional
        ''' settings; without a value it returns Nothing.
        ''' </summary>
        Public ReadOnly Property DisclosureImplementingDate As String
            Get
                If mdDisclosureImplementingDate.HasValue() Then
                    Return mdDisclosureImplementingDate.Value.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
                Else
                    Return Nothing
                End If
            End Get
        End Property
        ''' <summary>
        ''' True exactly when the implementing date field holds a value, because it tests the
        ''' formatted date for being non-Nothing.
        ''' </summary>
        Public ReadOnly Property UnknownImplementingDate As Boolean
            Get
                Return Me.DisclosureImplementingDate IsNot Nothing
            End Get
        End Property

        ''' <summary>
        ''' True when no amount is stored; Unit depends on it.
        ''' </summary>
        Public ReadOnly Property UnknownAmount As Boolean
            Get
                Return Amount Is Nothing
            End Get
        End Property

        ''' <summary>
        ''' Loaded only when the row contains field Q0500; otherwise it stays Nothing.
        ''' </summary>
        Public oFonds As clFonds
        Public Details As List(Of clDAC6_Details)

#Region "Helper methods"
        ''' <summary>
        ''' True when the presence of DAC6D1Other and the emptiness of the description agree.
        ''' Hallmarks A1,DAC6D1Other with no description give True = True, so invalid; with a
        ''' description they give True = False, so valid. Hallmarks without DAC6D1Other but with a
        ''' description give False = False, so also invalid. The test is a substring check, and
        ''' Nothing counts as empty.
        ''' </summary>
        Public Shared Function IsOtherInfoInvalid(Hallmarks As String, Description As String) As Boolean
            Return mdTools.Coalesce(Hallmarks, String.Empty).Contains("DAC6D1Other") = IsEmpty(Description)
        End Function
        ''' <summary>
        ''' Example: amount 100 with an empty or missing unit gives True, while no amount gives
        ''' False whatever the unit.
        ''' </summary>
        Public Shared Function ValueHasNoUnit(Value As Decimal?, Unit As String) As Boolean
            Return Value IsNot Nothing AndAlso IsEmpty(Unit)
        End Function
#End Region

        Public Sub New()
            MyBase.New()
            Details = New List(Of clDAC6_Details)
        End Sub
        ''' <summary>
        ''' Besides the base-class field binding, loads the optional fund object. It then loads
        ''' every detail row of table MD whose Q46Q0 field equals this key and whose Q4999 field
        ''' equals the default owner.
        ''' </summary>
        Public Sub New(ByVal Datablock As clDataBlock,
                       ByVal oRow As clRowData)
            MyBase.New(Datablock, oRow)
            Details = New List(Of clDAC6_Details)
            ' IndexOfField gives -1 when the row lacks the field, and oFonds then stays Nothing.
            If oRow.IndexOfField("Q0500") > -1 Then
                oFonds = New clFonds(Datablock, oRow.FieldData("Q0500", Nothing).ValueString)
            End If

            Dim oSql As New clSQLQueryNew(xtbl.MD.Table, enSqlFlags.None)
            oSql.Where.AddSimplePart("Q46Q0", Key)
            oSql.Where.AddSimplePart("Q4999", xtbl.MD.Table.DefaultOwner())
            For Each oRow0 As clRowData In oSql.GetRowDataList(Datablock)
                Details.Add(New clDAC6_Details(Datablock, oRow0))
            Next
        End Sub
    End Class
    ''' <summary>
    ''' Detail row of table Q4 that groups sub-details under one party type or one provision
    ''' country.
    ''' </summary>
    <TableID("Q4")>
    Public Class clDAC6_Details
        Inherits clRowObjectsBase

        <FieldID("Q4212")> Public Property ProvisionCountry As String
        <FieldID("Q4213")> Public Property mnType As Integer?

        ''' <summary>
        ''' Maps the stored code: no value gives None, and 1, 2 and 3 give the three party types.
        ''' Any other number throws an ArgumentException that asks for the DAC6Type lookup list to
        ''' be checked.
        ''' </summary>
        Public ReadOnly Property Type() As enDAC6Type
            Get
                If Not Me.mnType.HasValue() Then
                    Return enDAC6Type.None
                End If
                Select Case Me.mnType.Value
                    Case 1
                        Return enDAC6Type.Intermediary
                    Case 2
                        Return enDAC6Type.RelevantTaxpayer
                    Case 3
                        Return enDAC6Type.AffectedPerson
                    Case Else
                        Throw New ArgumentException(_T("Unerwarteter Wert. Bitte Lookuplisten-Einträge von 'DAC6Type' prüfen.", Nothing))
                End Select
            End Get
        End Property

        Public SubDetails As List(Of clDAC6_SubDetails)
        Public Sub New()
            MyBase.New()
            SubDetails = New List(Of clDAC6_SubDetails)
        End Sub
        ''' <summary>
        ''' Loads every sub-detail row of table MS whose Q66Q4 field equals this detail's key and
        ''' whose Q6999 field equals the default owner.
        ''' </summary>
        Public Sub New(ByVal DataBlock As clDataBlock,
                       ByVal Row As clRowData)
            MyBase.New(DataBlock, Row)
            SubDetails = New List(Of clDAC6_SubDetails)
            Dim subSql As New clSQLQueryNew(xtbl.MS.Table, enSqlFlags.None)
            subSql.Where.AddSimplePart("Q66Q4", Key)
            subSql.Where.AddSimplePart("Q6999", xtbl.MS.Table.DefaultOwner())
            For Each oRowSub As clRowData In subSql.GetRowDataList(DataBlock)
                SubDetails.Add(New clDAC6_SubDetails(DataBlock, oRowSub))
            Next
        End Sub
    End Class
    ''' <summary>
    ''' Sub-detail row of table Q6 holding either one party, with name, address and tax data, or one
    ''' national provision text. Rows whose Parent field holds another sub-detail's key are returned
    ''' by that sub-detail's GetAssociatedEnterprises.
    ''' </summary>
    <TableID("Q6")>
    Public Class clDAC6_SubDetails
        Inherits clRowObjectsBase

        ''' <summary>
        ''' Serves as the German TIN issuer and also as the language code DE in
        ''' HasGermanDescription.
        ''' </summary>
        Public Const TIN_ISSUER = "DE"

        <FieldID("Q6018")> Public Property ProvisionText As String
        <FieldID("Q6001")> Public Property IsHolder As Boolean
        <FieldID("Q6003")> Public Property TaxCountry As String
        <FieldID("Q6006")> Public Property IsNaturalPerson As Boolean
        <FieldID("Q6008")> Public Property CompanyName As String
        <FieldID("Q6010")> Public Property AddressCountry As String
        <FieldID("Q6011")> Public Property AddressLine1 As String
        <FieldID("Q6012")> Public Property AddressLine2 As String
        <FieldID("Q6020")> Public Property Role As String
        <FieldID("Q6021")> Public Property AffectedPerson As Boolean
        <FieldID("Q66Q4")> Public Property MeldungsDetailID As String
        <FieldID("Q66Q6")> Public Property Parent As String
        <FieldID("Q6019")> Public Property mstrProvisionTextLanguage As String
        <FieldID("Q6004")> Public Property mstrFirstName As String
        <FieldID("Q6005")> Public Property mstrLastName As String
        <FieldID("Q6013")> Public Property mdBirthDay As Date?
        <FieldID("Q6014")> Public Property mstrBirthCity As String
        <FieldID("Q6002")> Public Property mstrTaxNo As String
        <FieldID("Q6016")> Public Property mdTaxPayerImplementingDate As Date?
        <FieldID("Q6017")> Public Property mStrNationalExemptions As String

        ''' <summary>
        ''' Upper-cases the stored language code, so de becomes DE; Nothing stays Nothing.
        ''' </summary>
        Public ReadOnly Property ProvisionTextLanguage As String
            Get
                If mstrProvisionTextLanguage Is Nothing Then
                    Return Nothing
                Else
                    Return mstrProvisionTextLanguage.ToUpper()
                End If
            End Get
        End Property
        ''' <summary>
        ''' Splits on commas like the disclosure list fields, keeping empty entries; Nothing stays
        ''' Nothing.
        ''' </summary>
        Public ReadOnly Property NationalExemptions As List(Of String)
            Get
                If mStrNationalExemptions Is Nothing Then
                    Return Nothing
                Else
                    Return mStrNationalExemptions.Split(clDAC6_File.SEPARATOR).ToList()
                End If
            End Get
        End Property

        ''' <summary>
        ''' Same invariant yyyy-MM-dd formatting as the disclosure date, and the same for Birthday
        ''' below; without a value the result is Nothing.
        ''' </summary>
        Public ReadOnly Property TaxPayerImplementingDate As String
            Get
                If mdTaxPayerImplementingDate.HasValue() Then
                    Return mdTaxPayerImplementingDate.Value.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
                Else
                    Return Nothing
                End If
            End Get
        End Property

        Public ReadOnly Property Birthday As String
            Get
                If mdBirthDay.HasValue() Then
                    Return mdBirthDay.Value.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
                Else
                    Return Nothing
                End If
            End Get
        End Property

        ''' <summary>
        ''' Blank values, whitespace-only ones included, become Nothing through CheckWhitespaces.
        ''' Callers replace Nothing with empty strings for names and birth city, but pass TaxNo on
        ''' as Nothing.
        ''' </summary>
        Public ReadOnly Property TaxNo() As String
            Get
                If Not CheckWhitespaces(Me.mstrTaxNo) Then Return Nothing
                Return Me.mstrTaxNo
            End Get
        End Property
        Public ReadOnly Property BirthCity() As String
            Get
                If Not CheckWhitespaces(Me.mstrBirthCity) Then Return Nothing
                Return Me.mstrBirthCity
            End Get
        End Property
        Public ReadOnly Property FirstName() As String
            Get
                If Not CheckWhitespaces(Me.mstrFirstName) Then Return Nothing
                Return Me.mstrFirstName
            End Get
        End Property
        Public ReadOnly Property LastName() As String
            Get
                If Not CheckWhitespaces(Me.mstrLastName) Then Return Nothing
                Return Me.mstrLastName
            End Get
        End Property

        Public Sub New()
            MyBase.New()
        End Sub
        Public Sub New(ByVal DataBlock As clDataBlock,
                       ByVal Row As clRowData)
            MyBase.New(DataBlock, Row)
        End Sub

        ''' <summary>
        ''' Reads the first MD row whose Q4000 field equals MeldungsDetailID and wraps it in a
        ''' clDAC6_Details, which also loads that detail's sub-details.
        ''' </summary>
        Public Function GetMeldungsDetail() As clDAC6_Details
            Dim oSql As New clSQLQueryNew(xtbl.MD.Table, enSqlFlags.None)
            oSql.Where.AddSimplePart("Q4000", Me.MeldungsDetailID)
            Return New clDAC6_Details(DataBlock, oSql.GetFirstRowData(DataBlock))
        End Function

        ''' <summary>
        ''' Splits an address line into street, building identifier, postcode and city, using the
        ''' given string when it is not Nothing and AddressLine1 otherwise. Only the first comma
        ''' separates the street part from the postcode-and-city part. Street is the first
        ''' space-separated token and the building identifier the second; the postcode is the first
        ''' word after the comma and the city is everything after it. Example: "A 5b, 10000 B C"
        ''' gives Street A, building 5b, postcode 10000 and city B C.
        ''' </summary>
        Public Function GetAddress(Optional ByVal strAddress As String = Nothing) As clDAC6_Address
            Dim iIndex As Integer = -1
            Dim strSplit As String() = mdTypes.MakeText(mdTools.Coalesce(strAddress, AddressLine1)).Split(CType(","c, Char), 2)
            Dim strSplitStreet As String() = Nothing
            Dim strSplitCity As String() = Nothing

            If strSplit.Length > 1 Then
                strSplitStreet = strSplit(0).Split(CType(" "c, Char))
                If strSplitStreet.Length > 1 Then
                    ' As in GetFiles, the cut position only divides the second token into two
                    ' pieces that are joined again, so it does not change the building identifier.
                    iIndex = strSplitStreet(1).IndexOfPattern("[^\d]", False, True)
                End If
                strSplitCity = strSplit(1).Trim().Split(CType(" "c, Char), 2)
            Else
                ' Without a comma the whole line is read as postcode and city, leaving Street and
                ' the building identifier empty; a single word becomes the city with an empty
                ' postcode.
                strSplitCity = strSplit(0).Trim().Split(CType(" "c, Char), 2)
            End If
            Dim strStreet As String = If(Not Information.IsNothing(strSplitStreet), strSplitStreet(0), "")
            Dim strSplitStreet2 As String = If(iIndex > 0, strSplitStreet(1).Substring(0, iIndex), If((Not IsNothing(strSplitStreet)) AndAlso strSplitStreet.Length > 1, strSplitStreet(1), ""))
            Dim strSplitStreet3 As String = If(iIndex > 0, strSplitStreet(1).Substring(iIndex), "")
            Dim strCode As String = If(strSplitCity.Length > 1, strSplitCity(0), "")
            Dim strCity As String = If(strSplitCity.Length > 1, strSplitCity(1), strSplitCity(0))

            Return New clDAC6_Address() With {.Country = AddressCountry,
                                              .Street = strStreet,
                                              .Postcode = strCode,
                                              .City = strCity,
                                              .BuildingIdentifier = strSplitStreet2 + strSplitStreet3}
        End Function

        ''' <summary>
        ''' Collects the sub-detail rows whose Q66Q6 field equals this sub-detail's key; unlike the
        ''' detail and sub-detail loads, no owner condition is added. Each row becomes an associated
        ''' enterprise with organisation and person data and a TIN issuer from its own tax country.
        ''' Its address comes from GetAddress, called once per variant. Residence countries are
        ''' split here without dropping empty entries.
        ''' </summary>
        Public Function GetAssociatedEnterprises() As List(Of clDAC6_AssociatedEnterprise)
            Dim arrReturn As New List(Of clDAC6_AssociatedEnterprise)
            Dim oSql As New clSQLQueryNew(xtbl.MS.Table, enSqlFlags.None)
            oSql.Where.AddSimplePart("Q66Q6", Key)
            For Each oRow As clRowData In oSql.GetRowDataList(DataBlock)
                Dim oSubSubDetail As New clDAC6_SubDetails(DataBlock, oRow)
                arrReturn.Add(New clDAC6_AssociatedEnterprise() With {
                    .IsAffectedPerson = oSubSubDetail.AffectedPerson,
                    .IsNaturalPerson = oSubSubDetail.IsNaturalPerson,
                    .Organisation = New clDAC6_PersonOrOrganisation.clDDAC6_Organisation() With {
                        .OrganisationName = New List(Of clDAC6_InformationByLanguage) From {
                            New clDAC6_InformationByLanguage() With {
                            .Information = oSubSubDetail.CompanyName,
                            .Language = oSubSubDetail.AddressCountry
                            }
                        },
                        .TIN = oSubSubDetail.TaxNo,
                        .TINIssuer = oSubSubDetail.TaxCountry,
                        .Address = oSubSubDetail.GetAddress(Nothing),
                        .ResCountryCodes = If(oSubSubDetail.AddressCountry Is Nothing, New List(Of String), oSubSubDetail.AddressCountry.Split(CType(","c, Char), StringSplitOptions.None).ToList())
                    },
                    .Person = New clDAC6_PersonOrOrganisation.clDAC6_Individual() With {
                        .BirthDate = If(oSubSubDetail.Birthday IsNot Nothing, oSubSubDetail.Birthday, ""),
                        .BirthPlace = If(oSubSubDetail.BirthCity IsNot Nothing, oSubSubDetail.BirthCity, ""),
                        .Address = oSubSubDetail.GetAddress(Nothing),
                        .FirstName = If(oSubSubDetail.FirstName IsNot Nothing, oSubSubDetail.FirstName, ""),
                        .LastName = If(oSubSubDetail.LastName IsNot Nothing, oSubSubDetail.LastName, ""),
                        .TIN = oSubSubDetail.TaxNo,
                        .TINIssuer = oSubSubDetail.TaxCountry,
                        .ResCountryCodes = If(oSubSubDetail.AddressCountry Is Nothing, New List(Of String), oSubSubDetail.AddressCountry.Split(CType(","c, Char), StringSplitOptions.None).ToList())
                    }
                })
            Next
            Return arrReturn
        End Function

        ''' <summary>
        ''' True in either of two cases. The first is that the detail row with this id has an empty
        ''' or null provision country, making it a party detail. The second is that at least one of
        ''' its sub-details has the raw language field Q6019 equal to DE. The second query compares
        ''' the stored field, not the upper-cased ProvisionTextLanguage.
        ''' </summary>
        Public Shared Function HasGermanDescription(Datablock As clDataBlock, MeldungsDetailID As String) As Boolean
            Dim oSqlDetailDescription As New clSQLQueryNew(xtbl.MD.Table, enSqlFlags.None)
            oSqlDetailDescription.Where.AddSimplePart("Q4000", MeldungsDetailID)
            oSqlDetailDescription.Where.AddSimplePart("Q4212", String.Empty, mdPublicEnums.enClause_Operator.Clause_EqualOrNull)
            If oSqlDetailDescription.GetRowDataList(Datablock).Count > 0 Then Return True
            Dim oSqlSubDescription As New clSQLQueryNew(xtbl.MS.Table, enSqlFlags.None)
            oSqlSubDescription.Where.AddSimplePart("Q66Q4", MeldungsDetailID, mdPublicEnums.enClause_Operator.Clause_Equals)
            oSqlSubDescription.Where.AddSimplePart("Q6019", clDAC6_SubDetails.TIN_ISSUER, mdPublicEnums.enClause_Operator.Clause_Equals)
            Return oSqlSubDescription.GetRowDataList(Datablock).Count > 0
        End Function

        ''' <summary>
        ''' Only type 2 (RelevantTaxpayer) needs a date; Nothing or any other type returns True.
        ''' </summary>
        Public Shared Function TaxpayerHasImplementation(UserType As Integer?, ImplementationDate As Date?) As Boolean
            If UserType.HasValue() AndAlso UserType.Value = 2 Then Return ImplementationDate.HasValue()
            Return True
        End Function

        ''' <summary>
        ''' Any exception from GetAddress counts as invalid. For tax country DE both postcode and
        ''' city must be non-empty, while for any other country, or Nothing, only the city is
        ''' required. Example: "10000 B" passes for DE, and a lone "B" passes only for other
        ''' countries.
        ''' </summary>
        Public Function AddressIsValid(strAddress As String, strTaxCountry As String) As Boolean
            Dim myAddress As clDAC6_Address
            Try
                myAddress = GetAddress(strAddress)
            Catch ex As Exception
                Return False
            End Try
            If strTaxCountry = clDAC6_SubDetails.TIN_ISSUER Then
                Return myAddress.Postcode IsNot Nothing AndAlso myAddress.City IsNot Nothing AndAlso Not IsEmpty(myAddress.Postcode) AndAlso Not IsEmpty(myAddress.City)
            Else
                Return myAddress.City IsNot Nothing AndAlso Not IsEmpty(myAddress.City)
            End If
        End Function

    End Class

End Class
