' Builds the XML for a FATCA report addressed either to the German recipient (DE) or to the
' Luxembourg recipient (LU), on top of the inherited clELMA base. For DE the result is an OECD
' FATCA document, optionally wrapped in a DIP envelope; for LU it is an AEOI_LUX document. The
' constructor fixes EmpfaengerLand and, for non-German recipients, the schema. Callers then fill
' the public header fields and add accounts through AddAccountReport before CreateVerfahren builds
' the document from CreateFATCAMeldung, which uses DocSpec for reference IDs and Organisation,
' Individual and the TIN helpers for persons. Every builder branches on EmpfaengerLand to pick its
' namespaces, free text passes through FixString, and the LU build rewrites the street and house
' number fields on the instance.
Imports System.Globalization
Imports System.Xml

Imports garveLin.Kryptographie
Imports mimevel.common
Imports mimevel.common.Exceptions

Imports <xmlns:ftc="urn:oecd:ties:fatca:v2">
Imports <xmlns:sfa="urn:oecd:ties:stffatcatypes:v2">
Imports <xmlns:fatca="urn:lu:etat:acd:fatca:v2.0">
Imports <xmlns:stffatcatypes="urn:oecd:ties:stffatcatypes:v2">
Imports <xmlns:aeoi_lux_fatca="urn:lu:etat:acd:aeoi_fatca:v3.0">
Namespace Global.eAgentur.Meldewesen

''' <summary>
''' Reads or overwrites the inherited members mstrXSDResourcePath, mstrXSDRootNamespace,
''' mbUseElmaHeaders, mstrVerarbeitungslauf and mstrELMADL_BZStNr.
''' </summary>
Public Class clElmaFATCA
    Inherits clELMA

#Region "Constants"
    ''' <summary>
    ''' Passed to the base constructor as the procedure type of every instance.
    ''' </summary>
    Public Const cstr_FachverfahrenstypFATCA As String = "fc"
    ''' <summary>
    ''' German schema namespace and resource, handed to the base class first; the constructor
    ''' replaces both with the LU pair for any recipient other than DE.
    ''' </summary>
    Public Const cstr_XSDRootNamespace As String = "http://www.itzbund.de/ELAN/01"
    Public Const cstr_XSDResourcePath As String = "resource:FC/ELMAFC_000009.xsd"
    ''' <summary>
    ''' Luxembourg schema pair, set by the constructor for every non-German recipient.
    ''' </summary>
    Public Const cstr_LU_XSDRootNamespace As String = "urn:lu:etat:acd:aeoi_fatca:v3.0"
    Public Const cstr_LU_XSDResourcePath As String = "resource:XSD/FS_LU/AEOI_FATCA_V3.0.xsd"
#End Region 'Constants

