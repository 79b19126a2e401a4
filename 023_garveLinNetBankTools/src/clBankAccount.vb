' Models a bank account: holder and bank addresses, account number, bank code, IBAN, BIC, LEI and
' currency. It checks these parts against per-country IBAN structures from BankTools and the
' account checkers from AccountChecker. The full constructor stores the values in clTristateString
' fields. When an IBAN is given and the country has a known structure, it derives missing parts
' from one another and records problems on each field, then copies them into moError. The shared
' CheckBankAccountMimevelErrors checks raw strings on its own and returns error objects whose
' texts start with a group digit, handing the IBAN/BIC cross-check to CheckIbanBicMimevelError.
' SetSecupayContainerID swaps the four account fields for new instances.
Imports System.Text.RegularExpressions
Imports mimevel.common
Imports mimevel.common.csharp
Imports garveLin.Net.Tools

''' <summary>
''' Bankverbindung
''' </summary>
Public Class clBankAccount
    ''' <summary>
    ''' Prefixed to the German and English texts of the constructor's BT-10000 to BT-10002 errors;
    ''' Friend keeps them visible only inside this assembly.
    ''' </summary>
    Friend Const strInitErrorDe As String = "Initialisierungsfehler: "
    Friend Const strInitErrorEn As String = "Initializationerror: "

    ''' <summary>
    ''' Icon zur Verbindung
    ''' </summary>
    Public Property Icon As Image
    ''' <summary>
    ''' Data-Eigenschaft der Verbindung
    ''' </summary>
    Public Property ObjectID As String
    ''' <summary>
    ''' Langtext-Eigenschaft der Verbindung
    ''' </summary>
    Public Property TableID As String

    ''' <summary>
    ''' Backing field for BankAddress; the constructor reads its CountryCode for every structure
    ''' lookup, including the private IBANSTructure function.
    ''' </summary>
    Dim _BankAddress As clAddress
    ''' <summary>
    ''' Die Kontoadresse (mit Kontonummer)
    ''' </summary>
    Public Property BankAddress As clAddress
        Get
            Return _BankAddress
        End Get
        Set(value As clAddress)
            _BankAddress = value
        End Set
    End Property

    Dim _HolderAddress As clAddress
    ''' <summary>
    ''' Die Adresse des Kontoinhabers
    ''' </summary>
    Public Property HolderAddress As clAddress
        Get
            Return _HolderAddress
        End Get
        Set(value As clAddress)
            _HolderAddress = value
        End Set
    End Property

    ''' <summary>
    ''' Starts as "EUR"; no code here checks or changes it, so a new instance reports EUR until a
    ''' caller sets something else.
    ''' </summary>
    Dim _CurrencyCode As String = "EUR"
    ''' <summary>
    ''' Die Währung des Zahlungsmittels
    ''' </summary>
    Public Property CurrencyCode As String
        Get
            Return _CurrencyCode
        End Get
        Set(value As String)
            _CurrencyCode = value
        End Set
    End Property

    ''' <summary>
    ''' Bankidentifizierungscode (BIC)
    ''' </summary>
    Public BIC As New clTristateString

    ''' <summary>
    ''' Legal Entity Identifier (LEI)
    ''' </summary>
    Public LEI As New clTristateString

    ''' <summary>
    ''' Bankkontonummer (IBAN)
    ''' </summary>
    Public IBAN As New clTristateString
    ''' <summary>
    ''' Bankleitzahl (BLZ)
    ''' </summary>
    Public BankCode As New clTristateString
    ''' <summary>
    ''' Kontonummer
    ''' </summary>
    Public AccountNo As New clTristateString

    ''' <summary>
    ''' Collects the constructor's own errors and, at the end of construction, the errors of
    ''' AccountNo, BankCode, IBAN and BIC, so callers can check one object.
    ''' </summary>
    Public moError As New clStdFileReaderWriter.clError
    ''' <summary>
    ''' Set only through SetSecupayContainerID; stays an empty string otherwise.
    ''' </summary>
    Private mStrSecupayContainerID As String = ""

    Public ReadOnly Property SecupayContainerID As String
        Get
            Return mStrSecupayContainerID
        End Get
    End Property

    ''' <summary>
    ''' Joins the non-empty fields in the fixed order Kto, BLZ, IBAN, BIC, with ", " between them.
    ''' For example, AccountNo 123 and BIC X with the other two empty gives "Kto 123, BIC X". With
    ''' all four empty the result is an empty string.
    ''' </summary>
    Public ReadOnly Property AccountInfo As String
        Get
            Dim strResult As String = ""
            If Not Me.AccountNo.IsEmpty Then strResult &= "Kto " & Me.AccountNo.Value
            If Not Me.BankCode.IsEmpty Then strResult &= If(String.IsNullOrEmpty(strResult), "", ", ") & "BLZ " & Me.BankCode.Value
            If Not Me.IBAN.IsEmpty Then strResult &= If(String.IsNullOrEmpty(strResult), "", ", ") & "IBAN " & Me.IBAN.Value
            If Not Me.BIC.IsEmpty Then strResult &= If(String.IsNullOrEmpty(strResult), "", ", ") & "BIC " & Me.BIC.Value
            Return strResult
        End Get
    End Property

    ''' <summary>
    ''' Leaves every field at its initial value and runs no checks, so moError stays without errors.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Eine Bankverbindung aus Bankleitzahl und Kontonummer, ohne IBAN und BIC
    ''' </summary>
    Public Sub New(InhaberAdresse As clAddress, BankAdresse As clAddress, strBankleitzahl As String, strKontonummer As String)
        ' Passes an empty IBAN, so the full constructor skips its whole verification block: only
        ' the holder name, the country code and TownAndCountry are checked, and the bank code and
        ' account number are just stored.
        Me.New(InhaberAdresse, BankAdresse, strBankleitzahl, strKontonummer, "", "", "", "", Nothing)
    End Sub

    ''' <summary>
    ''' Eine Bankverbindung beschreibt ein D+K-Konto
    ''' </summary>
    ''' <param name="InhaberAdresse">Adresse des Kontoinhabers</param>
    ''' <param name="BankAdresse">Adresse des Kontos</param>
    ''' <param name="strBankleitzahl">Bankcode</param>
    ''' <param name="strKontonummer">Kontonummer</param>
    ''' <param name="strIBAN">IBAN</param>
    ''' <param name="strBIC">BIC</param>
    ''' <param name="strObjectID">DataColumn-Eigenschaft der Verbindung</param>
    ''' <param name="strTableID">LongText-Eigenschaft der Verbindung</param>
    ''' <param name="oIcon">Icon of Bankaccount (e.g. creditcard icon)</param>
    Public Sub New(InhaberAdresse As clAddress, BankAdresse As clAddress, strBankleitzahl As String, strKontonummer As String, strIBAN As String, strBIC As String, strObjectID As String, strTableID As String, oIcon As Image)
        ' Becomes True only when an IBAN was passed and a structure exists for the bank country;
        ' it gates every derivation and format check below.
        Dim blnBankVerbindungGeprueft As Boolean = False
        ' Errors here do not stop construction; processing continues and the error simply stays in
        ' moError.
        If InhaberAdresse.NameEmpty(True) Then moError.SetError(New mimevelError("BT-10000", strInitErrorDe & "Name des Kontoinhabers fehlt!", strInitErrorEn & "accountholder is missing!"))

        ' Fills an empty TownAndCountry from ZIP_Town and Country, e.g. "12345 Town" and "X" give
        ' "12345 Town X". If either part is the "*LEER*" marker, the marker itself is stored
        ' instead of a joined text.
        If String.IsNullOrEmpty(InhaberAdresse.TownAndCountry) Then
            If String.Equals(InhaberAdresse.ZIP_Town, "*LEER*") OrElse String.Equals(InhaberAdresse.Country, "*LEER*") Then
                InhaberAdresse.TownAndCountry = "*LEER*"
            Else
                InhaberAdresse.TownAndCountry = InhaberAdresse.ZIP_Town & " " & InhaberAdresse.Country
            End If
        End If

        Me.BankAddress = BankAdresse
        Me.HolderAddress = InhaberAdresse

        ' A missing country code is recorded, but the structure lookup below still runs with it.
        If String.IsNullOrEmpty(Me.BankAddress.CountryCode) Then
            moError.SetError(New mimevelError("BT-10001", strInitErrorDe & "Länderkennzeichen des Kontos fehlt!", strInitErrorEn & "country code of bankaccount is missing!"))
        End If

        ' May return Nothing for an unknown or empty country code; it is only dereferenced later
        ' when blnBankVerbindungGeprueft is True.
        Dim oIBANStructure = BankTools.GetIBANStructure(Me.BankAddress.CountryCode)
        Dim blnBankCodeIsAccountCode As Boolean = False

        ' An IBAN with no matching country structure gives BT-10002. clBanks.KnownCountry decides
        ' whether the stricter bank code and checksum checks further down apply.
        If Not String.IsNullOrEmpty(strIBAN) Then
            If oIBANStructure Is Nothing Then
                moError.SetError(New mimevelError("BT-10002", strInitErrorDe & "Länderkennzeichen des Kontos ist ungültig!", strInitErrorEn & "country code of bankaccount is invalid!"))
            Else
                blnBankVerbindungGeprueft = True
                blnBankCodeIsAccountCode = clBanks.KnownCountry(oIBANStructure.CountryCode)
            End If
        End If

        ' Reads the configured country list and always appends CH. It splits on commas, spaces and
        ' semicolons and drops empty entries, so "AT; LI" becomes {AT, LI, CH}, and an empty
        ' setting leaves just {CH}.
        Dim LaenderMitFuehrungsnullenStr = CStr(mimevel.common.Globals.Settings.GetMimevelSetting("DTAZVLeadingZeroCountries")) & ",CH"
        Dim LaenderMitFuehrungsNullenAry As String() = LaenderMitFuehrungsnullenStr.Split({","c, " "c, ";"c}, StringSplitOptions.RemoveEmptyEntries)
        ' Picks the clTristateString set mode for bank code and account number: countries in the
        ' leading-zero list first, then countries known to clBanks, then all others. BIC and IBAN
        ' always use the same modes whatever the country.
        If LaenderMitFuehrungsNullenAry.Contains(Me.BankAddress.CountryCode) Then
            Me.BankCode.SetValue(strBankleitzahl, (clTristateString.enTristateSetValueMode.ChangeIfNotSet), False)
            Me.AccountNo.SetValue(strKontonummer, (clTristateString.enTristateSetValueMode.ChangeIfNotSet), False)
        ElseIf blnBankCodeIsAccountCode Then
            Me.BankCode.SetValue(strBankleitzahl, (clTristateString.enTristateSetValueMode.ChangeRegardingBaseValue), False)
            Me.AccountNo.SetValue(strKontonummer, (clTristateString.enTristateSetValueMode.ChangeRegardingBaseValue), False)
        Else
            Me.BankCode.SetValue(strBankleitzahl, (clTristateString.enTristateSetValueMode.AlwaysChange), False)
            Me.AccountNo.SetValue(strKontonummer, (clTristateString.enTristateSetValueMode.AlwaysChange), False)
        End If
        Me.BIC.SetValue(strBIC, (clTristateString.enTristateSetValueMode.Append), False)
        Me.IBAN.SetValue(strIBAN, (clTristateString.enTristateSetValueMode.AlwaysChange), False)

        If blnBankVerbindungGeprueft Then
            If Me.AccountNo.IsEmpty AndAlso Not Me.IBAN.IsEmpty Then
                ' The account number is derived from the IBAN before the bank code, and both
                ' before the format checks, so a value taken from the IBAN is checked like an
                ' entered one. IBANSTructure() looks the structure up again from
                ' BankAddress.CountryCode, the same key used for oIBANStructure.
                Me.AccountNo.SetValue(clBanks.SplitAccountNoFromIBAN(Me.IBAN.Value, IBANSTructure.CountryCode), clTristateString.enTristateSetValueMode.ChangeRegardingBaseValue, True)
            End If

            If Me.BankCode.IsEmpty AndAlso Not Me.IBAN.IsEmpty Then
                Me.BankCode.SetValue(clBanks.SplitBankCodeFromIBAN(Me.IBAN.Value, IBANSTructure.CountryCode), clTristateString.enTristateSetValueMode.AlwaysChange, True)
            End If

            ' Left-pads with zeros to the country's account length before matching, so a short
            ' number such as "1234" with length 10 is tested as "0000001234"; the stored value
            ' stays unpadded.
            If Not Me.AccountNo.IsEmpty Then
                If Not Regex.Match(Me.AccountNo.Value.PadLeft(IBANSTructure.AccountCodeLength, "0"c), IBANSTructure.AccountCodeCheckPattern).Success Then
                    Me.AccountNo.SetError(New mimevelError("BT-10300", "Falsches Format der Kontonummer: ({0})!", "Wrong format of accountnumber: ({0})!", Me.AccountNo.Value))
                End If
            End If

            ' Same zero padding as for the account number, using BankIDLength and
            ' BankIDCheckPattern; only the field gets an error, and the value is kept.
            If Not Me.BankCode.IsEmpty Then
                If Not Regex.Match(Me.BankCode.Value.PadLeft(IBANSTructure.BankIDLength, "0"c), IBANSTructure.BankIDCheckPattern).Success Then
                    Me.BankCode.SetError(New mimevelError("BT-10301", "Falsches Format der Bankleitzahl: ({0})!", "Wrong format of bankcode: ({0})!", Me.BankCode.Value))
                End If
            End If

            ' With no IBAN but both bank code and account number present, the IBAN is calculated
            ' through the country's account checker. An empty result marks the IBAN field with
            ' BT-10302.
            If Me.IBAN.IsEmpty AndAlso Not Me.BankCode.IsEmpty AndAlso Not Me.AccountNo.IsEmpty Then
                strIBAN = AccountChecker(oIBANStructure.CountryCode).CalculateIBAN(Me.AccountNo.Value, Me.BankCode.Value, Me.BankAddress.CountryCode, False)

                If String.IsNullOrEmpty(strIBAN) Then
                    Me.IBAN.SetError(New mimevelError("BT-10302", "IBAN kann nicht berechnet werden", "IBAN cannot be calculated."))
                Else
                    Me.IBAN.SetValue(strIBAN, (clTristateString.enTristateSetValueMode.AlwaysChange), True)
                End If
            Else
                ' Otherwise the IBAN's structure is checked with clBanks.CheckIBAN.
                If Not clBanks.CheckIBAN(Me.IBAN.Value) Then
                    Me.IBAN.SetError(New mimevelError("BT-10303", "Der Aufbau der IBAN ist nicht korrekt", "IBAN structure is incorrect."))
                End If
            End If

            ' An empty BIC is looked up from the bank code inside the IBAN, or, with no IBAN, from
            ' the entered bank code. A BIC that was given is only checked for structure.
            If Me.BIC.IsEmpty Then
                If Not Me.IBAN.IsEmpty Then
                    BIC.SetValue(AccountChecker(oIBANStructure.CountryCode).GetBIC(clBanks.SplitBankCodeFromIBAN(Me.IBAN.Value, IBANSTructure.CountryCode)),
                                (clTristateString.enTristateSetValueMode.Append), True)
                ElseIf Not Me.BankCode.IsEmpty Then
                    BIC.SetValue(BankTools.AccountChecker(IBANSTructure.CountryCode).GetBIC(Me.BankCode.Value),
                                (clTristateString.enTristateSetValueMode.Append), True)
                End If
            Else
                If Not clBanks.CheckBIC(Me.BIC.Value) Then
                    Me.BIC.SetError(New mimevelError("BT-10304", "Der Aufbau der BIC ist nicht korrekt", "BIC structure is incorrect."))
                End If
            End If

            ' Flags a bank code that differs from the one cut out of the IBAN; the comparison is
            ' an exact string match, so padding differences count.
            If Not Me.BankCode.IsEmpty AndAlso Not Me.IBAN.IsEmpty Then
                If Me.BankCode.Value <> clBanks.SplitBankCodeFromIBAN(Me.IBAN.Value, Me.IBANSTructure.CountryCode) Then
                    Me.BankCode.SetError(New mimevelError("BT-10305", "BLZ passt nicht zu der BLZ in der IBAN", "Bankcode does not match with the bankcode in the IBAN."))
                End If
            End If

            ' Only for countries known to clBanks: the bank code must exist. The account checksum
            ' is tested only when the bank code passed, so a bad bank code never also yields
            ' BT-10307.
            If blnBankCodeIsAccountCode Then
                If Not AccountChecker(oIBANStructure.CountryCode).CheckBLZ(Me.BankCode.Value) Then
                    Me.BankCode.SetError(New mimevelError("BT-10306", "Bankleitzahl existiert nicht oder hat falsches Format", "Bankcode does not exist or has wrong format."))
                ElseIf Not Me.AccountNo.IsEmpty AndAlso Not AccountChecker(oIBANStructure.CountryCode).CheckAccountNo(Me.BankCode.Value, Me.AccountNo.Value) Then
                    Me.AccountNo.SetError(New mimevelError("BT-10307", "Die Prüfsumme der Kontonummer stimmt nicht", "Checksum of accountno is not correct."))
                End If

                ' Compares only the first eight characters, so "AAAABBCCXXX" and "AAAABBCC" count
                ' as the same bank. A BIC already marked as an error is skipped.
                If Not Me.BIC.IsEmpty AndAlso Not Me.BIC.IsError AndAlso Not Me.IBAN.IsEmpty Then
                    Dim strBICforBLZinIBAN = AccountChecker(oIBANStructure.CountryCode).GetBIC(clBanks.SplitBankCodeFromIBAN(Me.IBAN.Value, IBANSTructure.CountryCode))

                    If String.IsNullOrEmpty(strBICforBLZinIBAN) Then
                        Me.BIC.SetError(New mimevelError("BT-10308", "BIC zu BLZ in IBAN nicht gefunden", "BIC for bankcode in IBAN not found"))
                    ElseIf Me.BIC.Value.Substring(0, 8) <> strBICforBLZinIBAN.Substring(0, 8) Then
                        Me.BIC.SetError(New mimevelError("BT-10309", "BIC passt nicht zu der BLZ in der IBAN", "BIC does not match with bankcode in IBAN"))
                    End If
                End If
            End If
        End If

        ' Runs whether or not verification took place, copying each field's error list into
        ' moError in the order account number, bank code, IBAN, BIC.
        For Each oField In {Me.AccountNo, Me.BankCode, Me.IBAN, Me.BIC}
            If oField.IsError Then
                moError.SetErrors(oField.mimevelErrors)
            End If
        Next

        ' These three are assigned last and unconditionally, so they are set even when errors were
        ' recorded.
        Me.ObjectID = strObjectID
        Me.TableID = strTableID
        Me.Icon = oIcon

    End Sub

    ''' <summary>
    ''' Turns each error from CheckBankAccountMimevelErrors into its message text, keeping order and
    ''' count.
    ''' </summary>
    <Obsolete("Use CheckBankAccountMimevelErrors() instead")>
    Public Shared Function CheckBankAccount(strCountry As String, strBankCode As String, strAccountNo As String, strIBAN As String, strBIC As String) As String()
        Return CheckBankAccountMimevelErrors(strCountry, strBankCode, strAccountNo, strIBAN, strBIC).ToList.Select(Function(oError) oError.getMessage()).ToArray
    End Function

    ''' <summary>
    ''' The checker is fetched before the country code is validated, so its warnings are appended at
    ''' the end even after an early exit. The leading digit in each message groups it: 1 country, 2
    ''' bank code, 3 account number, 4 IBAN, 5 BIC.
    ''' </summary>
    Public Shared Function CheckBankAccountMimevelErrors(strCountry As String, strBankCode As String, strAccountNo As String, strIBAN As String, strBIC As String) As mimevelError()
        Dim clsBanks As clBanks = AccountChecker(strCountry)
        Dim lstErrors As New List(Of mimevelError)

        Try
            ' Each Exit Try in this outer block skips all remaining checks but still reaches the
            ' warning loop at the end.
            If String.IsNullOrEmpty(strCountry) Then
                lstErrors.Add(New mimevelError("BT-10400", "1 Länderkennung ist leer.", "1 Country code is empty."))
                Exit Try
            End If

            If Not clBanks.ISLaendercode(strCountry) Then
                lstErrors.Add(New mimevelError("BT-10401", "1 Format der Länderkennung ist fehlerhaft.", "1 Wrong format of country code"))
                Exit Try
            End If

            Dim IBANStructure = GetIBANStructure(strCountry)

            If IBANStructure Is Nothing Then ' kein SEPA-Land
                lstErrors.Add(New mimevelError("BT-10402", "1 Die Länderkennung ist kein SEPA-Land.", "1 Country code is no SEPA-country."))
                Exit Try
            End If

            If Not String.IsNullOrEmpty(strBankCode) Then
                ' Element 1 of BankIdentifierPositionBBAN is taken as the required bank code
                ' length and also filled into the message.
                If IBANStructure.BankIdentifierPositionBBAN(1) <> strBankCode.Length Then
                    lstErrors.Add(New mimevelError("BT-10403", "2 Die Bankleitzahl hat für dieses Land nicht die korrekte Länge ({0} Zeichen nötig).", "2 Bankcode has incorrect length for this country ({0} characters neeeded).",
                                                   IBANStructure.BankIdentifierPositionBBAN(1)))
                Else
                    ' Reassigns strBankCode to its zero-padded form, and every later use works
                    ' with that padded text: CheckBLZ, CheckAccountNo, CalculateIBAN and the error
                    ' text.
                    strBankCode = strBankCode.PadLeft(IBANStructure.BankIDLength, "0"c)

                    If Not Regex.Match(strBankCode, IBANStructure.BankIDCheckPattern).Success Then
                        lstErrors.Add(New mimevelError("BT-10404", "2 Falsches Format der Bankleitzahl: ({0})!", "2 Wrong format of bankcode: ({0})!", strBankCode))
                    End If
                End If
            End If

            If Not String.IsNullOrEmpty(strAccountNo) Then
                ' Unlike the constructor, the account number is not padded before the pattern
                ' match; it is only rejected when longer than AccountCodeLength.
                If IBANStructure.AccountCodeLength < strAccountNo.Length Then
                    lstErrors.Add(New mimevelError("BT-10405", "3 Die Kontonummer ist für dieses Land zu lang (max. {0} Zeichen).", "3 Accountnumber for this country is to long (max. {0} digits)",
                                                   IBANStructure.AccountCodeLength.ToString))
                ElseIf Not Regex.Match(strAccountNo, IBANStructure.AccountCodeCheckPattern).Success Then
                    lstErrors.Add(New mimevelError("BT-10406", "3 Falsches Format der Kontonummer: ({0})!", "3 Wrong format of accountnumber: ({0})!", strAccountNo))
                End If
            End If

            ' Exit Try in this inner block leaves only the IBAN checks, so the bank code and BIC
            ' checks below still run after an IBAN error.
            Try
                If Not String.IsNullOrEmpty(strIBAN) Then
                    Dim strLand, strChecksum, GrundbankKontonr, strPruefIBAN As String

                    ' StartsWith compares case-sensitively, so the country code passed in must
                    ' match the IBAN's first two characters exactly.
                    If Not strIBAN.StartsWith(strCountry) Then
                        lstErrors.Add(New mimevelError("BT-10407", "4 Das Land der IBAN entspricht nicht dem Land der Kontoverbindung.", "4 Country of IBAN does not match with country of bankaccount"))
                        Exit Try
                    End If

                    If strIBAN.Length <> IBANStructure.IBANLength Then
                        lstErrors.Add(New mimevelError("BT-10408", "4 Die Länge der IBAN ist nicht korrekt ({0} Zeichen nötig).", "4 Length of IBAN is incrorrect ({0} characters are needed)", IBANStructure.IBANLength.ToString))
                        Exit Try
                    End If

                    strLand = strIBAN.Substring(0, 2).ToUpper
                    strChecksum = strIBAN.Substring(2, 2).ToUpper
                    GrundbankKontonr = strIBAN.Substring(4).ToUpper

                    ' The check digits (characters 3 and 4) must parse as an integer, e.g. "X9"
                    ' stops the IBAN checks with BT-10409.
                    If Not Integer.TryParse(strChecksum, New Integer) Then
                        lstErrors.Add(New mimevelError("BT-10409", "4 Die Prüfsumme der IBAN ist nicht numerisch.", "4 Checksum of IBAN is not numeric."))
                        Exit Try
                    End If

                    ' Builds one pattern from the country code, two digits and the bank and
                    ' account patterns. Each part pattern loses its first and last character: a
                    ' pattern like ^[0-9]{8}$ becomes [0-9]{8}, so the pieces can be joined.
                    If Not Regex.IsMatch(strIBAN, IBANStructure.CountryCode & "[0-9]{2}" & IBANStructure.BankIDCheckPattern.Substring(1, IBANStructure.BankIDCheckPattern.Length - 2) & IBANStructure.AccountCodeCheckPattern.Substring(1, IBANStructure.AccountCodeCheckPattern.Length - 2)) Then
                        lstErrors.Add(New mimevelError("BT-10423", "4 Der Aufbau der IBAN ist nicht korrekt ({0}).", "4 Structure of IBAN is not correct ({0}).", IBANStructure.CountryCode & IBANStructure.IBANStructure))
                        Exit Try
                    End If

                    ' Rearranges the IBAN as in the ISO 13616 mod-97 check: the rest of the IBAN,
                    ' then the country code, then "00" in place of the check digits, passed
                    ' through IBANCleaner.
                    strPruefIBAN = clBanks.IBANCleaner(GrundbankKontonr & strLand & "00")

                    ' The expected check digits are 98 minus the remainder modulo 97; a remainder
                    ' of 16, for example, requires check digits 82.
                    If 98 - clBanks.Modulo(strPruefIBAN, 97L) <> Integer.Parse(strChecksum) Then
                        lstErrors.Add(New mimevelError("BT-10410", "4 Die Prüfsumme der IBAN ist nicht korrekt.", "4 Checksum of IBAN is not correct."))
                    End If
                End If
            Catch ex As Exception
            End Try

            ' Existence and checksum checks need a bank code. The account checksum runs only when
            ' the bank code is known, and the IBAN comparison only when the checksum passed.
            If Not String.IsNullOrEmpty(strBankCode) Then
                If Not clsBanks.CheckBLZ(strBankCode) Then
                    lstErrors.Add(New mimevelError("BT-10411", "2 Diese Bankleitzahl ist unbekannt.", "2 Unknown bankcode."))
                ElseIf Not String.IsNullOrEmpty(strAccountNo) Then
                    If Not clsBanks.CheckAccountNo(strBankCode, strAccountNo) Then
                        lstErrors.Add(New mimevelError("BT-10412", "3 Die Prüfsumme der Kontonummer passt nicht zur Bankleitzahl.", "3 Checksum of accountnumber does not match with bank code"))
                    ElseIf Not String.IsNullOrEmpty(strIBAN) Then
                        Dim strIBANAusKonto As String

                        ' If the checker has no warnings yet, the calculated IBAN is kept so that
                        ' an empty result can be examined; otherwise the comparison uses a fresh
                        ' calculation directly.
                        If clsBanks.Warnings.MainErrors.Count = 0 Then
                            strIBANAusKonto = clsBanks.CalculateIBAN(strAccountNo, strBankCode, strCountry, False)

                            If String.IsNullOrEmpty(strIBANAusKonto) Then
                                ' in case of an empty IBAN look for the status of the data provider
                                Dim blnContinue As Boolean = False
                                ' blnContinue turns True if any warning has a code other than
                                ' BT-10007 or BT-10008. When all warnings are of those two codes,
                                ' they are cleared so they are not appended as "4 WARN" entries at
                                ' the end.
                                For Each oDataProviderError In clsBanks.Warnings.MainErrors
                                    If Not oDataProviderError.errorCode.IsAnyOf("BT-10007", "BT-10008") Then blnContinue = True
                                Next
                                If Not blnContinue Then
                                    ' stop here => data providers are not active
                                    clsBanks.Warnings.Clear()
                                End If
                            ElseIf strIBAN <> strIBANAusKonto Then
                                lstErrors.Add(New mimevelError("BT-10413", "4 Die IBAN weicht von Kontonummer und Bankleitzahl ab.", "4 IBAN differs from accountnumber and bankcode"))
                            End If
                        ElseIf strIBAN <> clsBanks.CalculateIBAN(strAccountNo, strBankCode, strCountry, False) Then
                            lstErrors.Add(New mimevelError("BT-10413", "4 Die IBAN weicht von Kontonummer und Bankleitzahl ab.", "4 IBAN differs from accountnumber and bankcode"))
                        End If
                    End If
                End If
            End If

            ' Static, so this single Regex instance is reused by every call. It describes six
            ' letters, a letter or digit 2-9, a letter other than O or a digit, and an optional
            ' one to three alphanumerics.
            Static regexIBMCorp As Regex = New Regex("[A-Z]{6,6}[A-Z2-9][A-NP-Z0-9]([A-Z0-9]{1,3}){0,1}")

            If Not String.IsNullOrEmpty(strBIC) Then
                ' The length rule comes first, so a 9-character BIC gets only BT-10414 and no
                ' character diagnostics.
                If strBIC.Length <> 8 AndAlso strBIC.Length <> 11 Then
                    lstErrors.Add(New mimevelError("BT-10414", "5 Die BIC muss 8 oder 11 Zeichen lang sein (ISO-Norm 9362).", "5 BIC must have a length of 8 or 11 characters (ISO standard 9362)."))
                ElseIf Not regexIBMCorp.IsMatch(strBIC) Then
                    ' These sub-checks uppercase their slices before matching, but the overall
                    ' pattern does not. A BIC that fails only because of lowercase letters
                    ' therefore passes each sub-check and ends in the general BT-10419.
                    If Not Regex.IsMatch(strBIC.Substring(0, 6).ToUpper, "[A-Z]{6,6}") Then
                        lstErrors.Add(New mimevelError("BT-10415", "5 Die ersten 6 Zeichen der BIC dürfen nur aus Buchstaben bestehen.", "5 The first 6 symbols of a BIC must be characters."))
                    ElseIf Not Regex.IsMatch(strBIC.Substring(6, 1).ToUpper, "[A-Z2-9]") Then
                        lstErrors.Add(New mimevelError("BT-10416", "5 Das 7. Zeichen der BIC darf nur aus Buchstaben oder den Ziffern 2-9 bestehen.", "5 The 7th symbol of a BIC must be a character or must be a digit of (2-9)."))
                    ElseIf Not Regex.IsMatch(strBIC.Substring(7, 1).ToUpper, "[A-NP-Z0-9]") Then
                        lstErrors.Add(New mimevelError("BT-10417", "5 Das 8. Zeichen der BIC darf nur aus den Buchstaben A-N, P-Z oder einer Ziffer bestehen.", "5 The 8th symbol of a BIC must be a character of A-N or P-Z or a digit."))
                    ElseIf strBIC.Length = 11 AndAlso Not Regex.IsMatch(strBIC.Substring(8, 3).ToUpper, "[A-Z0-9]{3,3}") Then
                        lstErrors.Add(New mimevelError("BT-10418", "5 Die letzten 3 Zeichen der BIC dürfen nur aus Buchstaben oder Ziffern bestehen.", "5 The last 3 symbols of a BIC must be only characters or digits."))
                    Else
                        lstErrors.Add(New mimevelError("BT-10419", "5 Der BIC entspricht nicht dem nötigen Format (ISO-Norm 9362).", "The BIC does not match with the correct format (ISO standard 9362)."))
                    End If
                ElseIf Not strBIC.Substring(4, 2).ToUpper.Equals(strCountry) Then
                    lstErrors.Add(New mimevelError("BT-10420", "5 Der in der BIC enthaltene Ländercode passt nicht zum angegebenen Land. (Zeichen 5+6=""{0}"", ISO-Norm 9362).", "5 The country code of the BIC doeas not mathch with the country (Sign 5+5""{0}"", ISO standard 9362)",
                                                   strBIC.Substring(4, 2).ToUpper))
                ElseIf Not String.IsNullOrEmpty(strIBAN) Then
                    ' The IBAN/BIC cross-check runs only when the BIC passed every earlier rule
                    ' and an IBAN is present.
                    Dim oIbanBicError = CheckIbanBicMimevelError(strIBAN, strBIC, clsBanks, strCountry)
                    If oIbanBicError IsNot Nothing Then
                        lstErrors.Add(oIbanBicError)
                    End If
                End If
            End If
        Catch ex As Exception
        End Try

        ' Every checker warning gets the "4 WARN" prefix and is added after all other errors.
        For Each clsError In clsBanks.Warnings.MainErrors
            clsError.setErrorPrefix("4 WARN")
            lstErrors.Add(clsError)
        Next

        Return lstErrors.ToArray
    End Function

    ''' <summary>
    ''' Returns Nothing when there is nothing to report. The error is returned, not thrown.
    ''' </summary>
    Public Shared Function CheckIbanBicMimevelError(strIBAN As String, strBIC As String, Optional oBanks As clBanks = Nothing, Optional strCountry As String = Nothing) As mimevelError
        Dim strCheckBic As String
        Dim oResult As mimevelError = Nothing

        ' Without a country, the first two characters of the IBAN are used as the country code.
        If String.IsNullOrEmpty(strCountry) Then
            strCountry = strIBAN.Substring(0, 2)
        End If

        If oBanks Is Nothing Then
            oBanks = BankTools.AccountChecker(strCountry)
        End If

        ' The expected BIC is asked for with the whole IBAN and the country; an empty answer means
        ' no error can be raised.
        strCheckBic = oBanks.GetBIC(strIBAN, strCountry)

        ' No error when the expected BIC equals the given one, or when the first eight characters
        ' match and the given BIC has 8 or 11 characters. For example, expected "AAAABBCCXXX" with
        ' "AAAABBCC" or "AAAABBCCYYY" passes, while "AAAABBDD" gives BT-10421.
        If Not String.IsNullOrEmpty(strCheckBic) AndAlso strCheckBic <> strBIC Then
            If strBIC.Length <> 8 OrElse strCheckBic.Substring(0, 8) <> strBIC Then
                If strBIC.Length <> 11 OrElse strCheckBic.Substring(0, 8) <> strBIC.Substring(0, 8) Then
                    oResult = New mimevelError("BT-10421", "5 Der eingegebene BIC entspricht nicht der BLZ der IBAN.", "5 BIC does not match with bankcode of IBAN.")
                End If
            End If
        End If

        Return oResult
    End Function

    ''' <summary>
    ''' If the structure does not contain neither IBAN nor accountno and bankcode => Empty
    ''' </summary>
    ''' <returns>If bankaccount is empty</returns>
    Public Function IsEmpty() As Boolean
        ' True only when all four account fields are empty; LEI, the addresses and the Secupay ID
        ' are not considered.
        If Me.AccountNo.IsEmpty AndAlso Me.BankCode.IsEmpty AndAlso Me.IBAN.IsEmpty AndAlso Me.BIC.IsEmpty Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Legt die Secu:Pay-Wallet-ID fest
    ''' </summary>
    ''' <param name="strSecupayContainerId">The Secupay-Wallet-ID</param>
    Public Sub SetSecupayContainerID(strSecupayContainerId As String)
        ' Stores the ID and replaces the four account fields with new instances; LEI is left
        ' unchanged. References to the old field objects held elsewhere keep their values.
        mStrSecupayContainerID = strSecupayContainerId
        BIC = New clTristateString
        IBAN = New clTristateString
        AccountNo = New clTristateString
        BankCode = New clTristateString
    End Sub

    Public Function GetHolder() As clTristateString
        ' The function name serves as the result variable. Its value is the holder's name set
        ' through ChangeIfEmptyOrSubset, with NameEmpty(False) passed as the third argument.
        GetHolder = New clTristateString
        GetHolder.SetValue(HolderAddress.Name, (clTristateString.enTristateSetValueMode.ChangeIfEmptyOrSubset), HolderAddress.NameEmpty(False))
        ' An empty result is still returned but carries BT-10310, so callers must check its error
        ' state.
        If GetHolder.IsEmpty Then
            GetHolder.SetError(New mimevelError("BT-10310", "Name des Kontoinhabers fehlt!", "Name of accountholder not set!"))
        End If
    End Function

    Private Function IBANSTructure() As clIBANCountries.clIBANCountryStructure
        ' Looked up again on every call from the current BankAddress.CountryCode, so it follows
        ' later changes to BankAddress and returns Nothing for unknown countries.
        Return BankTools.GetIBANStructure(BankAddress.CountryCode)
    End Function


End Class
