' Builds the XML for a DAC6 disclosure from the mutable model in Meldung. CreateVerfahren decides
' whether the arrangement stands alone or sits inside the dip envelope. CreateArrangement maps
' every part of the model onto elements in the dac6 namespace. The helpers return Nothing for
' absent or empty data, and LINQ to XML skips Nothing content, so missing values leave no element
' at all. Sequences returned by Select are flattened into child elements, which is how lists
' become repeated elements. Callers fill Meldung, and MessageID too when the envelope is used,
' before the document is created.
Imports mimevel.common
Namespace Global.eAgentur.Meldewesen

''' <summary>
''' DAC6 report (cross-border tax arrangements) for the BZSt over ELMA: the report model in
''' Meldung, written as a DAC6 arrangement inside the dip envelope, like the other ELMA procedures.
''' </summary>
Public Class clElmaDAC6
    Inherits clELMA

    ''' <summary>
    ''' Handed to the base constructor as the procedure type.
    ''' </summary>
    Public Const strFachverfahrenstypDAC6 As String = "dc"
    ''' <summary>
    ''' Handed to the base class together with the resource path below, as the schema's root
    ''' namespace.
    ''' </summary>
    Public Const cstr_XSDRootNamespace As String = "http://www.itzbund.de/ELAN/01"
    Public Const cstr_XSDResourcePath As String = "resource:DC/ELMADC_000002.xsd"
    Private Shared dac6 As XNamespace = "urn:eu:taxud:dac6:v1"
    Private Shared dip As XNamespace = "http://itzbund.de/ozg/bzst/post/dip/v2/"

    ''' <summary>
    ''' Read only when the dip envelope is built. It must then hold at least two characters, or
    ''' Substring(2) throws.
    ''' </summary>
    Public MessageID As String
    ''' <summary>
    ''' Starts as an empty report. Its lists and nested objects are already created, so callers can
    ''' add to them straight away.
    ''' </summary>
    Public Meldung As New clDAC6_Meldung

    Public Sub New(bTestfile As Boolean, strELMADL_AccountID As String, strELMADL_BZStNr As String, oELMADL_PemFile As Byte(), strELMADL_PemFilePassword As String, bUseElsterLogin As Boolean, bUseELMA5_TestSystem As Boolean, oSocks5Info As clSocks5Config, Optional bUseElmaHeaders As Boolean = False)
        MyBase.New(strFachverfahrenstypDAC6, bTestfile, strELMADL_AccountID, strELMADL_BZStNr, oELMADL_PemFile, strELMADL_PemFilePassword, bUseElsterLogin, Nothing, cstr_XSDRootNamespace, cstr_XSDResourcePath, bUseELMA5_TestSystem, oSocks5Info, bUseElmaHeaders)
    End Sub

#Region "Report model"
    Public Class clDAC6_InformationByLanguage
        Public Information As String
        Public Language As String
    End Class

    Public Class clDAC6_Address
        Public Street As String
        Public BuildingIdentifier As String
        Public Postcode As String
        Public City As String
        Public Country As String
    End Class

    ''' <summary>
    ''' Address and ResCountryCodes start filled. CreateParty checks Address for Nothing but
    ''' enumerates ResCountryCodes without a check, so that list must never be set to Nothing.
    ''' </summary>
    Public Class clDAC6_PersonOrOrganisation
        Public TIN As String
        Public TINIssuer As String
        Public Address As New clDAC6_Address
        Public EMailAddress As String
        Public ResCountryCodes As New List(Of String)

        Public Class clDDAC6_Organisation
            Inherits clDAC6_PersonOrOrganisation
            Public OrganisationName As New List(Of clDAC6_InformationByLanguage)
        End Class

        Public Class clDAC6_Individual
            Inherits clDAC6_PersonOrOrganisation
            Public FirstName As String
            Public LastName As String
            Public BirthDate As String
            Public BirthPlace As String
        End Class
    End Class

    ''' <summary>
    ''' A party is written as its Person when IsNaturalPerson is set, else as its Organisation.
    ''' </summary>
    Public Class clDAC6_Party
        ''' <summary>
        ''' CreateID reads only the member this flag picks; the other is ignored. Neither member is
        ''' created by default. If the picked one is Nothing, the ID element is written empty.
        ''' </summary>
        Public IsNaturalPerson As Boolean
        Public Organisation As clDAC6_PersonOrOrganisation.clDDAC6_Organisation
        Public Person As clDAC6_PersonOrOrganisation.clDAC6_Individual
    End Class

    Public Class clDAC6_AssociatedEnterprise
        Inherits clDAC6_Party
        ''' <summary>
        ''' Written as the AffectedPerson flag beside the enterprise's ID.
        ''' </summary>
        Public IsAffectedPerson As Boolean
    End Class

    Public Class clDAC6_Intermediary
        Inherits clDAC6_Party
        Public Nexus As String
    End Class

    Public Class clDAC6_RelevantTaxpayer
        Inherits clDAC6_Party
        Public TaxpayerImplementingDate As String
        Public AssociatedEnterprises As New List(Of clDAC6_AssociatedEnterprise)
    End Class

    Public Class clDAC6_AffectedPerson
        Inherits clDAC6_Party
    End Class

    ''' <summary>
    ''' A null Amount leaves the Amount element out entirely. Otherwise it is truncated to whole
    ''' units, so 1000.5 is written as 1000. A null CurrencyCode gives an empty currCode attribute.
    ''' </summary>
    Public Class clDAC6_Amount
        Public Amount As Decimal?
        Public CurrencyCode As String
    End Class

    ''' <summary>
    ''' Each provision text becomes its own NationalProvision element, each carrying this country as
    ''' an attribute.
    ''' </summary>
    Public Class clDAC6_NationalProvision
        Public Country As String
        Public Provisions As New List(Of clDAC6_InformationByLanguage)
    End Class

    ''' <summary>
    ''' A role whose Nexus and Capacity are both empty is left out of Liability.
    ''' </summary>
    Public Class clDAC6_Role
        Public Nexus As String
        Public Capacity As String
    End Class

    Public Class clDAC6_Liability
        Public Intermediary As New clDAC6_Role
        Public RelevantTaxpayer As New clDAC6_Role
    End Class

    Public Class clDAC6_DisclosureInformation
        Public ImplementingDate As String
        Public DisclosureName As String
        Public DisclosureDescriptions As New List(Of clDAC6_InformationByLanguage)
        Public NationalProvisions As New List(Of clDAC6_NationalProvision)
        Public Amount As clDAC6_Amount
        Public ConcernedMS As New List(Of String)
        ''' <summary>
        ''' Always written, as "true" or "false".
        ''' </summary>
        Public MainBenefitTest As Boolean
        Public Hallmarks As New List(Of String)
        Public OtherInfo As New List(Of clDAC6_InformationByLanguage)
    End Class

    Public Class clDAC6_Meldung
        ''' <summary>
        ''' Written with the prefix "DE-" as MessageRefId. For example, "42" becomes "DE-42".
        ''' </summary>
        Public MeldungsID As String
        Public DisclosureID As String
        Public ArrangementID As String
        Public RefDisclosureID As String
        ''' <summary>
        ''' Only affects InitialDisclosureMA, which is true only when MarketableArrangement is also
        ''' set. The message type ignores it.
        ''' </summary>
        Public Erstmeldung As Boolean
        Public Korrekturmeldung As Boolean
        Public Nachmeldung As Boolean
        Public Disclosing As New clDAC6_PersonOrOrganisation.clDDAC6_Organisation
        Public Liability As New clDAC6_Liability
        Public ReceivingCountries As New List(Of String)
        Public MarketableArrangement As Boolean
        Public DisclosureInformation As New clDAC6_DisclosureInformation
        Public Intermediaries As New List(Of clDAC6_Intermediary)
        Public RelevantTaxpayers As New List(Of clDAC6_RelevantTaxpayer)
        Public AffectedPersons As New List(Of clDAC6_AffectedPerson)
    End Class
