' Shared helpers for the bank account fields of a form. ValidateBankAccount runs the bank tool
' checks and turns the error messages tagged with one parameter number into a validator result.
' The CheckSet methods fill an empty owner, bank name, IBAN or BIC text box. They take the value
' from the other account fields, from stored KV account records or from the account checker of the
' country. GetBICForBankCode and GetCountryCodeFromIBAN are lookups that these methods and callers
' use to pick a BIC or a country.
Imports mimevel.common.csharp
Imports eAgentur.Net.BankTools

Public Class clBankAccountTools

  ''' <summary>
  ''' Passes account kind 0, so every account field goes to the full check.
  ''' </summary>
  Public Shared Sub ValidateBankAccount(lParameter As Integer, oResult As clControlValidatorResult, strCountry As String, strBankCode As String, strAccountNo As String, strIBAN As String, strBIC As String)
    ValidateBankAccount(lParameter, oResult, 0, strCountry, strBankCode, strAccountNo, strIBAN, strBIC)
  End Sub

  ''' <summary>
  ''' Only messages that start with the digits of lParameter count; the others belong to other
  ''' fields. The fields are cleaned first: spaces are stripped from the bank code, account number,
  ''' IBAN and BIC, the IBAN and BIC are upper-cased, and the country is trimmed.
  ''' </summary>
  Public Shared Sub ValidateBankAccount(lParameter As Integer, oResult As clControlValidatorResult, nAccountKind As Integer, strAccountCountry As String, strAccountBankCode As String, strAccountNo As String, strAccountIBAN As String, strAccountBIC As String)
    Const ERROR_NUMBER_LENGHT = 2

    Dim strCountry As String = clStrUtil.Trim(strAccountCountry)
    Dim strBankCode As String = clStrUtil.StripSpaces(strAccountBankCode)
    Dim strAccountnumber As String = clStrUtil.StripSpaces(strAccountNo)
    Dim strIBAN As String = clStrUtil.StripSpaces(strAccountIBAN).ToUpper
    Dim strBIC As String = clStrUtil.StripSpaces(strAccountBIC).ToUpper
    Dim oErrors As mimevel.common.csharp.MimevelError() = Nothing

    ' Kind 1 checks only the country, bank code and BIC, and kind 2 checks only the country; any
    ' other value runs the full check.
    Select Case nAccountKind
      Case 1 ' IBAN
        oErrors = garveLin.Net.BankTools.clBankAccount.CheckBankAccountMimevelErrors(strCountry, strBankCode, "", "", strBIC)
      Case 2 ' Wien-String
        oErrors = garveLin.Net.BankTools.clBankAccount.CheckBankAccountMimevelErrors(strCountry, "", "", "", "")
      Case Else ' 0 - kompletter Check
        oErrors = garveLin.Net.BankTools.clBankAccount.CheckBankAccountMimevelErrors(strCountry, strBankCode, strAccountnumber, strIBAN, strBIC)
    End Select

    ' Starts as an error and becomes a warning once any matching message carries WARN. It then
    ' stays a warning for the rest of the loop.
    Dim currentValidationResult As clControlValidatorResult.enValidationResult = clControlValidatorResult.enValidationResult.enError
    Dim currentValidationMessage As String = String.Empty
    For Each oErr As mimevel.common.csharp.MimevelError In oErrors
      Dim strMessage As String = oErr.getMessage()
      If strMessage.StartsWith(lParameter.ToString()) Then
        ' Removes a two-character number prefix. For example, lParameter 12 and the message "12
        ' WARN text" give "WARN text", and the next step removes the four letters of WARN to leave
        ' "text".
        strMessage = strMessage.Substring(ERROR_NUMBER_LENGHT).Trim()
        If strMessage.StartsWith("WARN") Then
          currentValidationResult = clControlValidatorResult.enValidationResult.enWarn
          strMessage = strMessage.Substring(ERROR_NUMBER_LENGHT + 2).Trim()
        End If
        ' Matching messages are joined with line breaks, in the order the checker returned them.
        currentValidationMessage = currentValidationMessage & If(IsEmpty(currentValidationMessage), "", vbNewLine) & strMessage
      End If
    Next

    ' With no message for this parameter the result is OK and the message is cleared, even when
    ' other parameters had errors.
    If IsEmpty(currentValidationMessage) Then
      oResult.Result = clControlValidatorResult.enValidationResult.enOK
      oResult.Message = String.Empty
    Else
      oResult.Result = currentValidationResult
      oResult.Message = currentValidationMessage
    End If
  End Sub
  ''' <summary>
  ''' Prüft, ob 16009 leer ist. Wenn ja, dann wird 16009 aus 16500, 16503 und 16501 gefüllt
  ''' </summary>
  Public Shared Sub CheckSetBankAccountOwner(oDataBlock As clDataBlock, txtBankAccountOwner As ucCustomFormTextBox, Optional strBankAccountOwnerName As String = Nothing, Optional oParentForm As mdGlobals.clFormWrapper = Nothing)
    Dim strBankAccountOwner As String = clStrUtil.StripSpaces(txtBankAccountOwner.Text)
    ' Because spaces are stripped first, a box that holds only spaces counts as empty. A given
    ' owner name is preferred, with umlauts replaced; otherwise the name is built from the address
    ' row.
    If Not IsNotEmpty(strBankAccountOwner) Then
      If IsNotEmpty(strBankAccountOwnerName) Then
        txtBankAccountOwner.Text = ReplaceUmlaute(strBankAccountOwnerName)
      Else
        txtBankAccountOwner.Text = GenerateBankAccountOwner(oDataBlock, oParentForm)
      End If
    End If
  End Sub
  Public Shared Function GenerateBankAccountOwner(oDataBlock As clDataBlock, Optional oParentForm As mdGlobals.clFormWrapper = Nothing) As String
    ' Reads the AD row of the data block and lets clBankAccountLight build the holder name from
    ' it.
    Return clBankAccountLight.GetAccountHolderName(oDataBlock.GetRow(xtbl.AD.Table, False), oParentForm)
  End Function

  Public Shared Sub CheckSetBank(oDataBlock As clDataBlock, txtBankName As ucCustomFormTextBox, strAccountCountry As String, strAccountBLZ As String, strAccountBIC As String)
    ' A bank name already entered is never replaced. The bank code is used first and the BIC only
    ' when there is no bank code. Stored KV account records are read before the account checker of the
    ' country.
    If Not IsNotEmpty(txtBankName.Text) Then
      Dim strBankCode As String = clStrUtil.StripSpaces(strAccountBLZ)
      Dim strBIC As String = clStrUtil.StripSpaces(strAccountBIC)
      Dim strCountry As String = clStrUtil.StripSpaces(strAccountCountry)
      Dim newbank As String = txtBankName.Text

      If IsNotEmpty(strBankCode) Then
        ' The filter is a list of field,value pairs joined by "&". It takes the first stored bank
        ' name whose bank code and country both match.
        newbank = mdTypes.MakeText(oDataBlock.GetDom(xtbl.KV.Bank, enDOMFunction.DOMFirst, xtbl.KV.BLZ & "," & strBankCode & "&" & xtbl.KV.Land & "," & strCountry))

        If IsEmpty(newbank) And IsNotEmpty(strCountry) Then
          ' Without a stored record, the bank name comes from the checker entry for this bank
          ' code.
          newbank = mdBankToolGlobal.AccountChecker(strCountry).Item(strBankCode).KreditInstitut
        End If
      ElseIf IsNotEmpty(strBIC) Then
        newbank = mdTypes.MakeText(oDataBlock.GetDom(xtbl.KV.Bank, enDOMFunction.DOMFirst, xtbl.KV.BIC & "," & strBIC & "&" & xtbl.KV.Land & "," & strCountry))

        If IsEmpty(newbank) And IsNotEmpty(strCountry) Then
          newbank = mdBankToolGlobal.AccountChecker(strCountry).GetBankName(strBIC)
        End If
      End If

      If Not IsEmpty(newbank) Then
        txtBankName.Text = newbank
        ' Runs the control's validation, so the new name is checked like typed input.
        txtBankName.Validate()
      End If
    End If
  End Sub

  Public Shared Sub CheckSetIBAN(txtIBAN As ucCustomFormTextBox, strAccountCountry As String, strAccountBLZ As String, strAccountNo As String)
    Dim strCountry As String = clStrUtil.Trim(strAccountCountry)
    Dim strBankCode As String = clStrUtil.StripSpaces(strAccountBLZ)
    Dim strAccountNumber As String = clStrUtil.StripSpaces(strAccountNo)
    Dim strIBAN As String = clStrUtil.StripSpaces(txtIBAN.Text)

    ' Country, bank code and account number must all be present. The IBAN is calculated only when
    ' the IBAN box is empty.
    If IsEmpty(strCountry) Then Exit Sub
    If IsEmpty(strBankCode) Then Exit Sub
    If IsEmpty(strAccountNumber) Then Exit Sub

    If Not IsNotEmpty(strIBAN) Then
      txtIBAN.Text = mdBankToolGlobal.AccountChecker(strCountry).CalculateIBAN(strAccountNumber, strBankCode, strCountry, False)
    End If
  End Sub

  Public Shared Sub CheckSetBIC(oDataBlock As clDataBlock, txtBIC As ucCustomFormTextBox, strAccountCountry As String, strAccountIBAN As String, strAccountBLZ As String)
    Dim strCountry As String = clStrUtil.Trim(strAccountCountry)
    Dim strIbanField As String = clStrUtil.StripSpaces(strAccountIBAN)
    Dim strbicField As String = clStrUtil.StripSpaces(txtBIC.Text)
    Dim strBankCode As String = clStrUtil.StripSpaces(strAccountBLZ)

    ' Only for an empty BIC box and a known country. An IBAN is preferred, and the bank code is
    ' used only when there is no IBAN.
    If IsEmpty(strbicField) AndAlso IsNotEmpty(strCountry) Then
      If IsNotEmpty(strIbanField) Then
        strbicField = mdBankToolGlobal.AccountChecker(strCountry).GetBIC(strIbanField, strCountry)
      ElseIf IsNotEmpty(strBankCode) Then
        strbicField = GetBICForBankCode(oDataBlock, strCountry, strBankCode)
      End If
    End If
    ' A BIC that was already entered is written back without spaces.
    If IsNotEmpty(strbicField) Then
      txtBIC.Text = strbicField
    End If
  End Sub

  Public Shared Function GetBICForBankCode(oDataBlock As clDataBlock, strCountryCode As String, strBLZ As String) As String
    Dim strResult As String

    ' Known countries use the account checker. Other countries take the first BIC from stored KV
    ' records for this bank code and country.
    If clBanks.KnownCountry(strCountryCode) Then
      strResult = mdBankToolGlobal.AccountChecker(strCountryCode).GetBIC(strBLZ)
    Else
      strResult = mdTypes.MakeText(oDataBlock.GetDom(xtbl.KV.BIC, enDOMFunction.DOMFirst, xtbl.KV.BLZ & "," & strBLZ & "&" & xtbl.KV.Land & "," & strCountryCode))
    End If

    Return strResult
  End Function

  ''' <summary>
  ''' A valid IBAN starts with its country code, so "DE…" gives "DE". An empty or invalid IBAN
  ''' returns the country that was passed in.
  ''' </summary>
  Public Shared Function GetCountryCodeFromIBAN(strCoutry As String, strIBAN As String) As String
    Dim strIBANCountryCode As String
    If IsNotEmpty(strIBAN) AndAlso garveLin.Net.BankTools.clBanks.CheckIBAN(strIBAN) Then
      strIBANCountryCode = strIBAN.Substring(0, 2)
    Else
      strIBANCountryCode = strCoutry
    End If
    Return strIBANCountryCode
  End Function
End Class
