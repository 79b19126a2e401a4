' Builds the formatting and input-filtering rules for one form field from a format string and a
' field type, then applies them when a value is shown, edited or stored and when single keystrokes
' arrive. The constructor fills in a missing type from known format strings, then derives the
' allowed input characters, an upper-case flag and, for dates and timestamps, a standard format.
' ToOutput formats values for display and reports rounding of floats, ToEdit and ToData filter
' text against the allowed set, and FixChar and IsValidChar apply the same state per keystroke.
' Phone numbers are parsed with German as the default region and returned in international form.
Imports System.Diagnostics.CodeAnalysis
Imports TXTextControl
Imports mimevel.common.Exceptions
Imports mimevel.common.Utilities
Imports mimevel.einvoice
Imports mimevel.interfaces
Imports mimevel.interfaces.IClient

Public Class clFormatProvider

  ''' <summary>
  ''' Uses the format and type stored on the field map entry, so every constructor ends in the same
  ''' rule setup.
  ''' </summary>
  Public Sub New(Field As mdFieldmap.FieldMap.Entry)
    Me.New(Field.FieldFormat, Field.FieldType)
  End Sub

  'Old style (will be obsoleted)
  Public Sub New(strFormat As String, oExtension As clCustomFormControlExtension)
    Me.New(strFormat, oExtension.GetFieldTypeSet())
  End Sub

  Public Sub New(strFormat As String, nFieldType As mdFieldmap.enFieldType)
    Format = strFormat
    FieldType = nFieldType

    ' A zero type is filled in from the format alone, e.g. "N2" or "#,##0.00" gives enFloat,
    ' "#,##0" gives enInt and "IBAN" gives enString; a format not listed here leaves the type
    ' unchanged.
    If FieldType = 0 Then
      Select Case Format
        Case "#,##0.000000", "#0.000000", "0.000000", "#.000000", "N6"
          FieldType = mdFieldmap.enFieldType.enFloat
        Case "#,##0.00000", "#0.00000", "0.00000", "#.00000", "N5"
          FieldType = mdFieldmap.enFieldType.enFloat
        Case "#,##0.0000", "#0.0000", "0.0000", "#.0000", "N4"
          FieldType = mdFieldmap.enFieldType.enFloat
        Case "#,##0.000", "#0.000", "0.000", "#.000", "N3"
          FieldType = mdFieldmap.enFieldType.enFloat
        Case "#,##0.00", "#0.00", "0.00", "#.00", "N2"
          FieldType = mdFieldmap.enFieldType.enFloat
        Case "#,##0.0", "#0.0", "0.0", "#.0", "N1"
          FieldType = mdFieldmap.enFieldType.enFloat
        Case "#,##0", "#0", "0", "#0 00", "N0"
          FieldType = mdFieldmap.enFieldType.enInt
        Case "IBAN", "BLZ", "TIN", "TEL", "FSAK-ZNR", "BLZ-WALLETID", "LEI"
          FieldType = mdFieldmap.enFieldType.enString
      End Select
    End If

    ' AllowedInputChars stays Nothing for booleans and for strings or memos whose format is not
    ' listed, which turns off filtering in ToEdit, ToData and IsValidChar.
    Select Case FieldType
      Case mdFieldmap.enFieldType.enString, mdFieldmap.enFieldType.enMemo
        ' Only this match ignores case; the inference above and the TEL checks in ToOutput and
        ' ToData compare the format exactly as written.
        Select Case Format.ToUpper
          Case "IBAN"
            AllowedInputChars = "ABCDEFGHIJKLMNOPQRSTUVWXYZ0123456789"
            ' IBAN is the only format that sets the flag used by FixChar, so typed lower-case
            ' letters can be turned into ones the upper-case-only set accepts.
            ToUpperCase = True
          Case "BLZ"
            AllowedInputChars = "0123456789"
          Case "TIN"
            AllowedInputChars = "0123456789"
          Case "FSAK-ZNR"
            AllowedInputChars = "0123456789"
          Case "TEL"
            AllowedInputChars = "0123456789/+-() "
          Case "BLZ-WALLETID"
            ' The extra characters come from the database settings and are read once, when the
            ' provider is built.
            AllowedInputChars = "ABCDEFabcdef0123456789x" & Settings.DBProps.BLZWalletFormatAdditionalCharacters.Value
          Case "LEI"
            AllowedInputChars = "0123456789ABCDEFGHIJKLMNOPQRSTUVWXYZ"
        End Select

      Case mdFieldmap.enFieldType.enInt, mdFieldmap.enFieldType.enAutoCounterInt
        AllowedInputChars = "-+0123456789"

      ' Under a culture whose currency decimal separator is ",", format "N2" allows
      ' "-+0123456789,", while "N0" allows no separator at all.
      Case mdFieldmap.enFieldType.enFloat
        Select Case Format
          Case "N0"
            AllowedInputChars = "-+0123456789"
          Case Else
            AllowedInputChars = "-+0123456789" & System.Threading.Thread.CurrentThread.CurrentCulture.NumberFormat.CurrencyDecimalSeparator
        End Select

      Case mdFieldmap.enFieldType.enDate
        AllowedInputChars = "0123456789."
        Format = "d"        'für einheitliches String-Format und um falsche Format-DB-Einträge zu bereinigen

      Case mdFieldmap.enFieldType.enTimeStamp
        AllowedInputChars = "0123456789.: "
        Format = "g"        'für einheitliches String-Format und um falsche Format-DB-Einträge zu bereinigen

      Case mdFieldmap.enFieldType.enAutoCounterXP
        AllowedInputChars = "ABCDEFGHIJKLMNOPQRSTUVWXYZ0123456789"

      ' Booleans get no rules; any type not handled above throws.
      Case mdFieldmap.enFieldType.enBool
      Case Else
        Throw New mimevel.common.Exceptions.MimevelException("Format für diesen Feldtyp nicht erkannt")
    End Select
  End Sub

  'Format Zahl/String für Ausgabe
  'für Editieren folgt "ToEdit" und für Anzeige "ToOutput" bzw. "ToData" für die Lagerung
  Public Function ToOutput(value As Object) As String
    ' The ByRef error text goes to a temporary and is dropped, so callers of this overload only
    ' see the info box shown on rounding.
    Return ToOutput(value, True, String.Empty)
  End Function

  ''' <summary>
  ''' For floats the value is parsed, formatted and parsed again; if the round trip differs, e.g.
  ''' 1.2345 formatted as "1.23" under "0.00", strValidationError is set and the info box is shown
  ''' when bShowValidateInfo is True. strValidationError is written only when rounding happened, so
  ''' otherwise it keeps what the caller passed. Empty text yields Nothing for floats and integers.
  ''' </summary>
  Public Function ToOutput(value As Object, bShowValidateInfo As Boolean, ByRef strValidationError As String) As String
    Dim strText As String
    strText = mdTypes.MakeText(value)

    If FieldType = mdFieldmap.enFieldType.enFloat Then
      If Format.Contains("%") AndAlso Not strText.Contains("%") Then
        strText &= " %"
      End If

      If String.IsNullOrEmpty(strText) Then
        Return Nothing
      Else
        Dim dblVal As Double
        Dim strFormattedValue As String

        dblVal = CDbl(mdTypes.MakeDecimal(value, Nothing))
        strFormattedValue = mdToolsPrivate.Format(dblVal, Format, Nothing)

        'Wert formatiert zurückgewandelt mit der Eingabe vergleichen
        'Wenn Wert nicht exakt eingegeben ist, dem Benutzer hinweisen und Formatierten Wert zurück-schreiben
        If CDbl(mdTypes.MakeDecimal(strFormattedValue, Nothing)) <> dblVal Then
          strValidationError = mdGlobals._TF("Achtung: Ihr eingegebener Wert ""{0}"" wurde auf ""{1}"" gerundet!", value, strFormattedValue)
          If bShowValidateInfo Then
            mdTools.ShowInfo(mdGlobals._T("Datenvalidierung", Nothing), strValidationError)
          End If
        End If

        Return strFormattedValue
      End If
    ElseIf FieldType = mdFieldmap.enFieldType.enInt Then
      If (String.IsNullOrEmpty(strText)) Then
        Return Nothing
      Else
        Return mdToolsPrivate.Format(value, Format, Nothing)
      End If
    ElseIf FieldType = mdFieldmap.enFieldType.enString AndAlso Format = "TEL" Then
      ' Numbers without a country code are read as German; invalid or unparsable numbers and empty
      ' text come back as the text itself, with parse errors only logged.
      Try
        If Not String.IsNullOrEmpty(strText.Trim) AndAlso mdGlobals.PhoneNumberUtil IsNot Nothing Then
          Dim phoneNumber As PhoneNumbers.PhoneNumber = mdGlobals.PhoneNumberUtil.Parse(strText, "DE")
          If mdGlobals.PhoneNumberUtil.IsValidNumber(phoneNumber) Then
            Return mdGlobals.PhoneNumberUtil.Format(phoneNumber, PhoneNumbers.PhoneNumberFormat.INTERNATIONAL)
          End If
        End If
      Catch e1 As PhoneNumbers.NumberParseException
        mdLogger.SilentlyIgnoreException(e1)
      End Try
      Return strText
    Else
      Return mdToolsPrivate.Format(value, Format, Nothing)
    End If
  End Function

  Public Function ToEdit(value As String) As String
    If AllowedInputChars IsNot Nothing AndAlso value IsNot Nothing Then
      Return clStrUtil.StripChar(value, AllowedInputChars, False)
    Else
      Return value
    End If
  End Function

  Public Function ToData(value As String) As String
    ' Same phone handling as ToOutput, except that the exact value "xxxxxxxxxx" is never parsed
    ' and comes back unchanged; TEL values are not filtered by the allowed set here.
    If FieldType = mdFieldmap.enFieldType.enString AndAlso Format = "TEL" Then
      Try
        If Not String.IsNullOrEmpty(mdToolsPrivate.Trim(value)) AndAlso mdGlobals.PhoneNumberUtil IsNot Nothing AndAlso value <> "xxxxxxxxxx" Then
          Dim number As PhoneNumbers.PhoneNumber = mdGlobals.PhoneNumberUtil.Parse(value, "DE")
          If mdGlobals.PhoneNumberUtil.IsValidNumber(number) Then
            Return mdGlobals.PhoneNumberUtil.Format(number, PhoneNumbers.PhoneNumberFormat.INTERNATIONAL)
          End If
        End If
      Catch e1 As PhoneNumbers.NumberParseException
        mdLogger.SilentlyIgnoreException(e1)
      End Try
      Return value
    ElseIf AllowedInputChars IsNot Nothing AndAlso value IsNot Nothing Then
      Return clStrUtil.StripChar(value, AllowedInputChars, False)
    Else
      Return value
    End If
  End Function

  Public Function FixChar(KeyChar As Char) As Char
    If ToUpperCase Then
      Return Char.ToUpperInvariant(KeyChar)
    Else
      Return KeyChar
    End If
  End Function

  Public Function IsValidChar(KeyChar As Char) As Boolean
    ' Control characters such as backspace always pass so editing keys keep working under a
    ' restricted set.
    If Char.IsControl(KeyChar) Then
      Return True
    ElseIf AllowedInputChars Is Nothing Then
      Return True
    Else
      Return AllowedInputChars.Contains(KeyChar)
    End If
  End Function

  ''' <summary>
  ''' Public and possibly rewritten by the constructor, e.g. to "d" for dates, so readers after
  ''' construction see the normalized format.
  ''' </summary>
  Public Format As String
  Private AllowedInputChars As String
  Private ToUpperCase As Boolean = False
  Private FieldType As mdFieldmap.enFieldType
End Class
