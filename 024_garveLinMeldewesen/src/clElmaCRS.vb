' Assembles an XML CRS report on financial accounts and their holders, and wraps it in an envelope
' chosen from the receiver string given to the constructor. Callers fill the public header fields
' and add account records through AddAccountReport. CreateVerfahren then builds the envelope and
' embeds CreateCRSMeldung, which calls GetCrsBody, which calls CreateAccountReport per account,
' which uses Organisation and Individual for the persons. All reference IDs are composed from the
' same shared fields (Period, MessageID, OldMessageID, tax number, countries), so these must be
' set before building. Free-text values pass through FixString, which drops characters outside a
' restricted Latin-1 set.
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Xml.Linq
Imports mimevel.common
Imports mimevel.common.Exceptions
Imports <xmlns:crs="urn:oecd:ties:crs:v2">
Imports <xmlns:cfc="urn:oecd:ties:commontypesfatcacrs:v2">
Imports <xmlns:stf="urn:oecd:ties:crsstf:v5">
Imports <xmlns:xsi="http://www.w3.org/2001/XMLSchema-instance">
Namespace Global.eAgentur.Meldewesen

''' <summary>
''' EmpfaengerLand, set once in the constructor, drives every Select Case in this class: "DE", "LU"
''' or anything else, which either throws (CreateVerfahren) or yields empty IDs.
''' </summary>
Public Class clElmaCRS
    Inherits clELMA

    'Konstanten für die jew. XSD-Quelle
    Public Const cstr_FachverfahrenstypCRS As String = "cs"
    ''' <summary>
    ''' The DE pair is handed to the base constructor; the constructor overwrites the base schema
    ''' fields with the LU pair for every receiver that does not resolve to DE.
    ''' </summary>
    Public Const cstr_DE_XSDRootNamespace As String = "http://www.itzbund.de/ELAN/01"
    Public Const cstr_DE_XSDResourcePath As String = "resource:XSD/CS/ELMACS_000002.xsd"
    Public Const cstr_LU_XSDRootNamespace As String = "urn:lu:etat:acd:aeoi_crs:v2.0"
    Public Const cstr_LU_XSDResourcePath As String = "resource:XSD/CS_LU/AEOI_CRS_V2.0.xsd"
    Public Const cstr_OLD_DE_XSDResourcePath As String = "resource:CS_OLD/ELMACS_000002.xsd"

    ' Umschalter für die Fixes im Adressbereich
    Const AddressFixImplemented As Boolean = False

    ' Die folgenden Eigenschaften beziehen sich auf die Kopfdaten (FI_Identifier_BZSt.Records.Record.Data)
    Public RequestType As String
    Public Owner As String
    Public Period As String
    Public MeldeStelleName As String
    Public MeldeStelleStrasse As String
    ''' <summary>
    ''' Filled only by the street-splitting step of the LU branch in CreateVerfahren; while it is
    ''' empty, that step cuts the house number out of MeldeStelleStrasse and shortens the street in
    ''' place.
    ''' </summary>
    Private MeldeStelleStrasseNr As String
    Public MeldeStellePLZ As String
    Public MeldeStelleOrt As String
    Public MeldeStelleLand As String
    Public InstitutTaxNo As String
    Public InstitutName As String
    Public InstitutLand As String
    Public InstitutStrasse As String
    ''' <summary>
    ''' Same role as MeldeStelleStrasseNr, but for InstitutStrasse.
    ''' </summary>
    Private InstitutStrasseNr As String
    Public InstitutPLZ As String
    Public InstitutOrt As String
    ''' <summary>
    ''' Free-form address written to AddressFree in every ReportingFI block; the split street,
    ''' number, postcode and city fields appear only in the LU envelope header.
    ''' </summary>
    Public InstitutAdresse As String
    Public Warning As String
    Public ContactSalutation As String
    Public ContactForeName As String
    Public ContactLastName As String
    Public ContactTel As String
    Public ContactTelefax As String
    Public ContactMail As String
    Public ContactKontaktAbteilung As String
    ''' <summary>
    ''' The parts are joined with fixed separators, so the result always contains ", " even when
    ''' every part is empty, and the Contact element in CreateCRSMeldung is therefore always
    ''' written. Example: salutation "S", names "F" and "L", phone "T", empty fax, mail "M",
    ''' department "D" gives "S F L, T, , M, D".
    ''' </summary>
    Public ReadOnly Property ContactInfo As String
        Get
            Return ContactSalutation & " " & ContactForeName & " " & ContactLastName & ", " & ContactTel & ", " & ContactTelefax & ", " & ContactMail & ", " & ContactKontaktAbteilung
        End Get
    End Property
    ''' <summary>
    ''' Feeds every reference ID; in the DIP envelope the first two characters are dropped for the
    ''' transfer ticket, so it needs at least two characters there. A non-empty OldMessageID marks
    ''' the report as a correction: MessageTypeIndic becomes CRS702 and correction reference
    ''' elements are added.
    ''' </summary>
    Public MessageID As String
    Public OldMessageID As String
    Public MeldungLand As String
    Public MeldungTaxNo As String
    ''' <summary>
    ''' Stays "" until the constructor sets it to "DE" or to two characters taken from the receiver
    ''' string.
    ''' </summary>
    Public EmpfaengerLand As String = ""

    ' LU spezifische Eigenschaften
    Public PersonalIdentificationNumberDepositor As String
    Public InstitutTaxNoExtension As String
    ''' <summary>
    ''' Written unchanged into the LU envelope; InstitutTaxNoExtension is appended directly after
    ''' the tax number in all LU reference IDs.
    ''' </summary>
    Public RFI_Identifier As String

    ''' <summary>
    ''' Accounts in the order they were added; an empty list produces a report without account data,
    ''' typed CRS703 unless OldMessageID is set.
    ''' </summary>
    Private mlstMeldungen As New List(Of clCRSAccount)

    ''' <summary>
    ''' The base receives version 1, the CRS procedure type and a flag that is True exactly when the
    ''' receiver resolves to DE, using the same test as the branch below.
    ''' </summary>
    Public Sub New(bTestFile As Boolean, strCRSDL_AccountID As String, strCRSDL_BZStNr As String, CRSDL_PemFile() As Byte, CRSDL_PemFilePassword As String, bUseElsterLogin As Boolean, bUseTestSystem As Boolean, strEmpfaenger As String, oSocks5Info As clELMA.clSocks5Config, Optional bUseElmaHeaders As Boolean = False)
        MyBase.New(1, cstr_FachverfahrenstypCRS, bTestFile, strCRSDL_AccountID, strCRSDL_BZStNr, CRSDL_PemFile, CRSDL_PemFilePassword, bUseElsterLogin, Nothing, cstr_DE_XSDRootNamespace, cstr_DE_XSDResourcePath, bUseTestSystem, String.IsNullOrEmpty(strEmpfaenger) OrElse strEmpfaenger.Equals("CRS") OrElse strEmpfaenger.ToUpper.Equals("CRS_DE"), oSocks5Info, bUseElmaHeaders)

        ' Empty, exactly "CRS", or "CRS_DE" in any letter case means DE; "crs" in lower case does
        ' not match and falls into the Else branch.
        If String.IsNullOrEmpty(strEmpfaenger) OrElse strEmpfaenger.Equals("CRS") OrElse strEmpfaenger.ToUpper.Equals("CRS_DE") Then
            EmpfaengerLand = "DE"
        Else
            ' Characters at index 4 and 5, so "CRS_LU" gives "LU"; a receiver shorter than six
            ' characters makes Substring throw ArgumentOutOfRangeException. Every non-DE receiver
            ' gets the LU schema, although CreateVerfahren only handles "LU".
            EmpfaengerLand = strEmpfaenger.Substring(4, 2).ToUpper
            mstrXSDResourcePath = cstr_LU_XSDResourcePath
            mstrXSDRootNamespace = cstr_LU_XSDRootNamespace
        End If
    End Sub

    ''' <summary>
    ''' Chooses the envelope by EmpfaengerLand and embeds the CRS message from CreateCRSMeldung; the
    ''' LU branch also normalises the street fields first, which changes the object's state.
    ''' </summary>
    Protected Overrides Function CreateVerfahren() As XDocument
        Dim objMeldung As XDocument

        Select Case EmpfaengerLand
            Case "DE"
                ' With ELMA headers the CRS_OECD element itself becomes the document root;
                ' otherwise it is wrapped in the DIP envelope below.
                If mbUseElmaHeaders Then
                    Dim CRSDoc = <?xml version="1.0" encoding="UTF-8"?>
                                 <%= CreateCRSMeldung() %>
                    objMeldung = CRSDoc
                Else
                    ' The environment attribute comes from the base field mstrVerarbeitungslauf
                    ' and the customer identifier from the BZSt number. The transfer ticket is
                    ' MessageID without its first two characters, left-padded with "_" to 12
                    ' characters: "XY4711" gives "4711" and then "________4711". The CRS message
                    ' sits at consignment position 0.
                    Dim DIPDoc = <?xml version="1.0" encoding="UTF-8"?>
                                 <dip:dip xmlns:crs="urn:oecd:ties:crs:v2" xmlns:cfc="urn:oecd:ties:commontypesfatcacrs:v2" xmlns:stf="urn:oecd:ties:crsstf:v5" xmlns:dip="http://itzbund.de/ozg/bzst/post/dip/v2/" xmlns:xsi="http://www.w3.org/2001/XMLSchema-instance" version="2.0" xsi:schemaLocation="http://itzbund.de/ozg/bzst/post/dip/v2/ dip.xsd">
                                     <dip:header environment=<%= mstrVerarbeitungslauf %>>
                                         <dip:consignment>
                                             <dip:customerIdentifier>
                                                 <dip:identityProvider>BZST-CERT</dip:identityProvider>
                                                 <dip:identifier><%= mstrELMADL_BZStNr %></dip:identifier>
                                             </dip:customerIdentifier>
                                             <dip:creationTime><%= Date.Now.ToString("yyyy-MM-ddTHH:mm:ssZ") %></dip:creationTime>
                                             <dip:transferticketId><%= MessageID.Substring(2).PadLeft(12, "_"c) %></dip:transferticketId>
                                         </dip:consignment>
                                         <dip:application code="CRS"/>
                                     </dip:header>
                                     <dip:body>
                                         <dip:consignmentItem consignmentItemPosition="0">
                                             <dip:data><%= CreateCRSMeldung() %></dip:data>
                                         </dip:consignmentItem>
                                     </dip:body>
                                 </dip:dip>
                    objMeldung = DIPDoc
                End If
            Case "LU"
                ' Matches a token that starts with a digit, continues with letters, digits or
                ' hyphens, may end with a comma, and is preceded or followed by whitespace; only
                ' the first match in each street is used.
                Dim rgxPatternDE = New Regex("\s\d[0-9a-zA-Z-]*,?|\d[0-9a-zA-Z-]*,?\s")
                Dim MathcInhaber = rgxPatternDE.Match(MeldeStelleStrasse)
                Dim MathcInstitut = rgxPatternDE.Match(InstitutStrasse)

                ' Runs only while the number field is empty; after the first build it is set and
                ' the already shortened street is left alone on later builds. Example:
                ' "Hauptstraße 12a" matches " 12a", giving number "12a" and street "Hauptstraße";
                ' "12, rue X" matches "12, ", giving number "12" and street "rue X".
                If String.IsNullOrEmpty(MeldeStelleStrasseNr) Then
                    If MathcInhaber.Success Then
                        If MathcInhaber.Groups.Count > 1 Then
                            Throw New MimevelException("More than one possible streetnumber found in AddressDepositor")
                        Else
                            ' The number drops the comma, but the street removes the trimmed match
                            ' including the comma; Replace removes every occurrence of that text,
                            ' not only the matched position.
                            MeldeStelleStrasseNr = MathcInhaber.Groups(0).Value.Trim.Replace(",", "")
                            Dim strBuffer As String = MathcInhaber.Groups(0).Value.Trim
                            MeldeStelleStrasse = MeldeStelleStrasse.Replace(strBuffer, "").Trim
                        End If
                    Else
                        ' Building for LU therefore requires either a preset number or a digit
                        ' token inside the street text.
                        Throw New MimevelException("Housenumber cannot be found in AddressDepositor")
                    End If
                End If

                If String.IsNullOrEmpty(InstitutStrasseNr) Then
                    If MathcInstitut.Success Then
                        If MathcInstitut.Groups.Count > 1 Then
                            Throw New MimevelException("More than one possible streetnumber found in AddressReportingFI")
                        Else
                            InstitutStrasseNr = MathcInstitut.Groups(0).Value.Trim.Replace(",", "")
                            Dim strBuffer As String = MathcInstitut.Groups(0).Value.Trim
                            InstitutStrasse = InstitutStrasse.Replace(strBuffer, "").Trim
                        End If
                    Else
                        Throw New MimevelException("Housenumber cannot be found in AddressReportingFI")
                    End If
                End If

                ' Depositor and reporting institution share the same contact person. Postal codes
                ' and RFI_Identifier are written without FixString, and the CRS message is
                ' embedded under ReportContent.
                Dim LUDoc = <?xml version="1.0" encoding="UTF-8"?>
                            <aeoi_lux_crs:AEOI_LUX xmlns:aeoi_lux_crs="urn:lu:etat:acd:aeoi_crs:v2.0" xmlns:stf="urn:oecd:ties:crsstf:v5" xmlns:aeoi_crs="urn:lu:etat:acd:aeoi_crs:v2.0" xmlns:cfc="urn:oecd:ties:commontypesfatcacrs:v2" xmlns:ftc="urn:oecd:ties:fatca:v1" xmlns:aeoi_lux="urn:lu:etat:acd:aeoi_lux:v3.0" xsi:schemaLocation="https://impotsdirects.public.lu/dam-assets/fr/echanges-electroniques/ncd CRS_XML_XSD/AEOI_LUX_V3.0.xsd">
                                <aeoi_crs:AEOI_CRS>
                                    <aeoi_crs:AEOI_RefId><%= GetAEOI_RefID() %></aeoi_crs:AEOI_RefId>
                                    <aeoi_crs:AEOI_Depositor>
                                        <aeoi_lux:NameDepositor><%= FixString(MeldeStelleName) %></aeoi_lux:NameDepositor>
                                        <aeoi_lux:PersonalIdentificationNumberDepositor><%= PersonalIdentificationNumberDepositor.Replace("/", "") %></aeoi_lux:PersonalIdentificationNumberDepositor>
                                        <aeoi_lux:AddressDepositor>
                                            <aeoi_lux:StreetPhysical><%= FixString(MeldeStelleStrasse) %></aeoi_lux:StreetPhysical>
                                            <aeoi_lux:NumberPhysical><%= FixString(MeldeStelleStrasseNr) %></aeoi_lux:NumberPhysical>
                                            <aeoi_lux:PostalCodePhysical><%= MeldeStellePLZ %></aeoi_lux:PostalCodePhysical>
                                            <aeoi_lux:CityPhysical><%= FixString(MeldeStelleOrt) %></aeoi_lux:CityPhysical>
                                            <aeoi_lux:CountryPhysical><%= FixString(MeldeStelleLand) %></aeoi_lux:CountryPhysical>
                                        </aeoi_lux:AddressDepositor>
                                        <aeoi_lux:PersonDepositor>
                                            <aeoi_lux:Name><%= FixString(ContactLastName) %></aeoi_lux:Name>
                                            <aeoi_lux:FirstName><%= FixString(ContactForeName) %></aeoi_lux:FirstName>
                                            <aeoi_lux:EmailPersonal><%= FixString(ContactMail) %></aeoi_lux:EmailPersonal>
                                            <aeoi_lux:TelephoneDirect><%= FixString(ContactTel) %></aeoi_lux:TelephoneDirect>
                                        </aeoi_lux:PersonDepositor>
                                    </aeoi_crs:AEOI_Depositor>
                                    <aeoi_crs:AEOI_ReportingFI>
                                        <!--Name of the reporting financial institution. Must be an entity name.-->
                                        <aeoi_lux:NameReportingFI><%= FixString(InstitutName) %></aeoi_lux:NameReportingFI>
                                        <!--Tax Identification Number of the reporting financial institution. Number on 11 digits.-->
                                        <aeoi_lux:IdentificationNumber><%= FixString(mdReporting.FixTaxNumberForTransmitting(InstitutTaxNo, InstitutLand)) %></aeoi_lux:IdentificationNumber>
                                        <!--Tax Identification Number extention for CRS purposes. Please refer to ECHA n°4 and CRS FAQ.-->
                                        <aeoi_lux:IdentificationNumberExtension><%= FixString(InstitutTaxNoExtension) %></aeoi_lux:IdentificationNumberExtension>
                                        <aeoi_lux:AddressReportingFI>
                                            <aeoi_lux:StreetPhysical><%= FixString(InstitutStrasse) %></aeoi_lux:StreetPhysical>
                                            <aeoi_lux:NumberPhysical><%= FixString(InstitutStrasseNr) %></aeoi_lux:NumberPhysical>
                                            <aeoi_lux:PostalCodePhysical><%= InstitutPLZ %></aeoi_lux:PostalCodePhysical>
                                            <aeoi_lux:CityPhysical><%= FixString(InstitutOrt) %></aeoi_lux:CityPhysical>
                                            <aeoi_lux:CountryPhysical><%= FixString(InstitutLand) %></aeoi_lux:CountryPhysical>
                                        </aeoi_lux:AddressReportingFI>
                                        <aeoi_lux:PointOfContactReportingFI>
                                            <aeoi_lux:Name><%= FixString(ContactLastName) %></aeoi_lux:Name>
                                            <aeoi_lux:FirstName><%= FixString(ContactForeName) %></aeoi_lux:FirstName>
                                            <aeoi_lux:EmailPersonal><%= FixString(ContactMail) %></aeoi_lux:EmailPersonal>
                                            <aeoi_lux:TelephoneDirect><%= FixString(ContactTel) %></aeoi_lux:TelephoneDirect>
                                        </aeoi_lux:PointOfContactReportingFI>
                                    </aeoi_crs:AEOI_ReportingFI>
                                    <aeoi_crs:RFI_Identifier><%= RFI_Identifier %></aeoi_crs:RFI_Identifier>
                                    <aeoi_crs:ReportContent><%= CreateCRSMeldung() %></aeoi_crs:ReportContent>
                                </aeoi_crs:AEOI_CRS>
                            </aeoi_lux_crs:AEOI_LUX>
                objMeldung = LUDoc

            ' Only DE and LU envelopes exist; any other receiver code stops document creation
            ' here.
            Case Else
                Throw New NotImplementedException($"Die CRS Meldung für das Land {EmpfaengerLand} ist noch nicht implementiert")
        End Select

        Return objMeldung
    End Function

    ''' <summary>
    ''' Builds the CRS_OECD root with a leading comment "!" plus Owner, the MessageSpec block and
    ''' the body elements from GetCrsBody. Transmitting and receiving country both take MeldungLand.
    ''' </summary>
    Protected Function CreateCRSMeldung() As XElement

        ' MessageTypeIndic: no accounts and no OldMessageID gives CRS703; any OldMessageID gives
        ' CRS702; otherwise CRS701. CorrMessageRefId appears only for a correction whose
        ' RequestType is exactly "OECD0" or "OECD1" and whose receiver is not LU. ReportingPeriod
        ' appends "-12-31" to Period, so Period must be a four-digit year. The timestamp carries a
        ' fixed ".0" fraction.
        Dim crsMeldung = <crs:CRS_OECD version="2.0">
                             <%= New XComment("!" & Owner) %>
                             <crs:MessageSpec>
                                 <crs:SendingCompanyIN><%= FixString(MeldungTaxNo) %></crs:SendingCompanyIN>
                                 <crs:TransmittingCountry><%= MeldungLand %></crs:TransmittingCountry>
                                 <crs:ReceivingCountry><%= MeldungLand %></crs:ReceivingCountry>
                                 <crs:MessageType>CRS</crs:MessageType>
                                 <%= If(IsNotEmpty(Warning), <crs:Warning><%= FixString(Warning) %></crs:Warning>, Nothing) %>
                                 <%= If(IsNotEmpty(ContactInfo), <crs:Contact><%= FixString(ContactInfo) %></crs:Contact>, Nothing) %>
                                 <crs:MessageRefId><%= GetMessageRefId() %></crs:MessageRefId>
                                 <crs:MessageTypeIndic><%= If((mlstMeldungen Is Nothing OrElse mlstMeldungen.Count = 0) AndAlso String.IsNullOrEmpty(OldMessageID), "CRS703", If(IsNotEmpty(OldMessageID), "CRS702", "CRS701")) %></crs:MessageTypeIndic>
                                 <%= If(IsNotEmpty(OldMessageID) AndAlso (RequestType.Equals("OECD0") OrElse RequestType.Equals("OECD1")) AndAlso EmpfaengerLand <> "LU",
                                     <crs:CorrMessageRefId><%= GetCorrMessageRefId() %></crs:CorrMessageRefId>,
                                     Nothing) %>
                                 <crs:ReportingPeriod><%= Period %>-12-31</crs:ReportingPeriod>
                                 <crs:Timestamp><%= Date.Now.ToString("yyyy-MM-ddTHH:mm:ss.0Z") %></crs:Timestamp>
                             </crs:MessageSpec>
                             <%= GetCrsBody() %>
                         </crs:CRS_OECD>

        Return crsMeldung
    End Function

    ''' <summary>
    ''' Returns one CrsBody for DE, and for LU one per holder tax-residency country, or a single
    ''' empty one when there are no accounts.
    ''' </summary>
    Protected Function GetCrsBody() As XElement()

        Dim returnArray As New List(Of XElement)

        Select Case EmpfaengerLand
            Case "LU"
                ' LU without accounts: a single ReportingFI block with an empty ReportingGroup;
                ' here the country codes also pass through FixString.
                If mlstMeldungen.Count = 0 Then
                    returnArray.Add(<crs:CrsBody>
                                        <crs:ReportingFI>
                                            <crs:ResCountryCode><%= FixString(InstitutLand) %></crs:ResCountryCode>
                                            <crs:IN issuedBy=<%= FixString(MeldungLand) %> INType="TIN"><%= FixString(mdReporting.FixTaxNumberForTransmitting(InstitutTaxNo, InstitutLand)) %></crs:IN>
                                            <crs:Name><%= FixString(InstitutName) %></crs:Name>
                                            <crs:Address>
                                                <cfc:CountryCode><%= FixString(InstitutLand) %></cfc:CountryCode>
                                                <cfc:AddressFree><%= FixString(InstitutAdresse) %></cfc:AddressFree>
                                            </crs:Address>
                                            <crs:DocSpec>
                                                <stf:DocTypeIndic><%= RequestType %></stf:DocTypeIndic>
                                                <stf:DocRefId><%= GetDocRefId() %></stf:DocRefId>
                                                <%= If(IsNotEmpty(OldMessageID), <stf:CorrDocRefId><%= GetCorrDocRefId() %></stf:CorrDocRefId>, Nothing) %>
                                            </crs:DocSpec>
                                        </crs:ReportingFI>
                                        <crs:ReportingGroup/>
                                    </crs:CrsBody>)
                Else
                    ' Groups by the holder's TaxResidencyCountry, so an account without holder
                    ' makes GetHolder throw. Example: holders resident in DE, DE and FR give two
                    ' groups, DE with two accounts and FR with one.
                    Dim Meldungen = mlstMeldungen.GroupBy(Function(oAccount) oAccount.GetHolder.TaxResidencyCountry,
                                                          Function(oData) oData,
                                                          Function(taxCountry, oCRSAccount) New With {.Key = taxCountry, oCRSAccount})

                    ' Each group gets its own ReportingFI block whose DocRefId and CorrDocRefId
                    ' contain the group's country key.
                    For Each Meldung In Meldungen
                        returnArray.Add(<crs:CrsBody>
                                            <crs:ReportingFI>
                                                <crs:ResCountryCode><%= InstitutLand %></crs:ResCountryCode>
                                                <crs:IN issuedBy=<%= MeldungLand %> INType="TIN"><%= FixString(mdReporting.FixTaxNumberForTransmitting(InstitutTaxNo, InstitutLand)) %></crs:IN>
                                                <crs:Name><%= FixString(InstitutName) %></crs:Name>
                                                <crs:Address>
                                                    <cfc:CountryCode><%= InstitutLand %></cfc:CountryCode>
                                                    <cfc:AddressFree><%= FixString(InstitutAdresse) %></cfc:AddressFree>
                                                </crs:Address>
                                                <crs:DocSpec>
                                                    <stf:DocTypeIndic><%= RequestType %></stf:DocTypeIndic>
                                                    <stf:DocRefId><%= GetDocRefId(Meldung.Key) %></stf:DocRefId>
                                                    <%= If(IsNotEmpty(OldMessageID), <stf:CorrDocRefId><%= GetCorrDocRefId(Meldung.Key) %></stf:CorrDocRefId>, Nothing) %>
                                                </crs:DocSpec>
                                            </crs:ReportingFI>
                                            <crs:ReportingGroup>
                                                <%= If(Meldung.oCRSAccount.Count = 0, Nothing, From Account In Meldung.oCRSAccount Select CreateAccountReport(Account)) %>
                                            </crs:ReportingGroup>
                                        </crs:CrsBody>)
                    Next
                End If

            Case Else
                ' DE: one body with all accounts in a single ReportingGroup. For a correction with
                ' RequestType "OECD2" or "OECD3", the ReportingFI DocTypeIndic becomes "OECD0"; no
                ' CorrDocRefId is written at this level.
                returnArray.Add(<crs:CrsBody>
                                    <crs:ReportingFI>
                                        <crs:ResCountryCode><%= InstitutLand %></crs:ResCountryCode>
                                        <crs:IN issuedBy=<%= MeldungLand %> INType="TIN"><%= FixString(mdReporting.FixTaxNumberForTransmitting(InstitutTaxNo, InstitutLand)) %></crs:IN>
                                        <crs:Name><%= FixString(InstitutName) %></crs:Name>
                                        <crs:Address>
                                            <cfc:CountryCode><%= InstitutLand %></cfc:CountryCode>
                                            <cfc:AddressFree><%= FixString(InstitutAdresse) %></cfc:AddressFree>
                                        </crs:Address>
                                        <crs:DocSpec>
                                            <stf:DocTypeIndic><%= If(IsNotEmpty(OldMessageID) AndAlso (RequestType.Equals("OECD2") OrElse RequestType.Equals("OECD3")), "OECD0", RequestType) %></stf:DocTypeIndic>
                                            <stf:DocRefId><%= GetDocRefId() %></stf:DocRefId>
                                        </crs:DocSpec>
                                    </crs:ReportingFI>
                                    <crs:ReportingGroup>
                                        <%= If(mlstMeldungen Is Nothing OrElse mlstMeldungen.Count = 0, Nothing, From Account In mlstMeldungen Select CreateAccountReport(Account)) %>
                                    </crs:ReportingGroup>
                                </crs:CrsBody>)
        End Select

        Return returnArray.ToArray
    End Function

    ''' <summary>
    ''' Appends the record as given; adding the same record twice reports it twice.
    ''' </summary>
    Public Sub AddAccountReport(oReport As clCRSAccount)
        mlstMeldungen.Add(oReport)
    End Sub

    ''' <summary>
    ''' Builds one AccountReport: its DocSpec, account number, holder (organisation or individual),
    ''' every controlling person, balance and the non-zero payments.
    ''' </summary>
    Protected Function CreateAccountReport(data As clCRSAccount) As XElement

        ' CorrDocRefId is written for a correction unless the receiver is LU and RequestType is
        ' neither OECD2 nor OECD3, in any letter case. An empty account number becomes "NANUM",
        ' and the comment reads "No AccountNumber given". Amounts use two decimals in invariant
        ' culture, so 1234.5 becomes "1234.50". A payment element appears only when its value is
        ' set and greater than zero; Nothing, zero and negative values are omitted.
        Dim oAccReport = <crs:AccountReport>
                             <%= New XComment(If(String.IsNullOrEmpty(data.AccountNumber), "No AccountNumber given", data.AccountNumber)) %>
                             <crs:DocSpec>
                                 <stf:DocTypeIndic><%= RequestType %></stf:DocTypeIndic>
                                 <stf:DocRefId><%= GetDocRefIdAccountReport(data) %></stf:DocRefId>
                                 <%= If(IsNotEmpty(OldMessageID) AndAlso Not (EmpfaengerLand = "LU" AndAlso Not (RequestType.ToUpper.Equals("OECD2") OrElse RequestType.ToUpper.Equals("OECD3"))),
                                     <stf:CorrDocRefId><%= GetCorrDocRefIdAccountReport(data) %></stf:CorrDocRefId>,
                                     Nothing) %>
                             </crs:DocSpec>
                             <crs:AccountNumber AcctNumberType="OECD605" UndocumentedAccount=<%= data.AccountTypeUndocumented %> ClosedAccount=<%= data.AccountTypeClosed %> DormantAccount=<%= data.AccountTypeDormant %>><%= FixString(If(String.IsNullOrEmpty(data.AccountNumber), "NANUM", data.AccountNumber)) %></crs:AccountNumber>
                             <%= If(Not data.GetHolder.IsNaturalPerson,
                                 <crs:AccountHolder>
                                     <%= Organisation(data.GetHolder) %>
                                     <crs:AcctHolderType><%= data.GetHolder.OrganisationHolderType %></crs:AcctHolderType>
                                 </crs:AccountHolder>,
                                 <crs:AccountHolder>
                                     <%= Individual(data.GetHolder, EmpfaengerLand) %>
                                 </crs:AccountHolder>) %>
                             <%= From Person In data.GetControllingPersons
                                 Select <crs:ControllingPerson>
                                            <%= Individual(Person, EmpfaengerLand) %>
                                            <%= If(IsNotEmpty(Person.ControllingType), <crs:CtrlgPersonType><%= Person.ControllingType %></crs:CtrlgPersonType>, Nothing) %>
                                        </crs:ControllingPerson> %>
                             <crs:AccountBalance currCode=<%= data.Currency %>><%= data.Balance.ToString("F2", System.Globalization.CultureInfo.InvariantCulture) %></crs:AccountBalance>
                             <%= If(data.CRS501PaymentDividends.HasValue AndAlso data.CRS501PaymentDividends.Value > 0,
                                 <crs:Payment>
                                     <crs:Type>CRS501</crs:Type>
                                     <crs:PaymentAmnt currCode=<%= data.Currency %>><%= data.CRS501PaymentDividends.Value.ToString("F2", System.Globalization.CultureInfo.InvariantCulture) %></crs:PaymentAmnt>
                                 </crs:Payment>,
                                 Nothing) %>
                             <%= If(data.CRS502PaymentInterest.HasValue AndAlso data.CRS502PaymentInterest.Value > 0,
                                 <crs:Payment>
                                     <crs:Type>CRS502</crs:Type>
                                     <crs:PaymentAmnt currCode=<%= data.Currency %>><%= data.CRS502PaymentInterest.Value.ToString("F2", System.Globalization.CultureInfo.InvariantCulture) %></crs:PaymentAmnt>
                                 </crs:Payment>,
                                 Nothing) %>
                             <%= If(data.CRS503PaymentRedemptions.HasValue AndAlso data.CRS503PaymentRedemptions.Value > 0,
                                 <crs:Payment>
                                     <crs:Type>CRS503</crs:Type>
                                     <crs:PaymentAmnt currCode=<%= data.Currency %>><%= data.CRS503PaymentRedemptions.Value.ToString("F2", System.Globalization.CultureInfo.InvariantCulture) %></crs:PaymentAmnt>
                                 </crs:Payment>,
                                 Nothing) %>
                             <%= If(data.CRS504PaymentOther.HasValue AndAlso data.CRS504PaymentOther.Value > 0,
                                 <crs:Payment>
                                     <crs:Type>CRS504</crs:Type>
                                     <crs:PaymentAmnt currCode=<%= data.Currency %>><%= data.CRS504PaymentOther.Value.ToString("F2", System.Globalization.CultureInfo.InvariantCulture) %></crs:PaymentAmnt>
                                 </crs:Payment>,
                                 Nothing) %>
                         </crs:AccountReport>

        Return oAccReport
    End Function

    ''' <summary>
    ''' Only LU gets a value. Both the receiver and the sender position take MeldungLand: with
    ''' MeldungLand "LU", Period P, tax number T, extension E and MessageID M the result is "LU"
    ''' &amp; P &amp; "LU_HL_" &amp; T &amp; E &amp; "_" &amp; M.
    ''' </summary>
    Private Function GetAEOI_RefID() As String

        ' RFI_Identifer aus [COUNTRY_RECEIVER][EOY_YEAR][COUNTRY_SENDER]_HL_[TIN_SENDER+EXT_SENDER]_[FILE_ID]

        Dim strAeoiRefID As String
        Select Case EmpfaengerLand
            Case "LU"
                strAeoiRefID = MeldungLand & Period & MeldungLand & "_HL_" & FixString(mdReporting.FixTaxNumberForTransmitting(InstitutTaxNo, InstitutLand)) & InstitutTaxNoExtension & "_" & MessageID
            Case Else
                strAeoiRefID = ""
        End Select
        Return strAeoiRefID

    End Function

    ''' <summary>
    ''' Message-level reference built from the current MessageID, never from OldMessageID.
    ''' </summary>
    Private Function GetMessageRefId() As String

        Dim strMessageRefId As String
        Select Case EmpfaengerLand
            Case "DE"
                ' With Period P and MessageID M this gives "DE" & P & "DE_" & M, independent of
                ' MeldungLand.
                strMessageRefId = "DE" & Period & "DE_" & MessageID
            Case "LU"
                ' Same layout as the LU RefId, but it starts with EmpfaengerLand and uses "_HC_"
                ' instead of "_HL_".
                strMessageRefId = EmpfaengerLand & Period & MeldungLand & "_HC_" & FixString(mdReporting.FixTaxNumberForTransmitting(InstitutTaxNo, InstitutLand)) & InstitutTaxNoExtension & "_" & MessageID
            Case Else
                strMessageRefId = ""
        End Select
        Return strMessageRefId

    End Function

    ''' <summary>
    ''' Points back at the message being corrected; CreateCRSMeldung calls it only for receivers
    ''' other than LU, so the LU text below never reaches the output through that caller.
    ''' </summary>
    Private Function GetCorrMessageRefId() As String

        Dim strCorrMessageRefId As String
        Select Case EmpfaengerLand
            Case "DE"
                ' With MeldungLand "DE", Period P and OldMessageID O: "DE" & P & "DE_" & O.
                strCorrMessageRefId = MeldungLand & Period & MeldungLand & "_" & OldMessageID
            Case "LU"
                strCorrMessageRefId = "NOT ALLOWED IN LU"
            Case Else
                strCorrMessageRefId = ""
        End Select
        Return strCorrMessageRefId

    End Function

    ''' <summary>
    ''' ReportingFI DocRefId. When OldMessageID is set, the old ID replaces the current one, so a
    ''' correction reuses the earlier block identifier. In the LU branch the country part is the
    ''' group key from GetCrsBody, or MeldungLand when none is passed, and the tax number goes
    ''' through FixString only.
    ''' </summary>
    Private Function GetDocRefId(Optional strTaxResidencyCountry As String = Nothing) As String

        Dim strDocrefId As String
        Select Case EmpfaengerLand
            Case "DE"
                strDocrefId = MeldungLand & Period & FixString(mdReporting.FixTaxNumberForTransmitting(InstitutTaxNo, InstitutLand)) & "FI" & If(String.IsNullOrEmpty(OldMessageID), MessageID, OldMessageID)
            Case "LU"
                strDocrefId = EmpfaengerLand & Period & If(String.IsNullOrEmpty(strTaxResidencyCountry), MeldungLand, strTaxResidencyCountry) & "_RF_" & FixString(InstitutTaxNo) & InstitutTaxNoExtension & "_" & If(String.IsNullOrEmpty(OldMessageID), MessageID, OldMessageID)
            Case Else
                strDocrefId = ""
        End Select
        Return strDocrefId

    End Function

    ''' <summary>
    ''' The DE text is not emitted by GetCrsBody, whose DE branch writes no CorrDocRefId; only the
    ''' LU branch is used there.
    ''' </summary>
    Private Function GetCorrDocRefId(Optional strTaxResidencyCountry As String = Nothing) As String

        Dim strDocrefId As String
        Select Case EmpfaengerLand
            Case "DE"
                strDocrefId = "NOT REQUIRED IN DE"
            Case "LU"
                strDocrefId = EmpfaengerLand & Period & If(String.IsNullOrEmpty(strTaxResidencyCountry), MeldungLand, strTaxResidencyCountry) & "_RF_" & FixString(mdReporting.FixTaxNumberForTransmitting(InstitutTaxNo, InstitutLand)) & InstitutTaxNoExtension & "_" & If(String.IsNullOrEmpty(OldMessageID), MessageID, OldMessageID)
            Case Else
                strDocrefId = ""
        End Select
        Return strDocrefId

    End Function

    ''' <summary>
    ''' Built from the current MessageID and the account's RecordID, so IDs within one message stay
    ''' distinct only if the RecordIDs do. DE example with MeldungLand "DE", Period P, tax number T,
    ''' MessageID M and RecordID "7": "DE" &amp; P &amp; T &amp; "AR" &amp; M &amp; "_7".
    ''' </summary>
    Private Function GetDocRefIdAccountReport(data As clCRSAccount) As String

        Dim strDocrefId As String
        Select Case EmpfaengerLand
            Case "DE"
                strDocrefId = MeldungLand & Period & FixString(mdReporting.FixTaxNumberForTransmitting(InstitutTaxNo, InstitutLand)) & "AR" & MessageID & "_" & data.RecordID
            Case "LU"
                strDocrefId = EmpfaengerLand & Period & data.GetHolder.TaxResidencyCountry & "_AR_" & FixString(mdReporting.FixTaxNumberForTransmitting(InstitutTaxNo, InstitutLand)) & InstitutTaxNoExtension & "_" & MessageID & "_" & data.RecordID
            Case Else
                strDocrefId = ""
        End Select
        Return strDocrefId

    End Function

    ''' <summary>
    ''' Same layout as GetDocRefIdAccountReport, but with OldMessageID, so it matches the earlier
    ''' account reference only when RecordID, period and tax data are unchanged since that message.
    ''' </summary>
    Private Function GetCorrDocRefIdAccountReport(data As clCRSAccount) As String

        Dim strDocrefId As String
        Select Case EmpfaengerLand
            Case "DE"
                strDocrefId = MeldungLand & Period & FixString(mdReporting.FixTaxNumberForTransmitting(InstitutTaxNo, InstitutLand)) & "AR" & OldMessageID & "_" & data.RecordID
            Case "LU"
                strDocrefId = EmpfaengerLand & Period & data.GetHolder.TaxResidencyCountry & "_AR_" & FixString(mdReporting.FixTaxNumberForTransmitting(InstitutTaxNo, InstitutLand)) & InstitutTaxNoExtension & "_" & OldMessageID & "_" & data.RecordID
            Case Else
                strDocrefId = ""
        End Select
        Return strDocrefId

    End Function

    ''' <summary>
    ''' One reported account; among its Persons, the holder is the first entry flagged IsHolder and
    ''' every other entry is a controlling person.
    ''' </summary>
    Public Class clCRSAccount

        Public RecordID As String
        Public OldRecordID As String
        Public AccountNumber As String
        Public AccountTypeUndocumented As Boolean
        Public AccountTypeClosed As Boolean
        Public AccountTypeDormant As Boolean
        ''' <summary>
        ''' Balance is always written; the four nullable payments are written only when set and
        ''' positive.
        ''' </summary>
        Public Balance As Decimal
        Public Currency As String
        Public CRS501PaymentDividends As Decimal?
        Public CRS502PaymentInterest As Decimal?
        Public CRS504PaymentOther As Decimal?
        Public CRS503PaymentRedemptions As Decimal?
        Public Persons As New List(Of clCRSPersons)
        ''' <summary>
        ''' First throws InvalidOperationException when no person is flagged as holder; it is
        ''' rethrown with the RecordID in the message. With several holders only the first one is
        ''' used.
        ''' </summary>
        Public Function GetHolder() As clCRSPersons
            Try
                Return (From oPerson In Persons Where oPerson.IsHolder).First
            Catch ex As InvalidOperationException
                Throw New InvalidOperationException("Das Konto " & RecordID & " hat keinen gültigen Kontoinhaber. Eine Dateierzeugung ist nicht möglich", ex)
            End Try
        End Function

        ''' <summary>
        ''' Every non-holder in list order; each becomes one ControllingPerson element.
        ''' </summary>
        Public Function GetControllingPersons() As clCRSPersons()
            Return (From oPerson In Persons Where oPerson.IsHolder = False).ToArray
        End Function

        ''' <summary>
        ''' The default type values are written unchanged unless replaced; CtrlgPersonType is
        ''' emitted whenever ControllingType is non-empty, so the default appears unless cleared.
        ''' </summary>
        Public Class clCRSPersons
            Public IsHolder As Boolean
            Public OrganisationHolderType As String = "CRS101"
            Public ControllingType As String = "CRS8xx"
            Public IsNaturalPerson As Boolean
            Public TIN As String
            Public TaxResidencyCountry As String
            Public FirstName As String
            Public LastName As String
            Public CompanyName As String
            Public AddressCountry As String
            Public AddressLine As String
            Public BirthDate? As DateTime
            Public BirthCity As String
        End Class
    End Class

    ''' <summary>
    ''' Organisation holder element: one ResCountryCode per comma-separated entry ("DE,FR" gives
    ''' two), the TIN only when present and issued by the whole country string, the name typed
    ''' OECD207, and a free-form address.
    ''' </summary>
    Private Shared Function Organisation(Holder As clCRSAccount.clCRSPersons) As XElement
        Try
            Dim Body = <crs:Organisation>
                           <%= If(Holder.TaxResidencyCountry.Contains(","),
                               (From ResCountryCode In Holder.TaxResidencyCountry.Split(",") Select CreateTaxResidenceCountries(ResCountryCode)),
                               CreateTaxResidenceCountries(Holder.TaxResidencyCountry)) %>
                           <%= If(IsNotEmpty(Holder.TIN),
                               <crs:IN issuedBy=<%= FixString(Holder.TaxResidencyCountry) %> INType="TIN"><%= FixString(Holder.TIN) %></crs:IN>,
                               Nothing) %>
                           <crs:Name nameType="OECD207"><%= FixString(Holder.CompanyName) %></crs:Name>
                           <crs:Address>
                               <cfc:CountryCode><%= FixString(Holder.AddressCountry) %></cfc:CountryCode>
                               <cfc:AddressFree><%= FixString(Holder.AddressLine) %></cfc:AddressFree>
                           </crs:Address>
                       </crs:Organisation>

            ' A NullReferenceException, for example from a Nothing TaxResidencyCountry, yields
            ' Nothing, and the AccountHolder is then written without an Organisation child.
            Organisation = Body
        Catch ex As NullReferenceException
            Organisation = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Individual element for holders and controlling persons; strEmpfaengerLand is accepted but
    ''' not read in this body.
    ''' </summary>
    Private Shared Function Individual(Holder As clCRSAccount.clCRSPersons, strEmpfaengerLand As String) As XElement

        Try
            ' With a single residence country, the TIN carries issuedBy and is left out when
            ' empty; with comma-separated countries, one TIN without issuedBy is always written,
            ' even when empty. An empty first name becomes "NFN" only for the holder. BirthInfo
            ' appears when a birth date or a birth city exists, with the date as yyyy-MM-dd.
            Dim Body = <crs:Individual>
                           <%= If(Holder.TaxResidencyCountry.Contains(","),
                               (From ResCountryCode In Holder.TaxResidencyCountry.Split(",") Select CreateTaxResidenceCountries(ResCountryCode)),
                               CreateTaxResidenceCountries(Holder.TaxResidencyCountry)) %>
                           <%= If(Not Holder.TaxResidencyCountry.Contains(","),
                               New XElement() {If(IsNotEmpty(Holder.TIN),
                                   <crs:TIN issuedBy=<%= Holder.TaxResidencyCountry %>><%= mdReporting.FixTaxNumberForTransmitting(Holder.TIN, Holder.TaxResidencyCountry) %></crs:TIN>,
                                   Nothing)},
                               <crs:TIN><%= mdReporting.FixTaxNumberForTransmitting(Holder.TIN, Holder.TaxResidencyCountry) %></crs:TIN>) %>
                           <crs:Name>
                               <crs:FirstName><%= FixString(If(String.IsNullOrEmpty(Holder.FirstName) AndAlso Holder.IsHolder, "NFN", Holder.FirstName)) %></crs:FirstName>
                               <crs:LastName><%= FixString(Holder.LastName) %></crs:LastName>
                           </crs:Name>
                           <crs:Address>
                               <cfc:CountryCode><%= FixString(Holder.AddressCountry) %></cfc:CountryCode>
                               <cfc:AddressFree><%= FixString(Holder.AddressLine) %></cfc:AddressFree>
                           </crs:Address>
                           <%= If(Holder.BirthDate.HasValue OrElse IsNotEmpty(Holder.BirthCity),
                               <crs:BirthInfo>
                                   <%= If(Holder.BirthDate.HasValue, <crs:BirthDate><%= Holder.BirthDate?.ToString("yyyy-MM-dd") %></crs:BirthDate>, Nothing) %>
                                   <%= If(IsNotEmpty(Holder.BirthCity), <crs:City><%= FixString(Holder.BirthCity) %></crs:City>, Nothing) %>
                               </crs:BirthInfo>,
                               Nothing) %>
                       </crs:Individual>

            Individual = Body
        Catch ex As NullReferenceException
            ' As in Organisation, a NullReferenceException drops the whole Individual child rather
            ' than stopping the build.
            Individual = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Writes the code unchanged, without trimming or FixString, so " FR" taken from "DE, FR" keeps
    ''' its space.
    ''' </summary>
    Private Shared Function CreateTaxResidenceCountries(strIsoCountryCode As String) As XElement
        Dim element = <crs:ResCountryCode><%= strIsoCountryCode %></crs:ResCountryCode>
        Return element
    End Function

    ''' <summary>
    ''' The quantifier is built from the bounds: nMin 1 and nMax 70 give
    ''' "[\p{L}\p{P}\p{Zs}\p{Nd}]{1,70}". The text and the field name are passed to MustMatch for
    ''' the error message.
    ''' </summary>
    Private Sub MustMatchNameType(ByVal strText As String, ByVal nMin As Integer, ByVal nMax As Integer, ByVal strFeldname As String)
        MustMatch(strText, "[\p{L}\p{P}\p{Zs}\p{Nd}]{" & nMin & "," & nMax & "}", strFeldname & " " & strText & " enthält mindestens ein ungültiges Zeichen. Erlaubt sind nur Buchstaben, Satzzeichen, Leerzeichen, Ziffern")
    End Sub

    ''' <summary>
    ''' Nothing and "" come back unchanged; otherwise line breaks become spaces, characters outside
    ''' ISO-8859-1 are dropped, and the listed symbols are removed.
    ''' </summary>
    Shared Function FixString(strIn As String) As String
        If String.IsNullOrEmpty(strIn) Then
            Return strIn
        End If

        '  Line feeds durch Blanks ersetzen
        strIn = strIn.Replace(Environment.NewLine, " ")

        ' Static keeps a single encoding instance for all calls. Characters it cannot encode turn
        ' into "!", which the filter below then removes: "A€B" becomes "A!B" and then "AB".
        Static objEncoding As Encoding = Encoding.GetEncoding("iso8859-1",
                                                              New EncoderReplacementFallback("!"),
                                                              New DecoderReplacementFallback("!"))
        Dim strOut As String = ""
        For Each strChar As Char In objEncoding.GetString(objEncoding.GetBytes(strIn))
            ' Removes quotes, apostrophes, accents and currency or typographic signs, while
            ' letters such as umlauts and ß remain: "Straße #3" becomes "Straße 3". A "!" already
            ' in the input is removed as well.
            If Not {""""c, "'"c, "´"c, "^"c, "!"c, "#"c, "$"c, "~"c, "£"c, "¤"c, "¥"c, "¦"c, "§"c, "¨"c, "©"c, "ª"c, "«"c, "¬"c, "®"c, "¯"c, "°"c, "±"c, "²"c, "³"c, "μ"c, "·"c, "¸"c, "¹"c, "º"c, "»"c, "¼"c, "½"c, "¾"c, "¿"c, "÷"c}.Contains(strChar) Then
                strOut &= strChar
            End If
        Next
        Return strOut

    End Function

    ''' <summary>
    ''' True for any non-empty string, including one made only of spaces.
    ''' </summary>
    Private Shared Function IsNotEmpty(strIn As String) As Boolean
        Return Not String.IsNullOrEmpty(strIn)
    End Function

End Class
End Namespace
