' Validates bank account data (IBAN, BIC, account number, bank code) and looks up bank details.
' Countries known to the local bank tables are checked and completed locally. Other countries go
' to a remote IBAN service client whose XML answers are mapped into result objects.
' ValidateBankAccount normalises the input and derives the country, then either runs
' ValidateAndFillBankAccountData plus the local account check, or calls CheckIBANRequest or
' CalcIBANRequest. GetBankInfo does the same for a BIC through GetBankInfoRequest. Every public
' path returns a clResult that collects coded errors, with German text for "de" and English
' otherwise, and an optional Data payload.
Imports System.Xml
Imports mimevel.apiclient
Imports mimevel.apiclient.ibancom
Imports mimevel.common.csharp
Imports mimevel.common.Exceptions
Public Class clIBANcom
    ''' <summary>
    ''' Passed with the settings dictionary to the service client in New.
    ''' </summary>
    Public Const SETTING_CATEGORY As String = "IBANcom"

    ''' <summary>
    ''' Local error codes reported by this class: the generic remote lookup failure, no rights for a
    ''' country, a BIC shorter than six characters, and an expired subscription (remote code 302
    ''' with that exact message).
    ''' </summary>
    Public Const IBANcomErrorCode As String = "BT-10451"
    Public Const NoIBANcomRights As String = "BT-10452"
    Public Const BICTOSHORT As String = "BT-10453"
    Public Const BICNOTFOUND As String = "BT-10454"
    Public Const IBANcomSubscriptionExpired As String = "BT-10455"
    Public Enum enBanktoolsErrorSatus
        enErrorGeneral
        enErrorCounry
        enErrorBankCode
        enErrorAccountNo
        enErrorIBAN
        enErrorBIC
    End Enum

    Private moIBANcomClient As IBANcomClient
    Private mbSkip As Boolean = False
    Private Shared mdictRequiresBranch As New System.Collections.Generic.List(Of String) From {"ES", "FR", "ID", "MC", "MR", "PT", "SM", "IS"}
    Private Shared mdictRequiresCheckDigit As New System.Collections.Generic.List(Of String) From {"BE", "ES", "FI", "FR", "GB", "HU", "IE", "IT", "MC", "NO", "PT", "CZ", "SK", "SI", "PL", "SE", "NL", "IS"}
    Private Shared mdictRequiresPrefix As New System.Collections.Generic.List(Of String) From {"CZ"}
    ''' <summary>
    ''' Maps remote validation codes to local error codes. CheckIBANRequest only looks up codes
    ''' starting with "2". An unmapped one such as "204" raises KeyNotFoundException, which its
    ''' outer handler turns into the generic error. "205" and "206" share one local code, so
    ''' AddError keeps whichever message arrives first.
    ''' </summary>
    Private Shared mdictAPIErrors As New Dictionary(Of String, String) From {
            {"201", "BT-10412"},
            {"202", "BT-10410"},
            {"203", "BT-10408"},
            {"205", "BT-10423"},
            {"206", "BT-10423"},
            {"207", "BT-10402"},
            {"301", "BT-10451"},
            {"302", "BT-10451"},
            {"303", "BT-10451"},
            {"304", "BT-10451"},
            {"305", "BT-10451"}
}
    ''' <summary>
    ''' Builds the remote client once; every request method in this class uses it.
    ''' </summary>
    Public Sub New(oSettings As Dictionary(Of String, Object))
        moIBANcomClient = New IBANcomClient(oSettings, SETTING_CATEGORY)
    End Sub

    ''' <summary>
    ''' Result container: Error flags any problem, Errors is keyed by error code, and Data holds a
    ''' clResultBankAccount or a clResultBankData depending on the call.
    ''' </summary>
    Public Class clResult
        Public Property [Error] As Boolean
        Public Property Errors As Dictionary(Of String, String) = New Dictionary(Of String, String)
        Private _Data As Object
        Public Property Data As Object
            Get
                Return _Data
            End Get
            Set(value As Object)
                _Data = value
            End Set
        End Property
        ''' <summary>
        ''' Error becomes True even when the code is already present. Only the first message stored
        ''' for a code is kept.
        ''' </summary>
        Public Sub AddError(strErrorCode As String, strErrorMessage As String)
            [Error] = True
            If Not Errors.ContainsKey(strErrorCode) Then
                Errors.Add(strErrorCode, strErrorMessage)
            End If

        End Sub

    End Class

    ''' <summary>
    ''' Bank details filled either from the service XML via FillBankDataFromBankElement or from
    ''' local lookups, so address fields may stay Nothing.
    ''' </summary>
    Public Class clResultBankData
        Public Property BIC As String
        Public Property BankName As String
        Public Property Street As String
        Public Property City As String
        Public Property Zip As String
        Public Property Country As String
        Public Property CountryIso As String
        Public Property BankCode As String
        Public Property Branch As String
    End Class

    ''' <summary>
    ''' Account result. BankData carries the bank's details and is set on every account result built
    ''' in this class.
    ''' </summary>
    Public Class clResultBankAccount
        Public Property IBAN As String
        Public Property BIC As String
        Public Property BankName As String
        Public Property Account As String
        Public Property BankCode As String
        Public Property CountryISO As String
        Public Property BankData As clResultBankData
    End Class

    ''' <summary>
    ''' Errors accumulate rather than stopping early, except on the remote path, which is skipped
    ''' once any error exists. Data stays Nothing when that early return is taken.
    ''' </summary>
    Public Function ValidateBankAccount(strCountry As String, strIBAN As String, strBIC As String, strAccountNo As String, strBankCode As String, Optional strErrorLangauge As String = "en") As clResult
        Dim oValidateResult As New clResult, strBankName As String = ""
        ' Only IBAN, country and BIC are upper-cased; account number and bank code are passed on
        ' as given.
        If strIBAN IsNot Nothing Then strIBAN = strIBAN.ToUpper
        If strCountry IsNot Nothing Then strCountry = strCountry.ToUpper
        If strBIC IsNot Nothing Then strBIC = strBIC.ToUpper
        ' The IBAN wins over the BIC as the country source. For example, "DE89..." gives "DE".
        If String.IsNullOrEmpty(strCountry) AndAlso Not String.IsNullOrEmpty(strIBAN) Then
            strCountry = strIBAN.Substring(0, 2)
        End If
        ' The country sits in BIC characters five and six, so "COBADEFFXXX" gives "DE". A BIC
        ' shorter than six characters makes Substring throw here.
        If String.IsNullOrEmpty(strCountry) AndAlso Not String.IsNullOrEmpty(strBIC) Then
            strCountry = strBIC.Substring(4, 2)
        End If
        ' An empty country is only recorded here. Such a country cannot pass KnownCountry below,
        ' so the Else branch returns before any remote call.
        If String.IsNullOrEmpty(strCountry) Then
            Select Case strErrorLangauge
                Case "de"
                    oValidateResult.AddError("BT-10400", "Länderkennung ist leer.")
                Case Else
                    oValidateResult.AddError("BT-10400", "Country code is empty.")
            End Select

        End If

        ' Checked only when an IBAN is given. On the local path the error is recorded but
        ' processing continues, so the result can carry both Data and this error.
        If Not String.IsNullOrEmpty(strIBAN) AndAlso Not mdBankToolGlobal.CheckIBANForCheckSum(strIBAN) Then
            Select Case strErrorLangauge
                Case "de"
                    oValidateResult.AddError("BT-10410", "Die Prüfsumme der IBAN ist nicht korrekt.")
                Case Else
                    oValidateResult.AddError("BT-10410", "Checksum of IBAN is not correct.")
            End Select
        End If

        ' Local path. ValidateAndFillBankAccountData replaces the ByRef variables with completed
        ' values, so the local check and the returned Data both see derived fields, not just the
        ' caller's input.
        If Not String.IsNullOrEmpty(strCountry) AndAlso clBanks.KnownCountry(strCountry.ToUpper) Then
            ValidateAndFillBankAccountData(strCountry, strIBAN, strBIC, strAccountNo, strBankCode, strBankName)
            ' Each local error is converted into code plus message in the requested language.
            Dim errors As New List(Of MimevelError)
            errors.AddRange(clBankAccount.CheckBankAccountMimevelErrors(strCountry, strBankCode, strAccountNo, strIBAN, strBIC))
            For Each err As MimevelError In errors
                oValidateResult.AddError(err.errorCode, err.getMessage(strErrorLangauge))
            Next
            ' Built from the completed values. Address, city and zip in BankData stay unset
            ' because no lookup here supplies them.
            Dim oAccount As New clResultBankAccount
            Dim oBankData As New clResultBankData
            oAccount.BankData = oBankData
            oAccount.BIC = strBIC
            oAccount.Account = strAccountNo
            oAccount.BankCode = strBankCode
            oAccount.IBAN = strIBAN
            oAccount.CountryISO = strCountry
            oBankData.BIC = strBIC
            oBankData.BankName = strBankName
            oAccount.BankName = oBankData.BankName
            oBankData.BankCode = strBankCode
            oBankData.CountryIso = strCountry
            oValidateResult.Data = oAccount
        Else

            ' Remote path: an empty country or a bad IBAN checksum ends here, without Data.
            If oValidateResult.Error Then
                Return oValidateResult
            End If
            ' Without a usable client the caller still gets IBAN and country back, and no error is
            ' added.
            If Not moIBANcomClient.IsAvailable Then
                Dim oAccount As New clResultBankAccount
                oAccount.IBAN = strIBAN
                oAccount.CountryISO = strCountry
                oValidateResult.Data = oAccount
            Else
                ' With no IBAN the service calculates one from country, account and bank code,
                ' leaving branch, check digits and prefix as Nothing. Otherwise the given IBAN is
                ' checked.
                If String.IsNullOrEmpty(strIBAN) Then
                    CalcIBANRequest(oValidateResult, strCountry, strAccountNo, strBankCode, , , , strErrorLangauge)
                Else
                    CheckIBANRequest(oValidateResult, strIBAN, strErrorLangauge)
                End If
            End If
        End If
        Return oValidateResult
    End Function

    Public Function GetBankInfo(strBIC As String, Optional strErrorLangauge As String = "en") As clResult
        Dim oBankData As New clResult
        ' MakeText turns Nothing into "", so a null BIC fails the length check. Six characters are
        ' the minimum because the country is read from positions five and six, e.g. "COBADE"
        ' yields "DE".
        If MakeText(strBIC).Length < 6 Then
            Select Case strErrorLangauge
                Case "de"
                    oBankData.AddError(BICTOSHORT, "BIC ist zu kurz.")
                Case Else
                    oBankData.AddError(BICTOSHORT, "BIC is too short.")
            End Select
            Return oBankData
        End If
        ' Without a client the result holds only the BIC, plus a rights error naming the BIC's
        ' country.
        If Not moIBANcomClient.IsAvailable Then
            Dim oData As New clResultBankData
            oBankData.Data = oData
            oData.BIC = strBIC
            Select Case strErrorLangauge
                Case "de"
                    oBankData.AddError(NoIBANcomRights, String.Format("Kein Recht für den Abruf von BIC Daten für das Land {0}", strBIC.Substring(4, 2)))
                Case Else
                    oBankData.AddError(NoIBANcomRights, String.Format("No right for getting Data for BIC of Country {0}", strBIC.Substring(4, 2)))
            End Select
            Return oBankData
        Else
            Return GetBankInfoRequest(strBIC, strErrorLangauge)
        End If
    End Function

    ''' <summary>
    ''' Completes missing fields in place through the ByRef arguments and never reports errors. The
    ''' order matters: BIC from IBAN, then bank code from BIC, then account from IBAN, then IBAN
    ''' from bank code and account, so each step can use the previous one's output.
    ''' </summary>
    Public Shared Sub ValidateAndFillBankAccountData(ByRef strCountryCode As String, ByRef strIBAN As String, ByRef strBIC As String, ByRef strAccountNo As String, ByRef strBankCode As String, ByRef strBankName As String)
        Dim oChecker As clBanks = clBanks.GetAccountChecker(strCountryCode)

        ' No changes at all when the country is empty or has no known IBAN structure.
        If String.IsNullOrEmpty(strCountryCode) OrElse mdBankToolGlobal.GetIBANStructure(strCountryCode) Is Nothing Then
            Exit Sub
        End If
        If Not String.IsNullOrEmpty(strIBAN) AndAlso String.IsNullOrEmpty(strBIC) Then
            strBIC = oChecker.GetBIC(strIBAN, strCountryCode)
        End If
        If Not String.IsNullOrEmpty(strBIC) AndAlso String.IsNullOrEmpty(strBankCode) Then
            strBankCode = oChecker.GetBLZ(strBIC)
        End If
        If Not String.IsNullOrEmpty(strIBAN) AndAlso String.IsNullOrEmpty(strAccountNo) Then
            strAccountNo = clBanks.SplitAccountNoFromIBAN(strIBAN, strCountryCode)
        End If
        ' The IBAN is computed only when it is missing and both inputs exist. A Nothing result
        ' becomes "" so later IsNullOrEmpty checks treat it as missing, and a new IBAN is used to
        ' supply a missing BIC.
        If String.IsNullOrEmpty(strIBAN) AndAlso Not String.IsNullOrEmpty(strBankCode) AndAlso Not String.IsNullOrEmpty(strAccountNo) Then

            strIBAN = oChecker.CalculateIBAN(strAccountNo, strBankCode, strCountryCode, False)
            If strIBAN Is Nothing Then
                strIBAN = ""
            End If
            If Not String.IsNullOrEmpty(strIBAN) AndAlso String.IsNullOrEmpty(strBIC) Then
                strBIC = oChecker.GetBIC(strIBAN, strCountryCode)
            End If

        End If

        ' With all four fields present, the bank code is reconciled with the one embedded in the
        ' IBAN. The IBAN's code replaces the caller's only when its BIC matches the given BIC, or
        ' when the BIC is the literal "COBADEFFXXX". Otherwise the caller's bank code stays.
        If Not String.IsNullOrEmpty(strIBAN) AndAlso Not String.IsNullOrEmpty(strBIC) AndAlso Not String.IsNullOrEmpty(strBankCode) AndAlso Not String.IsNullOrEmpty(strAccountNo) Then
            If clBanks.SplitBankCodeFromIBAN(strIBAN, strCountryCode) <> strBankCode Then
                Dim strBankCodeFromIBAN As String = clBanks.SplitBankCodeFromIBAN(strIBAN, strCountryCode)
                If oChecker.GetBIC(strBankCodeFromIBAN) = strBIC OrElse strBIC = "COBADEFFXXX" Then
                    strBankCode = strBankCodeFromIBAN
                End If
            End If
            If String.IsNullOrEmpty(strBIC) Then
                If Not String.IsNullOrEmpty(strIBAN) Then
                    strBIC = oChecker.GetBIC(strIBAN, strCountryCode)
                Else

                    If Not String.IsNullOrEmpty(strBankCode) Then
                        strBIC = oChecker.GetBIC(strBankCode)
                    End If
                End If
                ' Normalised to "" so callers never receive Nothing for the BIC from this block.
                If strBIC Is Nothing Then
                    strBIC = ""
                End If
            End If

            If String.IsNullOrEmpty(strAccountNo) AndAlso Not String.IsNullOrEmpty(strIBAN) Then
                strAccountNo = clBanks.SplitAccountNoFromIBAN(strIBAN, strCountryCode)
            End If
            If Not String.IsNullOrEmpty(strBIC) AndAlso String.IsNullOrEmpty(strBankCode) Then
                strBankCode = oChecker.GetBLZ(strBIC)

            End If
        End If
        ' Last resort for a missing bank code when an IBAN exists: cut it from the IBAN.
        If String.IsNullOrEmpty(strBankCode) AndAlso Not String.IsNullOrEmpty(strIBAN) Then
            strBankCode = clBanks.SplitBankCodeFromIBAN(strIBAN, strCountryCode)
        End If
        ' With neither bank code nor IBAN, the bank code comes from the BIC, and then an IBAN is
        ' calculated if an account number is also present.
        If String.IsNullOrEmpty(strBankCode) AndAlso String.IsNullOrEmpty(strIBAN) Then
            If Not String.IsNullOrEmpty(strBIC) Then
                strBankCode = oChecker.GetBLZ(strBIC)
            End If
            If Not String.IsNullOrEmpty(strAccountNo) AndAlso
            Not String.IsNullOrEmpty(strBankCode) AndAlso
            Not String.IsNullOrEmpty(strCountryCode) Then

                strIBAN = oChecker.CalculateIBAN(strAccountNo, strBankCode, strCountryCode, False)
                If strIBAN Is Nothing Then
                    strIBAN = ""
                End If
            End If
        End If
        ' The bank name comes only from the BIC. Without one, strBankName keeps the caller's
        ' value.
        If Not String.IsNullOrEmpty(strBIC) Then
            strBankName = oChecker.GetBankName(strBIC)
        End If
    End Sub

    ''' <summary>
    ''' Fills oResponse in place. Authorisation errors return early without Data. Otherwise
    ''' bank_data becomes Data and each failed validation adds an error.
    ''' </summary>
    Private Sub CheckIBANRequest(ByRef oResponse As clResult, strIBAN As String, Optional strErrorLanguage As String = "en")
        If mbSkip Then Return
        Dim strResponse As String
        Try
            ' A 401 from the client is rethrown as an exception carrying BT-10450. Any other
            ' client status leaves oResponse without Data or new errors.
            strResponse = moIBANcomClient.CheckIbanXML(strIBAN)
            Try
                '
                ' API Errors
                '
                Dim oInfo As XDocument = XDocument.Parse(strResponse)
                ' Only code 301, and code 302 with the exact message "Subscription expired", stop
                ' processing. Any other entry under errors is ignored here.
                Dim oError As XElement = oInfo.Root.Element("errors")
                If oError IsNot Nothing AndAlso oError.HasElements Then
                    Dim hasAuthError = False
                    For Each errorElement As XElement In oError.Elements
                        If errorElement.Element("code")?.Value = "301" Then
                            oResponse.AddError("BT-10450", "Nicht authorisiert")
                            hasAuthError = True
                        End If
                        If errorElement.Element("code")?.Value = "302" Then
                            If "Subscription expired".Equals(errorElement.Element("message")?.Value) Then
                                oResponse.AddError(IBANcomSubscriptionExpired, "Subscription expired")
                                hasAuthError = True
                            End If
                        End If
                    Next
                    If hasAuthError Then
                        Return
                    End If
                End If


                ' If bank_data is missing, FillBankDataFromBankElement receives Nothing and throws
                ' NullReferenceException. The outer handler turns that into the generic error.
                Dim oBankInfo As XElement = oInfo.Root.Element("bank_data")
                Dim oBankData As New clResultBankData
                Dim oResultData As New clResultBankAccount
                FillBankDataFromBankElement(oBankInfo, oBankData)
                oResultData.BankData = oBankData
                oResultData.IBAN = strIBAN
                oResultData.BankCode = oBankData.BankCode
                oResultData.BIC = oBankData.BIC
                oResultData.BankName = oBankData.BankName
                oResultData.Account = oBankInfo.Element("account")?.Value
                oResultData.CountryISO = oBankInfo.Element("country_iso")?.Value


                Try
                    Dim validations As XElement = oInfo.Root.Element("validations")

                    ' Data is set before the validations are scanned, so it survives errors added
                    ' below. A missing validations element throws NullReferenceException, which is
                    ' reported as the generic error while Data stays set.
                    oResponse.Data = oResultData
                    For Each validation As XElement In validations.Elements()
                        If validation.Element("code") IsNot Nothing Then
                            Dim code = validation.Element("code").Value
                            ' Codes starting with "0" count as passed. Codes starting with "2" are
                            ' mapped through mdictAPIErrors and keep the service message, e.g.
                            ' "203" becomes BT-10408. Any other code adds the generic error with
                            ' fixed text.
                            If Not code.StartsWith("0") Then
                                Dim message As String = "Bankdata for IBAN not found"
                                If validation.Element("message") IsNot Nothing Then
                                    message = validation.Element("message").Value
                                End If
                                If code.StartsWith("2") Then
                                    oResponse.AddError(mdictAPIErrors(code), message)
                                Else
                                    oResponse.AddError(IBANcomErrorCode, "Bankdata for IBAN not found.")
                                End If
                            End If
                        End If
                    Next

                Catch ex As XmlException
                    ' The rights error is added only when the IBAN's first two letters are not a
                    ' locally known country.
                    If Not clBanks.KnownCountry(strIBAN.Substring(0, 2)) Then
                        Select Case strErrorLanguage
                            Case "de"
                                oResponse.AddError(NoIBANcomRights, String.Format("Kein Recht für die Valididierung einer IBAN vom Land {0}", strIBAN.Substring(0, 2)))
                            Case Else
                                oResponse.AddError(NoIBANcomRights, String.Format("No right for validate IBAN of country {0} ", strIBAN.Substring(0, 2)))
                        End Select
                    End If
                End Try
            Catch ex As Exception
                ' Any other failure while parsing or mapping the response becomes the generic
                ' lookup error.
                oResponse.AddError(IBANcomErrorCode, "Bankdata for IBAN not found.")
            End Try
        Catch ex As APIClientException
            If ex.StatusCode = 401 Then
                Throw New MimevelException("BT-10450", "Nicht authorisiert", "Not authorized", Nothing)

            End If
        End Try

    End Sub

    ''' <summary>
    ''' Asks the service to compute an IBAN and stores the bank details in oResponse.Data. The iban,
    ''' bic and bank elements must be present in a successful answer.
    ''' </summary>
    Private Sub CalcIBANRequest(ByRef oResponse As clResult, strCountry As String, strAccountNo As String, strBankCode As String, Optional strBranch As String = Nothing, Optional strCheckDigits As String = Nothing, Optional strPrefix As String = Nothing, Optional strErrorLanguage As String = "en")
        If mbSkip Then Return
        Try
            Dim strResponse As String = moIBANcomClient.CalculateIbanXML(strCountry, strAccountNo, strBankCode, strBranch, strCheckDigits, strPrefix)


            Try
                Dim oInfo As XDocument = XDocument.Parse(strResponse)

                '
                ' API Errors
                '
                Dim oErrors As XElement = Nothing
                ' An error document is recognised only by its root name, and its whole text
                ' becomes the message with no Data.
                If oInfo.Root.Name = "error" Then
                    oErrors = oInfo.Root
                End If
                If oErrors IsNot Nothing Then
                    oResponse.AddError(IBANcomErrorCode, oErrors.Value)
                    Return
                End If

                Dim oResultData As New clResultBankAccount
                Dim oBankdata As New clResultBankData()
                oResultData.BankData = oBankdata

                oResultData.IBAN = oInfo.Root.Element("iban").Value
                oResultData.BIC = oInfo.Root.Element("bic").Value
                oResultData.BankName = oInfo.Root.Element("bank").Value
                oResultData.Account = strAccountNo
                oResultData.BankCode = strBankCode

                oBankdata.BankCode = strBankCode
                ' Taken only when non-empty. FillBankDataFromBankElement below overwrites it if a
                ' branch_code element exists, and overwrites the bank code set just above if
                ' bank_code exists.
                If oInfo.Root.Element("branch") IsNot Nothing AndAlso Not String.IsNullOrEmpty(oInfo.Root.Element("branch").Value) Then
                    oBankdata.Branch = oInfo.Root.Element("branch").Value
                End If

                Dim strResultCounty As String = strCountry

                If oInfo.Root.Element("country") IsNot Nothing Then
                    strResultCounty = oInfo.Root.Element("country").Value
                End If
                oResultData.CountryISO = strCountry
                FillBankDataFromBankElement(oInfo.Root, oBankdata)
                oResultData.CountryISO = strResultCounty

                oResponse.Data = oResultData
            Catch ex As XmlException
                ' A non-XML answer is reported with the raw response text as its message.
                oResponse.AddError(IBANcomErrorCode, strResponse)
            End Try
        Catch ex As APIClientException
            If ex.StatusCode = 401 Then
                Throw New MimevelException("BT-10450", "Nicht authorisiert", "Not authorized", Nothing)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Copies only the elements that exist, so values set earlier survive missing ones. Note the
    ''' mappings "address" to Street and "branch_code" to Branch.
    ''' </summary>
    Private Sub FillBankDataFromBankElement(bankdata As XElement, oBankData As clResultBankData)
        If bankdata.Element("bic") IsNot Nothing Then
            oBankData.BIC = bankdata.Element("bic").Value
        End If
        If bankdata.Element("bank") IsNot Nothing Then
            oBankData.BankName = bankdata.Element("bank").Value
        End If
        If bankdata.Element("address") IsNot Nothing Then
            oBankData.Street = bankdata.Element("address").Value
        End If
        If bankdata.Element("city") IsNot Nothing Then
            oBankData.City = bankdata.Element("city").Value
        End If
        If bankdata.Element("zip") IsNot Nothing Then
            oBankData.Zip = bankdata.Element("zip").Value
        End If
        If bankdata.Element("country") IsNot Nothing Then
            oBankData.Country = bankdata.Element("country").Value
        End If
        If bankdata.Element("country_iso") IsNot Nothing Then
            oBankData.CountryIso = bankdata.Element("country_iso").Value
        End If

        If bankdata.Element("bank_code") IsNot Nothing Then
            oBankData.BankCode = bankdata.Element("bank_code").Value
        End If
        If bankdata.Element("branch_code") IsNot Nothing Then
            oBankData.Branch = bankdata.Element("branch_code").Value
        End If
    End Sub
    ''' <summary>
    ''' The city and zip elements are optional. The other elements read here must be present,
    ''' because their Value is read directly.
    ''' </summary>
    Private Function GetBankInfoRequest(strBIC As String, Optional strErrorLanguage As String = "en") As clResult
        If mbSkip Then Return New clResult
        Dim oResponse As New clResult
        Dim oBankData As New clResultBankData

        Try
            Dim strResultBICinfo = moIBANcomClient.CalculateBicXML(strBIC)

            Dim oBankInfo As XDocument = XDocument.Parse(strResultBICinfo)
            oBankData.BIC = oBankInfo.Root.Element("bic").Value
            oBankData.BankName = oBankInfo.Root.Element("bank").Value
            oBankData.Street = oBankInfo.Root.Element("address").Value
            oBankData.City = oBankInfo.Root.Element("city")?.Value
            oBankData.Zip = oBankInfo.Root.Element("zip")?.Value
            oBankData.Country = oBankInfo.Root.Element("country").Value
            oBankData.CountryIso = oBankInfo.Root.Element("country_iso").Value
            oResponse.Data = oBankData
        Catch ex As APIClientException
            If ex.StatusCode = 401 Then
                Throw New MimevelException("BT-10450", "Nicht authorisiert", "Not authorized", Nothing)
            End If
        Catch ex As XmlException
            ' This cannot throw here because GetBankInfo rejects BICs shorter than six characters.
            ' For locally known countries the result carries neither Data nor an error.
            Dim strCountry As String = strBIC.Substring(4, 2)
            If Not clBanks.KnownCountry(strCountry) Then
                Select Case strErrorLanguage
                    Case "de"
                        oResponse.AddError(NoIBANcomRights, String.Format("Kein Recht für den Abruf von BIC Daten für das Land {0}", strCountry))
                    Case Else
                        oResponse.AddError(NoIBANcomRights, String.Format("No right for getting Data for BIC of Country {0}", strCountry))
                End Select
            End If
        End Try
        Return oResponse
    End Function

    ''' <summary>
    ''' Converts any value to text, with Nothing giving "", so length checks work on null input.
    ''' </summary>
    Private Function MakeText(oDing As Object) As String
        Dim strRetourn As String = ""
        If IsNothing(oDing) Then Return strRetourn
        Return oDing.ToString
    End Function
End Class