#End Region

    ''' <summary>
    ''' With ELMA headers the document holds the arrangement alone; otherwise it is consignment
    ''' item 0 of the dip envelope.
    ''' </summary>
    Protected Overrides Function CreateVerfahren() As XDocument
        If mbUseElmaHeaders Then Return New XDocument(New XDeclaration("1.0", "UTF-8", Nothing), CreateArrangement())
        ' The environment attribute comes from the base class's processing run, and creationTime
        ' is taken at build time. The transfer ticket is MessageID without its first two
        ' characters, left-padded with underscores to twelve: "0000000042" gives "00000042" and
        ' then "____00000042".
        Return New XDocument(New XDeclaration("1.0", "UTF-8", Nothing),
            New XElement(dip + "dip", New XAttribute(XNamespace.Xmlns + "dip", dip.NamespaceName), New XAttribute("version", "2.0"),
                New XElement(dip + "header", New XAttribute("environment", mstrVerarbeitungslauf),
                    New XElement(dip + "consignment",
                        New XElement(dip + "customerIdentifier",
                            New XElement(dip + "identityProvider", "BZST-CERT"),
                            New XElement(dip + "identifier", mstrELMADL_BZStNr)),
                        New XElement(dip + "creationTime", ToIsoDateTimeString(Date.Now)),
                        New XElement(dip + "transferticketId", MessageID.Substring(2).PadLeft(12, "_"c))),
                    New XElement(dip + "application", New XAttribute("code", "DAC6"), "DAC6")),
                New XElement(dip + "body",
                    New XElement(dip + "consignmentItem", New XAttribute("consignmentItemPosition", "0"),
                        New XElement(dip + "data", CreateArrangement())))))
    End Function

    ''' <summary>
    ''' Element order here follows the order of the constructor arguments. Disclosing is always
    ''' written as an Organisation. ReceivingCountry elements repeat directly under the submission,
    ''' with no wrapper. An associated enterprise gets the children of its ID element, not a nested
    ''' ID. Each text in OtherInfo becomes its own DAC6D1OtherInfo element after ListHallmarks.
    ''' </summary>
    Protected Function CreateArrangement() As XElement
        Dim m = Meldung
        ' A correction takes precedence over a supplement, and anything else is new. With both
        ' flags set the type is DAC6REP. With neither set, or only Erstmeldung, it is DAC6NEW.
        Dim strMessageType As String = If(m.Korrekturmeldung, "DAC6REP", If(m.Nachmeldung, "DAC6ADD", "DAC6NEW"))
        Dim info = m.DisclosureInformation

        Return New XElement(dac6 + "DAC6_Arrangement", New XAttribute(XNamespace.Xmlns + "dac6", dac6.NamespaceName), New XAttribute("version", "1.0"),
            New XElement(dac6 + "Header",
                New XElement(dac6 + "MessageRefId", "DE-" & m.MeldungsID),
                New XElement(dac6 + "Timestamp", ToIsoDateTimeString(Date.Now))),
            OptionalElement("ArrangementID", m.ArrangementID),
            New XElement(dac6 + "DAC6Disclosure_Submission",
                OptionalElement("DisclosureID", m.DisclosureID),
                New XElement(dac6 + "MessageTypeIndic", strMessageType),
                OptionalElement("RefDisclosureID", m.RefDisclosureID),
                New XElement(dac6 + "Disclosing",
                    New XElement(dac6 + "ID", CreateParty("Organisation", m.Disclosing)),
                    New XElement(dac6 + "Liability", CreateRole("IntermediaryDiscloser", m.Liability.Intermediary), CreateRole("RelevantTaxpayerDiscloser", m.Liability.RelevantTaxpayer))),
                New XElement(dac6 + "InitialDisclosureMA", m.MarketableArrangement AndAlso m.Erstmeldung),
                m.ReceivingCountries.Select(Function(c) New XElement(dac6 + "ReceivingCountry", c)),
                ListElement("RelevantTaxPayers", m.RelevantTaxpayers.Select(Function(t) New XElement(dac6 + "RelevantTaxpayer",
                    CreateID(t),
                    OptionalElement("TaxpayerImplementingDate", t.TaxpayerImplementingDate),
                    ListElement("AssociatedEnterprises", t.AssociatedEnterprises.Select(Function(a) New XElement(dac6 + "AssociatedEnterprise",
                        New XElement(dac6 + "AssociatedEnterpriseID", CreateID(a).Elements), New XElement(dac6 + "AffectedPerson", a.IsAffectedPerson))))))),
                ListElement("Intermediaries", m.Intermediaries.Select(Function(i) New XElement(dac6 + "Intermediary", CreateID(i), OptionalElement("Capacity", i.Nexus)))),
                ListElement("AffectedPersons", m.AffectedPersons.Select(Function(a) New XElement(dac6 + "AffectedPerson", CreateID(a)))),
                New XElement(dac6 + "DisclosureInformation",
                    OptionalElement("ImplementingDate", info.ImplementingDate),
                    New XElement(dac6 + "Summary",
                        OptionalElement("Disclosure_Name", info.DisclosureName),
                        info.DisclosureDescriptions.Select(Function(d) LanguageElement("Disclosure_Description", d))),
                    info.NationalProvisions.SelectMany(Function(p) p.Provisions.Select(Function(t) LanguageElement("NationalProvision", t, New XAttribute("country", p.Country)))),
                    If(info.Amount?.Amount Is Nothing, Nothing, New XElement(dac6 + "Amount", New XAttribute("currCode", If(info.Amount.CurrencyCode, "")), Decimal.Truncate(info.Amount.Amount.Value))),
                    ListElement("ConcernedMSs", info.ConcernedMS.Select(Function(c) New XElement(dac6 + "ConcernedMS", c))),
                    New XElement(dac6 + "MainBenefitTest1", info.MainBenefitTest),
                    New XElement(dac6 + "Hallmarks",
                        New XElement(dac6 + "ListHallmarks", info.Hallmarks.Select(Function(h) New XElement(dac6 + "Hallmark", h))),
                        info.OtherInfo.Select(Function(o) LanguageElement("DAC6D1OtherInfo", o))))))
    End Function

    ''' <summary>
    ''' The party's flag decides between the Individual and Organisation forms, and the result is
    ''' always wrapped in an ID element.
    ''' </summary>
    Private Function CreateID(oParty As clDAC6_Party) As XElement
        Return New XElement(dac6 + "ID", If(oParty.IsNaturalPerson, CreateParty("Individual", oParty.Person), CreateParty("Organisation", oParty.Organisation)))
    End Function

    Private Function CreateParty(strName As String, oParty As clDAC6_PersonOrOrganisation) As XElement
        ' Lets a party that was never set produce no content, so the enclosing ID stays empty.
        If oParty Is Nothing Then Return Nothing
        Dim xParty As New XElement(dac6 + strName)
        ' Individual is tested first. A party of any other derived type gets only the common parts
        ' below.
        If TypeOf oParty Is clDAC6_PersonOrOrganisation.clDAC6_Individual Then
            Dim oPerson = DirectCast(oParty, clDAC6_PersonOrOrganisation.clDAC6_Individual)
            xParty.Add(New XElement(dac6 + "IndividualName", OptionalElement("FirstName", oPerson.FirstName), OptionalElement("LastName", oPerson.LastName)),
                       OptionalElement("BirthDate", oPerson.BirthDate), OptionalElement("BirthPlace", oPerson.BirthPlace))
        ElseIf TypeOf oParty Is clDAC6_PersonOrOrganisation.clDDAC6_Organisation Then
            xParty.Add(DirectCast(oParty, clDAC6_PersonOrOrganisation.clDDAC6_Organisation).OrganisationName.Select(Function(n) LanguageElement("OrganisationName", n)))
        End If
        ' The TIN is written only when present, with an empty issuedBy when no issuer is set.
        If IsNotEmpty(oParty.TIN) Then xParty.Add(New XElement(dac6 + "TIN", New XAttribute("issuedBy", If(oParty.TINIssuer, "")), oParty.TIN))
        ' Address is created by default, so an Address element appears even when all its fields
        ' are empty. Only an Address set to Nothing removes it.
        If oParty.Address IsNot Nothing Then
            xParty.Add(New XElement(dac6 + "Address",
                OptionalElement("Street", oParty.Address.Street), OptionalElement("BuildingIdentifier", oParty.Address.BuildingIdentifier),
                OptionalElement("PostCode", oParty.Address.Postcode), OptionalElement("City", oParty.Address.City), OptionalElement("Country", oParty.Address.Country)))
        End If
        xParty.Add(OptionalElement("EmailAddress", oParty.EMailAddress), oParty.ResCountryCodes.Select(Function(c) New XElement(dac6 + "ResCountryCode", c)))
        Return xParty
    End Function

    ''' <summary>
    ''' oRole is used without a Nothing check. Liability creates both roles, so they must not be
    ''' replaced with Nothing.
    ''' </summary>
    Private Function CreateRole(strName As String, oRole As clDAC6_Role) As XElement
        If IsEmpty(oRole.Nexus) AndAlso IsEmpty(oRole.Capacity) Then Return Nothing
        ' The nexus element name follows the role's prefix: "IntermediaryDiscloser" gives
        ' IntermediaryNexus, and "RelevantTaxpayerDiscloser" gives RelevantTaxpayerNexus.
        Return New XElement(dac6 + strName, OptionalElement(If(strName.StartsWith("Intermediary"), "IntermediaryNexus", "RelevantTaxpayerNexus"), oRole.Nexus), OptionalElement("Capacity", oRole.Capacity))
    End Function

    ''' <summary>
    ''' Empty values are left out, since the report only carries what is known.
    ''' </summary>
    Private Function OptionalElement(strName As String, strValue As String) As XElement
        Return If(IsEmpty(strValue), Nothing, New XElement(dac6 + strName, strValue))
    End Function

    Private Function LanguageElement(strName As String, oText As clDAC6_InformationByLanguage, Optional oAttribute As XAttribute = Nothing) As XElement
        ' The extra attribute, such as country, comes first. The language attribute is added only
        ' when a language is set, and a null Information leaves the element empty.
        Return New XElement(dac6 + strName, oAttribute, If(IsEmpty(oText.Language), Nothing, New XAttribute("language", oText.Language)), oText.Information)
    End Function

    Private Function ListElement(strName As String, items As IEnumerable(Of XElement)) As XElement
        ' An empty list gives Nothing, so no empty wrapper element is written.
        Return If(items.Any, New XElement(dac6 + strName, items), Nothing)
    End Function

End Class
End Namespace
