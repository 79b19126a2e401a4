' Builds the XML report document for the "fs" procedure type on top of the inherited clELMA
' machinery, which calls the CreateVerfahren override. The caller fills MessageID, the Melder, the
' optional Dienstleister and Rechtsnachfolger, and the Meldungen list. CreateVerfahren then nests
' the payload from CreateFSAKMeldungListe, either bare or inside a dip envelope. From that root,
' data flows down through the party, report, person and address builders. Tax numbers are
' normalised to digits and validated on the way, and a bad number aborts the whole build with a
' MimevelException.
Imports System.Text.RegularExpressions
Imports mimevel.common.Exceptions
Imports <xmlns:xsi="http://www.w3.org/2001/XMLSchema-instance">
Imports <xmlns:fs="http://www.itzbund.de/FSAK/FS/01.01">
Namespace Global.eAgentur.Meldewesen

Public Class clElmaFSAK
    Inherits clELMA

    ''' <summary>
    ''' Serves both as the procedure type handed to the base constructor and as the prefix of every
    ''' Meldung xsi:type value, so it must stay equal to the imported fs prefix.
    ''' </summary>
    Public Const strFachverfahrenstypFSAK As String = "fs"
    Public Const cstr_XSDRootNamespace As String = "http://www.itzbund.de/ELAN/01"
    Public Const cstr_XSDResourcePath As String = "resource:FS/ELMAFS_000002.xsd"
    Public Const cstr_MaxReportingItems As Integer = 50000

    Public MessageID As String
    Public OldMessageID As String
    Public Owner As String

    Public Melder As clNutzerType
    Public Dienstleister As clNutzerType
    Public Rechtsnachfolger As clNutzerType

    Public Meldungen As New List(Of clFSAK_MeldungsDaten)

    ''' <summary>
    ''' Lets the caller choose the file ID, the XSD root namespace and the resource path; the other
    ''' constructor supplies the class defaults instead.
    ''' </summary>
    Public Sub New(bTestfile As Boolean, strELMADL_AccountID As String, strELMADL_BZStNr As String, oELMADL_PemFile As Byte(), strELMADL_PemFilePassword As String, bUseElsterLogin As Boolean, strDateiID As String, strXSDRootNamespace As String, strXSDResourcePath As String, bUseELMA5_TestSystem As Boolean, oSocks5Info As clSocks5Config, Optional bUseElmaHeaders As Boolean = False)
        MyBase.New(strFachverfahrenstypFSAK, bTestfile, strELMADL_AccountID, strELMADL_BZStNr, oELMADL_PemFile, strELMADL_PemFilePassword, bUseElsterLogin, strDateiID, strXSDRootNamespace, strXSDResourcePath, bUseELMA5_TestSystem, oSocks5Info, bUseElmaHeaders)
    End Sub

    ''' <summary>
    ''' Passes Nothing as the file ID and the class's own XSD namespace and resource constants to
    ''' the base constructor.
    ''' </summary>
    Public Sub New(bTestfile As Boolean, strELMADL_AccountID As String, strELMADL_BZStNr As String, oELMADL_PemFile As Byte(), strELMADL_PemFilePassword As String, bUseElsterLogin As Boolean, bUseELMA5_TestSystem As Boolean, oSocks5Info As clSocks5Config, Optional bUseElmaHeaders As Boolean = False)
        MyBase.New(strFachverfahrenstypFSAK, bTestfile, strELMADL_AccountID, strELMADL_BZStNr, oELMADL_PemFile, strELMADL_PemFilePassword, bUseElsterLogin, Nothing, cstr_XSDRootNamespace, cstr_XSDResourcePath, bUseELMA5_TestSystem, oSocks5Info, bUseElmaHeaders)
    End Sub

    ''' <summary>
    ''' With ELMA headers the payload root is the whole document; otherwise it is wrapped in a dip
    ''' envelope, whose environment and identifier come from inherited base fields.
    ''' </summary>
    Protected Overrides Function CreateVerfahren() As XDocument
        If mbUseElmaHeaders Then
            Return <?xml version="1.0" encoding="UTF-8"?>
                   <%= CreateFSAKMeldungListe() %>
        Else

            ' MessageID must hold at least two characters before the transfer ticket is built. Its
            ' first two characters are dropped and the rest is left-padded with underscores to 12
            ' characters. For example, "AB123456" becomes "______123456". A shorter or missing
            ' MessageID throws.
            Return <?xml version="1.0" encoding="UTF-8"?>
                       <dip:dip xmlns:dip="http://itzbund.de/ozg/bzst/post/dip/v2/" version="2.0" xsi:schemaLocation="http://itzbund.de/ozg/bzst/post/dip/v2/ dip.xsd"
                           xmlns:std="http://www.itzbund.de/FSAK/Std/01.01"
                           xmlns:fs="http://www.itzbund.de/FSAK/FS/01.01"
                           xmlns:n1="http://www.itzbund.de/ELAN/01">
                           <dip:header environment=<%= mstrVerarbeitungslauf %>>
                               <dip:consignment>
                                   <dip:customerIdentifier>
                                       <dip:identityProvider>BZST-CERT</dip:identityProvider>
                                       <dip:identifier><%= mstrELMADL_BZStNr %></dip:identifier>
                                   </dip:customerIdentifier>
                                   <dip:creationTime><%= Date.Now.ToString("yyyy-MM-ddTHH:mm:ss.0Z") %></dip:creationTime>
                                   <dip:transferticketId><%= MessageID.Substring(2).PadLeft(12, "_"c) %></dip:transferticketId>
                               </dip:consignment>
                               <dip:application code="FSAK">FSAK</dip:application>
                           </dip:header>
                           <dip:body>
                               <dip:consignmentItem consignmentItemPosition="0">
                                   <dip:data>
                                       <%= CreateFSAKMeldungListe() %>
                                   </dip:data>
                               </dip:consignmentItem>
                           </dip:body>
                       </dip:dip>

        End If
    End Function

    ''' <summary>
    ''' Parties are emitted in a fixed order: Rechtsnachfolge, then Dienstleister, then Melder, then
    ''' the report list. Embedding Nothing adds no content, so the two optional parties simply
    ''' disappear when unset. Melder is always dereferenced and therefore must be set. Every call
    ''' creates fresh UUIDs, so two builds of the same data differ.
    ''' </summary>
    Protected Function CreateFSAKMeldungListe() As XElement
        Return <fs:FSAKFSRoot version="000005">
                       <fs:FSAK_FS UUID=<%= Guid.NewGuid.ToString %>>
                           <%= If(Me.Rechtsnachfolger IsNot Nothing, CreateNutzerType(0, Me.Rechtsnachfolger), Nothing) %>
                           <%= If(Me.Dienstleister IsNot Nothing, CreateNutzerType(1, Me.Dienstleister), Nothing) %>
                           <%= CreateNutzerType(2, Me.Melder) %>
                           <fs:MeldungListe>
                               <%= Me.Meldungen.Select(Function(MeldungsElement) CreateFSAKMeldung(MeldungsElement)) %>
                           </fs:MeldungListe>
                       </fs:FSAK_FS>
                   </fs:FSAKFSRoot>
    End Function

    ''' <summary>
    ''' Storno is added as an attribute only when True. An embedded XAttribute placed in element
    ''' content becomes an attribute of fs:Meldung, so a cancelled report gets Storno="true" and a
    ''' normal report has no Storno attribute at all.
    ''' </summary>
    Protected Function CreateFSAKMeldung(oMeldungsElement As clFSAK_MeldungsDaten) As XElement
        Dim objStornoAttribut As XAttribute = Nothing
        If oMeldungsElement.Storno Then objStornoAttribut = New XAttribute(XName.Get("Storno"), oMeldungsElement.Storno)
        ' xsi:type is "fs:" plus Meldeart; for example, Meldeart "X" yields "fs:X". GetHolder
        ' throws InvalidOperationException when no person has IsHolder set. The spouse element is
        ' written only when a non-holder exists.
        Return <fs:Meldung
                       xsi:type=<%= strFachverfahrenstypFSAK & ":" & oMeldungsElement.Meldeart %>
                       UUID=<%= Guid.NewGuid.ToString %>
                       freigestellterBetrag=<%= oMeldungsElement.FreigestellterBetragGesamt %>
                       Zeitstempel=<%= oMeldungsElement.strDatumAenderung %>
                       Meldejahr=<%= oMeldungsElement.MeldePeriode %>>
                       <%= objStornoAttribut %>
                       <%= CreateFSAKPerson(True, oMeldungsElement.GetHolder) %>
                       <%= If(oMeldungsElement.GetSpouse IsNot Nothing, CreateFSAKPerson(False, oMeldungsElement.GetSpouse), Nothing) %>
                   </fs:Meldung>
    End Function

    ''' <summary>
    ''' The code selects the element by number: 2 gives Melder, 1 gives Dienstleister, 0 gives
    ''' Rechtsnachfolge, and any other value returns Nothing, which adds nothing when embedded. An
    ''' attribute whose embedded value is Nothing is omitted, so a blank eMail or Tel drops the
    ''' attribute instead of writing an empty one.
    ''' </summary>
    Public Function CreateNutzerType(nMelder As Integer, oNutzer As clNutzerType) As XElement
        ' Melder and Dienstleister tax numbers pass through
        ' mdReporting.FixTaxNumberForTransmitting with the address country before format
        ' validation.
        If nMelder = 2 Then
            Return <fs:Melder>
                           <fs:Daten
                               Bezeichnung=<%= oNutzer.Bezeichnung %>
                               Zulassungsnummer=<%= oNutzer.Zulassungsnr %>
                               Steuernummer=<%= FixSteuerNrJurPerson(mdReporting.FixTaxNumberForTransmitting(oNutzer.Steuernr.ToString, oNutzer.Address.AddressCountry)) %>
                               eMail=<%= If(Not String.IsNullOrWhiteSpace(oNutzer.EMail), oNutzer.EMail, Nothing) %>
                               Telefon=<%= If(Not String.IsNullOrWhiteSpace(oNutzer.Tel), oNutzer.Tel, Nothing) %>/>
                           <%= CreateFSAKAddress(oNutzer.Address.AddressCountry = "DE", oNutzer.Address) %>
                       </fs:Melder>
        ElseIf nMelder = 1 Then
            Return <fs:Dienstleister>
                           <fs:Daten
                               Bezeichnung=<%= oNutzer.Bezeichnung %>
                               Zulassungsnummer=<%= oNutzer.Zulassungsnr %>
                               Steuernummer=<%= FixSteuerNrJurPerson(mdReporting.FixTaxNumberForTransmitting(oNutzer.Steuernr.ToString, oNutzer.Address.AddressCountry)) %>
                               eMail=<%= If(Not String.IsNullOrWhiteSpace(oNutzer.EMail), oNutzer.EMail, Nothing) %>
                               Telefon=<%= If(Not String.IsNullOrWhiteSpace(oNutzer.Tel), oNutzer.Tel, Nothing) %>/>
                           <%= CreateFSAKAddress(oNutzer.Address.AddressCountry = "DE", oNutzer.Address) %>
                       </fs:Dienstleister>
        ElseIf nMelder = 0 Then
            ' Unlike the other two roles, the Rechtsnachfolge tax number goes straight into format
            ' validation without the country-based transmit conversion.
            Return <fs:Rechtsnachfolge>
                           <fs:Daten
                               Bezeichnung=<%= oNutzer.Bezeichnung %>
                               Zulassungsnummer=<%= oNutzer.Zulassungsnr %>
                               Steuernummer=<%= FixSteuerNrJurPerson(oNutzer.Steuernr.ToString) %>
                               eMail=<%= If(Not String.IsNullOrWhiteSpace(oNutzer.EMail), oNutzer.EMail, Nothing) %>
                               Telefon=<%= If(Not String.IsNullOrWhiteSpace(oNutzer.Tel), oNutzer.Tel, Nothing) %>/>
                           <%= CreateFSAKAddress(oNutzer.Address.AddressCountry = "DE", oNutzer.Address) %>
                       </fs:Rechtsnachfolge>
        End If

        Return Nothing

    End Function

    ''' <summary>
    ''' Holder and spouse share one layout and differ only in the element name. IdNr must reduce to
    ''' exactly 11 digits, or the build throws. BirthDate is written as stored, without
    ''' reformatting.
    ''' </summary>
    Public Function CreateFSAKPerson(bIsHolder As Boolean, oPerson As clFSAKPerson) As XElement
        If bIsHolder Then
            Return <fs:Glaeubiger>
                           <fs:Daten
                               Geburtsdatum=<%= oPerson.BirthDate %>
                               Name=<%= oPerson.LastName %>
                               Vorname=<%= If(Not String.IsNullOrWhiteSpace(oPerson.FirstName), oPerson.FirstName, Nothing) %>
                               IdNr=<%= FixTaxNr(oPerson.IdNr) %>/>
                           <%= CreateFSAKAddress(oPerson.Address.AddressCountry = "DE", oPerson.Address) %>
                       </fs:Glaeubiger>
        Else
            Return <fs:Ehegatte>
                           <fs:Daten
                               Geburtsdatum=<%= oPerson.BirthDate %>
                               Name=<%= oPerson.LastName %>
                               Vorname=<%= If(Not String.IsNullOrWhiteSpace(oPerson.FirstName), oPerson.FirstName, Nothing) %>
                               IdNr=<%= FixTaxNr(oPerson.IdNr) %>/>
                           <%= CreateFSAKAddress(oPerson.Address.AddressCountry = "DE", oPerson.Address) %>
                       </fs:Ehegatte>
        End If
    End Function

    ''' <summary>
    ''' Callers pass True only when AddressCountry equals "DE" exactly, a case-sensitive check. The
    ''' inland form requires Ort and PLZ and has no Staat. The foreign form writes Staat from
    ''' AddressCountry and makes PLZ optional.
    ''' </summary>
    Public Function CreateFSAKAddress(bInland As Boolean, oAddress As clFSAKAddress) As XElement
        If bInland Then
            Return <fs:Adresse
                           xsi:type=<%= "std:AdresseInlandType" %>
                           Strasse=<%= If(Not String.IsNullOrWhiteSpace(oAddress.Strasse), oAddress.Strasse, Nothing) %>
                           Ort=<%= oAddress.Ort %>
                           PLZ=<%= oAddress.PLZ %>
                           HausNr=<%= If(Not String.IsNullOrWhiteSpace(oAddress.HausNr), oAddress.HausNr, Nothing) %>
                           HausNrZu=<%= If(Not String.IsNullOrWhiteSpace(oAddress.HausNrZu), oAddress.HausNrZu, Nothing) %>/>
        Else
            Return <fs:Adresse
                           xsi:type=<%= "std:AdresseAuslandType" %>
                           Ort=<%= oAddress.Ort %>
                           Adressergaenzung=<%= If(Not String.IsNullOrWhiteSpace(oAddress.AddrErgaenzung), oAddress.AddrErgaenzung, Nothing) %>
                           PLZ=<%= If(Not String.IsNullOrWhiteSpace(oAddress.PLZ), oAddress.PLZ, Nothing) %>
                           Staat=<%= oAddress.AddressCountry %>/>
        End If
    End Function

    ''' <summary>
    ''' Non-digits are removed before the length check. For example, "12 345 678 901" becomes
    ''' "12345678901" and passes. A Nothing input makes Regex.Replace throw.
    ''' </summary>
    Private Function FixTaxNr(strTaxNr As String) As String
        strTaxNr = Regex.Replace(strTaxNr, "[^\d]", "")

        If strTaxNr.Length <> 11 Then
            Throw New MimevelException(String.Format("Die Steuernummer {0} ist nicht 11 Zeichen lang", strTaxNr))
        End If

        Return strTaxNr
    End Function

    ''' <summary>
    ''' After non-digits are stripped, the number must contain a listed two-digit prefix, then any
    ''' two digits, then a 0, then eight digits, which is 13 digits in all. For example, "2812 0
    ''' 12345678" becomes "2812012345678" and matches. The pattern is unanchored, so IsMatch also
    ''' accepts a longer digit run that contains such a sequence, and the whole stripped string is
    ''' returned.
    ''' </summary>
    Private Function FixSteuerNrJurPerson(strSteuerNummer As String) As String
        strSteuerNummer = Regex.Replace(strSteuerNummer, "[^\d]", "")

        ' A Static local in an instance method is kept per object, so the regex is built once per
        ' clElmaFSAK instance and reused afterwards.
        Static rxIsMatch As Regex = Nothing
        If rxIsMatch Is Nothing Then rxIsMatch = New Regex("(10|11|21|22|23|24|26|27|28|30|31|32|40|41|50|51|52|53|90|91|92)\d{2}0\d{8}")

        If Not rxIsMatch.IsMatch(strSteuerNummer) Then
            Throw New MimevelException(String.Format("Die Steuernummer {0} entspricht nicht dem vorgegenen Format", strSteuerNummer))
        End If

        Return strSteuerNummer
    End Function

    ''' <summary>
    ''' Holds one report. Its persons are reachable only through AddPerson and the two getters,
    ''' which tell holder from spouse by the IsHolder flag.
    ''' </summary>
    Public Class clFSAK_MeldungsDaten
        Private Persons As New List(Of clFSAKPerson)
        Public FreigestellterBetragGesamt As Decimal
        Public Meldeart As String
        Public MeldePeriode As String
        Public Storno As Boolean = False
        ''' <summary>
        ''' Copied unchanged into the Zeitstempel attribute, so it must already be in the format the
        ''' schema expects.
        ''' </summary>
        Public strDatumAenderung As String

        Public Sub AddPerson(oPerson As clFSAKPerson)
            Persons.Add(oPerson)
        End Sub

        Public Function GetHolder() As clFSAKPerson
            ' First throws when no holder was added; if several persons are holders, the earliest
            ' one added wins.
            Return Persons.First(Function(h) h.IsHolder)
        End Function

        Public Function GetSpouse() As clFSAKPerson
            ' Find returns Nothing when there is no non-holder, and only the first non-holder is
            ' ever reported.
            Return Persons.Find(Function(h) Not h.IsHolder)
        End Function

    End Class

    Public Class clNutzerType
        Public Bezeichnung As String
        Public Zulassungsnr As String
        ''' <summary>
        ''' Stored as a number, so ToString drops any leading zeros before the digits are validated.
        ''' </summary>
        Public Steuernr As Long
        Public EMail As String
        Public Tel As String
        Public Address As clFSAKAddress
    End Class

    Public Class clFSAKPerson
        Public IsHolder As Boolean
        Public FirstName As String
        Public LastName As String
        Public BirthDate As String
        Public BirthCity As String
        Public IdNr As String
        Public Address As clFSAKAddress
    End Class

    Public Class clFSAKAddress
        Public AddressCountry As String
        Public Strasse As String
        Public HausNr As String
        Public HausNrZu As String
        Public PLZ As String
        Public Ort As String
        Public AddrErgaenzung As String
    End Class

End Class
End Namespace