#Region " MemberVarsFATCAHeader"
    ''' <summary>
    ''' Written verbatim as DocTypeIndic into every DocSpec, so all records of one message share the
    ''' same value.
    ''' </summary>
    Public RequestType As String
    Public Owner As String
    ''' <summary>
    ''' Reporting year as text. Every ReportingPeriod element appends '-12-31' to it, so '2023'
    ''' yields '2023-12-31'. It is also part of MessageRefId and of the LU AEOI_RefId.
    ''' </summary>
    Public Period As String
    ''' <summary>
    ''' Used as TIN of the reporting FI, as RFI_Identifier for LU and as the leading part of every
    ''' DocRefId. DocSpec throws when it contains a lowercase letter a-z.
    ''' </summary>
    Public InstitutGIIN As String
    Public InstitutTIN As String
    Public InstitutName As String
    Public InstitutLand As String
    ''' <summary>
    ''' Free-form address for the FATCA block; the split street, number, postcode and city fields
    ''' below are only read by the Luxembourg envelope.
    ''' </summary>
    Public InstitutAdresse As String
    ''' <summary>
    ''' For LU, if InstitutStrasseNr is empty, CreateVerfahren cuts the house number out of this
    ''' text and writes both fields back to the instance.
    ''' </summary>
    Public InstitutStrasse As String
    Public InstitutStrasseNr As String
    Public InstitutPLZ As String
    Public InstitutOrt As String
    ''' <summary>
    ''' Emitted only when CorporationName is empty, see GetFilerCategoryReportingFI.
    ''' </summary>
    Public InstitutFilerCategory As String
    Public CorporationGIIN As String
    ''' <summary>
    ''' A non-empty value switches to sponsor mode: a Sponsor node is written and the FI's own
    ''' FilerCategory is dropped. For LU the Corporation fields also fill the AEOI_Depositor block.
    ''' </summary>
    Public CorporationName As String
    Public CorporationLand As String
    Public CorporationStrasse As String
    Public CorporationStrasseNr As String
    Public CorporationPLZ As String
    Public CorporationOrt As String
    Public CorporationAdresse As String
    Public CorporationFilerCategory As String
    Public IntermediaryTaxNo As String
    ''' <summary>
    ''' An Intermediary node is written only when this is non-empty; IntermediaryTaxNo then also
    ''' becomes the last part of that node's DocRefId.
    ''' </summary>
    Public IntermediaryName As String
    Public IntermediaryLand As String
    Public IntermediaryAdresse As String
    ''' <summary>
    ''' Optional; the Warning element appears only when this is non-empty.
    ''' </summary>
    Public Warning As String
    Public ContactAnrede As String
    Public ContactVorname As String
    Public ContactName As String                    'Contact_LastName
    Public ContactTel As String
    Public ContactFax As String
    Public ContactMail As String
    Public ContactAbteilung As String
    ''' <summary>
    ''' Feeds MessageRefId, every DocRefId and the LU AEOI_RefId. In the DIP envelope its first two
    ''' characters are dropped for the transferticketId, so it needs at least two characters there.
    ''' </summary>
    Public MessageID As String
    ''' <summary>
    ''' When non-empty, the message and every DocSpec gain correction references built from it in
    ''' the same patterns as the current IDs.
    ''' </summary>
    Public OldMessageID As String
    Public MeldungLand As String
    Public MeldungGIIN As String

    ''' <summary>
    ''' Set by the constructor to 'DE' or to two upper-case letters taken from the recipient; every
    ''' builder selects its namespace branch on it.
    ''' </summary>
    Public EmpfaengerLand As String = ""

    ''' <summary>
    ''' Slashes are removed before it is written to the LU depositor block. It must not be Nothing
    ''' there, because Replace is called on it.
    ''' </summary>
    Public PersonalIdentificationNumberDepositor As String
    ''' <summary>
    ''' Only written by the LU envelope, as IdentificationNumberExtension.
    ''' </summary>
    Public InstitutTaxNoExtension As String
#End Region 'MemberVarsFATCAHeader

#Region " MemberVarsFATCAAccount"

    ''' <summary>
    ''' One reported account with its balance, four optional payment amounts and the persons linked
    ''' to it; CreateAccountReport turns one instance into one AccountReport node.
    ''' </summary>
    Public Class clFATCAAccount
        ''' <summary>
        ''' Becomes the last part of the account's DocRefId.
        ''' </summary>
        Public RecordID As String
        Public OldRecordID As String
        ''' <summary>
        ''' Written as 'NANUM' when empty or Nothing.
        ''' </summary>
        Public AccountNumber As String
        Public AccountTypeUndocumented As Boolean
        ''' <summary>
        ''' Written as the XML boolean 'true' or 'false' in AccountClosed.
        ''' </summary>
        Public AccountTypeClosed As Boolean
        Public AccountTypeDormant As Boolean
        ''' <summary>
        ''' Formatted with 'F2' in the invariant culture, so 1234.5 is written as '1234.50'
        ''' regardless of locale.
        ''' </summary>
        Public Balance As Decimal
        Public Currency As String
        ''' <summary>
        ''' Each of the four payment amounts is written only when it has a value greater than zero.
        ''' Nothing, zero and negative values produce no Payment element.
        ''' </summary>
        Public FATCA501PaymentDividends As Decimal?
        Public FATCA502PaymentInterest As Decimal?
        Public FATCA503PaymentRedemptions As Decimal?
        Public FATCA504PaymentOther As Decimal?
        ''' <summary>
        ''' GetHolder takes the first entry flagged IsHolder. Any further flagged entries are
        ''' written neither as holder nor as substantial owner.
        ''' </summary>
        Public Persons As List(Of clFATCAPersons) = New List(Of clFATCAPersons)

        ''' <summary>
        ''' First throws InvalidOperationException when no person has IsHolder set, which aborts the
        ''' whole message build.
        ''' </summary>
        Public Function GetHolder() As clFATCAPersons
            Return Persons.First(Function(h) h.IsHolder)
        End Function

        ''' <summary>
        ''' Returns every person not flagged as holder, in list order. The result does not depend on
        ''' the argument.
        ''' </summary>
        Public Function GetSubstantialOwners(oHolder As clFATCAPersons) As clFATCAPersons()
            Return Persons.Where(Function(h) Not h.IsHolder).ToArray
        End Function

        ''' <summary>
        ''' One account holder or substantial owner. For a holder, IsNaturalPerson chooses between
        ''' Organisation and Individual output; substantial owners are always written as Individual.
        ''' </summary>
        Public Class clFATCAPersons
            Public IsHolder As Boolean
            Public IsNaturalPerson As Boolean
            ''' <summary>
            ''' May hold several comma-separated numbers. GetIRSTIN picks the first entry that
            ''' matches its nine-digit pattern, and GetAcctTIN picks the last non-empty entry that
            ''' does not match it. Must not be Nothing for either.
            ''' </summary>
            Public TIN As String
            ''' <summary>
            ''' Compared case-sensitively with 'US' in the default branch and used as issuedBy of
            ''' the account TIN; must not be Nothing there.
            ''' </summary>
            Public TaxResidencyCountry As String
            Public FirstName As String
            Public LastName As String
            Public CompanyName As String
            Public AddressCountry As String
            Public AddressLine As String
            ''' <summary>
            ''' Only read by GetAddressFix, which keeps its ASCII letters as the city.
            ''' </summary>
            Public AddressLine2 As String
            ''' <summary>
            ''' Written as yyyy-MM-dd inside BirthInfo when set.
            ''' </summary>
            Public BirthDate As Date?
            Public BirthCity As String

            ''' <summary>
            ''' The value 'FATCA105' suppresses the account TIN element. For organisation holders
            ''' the value is also written as AcctHolderType.
            ''' </summary>
            Public AcctHolderType As String
        End Class
    End Class

    ''' <summary>
    ''' Accounts in the order AddAccountReport received them, and the output keeps that order. An
    ''' empty list yields a NilReport for DE or ZeroReporting for LU.
    ''' </summary>
    Private mlstMeldungen As New List(Of clFATCAAccount)
#End Region 'membervars

#Region "XMLDocument XDocument"

    ''' <summary>
    ''' Passes the fixed German schema to the base class, then derives EmpfaengerLand from
    ''' strEmpfaenger. Nothing, empty, exactly 'FATCA' or 'FATCA_DE' in any case map to DE. Any
    ''' other value takes its seventh and eighth characters, so 'FATCA_LU' gives 'LU', and a value
    ''' shorter than eight characters makes Substring throw.
    ''' </summary>
    Public Sub New(bTestFile As Boolean,
                   strCRSDL_AccountID As String,
                   strCRSDL_BZStNr As String,
                   CRSDL_PemFile() As Byte,
                   CRSDL_PemFilePassword As String,
                   bUseElsterLogin As Boolean,
                   bUseTestSystem As Boolean,
                   strEmpfaenger As String,
                   oSocks5Info As clELMA.clSocks5Config,
                   Optional bUseElmaHeaders As Boolean = False)

        ' MyBase.New must be the first statement, so the German schema is always passed here and
        ' replaced below when needed.
        MyBase.New(cstr_FachverfahrenstypFATCA, bTestFile, strCRSDL_AccountID, strCRSDL_BZStNr, CRSDL_PemFile, CRSDL_PemFilePassword, bUseElsterLogin, Nothing, cstr_XSDRootNamespace, cstr_XSDResourcePath, bUseTestSystem, oSocks5Info, bUseElmaHeaders)

        ' 'FATCA' is compared case-sensitively, while 'FATCA_DE' is compared case-insensitively.
        If String.IsNullOrEmpty(strEmpfaenger) OrElse strEmpfaenger.Equals("FATCA") OrElse strEmpfaenger.ToUpper.Equals("FATCA_DE") Then
            EmpfaengerLand = "DE"
        Else
            'FATCA_??
            EmpfaengerLand = strEmpfaenger.Substring(6, 2).ToUpper
            ' Every non-German recipient gets the Luxembourg schema, including ones that
            ' CreateVerfahren later rejects.
            Me.mstrXSDResourcePath = cstr_LU_XSDResourcePath
            Me.mstrXSDRootNamespace = cstr_LU_XSDRootNamespace
        End If

    End Sub

#End Region 'Functions_New

#Region " Functions_CreateVerfahren"
    ''' <summary>
    ''' Returns the whole document for the chosen recipient. DE always embeds the FATCA body from
    ''' CreateFATCAMeldung; LU embeds it only when accounts exist. Any other country throws
    ''' NotImplementedException.
    ''' </summary>
    Protected Overrides Function CreateVerfahren() As XDocument
        Select Case EmpfaengerLand
            Case "DE"
                ' With ELMA headers the FATCA_OECD element becomes the document root; otherwise it
                ' is wrapped in the DIP envelope below.
                If mbUseElmaHeaders Then
                    Dim o = New XDocument(New XDeclaration("1.0", "UTF-8", Nothing))
                    o.Add(Me.CreateFATCAMeldung)
                    Return o
                Else
                    ' The envelope carries one consignment item at position 0 whose data is the
                    ' FATCA body. Environment comes from mstrVerarbeitungslauf and the identifier
                    ' from mstrELMADL_BZStNr. The transferticketId drops MessageID's first two
                    ' characters and left-pads with underscores to twelve, so 'AB12345' becomes
                    ' '_______12345'; a longer remainder is kept without shortening.
                    Dim oDoc = <?xml version="1.0" encoding="UTF-8"?>
                               <dip:dip xmlns:cfc="urn:oecd:ties:commontypesfatcacrs:v2" xmlns:stf="urn:oecd:ties:crsstf:v5" xmlns:dip="http://itzbund.de/ozg/bzst/post/dip/v2/" xmlns:xsi="http://www.w3.org/2001/XMLSchema-instance" version="2.0" xsi:schemaLocation="http://itzbund.de/ozg/bzst/post/dip/v2/ dip.xsd">
                                   <dip:header environment=<%= mstrVerarbeitungslauf %>>
                                       <dip:consignment>
                                           <dip:customerIdentifier>
                                               <dip:identityProvider>BZST-CERT</dip:identityProvider>
                                               <dip:identifier><%= mstrELMADL_BZStNr %></dip:identifier>
                                           </dip:customerIdentifier>
                                           <dip:creationTime><%= Date.Now.ToString("yyyy-MM-ddTHH:mm:ssZ") %></dip:creationTime>
                                           <dip:transferticketId><%= Me.MessageID.Substring(2).PadLeft(12, "_"c) %></dip:transferticketId>
                                       </dip:consignment>
                                       <dip:application code="FATCA"/>
                                   </dip:header>
                                   <dip:body>
                                       <dip:consignmentItem consignmentItemPosition="0">
                                           <dip:data><%= Me.CreateFATCAMeldung %></dip:data>
                                       </dip:consignmentItem>
                                   </dip:body>
                               </dip:dip>
                    Return oDoc
                End If

            Case "LU"

                ' Matches a token that starts with a digit, continues with letters, digits or
                ' hyphens, may end in a comma, and is preceded or followed by whitespace. For '12,
                ' Rue Verte' the match is '12, ', giving number '12' and street 'Rue Verte'. For
                ' 'Hauptstraße 12a' it is ' 12a', giving '12a' and 'Hauptstraße'.
                Dim strEmployerBINPattern As String = "\s\d[0-9a-zA-Z-]*,?|\d[0-9a-zA-Z-]*,?\s"

                Dim regEmployBIN As New System.Text.RegularExpressions.Regex(strEmployerBINPattern)

                ' Nothing becomes empty so Match can run. An empty street then finds no number and
                ' throws below, unless the number field is already filled.
                If String.IsNullOrEmpty(CorporationStrasse) Then CorporationStrasse = ""
                If String.IsNullOrEmpty(InstitutStrasse) Then InstitutStrasse = ""

                ' Only the first match in each street is used.
                Dim mTermDepositor = regEmployBIN.Match(CorporationStrasse)
                Dim mTermInstitut = regEmployBIN.Match(InstitutStrasse)

                ' Parsing runs only when the number field is empty. Because the result is written
                ' back to the public fields, a second build finds the number set and leaves the
                ' street untouched.
                If String.IsNullOrEmpty(CorporationStrasseNr) Then
                    If mTermDepositor.Success = True Then
                        If mTermDepositor.Groups.Count > 1 Then
                            Throw New MimevelException("More than one possible streetnumber found in AddressDepositor")
                        End If
                        CorporationStrasseNr = mTermDepositor.Groups(0).Value.Trim().Replace(",", "")
                        Dim strStreetNR As String = mTermDepositor.Groups(0).Value.Trim()

                        ' Replace removes every occurrence of the trimmed token, comma included,
                        ' from the street, not only the matched one.
                        CorporationStrasse = CorporationStrasse.Replace(strStreetNR, "").Trim()
                    Else
                        ' Without a separate number and without a recognisable token the LU build
                        ' stops here.
                        Throw New MimevelException("Housenumber cannot be found in AddressDepositor")
                    End If
                End If

                If String.IsNullOrEmpty(InstitutStrasseNr) Then
                    If mTermInstitut.Success = True Then
                        If mTermInstitut.Groups.Count > 1 Then
                            Throw New MimevelException("More than one possible streetnumber found in AddressReportingFI")
                        End If
                        InstitutStrasseNr = mTermInstitut.Groups(0).Value.Trim().Replace(",", "")
                        Dim strStreetNR As String = mTermInstitut.Groups(0).Value.Trim()

                        InstitutStrasse = InstitutStrasse.Replace(strStreetNR, "").Trim()

                    Else
                        Throw New MimevelException("Housenumber cannot be found in AddressReportingFI")
                    End If

                End If

                ' The Corporation fields describe the depositor, the Institut fields the reporting
                ' FI, and the same contact person is written for both. Postcodes are inserted
                ' without FixString. ReportContent holds either ZeroReporting or the FATCA_LUX
                ' body, as chosen by CreateAEOIContent.
                Dim oDoc = <?xml version="1.0" encoding="UTF-8"?>
                           <aeoi_lux_fatca:AEOI_LUX xmlns:aeoi_lux_fatca="urn:lu:etat:acd:aeoi_fatca:v3.0" xmlns:stffatcatypes="urn:oecd:ties:stffatcatypes:v2" xmlns:aeoi_lux="urn:lu:etat:acd:aeoi_lux:v3.0" xmlns:fatca="urn:lu:etat:acd:fatca:v2.0">
                               <aeoi_lux_fatca:AEOI_FATCA>
                                   <aeoi_lux_fatca:AEOI_RefId><%= Me.GetAEOI_RefID %></aeoi_lux_fatca:AEOI_RefId>
                                   <aeoi_lux_fatca:AEOI_Depositor>
                                       <aeoi_lux:NameDepositor><%= FixString(Me.CorporationName) %></aeoi_lux:NameDepositor>
                                       <aeoi_lux:PersonalIdentificationNumberDepositor><%= Me.PersonalIdentificationNumberDepositor.Replace("/", "") %></aeoi_lux:PersonalIdentificationNumberDepositor>
                                       <aeoi_lux:AddressDepositor>
                                           <aeoi_lux:StreetPhysical><%= FixString(Me.CorporationStrasse) %></aeoi_lux:StreetPhysical>
                                           <aeoi_lux:NumberPhysical><%= FixString(Me.CorporationStrasseNr) %></aeoi_lux:NumberPhysical>
                                           <aeoi_lux:PostalCodePhysical><%= Me.CorporationPLZ %></aeoi_lux:PostalCodePhysical>
                                           <aeoi_lux:CityPhysical><%= FixString(Me.CorporationOrt) %></aeoi_lux:CityPhysical>
                                           <aeoi_lux:CountryPhysical><%= FixString(Me.CorporationLand) %></aeoi_lux:CountryPhysical>
                                       </aeoi_lux:AddressDepositor>
                                       <aeoi_lux:PersonDepositor>
                                           <aeoi_lux:Name><%= FixString(Me.ContactName) %></aeoi_lux:Name>
                                           <aeoi_lux:FirstName><%= FixString(Me.ContactVorname) %></aeoi_lux:FirstName>
                                           <aeoi_lux:EmailPersonal><%= FixString(Me.ContactMail) %></aeoi_lux:EmailPersonal>
                                           <aeoi_lux:TelephoneDirect><%= FixString(Me.ContactTel) %></aeoi_lux:TelephoneDirect>
                                       </aeoi_lux:PersonDepositor>
                                   </aeoi_lux_fatca:AEOI_Depositor>
                                   <aeoi_lux_fatca:AEOI_ReportingFI>
                                       <!--Name of the reporting financial institution. Must be an entity name.-->
                                       <aeoi_lux:NameReportingFI><%= FixString(Me.InstitutName) %></aeoi_lux:NameReportingFI>
                                       <!--Tax Identification Number of the reporting financial institution. Number on 11 digits.-->
                                       <aeoi_lux:IdentificationNumber><%= FixString(mdReporting.FixTaxNumberForTransmitting(Me.InstitutTIN, Me.InstitutLand)) %></aeoi_lux:IdentificationNumber>
                                       <!--Tax Identification Number extention for FATCA purposes. Please refer to ECHA n°4.-->
                                       <aeoi_lux:IdentificationNumberExtension><%= FixString(Me.InstitutTaxNoExtension) %></aeoi_lux:IdentificationNumberExtension>
                                       <aeoi_lux:AddressReportingFI>
                                           <aeoi_lux:StreetPhysical><%= FixString(Me.InstitutStrasse) %></aeoi_lux:StreetPhysical>
                                           <aeoi_lux:NumberPhysical><%= FixString(Me.InstitutStrasseNr) %></aeoi_lux:NumberPhysical>
                                           <aeoi_lux:PostalCodePhysical><%= Me.InstitutPLZ %></aeoi_lux:PostalCodePhysical>
                                           <aeoi_lux:CityPhysical><%= FixString(Me.InstitutOrt) %></aeoi_lux:CityPhysical>
                                           <aeoi_lux:CountryPhysical><%= FixString(Me.InstitutLand) %></aeoi_lux:CountryPhysical>
                                       </aeoi_lux:AddressReportingFI>
                                       <aeoi_lux:PointOfContactReportingFI>
                                           <aeoi_lux:Name><%= FixString(Me.ContactName) %></aeoi_lux:Name>
                                           <aeoi_lux:FirstName><%= FixString(Me.ContactVorname) %></aeoi_lux:FirstName>
                                           <aeoi_lux:EmailPersonal><%= FixString(Me.ContactMail) %></aeoi_lux:EmailPersonal>
                                           <aeoi_lux:TelephoneDirect><%= FixString(Me.ContactTel) %></aeoi_lux:TelephoneDirect>
                                       </aeoi_lux:PointOfContactReportingFI>
                                   </aeoi_lux_fatca:AEOI_ReportingFI>
                                   <aeoi_lux_fatca:RFI_Identifier><%= Me.InstitutGIIN %></aeoi_lux_fatca:RFI_Identifier>
                                   <!-- GIIN -->
                                   <aeoi_lux_fatca:ReportContent>
                                       <aeoi_lux_fatca:ReportingPeriod><%= Me.Period %>-12-31</aeoi_lux_fatca:ReportingPeriod>
                                       <%= Me.CreateAEOIContent %>
                                   </aeoi_lux_fatca:ReportContent>
                               </aeoi_lux_fatca:AEOI_FATCA>
                           </aeoi_lux_fatca:AEOI_LUX>

                Return oDoc

            Case Else
                ' Reached for any recipient other than DE or LU, for example 'FATCA_FR', which the
                ' constructor turned into 'FR'.
                Throw New System.NotImplementedException($"Die FATCA Meldung für das Land {Me.EmpfaengerLand} ist noch nicht implementiert")
        End Select

    End Function

    ''' <summary>
    ''' Selects the LU content. With no accounts it returns only the ZeroReporting flag, and the
    ''' FATCA_LUX body is not built at all, so LU never uses CreateNilReport.
    ''' </summary>
    Protected Function CreateAEOIContent() As XElement

        If Me.mlstMeldungen.Count = 0 Then
            Return <aeoi_lux_fatca:ZeroReporting>true</aeoi_lux_fatca:ZeroReporting>
        End If
        Return Me.CreateFATCAMeldung

    End Function

    ''' <summary>
    ''' Builds the FATCA message body. Both branches share the layout of MessageSpec, ReportingFI
    ''' and ReportingGroup and differ in namespaces, and only the DE branch appends a NilReport for
    ''' an empty account list. Embedded expressions that yield Nothing add no content, which is how
    ''' every optional element is left out.
    ''' </summary>
    Protected Function CreateFATCAMeldung() As XElement

        Select Case EmpfaengerLand
            Case "DE"
                ' The Owner text goes into an XML comment prefixed with '!'. MessageRefId is
                ' MessageID, '_DE', Period and 'US', so 'M001' and '2023' give 'M001_DE2023US';
                ' the correction reference uses the same pattern with OldMessageID. Timestamp
                ' carries the local UTC offset through 'zzz'.
                Dim nodeFATCA = <ftc:FATCA_OECD xmlns:ftc="urn:oecd:ties:fatca:v2" xmlns:sfa="urn:oecd:ties:stffatcatypes:v2">
                                    <%= New XComment("!" & Me.Owner) %>
                                    <ftc:MessageSpec>
                                        <sfa:SendingCompanyIN><%= FixString(Me.MeldungGIIN) %></sfa:SendingCompanyIN>
                                        <sfa:TransmittingCountry><%= Me.MeldungLand %></sfa:TransmittingCountry>
                                        <sfa:ReceivingCountry>US</sfa:ReceivingCountry>
                                        <sfa:MessageType>FATCA</sfa:MessageType>
                                        <%= If(IsNotEmpty(Warning), <sfa:Warning><%= FixString(Warning) %></sfa:Warning>, Nothing) %>
                                        <%= If(IsNotEmpty(ContactAnrede & " " & ContactVorname & " " & ContactName & ", " & ContactTel & ", " & ContactFax & ", " & ContactMail & ", " & ContactAbteilung), <sfa:Contact><%= FixString(ContactAnrede & " " & ContactVorname & " " & ContactName & ", " & ContactTel & ", " & ContactFax & ", " & ContactMail & ", " & ContactAbteilung) %></sfa:Contact>, Nothing) %>
                                        <sfa:MessageRefId><%= Me.MessageID %>_DE<%= Me.Period %>US</sfa:MessageRefId>
                                        <%= If(IsNotEmpty(Me.OldMessageID), <sfa:CorrMessageRefId><%= Me.OldMessageID & "_DE" & Me.Period & "US" %></sfa:CorrMessageRefId>, Nothing) %>
                                        <sfa:ReportingPeriod><%= Me.Period %>-12-31</sfa:ReportingPeriod>
                                        <sfa:Timestamp><%= Date.Now.ToString("yyyy-MM-ddTHH:mm:sszzz") %></sfa:Timestamp>
                                    </ftc:MessageSpec>
                                    <ftc:FATCA>
                                        <ftc:ReportingFI>
                                            <sfa:ResCountryCode><%= Me.InstitutLand %></sfa:ResCountryCode>
                                            <sfa:TIN issuedBy="US"><%= FixString(Me.InstitutGIIN) %></sfa:TIN>
                                            <sfa:Name><%= FixString(Me.InstitutName) %></sfa:Name>
                                            <sfa:Address>
                                                <sfa:CountryCode><%= Me.InstitutLand %></sfa:CountryCode>
                                                <sfa:AddressFree><%= FixString(Me.InstitutAdresse) %></sfa:AddressFree>
                                            </sfa:Address>
                                            <%= GetFilerCategoryReportingFI() %>
                                            <%= DocSpec("FI", InstitutGIIN) %>
                                        </ftc:ReportingFI>
                                        <ftc:ReportingGroup>
                                            <%= GetSponsor() %>
                                            <%= GetIntermediary() %>
                                            <%= mlstMeldungen.Select(Function(Account) CreateAccountReport(Account)) %>
                                            <%= CreateNilReport(mlstMeldungen.Count = 0) %>
                                        </ftc:ReportingGroup>
                                    </ftc:FATCA>
                                </ftc:FATCA_OECD>
                Return nodeFATCA

            Case "LU"
                ' Prefixes resolve through the namespace imports at the top of the file.
                ' MessageRefId and the correction references use the same '_DE' pattern as the
                ' German branch, and no NilReport is added.
                Dim nodeFATCA = <fatca:FATCA_LUX>
                                    <fatca:MessageSpec>
                                        <stffatcatypes:SendingCompanyIN><%= FixString(Me.MeldungGIIN) %></stffatcatypes:SendingCompanyIN>
                                        <stffatcatypes:TransmittingCountry><%= Me.MeldungLand %></stffatcatypes:TransmittingCountry>
                                        <stffatcatypes:ReceivingCountry>US</stffatcatypes:ReceivingCountry>
                                        <stffatcatypes:MessageType>FATCA</stffatcatypes:MessageType>
                                        <%= If(IsNotEmpty(Me.Warning), <stffatcatypes:Warning><%= FixString(Me.Warning) %></stffatcatypes:Warning>, Nothing) %>
                                        <%= If(IsNotEmpty(Me.ContactAnrede & " " & Me.ContactVorname & " " & Me.ContactName & ", " & Me.ContactTel & ", " & Me.ContactFax & ", " & Me.ContactMail & ", " & Me.ContactAbteilung), <stffatcatypes:Contact><%= FixString(Me.ContactAnrede & " " & Me.ContactVorname & " " & Me.ContactName & ", " & Me.ContactTel & ", " & Me.ContactFax & ", " & Me.ContactMail & ", " & Me.ContactAbteilung) %></stffatcatypes:Contact>, Nothing) %>
                                        <stffatcatypes:MessageRefId><%= Me.MessageID %>_DE<%= Me.Period %>US</stffatcatypes:MessageRefId>
                                        <%= If(IsNotEmpty(Me.OldMessageID), <stffatcatypes:CorrMessageRefId><%= Me.OldMessageID & "_DE" & Me.Period & "US" %></stffatcatypes:CorrMessageRefId>, Nothing) %>
                                        <stffatcatypes:ReportingPeriod><%= Me.Period %>-12-31</stffatcatypes:ReportingPeriod>
                                        <stffatcatypes:Timestamp><%= Date.Now.ToString("yyyy-MM-ddTHH:mm:sszzz") %></stffatcatypes:Timestamp>
                                    </fatca:MessageSpec>
                                    <fatca:FATCA>
                                        <fatca:ReportingFI>
                                            <stffatcatypes:ResCountryCode><%= InstitutLand %></stffatcatypes:ResCountryCode>
                                            <stffatcatypes:TIN issuedBy="US"><%= FixString(InstitutGIIN) %></stffatcatypes:TIN>
                                            <stffatcatypes:Name><%= FixString(InstitutName) %></stffatcatypes:Name>
                                            <stffatcatypes:Address>
                                                <stffatcatypes:CountryCode><%= InstitutLand %></stffatcatypes:CountryCode>
                                                <stffatcatypes:AddressFree><%= FixString(InstitutAdresse) %></stffatcatypes:AddressFree>
                                            </stffatcatypes:Address>
                                            <%= GetFilerCategoryReportingFI() %>
                                            <%= DocSpec("FI", InstitutGIIN) %>
                                        </fatca:ReportingFI>
                                        <fatca:ReportingGroup>
                                            <%= GetSponsor() %>
                                            <%= GetIntermediary() %>
                                            <%= mlstMeldungen.Select(Function(Account) CreateAccountReport(Account)) %>
                                        </fatca:ReportingGroup>
                                    </fatca:FATCA>
                                </fatca:FATCA_LUX>

                Return nodeFATCA
            Case Else
                Throw New System.NotImplementedException($"Die FATCA Meldung für das Land {Me.EmpfaengerLand} ist noch nicht implementiert")
        End Select

    End Function

    ''' <summary>
    ''' Joins the transmitted form of the institution's GIIN, Period, the literal 'HL' and MessageID
    ''' with underscores, so Period '2023' and MessageID 'M001' give the fixed GIIN followed by
    ''' '_2023_HL_M001'. Other recipients get an empty string.
    ''' </summary>
    Private Function GetAEOI_RefID() As String
        Select Case EmpfaengerLand
            Case "LU"
                Return FixString(mdReporting.FixTaxNumberForTransmitting(Me.InstitutGIIN, Me.InstitutLand)) & "_" & Me.Period & "_HL_" & MessageID
            Case Else
                Return ""
        End Select
    End Function

    ''' <summary>
    ''' Appends without checking for duplicates or content. The list is read only when the document
    ''' is built, so all accounts must be added before that.
    ''' </summary>
    Public Sub AddAccountReport(oReport As clFATCAAccount)

        mlstMeldungen.Add(oReport)

    End Sub

    ''' <summary>
    ''' Returns the FI's own FilerCategory only when CorporationName is empty. In sponsor mode the
    ''' category is carried by the Sponsor node instead, so exactly one of the two appears.
    ''' </summary>
    Private Function GetFilerCategoryReportingFI() As XElement
        If String.IsNullOrEmpty(Me.CorporationName) = True Then
            'No Reporting Group
            'for CorpReportings
            Select Case EmpfaengerLand
                Case "LU"
                    Return <fatca:FilerCategory><%= Me.InstitutFilerCategory %></fatca:FilerCategory>
                Case Else
                    Return <ftc:FilerCategory><%= InstitutFilerCategory %></ftc:FilerCategory>
            End Select
        End If

        Return Nothing

    End Function

    Private Function GetSponsor() As XElement
        ' <!-- Only allowed, if a Corporation with a Group exists in case of reporting by Sponsor of Investment Entity -->
        If String.IsNullOrEmpty(Me.CorporationName) = True Then
            ' Without a corporation the FI reports for itself, so no Sponsor node is written.
            Return Nothing
        End If

        ' The Sponsor's own data come from the Corporation fields, but its DocRefId is built from
        ' InstitutGIIN with the 'SP' tag.
        Select Case EmpfaengerLand
            Case "LU"
                Dim nodeSponsor = <fatca:Sponsor>
                                      <stffatcatypes:ResCountryCode><%= Me.CorporationLand %></stffatcatypes:ResCountryCode>
                                      <stffatcatypes:TIN issuedBy="US"><%= FixString(Me.CorporationGIIN) %></stffatcatypes:TIN>
                                      <stffatcatypes:Name><%= FixString(Me.CorporationName) %></stffatcatypes:Name>
                                      <stffatcatypes:Address>
                                          <stffatcatypes:CountryCode><%= Me.CorporationLand %></stffatcatypes:CountryCode>
                                          <stffatcatypes:AddressFree><%= FixString(Me.CorporationAdresse) %></stffatcatypes:AddressFree>
                                      </stffatcatypes:Address>
                                      <fatca:FilerCategory><%= Me.CorporationFilerCategory %></fatca:FilerCategory>
                                      <%= DocSpec("SP", Me.InstitutGIIN) %>
                                  </fatca:Sponsor>

                Return nodeSponsor
            Case Else
                Dim nodeSponsor = <ftc:Sponsor>
                                      <sfa:ResCountryCode><%= Me.CorporationLand %></sfa:ResCountryCode>
                                      <sfa:TIN issuedBy="US"><%= FixString(Me.CorporationGIIN) %></sfa:TIN>
                                      <sfa:Name><%= FixString(Me.CorporationName) %></sfa:Name>
                                      <sfa:Address>
                                          <sfa:CountryCode><%= Me.CorporationLand %></sfa:CountryCode>
                                          <sfa:AddressFree><%= FixString(Me.CorporationAdresse) %></sfa:AddressFree>
                                      </sfa:Address>
                                      <ftc:FilerCategory><%= Me.CorporationFilerCategory %></ftc:FilerCategory>
                                      <%= DocSpec("SP", Me.InstitutGIIN) %>
                                  </ftc:Sponsor>

                Return nodeSponsor
        End Select

    End Function

    Private Function GetIntermediary() As XElement
        If String.IsNullOrEmpty(Me.IntermediaryName) = True Then
            Return Nothing
        End If

        ' The TIN element holds IntermediaryTaxNo with issuedBy 'US'. The DocRefId adds that
        ' number as a fourth part after InstitutGIIN, 'IT' and MessageID.
        Select Case EmpfaengerLand
            Case "LU"
                Dim nodeIntermediary = <fatca:Intermediary>
                                           <stffatcatypes:ResCountryCode><%= Me.IntermediaryLand %></stffatcatypes:ResCountryCode>
                                           <stffatcatypes:TIN issuedBy="US"><%= FixString(Me.IntermediaryTaxNo) %></stffatcatypes:TIN>
                                           <stffatcatypes:Name><%= FixString(Me.IntermediaryName) %></stffatcatypes:Name>
                                           <stffatcatypes:Address>
                                               <stffatcatypes:CountryCode><%= Me.IntermediaryLand %></stffatcatypes:CountryCode>
                                               <stffatcatypes:AddressFree><%= FixString(Me.IntermediaryAdresse) %></stffatcatypes:AddressFree>
                                           </stffatcatypes:Address>
                                           <%= DocSpec("IT", Me.InstitutGIIN, Me.IntermediaryTaxNo) %>
                                       </fatca:Intermediary>

                Return nodeIntermediary
            Case Else
                Dim nodeIntermediary = <ftc:Intermediary>
                                           <sfa:ResCountryCode><%= Me.IntermediaryLand %></sfa:ResCountryCode>
                                           <sfa:TIN issuedBy="US"><%= FixString(Me.IntermediaryTaxNo) %></sfa:TIN>
                                           <sfa:Name><%= FixString(Me.IntermediaryName) %></sfa:Name>
                                           <sfa:Address>
                                               <sfa:CountryCode><%= Me.IntermediaryLand %></sfa:CountryCode>
                                               <sfa:AddressFree><%= FixString(Me.IntermediaryAdresse) %></sfa:AddressFree>
                                           </sfa:Address>
                                           <%= DocSpec("IT", Me.InstitutGIIN, Me.IntermediaryTaxNo) %>
                                       </ftc:Intermediary>

                Return nodeIntermediary
        End Select
    End Function

    ''' <summary>
    ''' Each account node begins with a DocSpec whose DocRefId ends in RecordID; for example,
    ''' InstitutGIIN 'REF1', MessageID 'M001' and RecordID '42' give 'REF1.AR.M001.42'. Organisation
    ''' holders add AcctHolderType, while natural-person holders and all substantial owners go
    ''' through Individual.
    ''' </summary>
    Protected Function CreateAccountReport(data As clFATCAAccount) As XElement

        Select Case EmpfaengerLand
            Case "LU"
                ' Passes EmpfaengerLand so that Organisation, Individual and GetAcctTIN use their
                ' LU namespaces and skip the IRS TIN and AddressFix.
                Dim nodeAccInd As XElement =
                    <fatca:AccountReport>
                        <%= DocSpec("AR", Me.InstitutGIIN, data.RecordID) %>
                        <fatca:AccountNumber><%= If(String.IsNullOrEmpty(data.AccountNumber), "NANUM", data.AccountNumber) %></fatca:AccountNumber>
                        <fatca:AccountClosed><%= data.AccountTypeClosed %></fatca:AccountClosed>
                        <%= If(data.GetHolder.IsNaturalPerson = False,
                            <fatca:AccountHolder>
                                <%= Organisation(data.GetHolder, Me.EmpfaengerLand) %>
                                <fatca:AcctHolderType><%= data.GetHolder.AcctHolderType %></fatca:AcctHolderType>
                            </fatca:AccountHolder>,
                            <fatca:AccountHolder>
                                <%= Individual(data.GetHolder, Me.EmpfaengerLand) %>
                            </fatca:AccountHolder>) %>
                        <%= data.GetSubstantialOwners(data.GetHolder).Select(Function(Owner) <fatca:SubstantialOwner><%= Individual(Owner, Me.EmpfaengerLand) %></fatca:SubstantialOwner>) %>
                        <fatca:AccountBalance currCode=<%= data.Currency %>><%= data.Balance.ToString("F2", CultureInfo.InvariantCulture) %></fatca:AccountBalance>
                        <%= If(data.FATCA501PaymentDividends.HasValue AndAlso data.FATCA501PaymentDividends.Value > 0,
                            <fatca:Payment>
                                <fatca:Type>FATCA501</fatca:Type>
                                <fatca:PaymentAmnt currCode=<%= data.Currency %>><%= data.FATCA501PaymentDividends.Value.ToString("F2", CultureInfo.InvariantCulture) %></fatca:PaymentAmnt>
                            </fatca:Payment>,
                            Nothing) %>
                        <%= If(data.FATCA502PaymentInterest.HasValue AndAlso data.FATCA502PaymentInterest.Value > 0,
                            <fatca:Payment>
                                <fatca:Type>FATCA502</fatca:Type>
                                <fatca:PaymentAmnt currCode=<%= data.Currency %>><%= data.FATCA502PaymentInterest.Value.ToString("F2", CultureInfo.InvariantCulture) %></fatca:PaymentAmnt>
                            </fatca:Payment>,
                            Nothing) %>
                        <%= If(data.FATCA503PaymentRedemptions.HasValue AndAlso data.FATCA503PaymentRedemptions.Value > 0,
                            <fatca:Payment>
                                <fatca:Type>FATCA503</fatca:Type>
                                <fatca:PaymentAmnt currCode=<%= data.Currency %>><%= data.FATCA503PaymentRedemptions.Value.ToString("F2", CultureInfo.InvariantCulture) %></fatca:PaymentAmnt>
                            </fatca:Payment>,
                            Nothing) %>
                        <%= If(data.FATCA504PaymentOther.HasValue AndAlso data.FATCA504PaymentOther.Value > 0,
                            <fatca:Payment>
                                <fatca:Type>FATCA504</fatca:Type>
                                <fatca:PaymentAmnt currCode=<%= data.Currency %>><%= data.FATCA504PaymentOther.Value.ToString("F2", CultureInfo.InvariantCulture) %></fatca:PaymentAmnt>
                            </fatca:Payment>,
                            Nothing) %>
                    </fatca:AccountReport>

                Return nodeAccInd

            Case Else

                ' Organisation and Individual are called without a country, so they take their
                ' default branch. For non-US residents that branch also adds the IRS TIN and the
                ' AddressFix.
                Dim nodeAccInd As XElement =
                    <ftc:AccountReport>
                        <%= DocSpec("AR", Me.InstitutGIIN, data.RecordID) %>
                        <ftc:AccountNumber><%= If(String.IsNullOrEmpty(data.AccountNumber), "NANUM", data.AccountNumber) %></ftc:AccountNumber>
                        <ftc:AccountClosed><%= data.AccountTypeClosed %></ftc:AccountClosed>
                        <%= If(data.GetHolder.IsNaturalPerson = False,
                            <ftc:AccountHolder>
                                <%= Organisation(data.GetHolder) %>
                                <ftc:AcctHolderType><%= data.GetHolder.AcctHolderType %></ftc:AcctHolderType>
                            </ftc:AccountHolder>,
                            <ftc:AccountHolder>
                                <%= Individual(data.GetHolder) %>
                            </ftc:AccountHolder>) %>
                        <%= data.GetSubstantialOwners(data.GetHolder).Select(Function(Onwer) <ftc:SubstantialOwner><%= Individual(Onwer) %></ftc:SubstantialOwner>) %>
                        <ftc:AccountBalance currCode=<%= data.Currency %>><%= data.Balance.ToString("F2", CultureInfo.InvariantCulture) %></ftc:AccountBalance>
                        <%= If(data.FATCA501PaymentDividends.HasValue AndAlso data.FATCA501PaymentDividends.Value > 0,
                            <ftc:Payment>
                                <ftc:Type>FATCA501</ftc:Type>
                                <ftc:PaymentAmnt currCode=<%= data.Currency %>><%= data.FATCA501PaymentDividends.Value.ToString("F2", CultureInfo.InvariantCulture) %></ftc:PaymentAmnt>
                            </ftc:Payment>,
                            Nothing) %>
                        <%= If(data.FATCA502PaymentInterest.HasValue AndAlso data.FATCA502PaymentInterest.Value > 0,
                            <ftc:Payment>
                                <ftc:Type>FATCA502</ftc:Type>
                                <ftc:PaymentAmnt currCode=<%= data.Currency %>><%= data.FATCA502PaymentInterest.Value.ToString("F2", CultureInfo.InvariantCulture) %></ftc:PaymentAmnt>
                            </ftc:Payment>,
                            Nothing) %>
                        <%= If(data.FATCA503PaymentRedemptions.HasValue AndAlso data.FATCA503PaymentRedemptions.Value > 0,
                            <ftc:Payment>
                                <ftc:Type>FATCA503</ftc:Type>
                                <ftc:PaymentAmnt currCode=<%= data.Currency %>><%= data.FATCA503PaymentRedemptions.Value.ToString("F2", CultureInfo.InvariantCulture) %></ftc:PaymentAmnt>
                            </ftc:Payment>,
                            Nothing) %>
                        <%= If(data.FATCA504PaymentOther.HasValue AndAlso data.FATCA504PaymentOther.Value > 0,
                            <ftc:Payment>
                                <ftc:Type>FATCA504</ftc:Type>
                                <ftc:PaymentAmnt currCode=<%= data.Currency %>><%= data.FATCA504PaymentOther.Value.ToString("F2", CultureInfo.InvariantCulture) %></ftc:PaymentAmnt>
                            </ftc:Payment>,
                            Nothing) %>
                    </ftc:AccountReport>

                Return nodeAccInd

        End Select

    End Function

    ''' <summary>
    ''' Returns Nothing unless bPrint is True, and CreateFATCAMeldung passes True only for an empty
    ''' account list. Only the ftc form exists.
    ''' </summary>
    Public Function CreateNilReport(bPrint As Boolean) As XElement
        If bPrint = False Then Return Nothing

        Return <ftc:NilReport>
                   <%= DocSpec("Nil", Me.InstitutGIIN) %>
                   <ftc:NoAccountToReport>yes</ftc:NoAccountToReport>
               </ftc:NilReport>

    End Function

    ''' <summary>
    ''' For LU only ResCountryCode, account TIN, name and free address are written. In the default
    ''' branch, a holder whose residency is not exactly 'US' also needs an IRS TIN, and GetIRSTIN
    ''' throws when none matches; such a holder gets its address as AddressFix from AddressLine2. A
    ''' US resident gets AddressFree from AddressLine instead.
    ''' </summary>
    Private Shared Function Organisation(Holder As clFATCAAccount.clFATCAPersons, Optional EmpfaengerLand As String = "") As XElement

        Select Case EmpfaengerLand
            Case "LU"
                Dim nodeOrganisation = <fatca:Organisation>
                                           <stffatcatypes:ResCountryCode><%= Holder.TaxResidencyCountry %></stffatcatypes:ResCountryCode>
                                           <%= GetAcctTIN(Holder, EmpfaengerLand) %>
                                           <stffatcatypes:Name nameType="OECD207"><%= FixString(Holder.CompanyName) %></stffatcatypes:Name>
                                           <stffatcatypes:Address>
                                               <stffatcatypes:CountryCode><%= FixString(Holder.AddressCountry) %></stffatcatypes:CountryCode>
                                               <stffatcatypes:AddressFree><%= FixString(Holder.AddressLine) %></stffatcatypes:AddressFree>
                                           </stffatcatypes:Address>
                                       </fatca:Organisation>
                Return nodeOrganisation
            Case Else
                Dim nodeOrganisation = <ftc:Organisation>
                                           <sfa:ResCountryCode><%= Holder.TaxResidencyCountry %></sfa:ResCountryCode>
                                           <%= If(Holder.TaxResidencyCountry.Equals("US"), Nothing, GetIRSTIN(Holder)) %>
                                           <%= GetAcctTIN(Holder) %>
                                           <sfa:Name nameType="OECD207"><%= FixString(Holder.CompanyName) %></sfa:Name>
                                           <sfa:Address>
                                               <sfa:CountryCode><%= FixString(Holder.AddressCountry) %></sfa:CountryCode>
                                               <%= If(Not Holder.TaxResidencyCountry.Equals("US"), GetAddressFix(Holder),
                                                   <sfa:AddressFree><%= FixString(Holder.AddressLine) %></sfa:AddressFree>) %>
                                           </sfa:Address>
                                       </ftc:Organisation>

                Return nodeOrganisation
        End Select

    End Function

    ''' <summary>
    ''' Follows the same residency rules as Organisation. An empty first name becomes 'NFN' only for
    ''' the holder; substantial owners keep it empty. BirthInfo is written when a birth date or city
    ''' exists, and each child element only when its own value does.
    ''' </summary>
    Private Shared Function Individual(Holder As clFATCAAccount.clFATCAPersons, Optional EmpfaengerLand As String = "") As XElement

        Select Case EmpfaengerLand
            Case "LU"
                Dim nodeIndividual = <fatca:Individual>
                                         <stffatcatypes:ResCountryCode><%= Holder.TaxResidencyCountry %></stffatcatypes:ResCountryCode>
                                         <%= GetAcctTIN(Holder, EmpfaengerLand) %>
                                         <stffatcatypes:Name>
                                             <stffatcatypes:FirstName><%= FixString(If(String.IsNullOrEmpty(Holder.FirstName) AndAlso Holder.IsHolder, "NFN", Holder.FirstName)) %></stffatcatypes:FirstName>
                                             <stffatcatypes:LastName><%= FixString(Holder.LastName) %></stffatcatypes:LastName>
                                         </stffatcatypes:Name>
                                         <stffatcatypes:Address>
                                             <stffatcatypes:CountryCode><%= FixString(Holder.AddressCountry) %></stffatcatypes:CountryCode>
                                             <stffatcatypes:AddressFree><%= FixString(Holder.AddressLine) %></stffatcatypes:AddressFree>
                                         </stffatcatypes:Address>
                                         <%= If(Holder.BirthDate IsNot Nothing OrElse IsNotEmpty(Holder.BirthCity),
                                             <stffatcatypes:BirthInfo>
                                                 <%= If(Holder.BirthDate Is Nothing, Nothing,
                                                     <stffatcatypes:BirthDate><%= Holder.BirthDate?.ToString("yyyy-MM-dd") %></stffatcatypes:BirthDate>) %>
                                                 <%= If(IsNotEmpty(Holder.BirthCity),
                                                     <stffatcatypes:City><%= FixString(Holder.BirthCity) %></stffatcatypes:City>,
                                                     Nothing) %>
                                             </stffatcatypes:BirthInfo>,
                                             Nothing) %>
                                     </fatca:Individual>
                Return nodeIndividual
            Case Else
                Dim nodeIndividual = <ftc:Individual>
                                         <sfa:ResCountryCode><%= Holder.TaxResidencyCountry %></sfa:ResCountryCode>
                                         <%= If(Holder.TaxResidencyCountry.Equals("US"), Nothing, GetIRSTIN(Holder)) %>
                                         <%= GetAcctTIN(Holder) %>
                                         <sfa:Name>
                                             <sfa:FirstName><%= FixString(If(String.IsNullOrEmpty(Holder.FirstName) AndAlso Holder.IsHolder, "NFN", Holder.FirstName)) %></sfa:FirstName>
                                             <sfa:LastName><%= FixString(Holder.LastName) %></sfa:LastName>
                                         </sfa:Name>
                                         <sfa:Address>
                                             <sfa:CountryCode><%= FixString(Holder.AddressCountry) %></sfa:CountryCode>
                                             <%= If(Not Holder.TaxResidencyCountry.Equals("US"), GetAddressFix(Holder),
                                                 <sfa:AddressFree><%= FixString(Holder.AddressLine) %></sfa:AddressFree>) %>
                                         </sfa:Address>
                                         <%= If(Holder.BirthDate IsNot Nothing OrElse IsNotEmpty(Holder.BirthCity),
                                             <sfa:BirthInfo>
                                                 <%= If(Holder.BirthDate Is Nothing, Nothing,
                                                     <sfa:BirthDate><%= Holder.BirthDate?.ToString("yyyy-MM-dd") %></sfa:BirthDate>) %>
                                                 <%= If(IsNotEmpty(Holder.BirthCity),
                                                     <sfa:City><%= FixString(Holder.BirthCity) %></sfa:City>,
                                                     Nothing) %>
                                             </sfa:BirthInfo>,
                                             Nothing) %>
                                     </ftc:Individual>
                Return nodeIndividual

        End Select

    End Function

    ''' <summary>
    ''' Keeps only the ASCII letters of AddressLine2 as city, so '10115 Berlin' gives 'Berlin', 'New
    ''' York' gives 'NewYork' and 'München' gives 'Mnchen'. CountrySubentity repeats AddressCountry.
    ''' AddressLine2 must not be Nothing, since Regex.Replace throws for it.
    ''' </summary>
    Private Shared Function GetAddressFix(oHolder As clElmaFATCA.clFATCAAccount.clFATCAPersons) As XElement
        Dim City As String = System.Text.RegularExpressions.Regex.Replace(oHolder.AddressLine2, "[^a-zA-Z]", "")
        Dim addressFix = <sfa:AddressFix>
                             <sfa:City><%= FixString(City) %></sfa:City>
                             <sfa:CountrySubentity><%= FixString(oHolder.AddressCountry) %></sfa:CountrySubentity>
                         </sfa:AddressFix>
        Return addressFix
    End Function

    ''' <summary>
    ''' The Static regex is built once and shared by all calls. It accepts entries that begin with
    ''' nine equal digits from the listed set or with '000222111'. The first matching
    ''' comma-separated entry wins. Entries are not trimmed, so ' 222222222' after a comma does not
    ''' match. With no match the build fails with a message naming the last name or, if that is
    ''' empty, the company name.
    ''' </summary>
    Private Shared Function GetIRSTIN(oHolder As clElmaFATCA.clFATCAAccount.clFATCAPersons) As XElement
        Static regCheck As New System.Text.RegularExpressions.Regex("^2{9}|^3{9}|^4{9}|^5{9}|^6{9}|^7{9}|^9{9}|^0{3}2{3}1{3}")

        For Each strTIN As String In oHolder.TIN.Split(","c)
            If regCheck.IsMatch(strTIN) Then
                ' Substring(0, 9) drops everything after the matched nine characters, so
                ' '2222222229' is written as '222222222'.
                Return <sfa:TIN><%= FixString(strTIN.Substring(0, 9)) %></sfa:TIN>
            End If
        Next strTIN
        Throw New MimevelException("Angabe der IRS-TIN wird für ein Konto ohne US-Steuerland erwartet bei: " & If(IsEmpty(oHolder.LastName), oHolder.CompanyName, oHolder.LastName))

    End Function

    ''' <summary>
    ''' Builds the DocSpec for FI, SP, IT, AR and Nil records. DocRefId joins strRef, strConcat and
    ''' MessageID with dots and appends strAdditionalRef when it is non-empty, so 'REF1', 'FI' and
    ''' 'M001' give 'REF1.FI.M001'. With OldMessageID set, CorrMessageRefId repeats the
    ''' message-level correction pattern, and CorrDocRefId uses OldMessageID in place of MessageID.
    ''' </summary>
    Private Function DocSpec(strConcat As String, strRef As String, Optional strAdditionalRef As String = Nothing) As XElement
        '<stffatcatypes:DocTypeIndic xmlns:stffatcatypes="urn:oecd:ties:stffatcatypes:v2">FATCA1</stffatcatypes:DocTypeIndic>
        '<stffatcatypes:DocRefId xmlns:stffatcatypes="urn:oecd:ties:stffatcatypes:v2">nachrichtenreferenznummer.0001.dokumentreferenznummer.kontoreferenznummer</stffatcatypes:DocRefId>
        Static regCheck As New System.Text.RegularExpressions.Regex("[a-z]")
        ' Only strRef is checked, and [a-z] covers only ASCII lowercase, so other lowercase
        ' letters and strAdditionalRef pass.
        If regCheck.IsMatch(strRef) Then
            Throw New mimevel.common.Exceptions.MimevelException($"DocRefId {strRef} darf keine lowercase-Zeichen enthalten.")
        End If

        Select Case EmpfaengerLand
            Case "LU"
                Dim nodeDocSpec = <fatca:DocSpec>
                                      <fatca:DocTypeIndic><%= Me.RequestType %></fatca:DocTypeIndic>
                                      <fatca:DocRefId><%= FixString(strRef) %>.<%= strConcat %>.<%= Me.MessageID %><%= If(IsNotEmpty(strAdditionalRef), "." & FixString(strAdditionalRef), "") %></fatca:DocRefId>
                                      <%= If(IsNotEmpty(Me.OldMessageID), <fatca:CorrMessageRefId><%= Me.OldMessageID & "_DE" & Me.Period & "US" %></fatca:CorrMessageRefId>, Nothing) %>
                                      <%= If(IsNotEmpty(Me.OldMessageID), <fatca:CorrDocRefId><%= FixString(strRef) %>.<%= strConcat %>.<%= Me.OldMessageID %><%= If(IsNotEmpty(strAdditionalRef), "." & FixString(strAdditionalRef), "") %></fatca:CorrDocRefId>, Nothing) %>
                                  </fatca:DocSpec>
                Return nodeDocSpec

            Case Else
                Dim nodeDocSpec = <ftc:DocSpec>
                                      <ftc:DocTypeIndic><%= Me.RequestType %></ftc:DocTypeIndic>
                                      <ftc:DocRefId><%= FixString(strRef) %>.<%= strConcat %>.<%= Me.MessageID %><%= If(IsNotEmpty(strAdditionalRef), "." & FixString(strAdditionalRef), "") %></ftc:DocRefId>
                                      <%= If(IsNotEmpty(Me.OldMessageID), <ftc:CorrMessageRefId><%= Me.OldMessageID & "_DE" & Me.Period & "US" %></ftc:CorrMessageRefId>, Nothing) %>
                                      <%= If(IsNotEmpty(Me.OldMessageID), <ftc:CorrDocRefId><%= FixString(strRef) %>.<%= strConcat %>.<%= Me.OldMessageID %><%= If(IsNotEmpty(strAdditionalRef), "." & FixString(strAdditionalRef), "") %></ftc:CorrDocRefId>, Nothing) %>
                                  </ftc:DocSpec>

                Return nodeDocSpec

        End Select

    End Function

    ''' <summary>
    ''' If TIN contains a comma, the last non-empty entry that is not IRS-shaped wins, so
    ''' '222222222,DE1,DE2' yields 'DE2'; if every entry is IRS-shaped or empty, the whole list is
    ''' kept. Without a comma the TIN is used as is. 'FATCA105' holders get no TIN element, and an
    ''' empty TIN is written as 'NA', issued by TaxResidencyCountry.
    ''' </summary>
    Private Shared Function GetAcctTIN(oHolder As clElmaFATCA.clFATCAAccount.clFATCAPersons, Optional EmpfaengerLand As String = "") As XElement
        ' Contains is called on this value, so a Nothing TIN throws here.
        Dim localTIN As String = oHolder.TIN

        If localTIN.Contains(",") Then
            ' Uses the same pattern as GetIRSTIN but a separate Static instance, created on the
            ' first call that reaches this branch.
            Static regCheck As New System.Text.RegularExpressions.Regex("^2{9}|^3{9}|^4{9}|^5{9}|^6{9}|^7{9}|^9{9}|^0{3}2{3}1{3}")
            For Each strTIN As String In oHolder.TIN.Split(","c)
                If Not regCheck.IsMatch(strTIN) AndAlso Not mdCommonTools.IsEmpty(strTIN) Then
                    localTIN = strTIN
                End If
            Next strTIN
        End If

        Select Case EmpfaengerLand
            Case "LU"
                If oHolder.AcctHolderType = "FATCA105" Then Return Nothing
                Return <stffatcatypes:TIN issuedBy=<%= oHolder.TaxResidencyCountry %>><%= FixString(If(String.IsNullOrEmpty(localTIN), "NA", localTIN)) %></stffatcatypes:TIN>
            Case Else
                If oHolder.AcctHolderType = "FATCA105" Then Return Nothing
                Return <sfa:TIN issuedBy=<%= oHolder.TaxResidencyCountry %>><%= FixString(If(String.IsNullOrEmpty(localTIN), "NA", localTIN)) %></sfa:TIN>

        End Select

    End Function

    ''' <summary>
    ''' Builds a character-class pattern of letters, punctuation, space separators and decimal
    ''' digits with the given length bounds, so 1 and 70 give '{1,70}'. Hands it to clELMA.MustMatch
    ''' together with an error text naming the field and its value.
    ''' </summary>
    Private Sub MustMatchNameType(strText As String, nMin As Integer, nMax As Integer, strFeldname As String)
        'Buchstaben Punkt Bindestrich
        clELMA.MustMatch(strText, "[\p{L}\p{P}\p{Zs}\p{Nd}]{" & nMin & "," & nMax & "}", strFeldname & " " & strText & " enthält mindestens ein ungültiges Zeichen. Erlaubt sind nur Buchstaben, Satzzeichen, Leerzeichen, Ziffern")
    End Sub

    ''' <summary>
    ''' Nothing and empty input are returned unchanged. Otherwise the text is cleaned for writing:
    ''' 'Zoë €5' becomes 'Zoë 5', because ë is in ISO-8859-1 and € is not. Characters such as &amp;
    ''' and &lt; are kept and escaped later by the XML literals.
    ''' </summary>
    Public Shared Function FixString(strIn As String) As String
        If String.IsNullOrEmpty(strIn) Then Return strIn

        ' Only the exact Environment.NewLine sequence is replaced, so on Windows a lone line feed
        ' stays in the text.
        strIn = strIn.Replace(System.Environment.NewLine, " ")

        ' The replacement fallbacks keep GetBytes and GetString from throwing on unmappable
        ' characters; the Static instance is created once and reused.
        Static enc As System.Text.Encoding = System.Text.Encoding.GetEncoding("iso8859-1", New System.Text.EncoderReplacementFallback("!"), New System.Text.DecoderReplacementFallback("!"))

        Dim strWork As String = ""
        ' The round trip turns every character outside ISO-8859-1 into '!'.
        Dim strDecoded = enc.GetString(enc.GetBytes(strIn))
        For Each iChar In strDecoded
            ' '!' is in this list, which removes both real exclamation marks and the placeholders
            ' from the round trip, along with the listed quotes and symbols.
            If Not {""""c, "'"c, "´"c, "^"c, "!"c, "#"c, "$"c, "~"c, "£"c, "¤"c, "¥"c, "¦"c, "§"c, "¨"c, "©"c, "ª"c, "«"c, "¬"c, "®"c, "¯"c, "°"c, "±"c, "²"c, "³"c, "μ"c, "·"c, "¸"c, "¹"c, "º"c, "»"c, "¼"c, "½"c, "¾"c, "¿"c, "÷"c}.Contains(iChar) Then
                strWork &= iChar
            End If
        Next iChar

        Return strWork
    End Function

    ''' <summary>
    ''' Decides every optional element; whitespace-only text counts as not empty and is still
    ''' written.
    ''' </summary>
    Private Shared Function IsNotEmpty(strIn As String) As Boolean
        Return String.IsNullOrEmpty(strIn) = False

    End Function

#End Region 'Creation

End Class
End Namespace
