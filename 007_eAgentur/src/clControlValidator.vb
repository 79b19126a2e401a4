''' <summary>
''' Checks one text value against one of a fixed set of formats and writes the outcome into a result
''' object the caller passes in. The formats are non-empty, e-mail, IBAN, GIIN, phone number, LEI,
''' ISIN, WKN, FSAK admission number, BBK company number and a caller-supplied regular expression.
''' Validate is the entry point for form controls: it takes the value from an ICustomFormControl's
''' Data and hands it to ValidateValue, which holds all the per-type rules. Nothing is returned, so
''' the caller reads Message and Result from the object afterwards, and that object must not be
''' Nothing.
''' </summary>
Public Class clControlValidator
    ''' <summary>
    ''' A sender that is not an ICustomFormControl is reported as an error, and its value is never
    ''' checked.
    ''' </summary>
    Public Shared Sub Validate(sender As Object, lType As clControlValidatorType, strValidationParameter As String, strValidationErrorText As String, oResult As clControlValidatorResult)
        If Not TypeOf sender Is ICustomFormControl Then
            oResult.Message = _T("Validator ist nur für ICustomFormControls zugelassen")
            oResult.Result = clControlValidatorResult.enValidationResult.enError
            Return
        End If

        ' MakeText turns the control's Data into the string that every check below works on.
        Dim strData As String = MakeText(DirectCast(sender, ICustomFormControl).Data)

        ValidateValue(strData, lType, strValidationParameter, strValidationErrorText, oResult)
    End Sub

    ''' <summary>
    ''' Each Case sets Result and usually Message. An empty value gives NotChecked for e-mail,
    ''' phone, LEI and BBK, but a warning for NotEmpty and IBAN.
    ''' </summary>
    Public Shared Sub ValidateValue(strData As String, lType As clControlValidatorType, strValidationParameter As String, strValidationErrorText As String, oResult As clControlValidatorResult)
        Select Case lType
            ' The value is not trimmed here, so "  " passes as filled, even though it would count
            ' as empty for e-mail or phone.
            Case clControlValidatorType.enNotEmpty
                If String.IsNullOrEmpty(strData) Then
                    oResult.Message = _T("Feld muss befüllt werden")
                    oResult.Result = clControlValidatorResult.enValidationResult.enWarn
                Else
                    oResult.Message = ""
                    oResult.Result = clControlValidatorResult.enValidationResult.enOK
                End If
            Case clControlValidatorType.enEMail
                If IsEmpty(strData.Trim) Then
                    oResult.Message = ""
                    oResult.Result = clControlValidatorResult.enValidationResult.enNotChecked
                ElseIf IsValidEMailAddress(strData) Then
                    oResult.Message = _T("E-Mail-Adresse ist korrekt")
                    oResult.Result = clControlValidatorResult.enValidationResult.enOK
                Else
                    oResult.Message = _T("E-Mail-Adresse nicht korrekt")
                    oResult.Result = clControlValidatorResult.enValidationResult.enWarn
                End If
            Case clControlValidatorType.enIBAN
                ' Spaces are removed before the check, so an IBAN typed in groups of four is
                ' checked as one unbroken run of characters.
                If garveLin.Net.BankTools.clBanks.CheckIBAN(StripSpaces(strData)) Then
                    oResult.Message = _T("IBAN ist korrekt")
                    oResult.Result = clControlValidatorResult.enValidationResult.enOK
                Else
                    ' A blank value gets its own message, but both cases stay a warning.
                    oResult.Message = If(strData.Trim = "", _T("IBAN nicht befüllt"), _T("IBAN nicht korrekt"))
                    oResult.Result = clControlValidatorResult.enValidationResult.enWarn
                End If
            Case clControlValidatorType.enGIIN
                If String.IsNullOrEmpty(strData) Then
                    oResult.Result = clControlValidatorResult.enValidationResult.enOK
                ElseIf Text.RegularExpressions.Regex.IsMatch(strData, "[A-Z0-9]{6}\.[0-9]{5}\.[A-Z]{2}\.[0-9]{3}") Then
                    oResult.Message = _T("GIIN ist korrekt")
                    oResult.Result = clControlValidatorResult.enValidationResult.enOK
                Else
                    oResult.Message = _T("GIIN entspricht nicht dem Format ZZZZZZ.99999.ZZ.999")
                    oResult.Result = clControlValidatorResult.enValidationResult.enWarn
                End If
            Case clControlValidatorType.enPhoneNumber
                Dim bValid As Boolean = False
                ' Parse failures are swallowed, so unparsable input simply leaves bValid False and
                ' ends as a warning below.
                Try
                    If Not String.IsNullOrEmpty(strData.Trim) Then
                        ' With "DE" as the default region, a number without a country prefix is
                        ' read as German, while a number starting with "+" keeps its own country.
                        Dim phoneNumber As PhoneNumbers.PhoneNumber = PhoneNumberUtil.Parse(strData, "DE")
                        If PhoneNumberUtil.IsValidNumber(phoneNumber) Then
                            bValid = True
                        End If
                    End If
                Catch ex As PhoneNumbers.NumberParseException
                    SilentlyIgnoreException(ex)
                End Try

                ' Emptiness is tested again after the Try because bValid alone cannot tell empty
                ' input from invalid input.
                If String.IsNullOrEmpty(strData.Trim) Then
                    oResult.Message = ""
                    oResult.Result = clControlValidatorResult.enValidationResult.enNotChecked
                ElseIf bValid Then
                    oResult.Message = ""
                    oResult.Result = clControlValidatorResult.enValidationResult.enOK
                Else
                    oResult.Message = _T("Die angegebene Telefonnummer ist nicht gültig")
                    oResult.Result = clControlValidatorResult.enValidationResult.enWarn
                End If
            Case clControlValidatorType.enLEI
                Dim strMsg As String = ""
                If String.IsNullOrEmpty(strData) Then
                    oResult.Message = ""
                    oResult.Result = clControlValidatorResult.enValidationResult.enNotChecked
                ElseIf IsValidLEI(strData, strMsg) Then
                    oResult.Message = ""
                    oResult.Result = clControlValidatorResult.enValidationResult.enOK
                Else
                    ' The detail text that IsValidLEI puts into strMsg goes on a new line after
                    ' the general message.
                    oResult.Message = _T("Die angegebene LEI ist nicht gültig" & vbCrLf & strMsg)
                    oResult.Result = clControlValidatorResult.enValidationResult.enWarn
                End If
            Case clControlValidatorType.enISIN
                ' oResult.Message is handed to the check itself, so this Case assigns no message
                ' of its own. The same holds for WKN and FSAK below.
                If IsValidISIN(strData, oResult.Message) Then
                    oResult.Result = clControlValidatorResult.enValidationResult.enOK
                Else
                    oResult.Result = clControlValidatorResult.enValidationResult.enWarn
                End If
            Case clControlValidatorType.enWKN
                If IsValidWKN(strData, oResult.Message) Then
                    oResult.Result = clControlValidatorResult.enValidationResult.enOK
                Else
                    oResult.Result = clControlValidatorResult.enValidationResult.enWarn
                End If
            Case clControlValidatorType.enFSAK
                If IsValidFSAKAdmissionNo(strData, oResult.Message) Then
                    oResult.Result = clControlValidatorResult.enValidationResult.enOK
                Else
                    oResult.Result = clControlValidatorResult.enValidationResult.enWarn
                End If

            Case clControlValidatorType.enBBK
                ' Unlike ISIN, WKN and FSAK, an empty BBK number is not checked at all.
                If IsEmpty(strData) Then
                    oResult.Result = clControlValidatorResult.enValidationResult.enNotChecked
                    oResult.Message = String.Empty
                ElseIf IsValidBBKCompanyNo(strData, oResult.Message) Then
                    oResult.Result = clControlValidatorResult.enValidationResult.enOK
                Else
                    oResult.Result = clControlValidatorResult.enValidationResult.enWarn
                End If
            Case clControlValidatorType.enRegExp
                ' An empty pattern counts as a pass. For example, pattern "^\d{5}$" with data
                ' "1234" fails and gives an error rather than a warning, with the message taken
                ' from strValidationErrorText or a default text.
                If IsEmpty(strValidationParameter) OrElse Text.RegularExpressions.Regex.IsMatch(strData, strValidationParameter) Then
                    oResult.Message = ""
                    oResult.Result = clControlValidatorResult.enValidationResult.enOK
                Else
                    oResult.Message = Coalesce(strValidationErrorText, _T("Ungültiger Wert"))
                    oResult.Result = clControlValidatorResult.enValidationResult.enError
                End If
            Case clControlValidatorType.enCustomScript
                ' Wir senden nicht den Wert des Controls zurück an das Script sondern fragen es nur nach der Gültigkeit - es muss hierzu lediglich den Wert prüfen
                TraceWarn("clControlValidatorType.enCustomScript kannn nur in der jeweiligen CustomForm selbst validiert werden weil dazu ein Event gefeuert werden muss")
                ' The result is OK regardless of the value, so this method never blocks a
                ' custom-script field.
                oResult.Message = ""
                oResult.Result = clControlValidatorResult.enValidationResult.enOK
            ' A type without a Case here throws, so every new clControlValidatorType member needs
            ' its own branch.
            Case Else
                Throw New mimevel.common.Exceptions.MimevelException(_TF("ControlValidator {0} is not defined", lType.ToString))
        End Select
    End Sub

End Class
