' Keeps a bank directory for one country, sorted by bank code, and looks banks up by bank code,
' BIC, postcode and name; it also offers shared IBAN and BIC helpers. GetAccountChecker hands out
' one instance per country, created on first request. The AT and CH subclasses fill themselves in
' their constructors from embedded text files. They collect rows in a SortedList so the list ends
' up ordered by bank code, which Item needs for its binary search. IBAN building and checking both
' use IBANCleaner to turn letters into digits and Modulo to take the remainder of that long digit
' string step by step.
Imports System.IO
Imports System.Text.RegularExpressions
Imports garveLin.Net.Tools

Public Class clBanks
    Inherits Generic.List(Of clBankEntry)

    Protected Const mstrPseudokontoWarningDE As String = "Kontonummer ist ein Pseudokonto, die IBAN wurde dementsprechend gesetzt"
    Protected Const mstrPseudokontoWarningEN As String = "Accountno as a pseudoaccount, IBAN was analogous set for it."

    ''' <summary>
    ''' Warnings collected for callers, exposed read-only through Warnings.
    ''' </summary>
    Protected moWarnings As New clStdFileReaderWriter.clError

    ''' <summary>
    ''' Only the four listed codes count as known; they are the codes that get a country subclass in
    ''' GetAccountChecker.
    ''' </summary>
    Public Shared Function KnownCountry(strCountry As String) As Boolean
        Return strCountry.IsOneOf("DE", "AT", "CH", "LI")
    End Function

    ''' <summary>
    ''' Each Static local is built once, on the first call for that country, and the same instance
    ''' is returned afterwards, so a country's file is loaded at most once. CH and LI share one
    ''' instance. Any other code gets an empty clBanks whose CheckBLZ and CheckAccountNo accept
    ''' everything.
    ''' </summary>
    Public Shared Function GetAccountChecker(strCountry As String) As clBanks
        Select Case strCountry
            Case "DE" : Static cBanksDE As New clBanksDE : Return cBanksDE
            Case "AT" : Static cBanksAT As New clBanksAT : Return cBanksAT
            Case "CH", "LI" : Static cBanksCH As New clBanksCH : Return cBanksCH
            Case Else : Static cBanks As New clBanks : Return cBanks
        End Select
    End Function

    Public ReadOnly Property Warnings As clStdFileReaderWriter.clError
        Get
            Return moWarnings
        End Get
    End Property

    ''' <summary>
    ''' Entries compare by BLZ alone, so a head office and its branches with the same BLZ compare as
    ''' equal.
    ''' </summary>
    Structure clBankEntry
        Implements IComparable(Of clBankEntry)
        Public BLZ As String
        Public Zweigstelle As Boolean
        Public KreditInstitut As String
        Public PLZ_Ort As String
        Public BIC As String
        Public CheckTypeID As String
        Public IBANCalculationMethode As String
        Public Function CompareTo(other As clBankEntry) As Integer Implements System.IComparable(Of clBankEntry).CompareTo
            Return String.Compare(BLZ, other.BLZ)
        End Function
    End Structure

    ''' <summary>
    ''' Needs the list sorted by BLZ. BinarySearch may land on any row of a run with equal BLZ. If
    ''' it lands on a branch, the loop steps back while the row before has the same BLZ, and stops
    ''' at the first non-branch row. Example: rows [X head, X branch, X branch] and a hit at 2 step
    ''' back to 1, then 0, which is returned. With no hit, an empty entry with all fields Nothing
    ''' comes back, so callers test its BLZ.
    ''' </summary>
    Public Function Item(strBLZ As String) As clBankEntry

        Dim de As New clBankEntry
        de.BLZ = strBLZ

        Dim i = Array.BinarySearch(Me.ToArray(), de)
        If i >= 0 Then
            Do While MyBase.Item(i).Zweigstelle AndAlso i > 0
                If MyBase.Item(i - 1).BLZ = strBLZ Then
                    i -= 1
                Else
                    Exit Do
                End If
            Loop
            Return MyBase.Item(i)
        Else
            Return New clBankEntry
        End If
    End Function

    Public Overridable Function GetBIC(strBLZ As String) As String
        Return Item(strBLZ).BIC
    End Function

    ''' <summary>
    ''' Cuts the bank code out of the IBAN using the country's layout, then looks it up; an unknown
    ''' bank code yields Nothing.
    ''' </summary>
    Public Overridable Function GetBIC(strIBAN As String, strCountryCode As String) As String
        Dim strBankCode = SplitBankCodeFromIBAN(strIBAN, strCountryCode)
        Return Item(strBankCode).BIC
    End Function

    ''' <summary>
    ''' Linear scan with an exact, case-sensitive BIC match. The first entry in list order that also
    ''' has a BLZ wins; Nothing if none.
    ''' </summary>
    Public Overridable Function GetBLZ(strBIC As String) As String
        For Each clBank As clBankEntry In Me
            If String.Equals(strBIC, clBank.BIC) AndAlso Not String.IsNullOrEmpty(clBank.BLZ) Then
                Return clBank.BLZ
            End If
        Next

        Return Nothing
    End Function

    Public Overridable Function GetBankName(strBIC As String) As String
        For Each clBank As clBankEntry In Me
            If String.Equals(strBIC, clBank.BIC) AndAlso Not String.IsNullOrEmpty(clBank.KreditInstitut) Then
                Return clBank.KreditInstitut
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' An entry matches in two ways. Either its postcode/town starts with strPLZ and strName starts
    ''' with the first word of the bank name, or strName starts with the whole bank name, whatever
    ''' the postcode. Both tests ignore case, and the first match in list order wins. Example: an
    ''' entry named "Sparkasse Nord" at "1010 Wien" matches strPLZ "1010" with strName "sparkasse
    ''' süd".
    ''' </summary>
    Public Overridable Function GetBLZ(strPLZ As String, strName As String) As String
        For Each clBank As clBankEntry In Me
            If clBank.PLZ_Ort.StartsWith(strPLZ) Then
                Dim Banknames = clBank.KreditInstitut.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
                If strName.ToLower.StartsWith(Banknames(0).ToLower) Then
                    Return clBank.BLZ
                End If
            End If
            If strName.ToLower.StartsWith(clBank.KreditInstitut.ToLower) Then
                Return clBank.BLZ
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Base versions accept any input; the country subclasses override them.
    ''' </summary>
    Public Overridable Function CheckBLZ(strBLZ As String) As Boolean
        Return True
    End Function

    Public Overridable Function CheckAccountNo(strBLZ As String, strAccountNo As String) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Unless bIgnoreError is set, the country's checker must accept the account first, otherwise
    ''' the result is empty. Bank code and account are zero-padded to the country's fixed lengths,
    ''' and the check digits go between the country code and the BBAN. Example: with an account
    ''' length of 10, account "1234" becomes "0000001234".
    ''' </summary>
    Public Overridable Function CalculateIBAN(strAccountNo As String, strBankCode As String, strCountryCode As String, Optional bIgnoreError As Boolean = False) As String
        'if bIgnoreError then do not check account, just calculate an IBAN
        If Not bIgnoreError Then
            If Not AccountChecker(strCountryCode).CheckAccountNo(strBankCode, strAccountNo) Then Return String.Empty
        End If
        Dim [structure] = GetIBANStructure(strCountryCode)
        If [structure] IsNot Nothing Then
            Dim strBBAN As String = strBankCode.PadLeft([structure].BankIDLength, "0"c) & strAccountNo.PadLeft([structure].AccountCodeLength, "0"c)
            ' Letters in alphanumeric BBANs must be turned into digits before the remainder can be
            ' taken.
            Dim strChecksum As String = CalculateCheckSum([structure].CountryCode, IBANCleaner(strBBAN))
            Return [structure].CountryCode & strChecksum & strBBAN
        Else
            Return String.Empty
        End If
    End Function

    ''' <summary>
    ''' Appends the country letters as digits and "00" to the BBAN and takes the remainder r mod 97.
    ''' The check digits are 98 - r, zero-padded to two places. Example: r = 90 gives "08" and r = 3
    ''' gives "95". Since r lies in 0..96, the result is always 02..98.
    ''' </summary>
    Friend Shared Function CalculateCheckSum(strCountryCode As String, strBBAN As String) As String
        Dim strCs As String = "00"

        Dim i As Integer
        i = Modulo(strBBAN & IBANCleaner(strCountryCode) & strCs, 97)

        If 98 - i <= 9 Then
            strCs = "0" & Convert.ToString(98 - i)
        Else
            strCs = Convert.ToString(98 - i)
        End If

        Return strCs
    End Function

    ''' <summary>
    ''' Uppercases, then replaces A..Z with 10..35. Example: "DE" becomes "1314". Digits and other
    ''' characters stay as they are. The numbers put in contain no letters, so later passes never
    ''' change them.
    ''' </summary>
    Public Shared Function IBANCleaner(strIBAN As String) As String

        strIBAN = strIBAN.ToUpper()

        For x As Integer = Asc("A") To Asc("Z")
            Dim i As Integer = x - Asc("A") + 10
            Dim strChr As String = Chr(x).ToString()
            strIBAN = strIBAN.Replace(strChr, i.ToString())
        Next

        Return strIBAN
    End Function

    ''' <summary>
    ''' Long division over a decimal string, so digit strings longer than a Long can be reduced.
    ''' Digits are added to the carried remainder until the value reaches the divisor, and then only
    ''' the remainder is kept. Trace for "1000" mod 97: "1", "10" and "100" reach 97 at "100",
    ''' leaving remainder 3 and restart index 3. The final "0" is then appended to make "30", which
    ''' is returned.
    ''' </summary>
    Public Shared Function Modulo(strModulus As String, nTeiler As Long) As Integer
        Dim i As Integer
        Dim lngQuotient As Long
        Dim lngRest As Long
        Dim lngNewNumber As Long
        Dim strNewNumber As String = ""
        Dim strQuotient As String = ""

        strModulus = IBANCleaner(strModulus)

        i = 0
        Dim x As Integer = 0

        While x <= strModulus.Length - 1

            lngNewNumber = Integer.Parse(strNewNumber & strModulus.Substring(i, x - i + 1))

            If lngNewNumber >= nTeiler Then

                lngQuotient = lngNewNumber \ nTeiler

                lngRest = lngNewNumber - (lngQuotient * nTeiler)

                strNewNumber = lngRest.ToString()
                strQuotient += lngQuotient.ToString()
                i = (x + 1)
                x = i
            Else

                If strQuotient <> "" Then strQuotient += "0"
                x += 1
            End If
        End While

        ' Digits read since the last reduction are below the divisor, so carried remainder plus
        ' those digits is the final remainder. Substring at the very end adds nothing.
        If i <= strModulus.Length Then strNewNumber += strModulus.Substring(i)

        Return Integer.Parse(strNewNumber)
    End Function

    ''' <summary>
    ''' The length check plus the two-letter pattern make this a full match of two ASCII letters, in
    ''' either case.
    ''' </summary>
    Public Shared Function ISLaendercode(strCode As String) As Boolean

        If strCode.Length <> 2 Then Return False

        strCode = strCode.ToUpper()

        Return Regex.IsMatch(strCode, "[A-Z][A-Z]")
    End Function

    ''' <summary>
    ''' Strips the country code and check digits. Input shorter than the country's IBAN length gives
    ''' "", and longer input passes through whole.
    ''' </summary>
    Public Shared Function GetBBAN(strIBAN As String, strCountryCode As String) As String
        Dim cs As clIBANCountries.clIBANCountryStructure = GetIBANStructure(strCountryCode)

        If strIBAN.Length < cs.IBANLength Then Return ""

        Return strIBAN.Substring(4, strIBAN.Length - 4)

    End Function

    ''' <summary>
    ''' Takes BankIdentifierPositionBBAN(1) characters from the 1-based position
    ''' BankIdentifierPositionBBAN(0) of the BBAN, then zero-pads them to BBANLength -
    ''' AccountCodeLength. An unknown country or a too-short IBAN gives "".
    ''' </summary>
    Public Shared Function SplitBankCodeFromIBAN(strIBAN As String, strCountryCode As String) As String

        Dim cs As clIBANCountries.clIBANCountryStructure = GetIBANStructure(strCountryCode)

        If (cs IsNot Nothing) Then

            Dim strBBAN As String = GetBBAN(strIBAN, strCountryCode)
            If strBBAN.Length >= cs.IBANLength - 4 Then
                Return strBBAN.Substring(cs.BankIdentifierPositionBBAN(0) - 1, cs.BankIdentifierPositionBBAN(1)).PadLeft(cs.BBANLength - cs.AccountCodeLength, "0"c)

            End If
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Skips the bank ID and any branch ID, and pads the rest to the country's account length. A
    ''' BBAN that is too short gives "".
    ''' </summary>
    Public Shared Function SplitAccountNoFromIBAN(strIBAN As String, strCountryCode As String) As String

        Dim cs As clIBANCountries.clIBANCountryStructure = GetIBANStructure(strCountryCode)

        Dim strBBAN As String = GetBBAN(strIBAN, strCountryCode)
        If strBBAN.Length < cs.IBANLength - 4 Then
            Return ""
        ElseIf cs.BranchIDLength = 0 Then
            Return strBBAN.Substring(cs.BankIDLength, strBBAN.Length - cs.BankIDLength).PadLeft(cs.AccountCodeLength, "0"c)
        Else
            Return strBBAN.Substring(cs.BankIDLength + cs.BranchIDLength, strBBAN.Length - cs.BankIDLength - cs.BranchIDLength).PadLeft(cs.AccountCodeLength, "0"c)
        End If
    End Function

    ''' <summary>
    ''' Checks in order: overall length 5..34, a known country from the first two characters, that
    ''' country's exact length, a pattern check, then the mod-97 check digits. Any exception is
    ''' rethrown wrapped with error code BT-10004. Anything not proven valid gives False.
    ''' </summary>
    Public Shared Function CheckIBAN(strIBAN As String) As Boolean
        Try
            If String.IsNullOrEmpty(strIBAN) Then Return False
            If strIBAN.Length > 34 OrElse strIBAN.Length < 5 Then Return False

            Dim cs = GetIBANStructure(strIBAN.Substring(0, 2))

            If cs Is Nothing Then Return False

            'Laenge ok ?
            If strIBAN.Length <> cs.IBANLength Then Return False

            'Zeichen ok ?
            If Not Regex.IsMatch(strIBAN, cs.CountryCode & "[0-9]{2}" & cs.BankIDCheckPattern.Substring(1, cs.BankIDCheckPattern.Length - 2) & cs.AccountCodeCheckPattern.Substring(1, cs.AccountCodeCheckPattern.Length - 2)) Then Return False

            'Pruefsumme ok ?
            Dim strCountryCode As String = strIBAN.Substring(0, 2).ToUpper()
            Dim strChecksum As String = strIBAN.Substring(2, 2).ToUpper()
            ' Moves country and check digits to the end with the check digits set to "00".
            ' Example: "DE89…" becomes BBAN + "1314" + "00" before the remainder.
            Dim strNewIBAN As String = IBANCleaner(strIBAN.Substring(4).ToUpper() & strCountryCode & "00")

            If 98 - Modulo(strNewIBAN, 97) = Integer.Parse(strChecksum) Then Return True

        Catch ex As Exception
            Throw New mimevel.common.Exceptions.MimevelException("BT-10004", "CheckIBAN: Programmfehler bei überprüfen der IBAN!", "CheckIBAN: Programmerror in IBAN validation!", ex)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Accepts 8 or 11 characters: six letters in either case, then a location code whose first
    ''' character is an uppercase letter or 2-9 and whose second is not "O", then an optional
    ''' three-character branch code.
    ''' </summary>
    Public Shared Function CheckBIC(strBIC As String) As Boolean

        If String.IsNullOrEmpty(strBIC) Then Return False

        Return Regex.IsMatch(strBIC, "^[a-zA-Z]{6}[A-Z2-9][A-NP-Z0-9]($|[a-zA-Z0-9]{3}$)")
    End Function

    ''' <summary>
    ''' Only the first eight characters count, so "ABCDEFGH" equals "ABCDEFGHXXX". The comparison is
    ''' case-sensitive.
    ''' </summary>
    Public Shared Function CompareBIC(BIC1 As String, BIC2 As String) As Boolean
        If String.IsNullOrEmpty(BIC1) OrElse BIC1.Length < 8 Then Return False
        If String.IsNullOrEmpty(BIC2) OrElse BIC2.Length < 8 Then Return False

        Return Left(BIC1, 8) = Left(BIC2, 8)
    End Function

    ''' <summary>
    ''' The length minimum of 11 counts spaces; the comparison itself drops spaces and is
    ''' case-sensitive.
    ''' </summary>
    Public Shared Function CompareIBAN(IBAN1 As String, IBAN2 As String) As Boolean
        If String.IsNullOrEmpty(IBAN1) OrElse IBAN1.Length < 11 Then Return False
        If String.IsNullOrEmpty(IBAN2) OrElse IBAN2.Length < 11 Then Return False

        Return IBAN1.Replace(" ", "") = IBAN2.Replace(" ", "")
    End Function

    ''' <summary>
    ''' If either number has up to 10 characters, both are zero-padded to 10, so "1234" equals
    ''' "0000001234". If both are longer, they are compared as they stand.
    ''' </summary>
    Public Shared Function CompareKontoNr(Kto1 As String, Kto2 As String) As Boolean
        If String.IsNullOrEmpty(Kto1) Then Return False
        If String.IsNullOrEmpty(Kto2) Then Return False

        If Kto1.Length <= 10 OrElse Kto2.Length <= 10 Then
            Return Kto1.PadLeft(10, "0"c) = Kto2.PadLeft(10, "0"c)
        Else
            Return Kto1 = Kto2
        End If
    End Function

    ''' <summary>
    ''' Two empty or null values count as different.
    ''' </summary>
    Public Shared Function CompareString(Kto1 As String, Kto2 As String) As Boolean
        If String.IsNullOrEmpty(Kto1) Then Return False
        If String.IsNullOrEmpty(Kto2) Then Return False

        Return Kto1 = Kto2
    End Function

End Class

''' <summary>
''' Loads the embedded AT_Banks.txt once, on construction.
''' </summary>
Public Class clBanksAT
    Inherits clBanks
    Sub New()
        Fill("AT_Banks.txt", enFileArt.EMBEDDED_RESSOURCE)

    End Sub

    ''' <summary>
    ''' Semicolon-separated rows. Column 0 "Filiale" marks a branch, column 2 is the BLZ, 6 the
    ''' name, 12 and 11 postcode and town, 18 the BIC; quotes are trimmed. The key is BLZ, "/", then
    ''' "0" for a head office or "1" for a branch, then column 1. This sorts by BLZ with head
    ''' offices first. Short rows and duplicate keys throw and are skipped, and a failure to read
    ''' the file leaves the list empty.
    ''' </summary>
    Private Sub Fill(strFileName As String, FileArt As enFileArt)
        Try

            Dim sr As StreamReader = GetReader(strFileName, FileArt)

            Dim banken As New SortedList(Of String, clBankEntry)

            While Not sr.EndOfStream
                Dim vzeile As String() = sr.ReadLine.Split({";"c}, StringSplitOptions.None)
                Try
                    Dim bankentry As clBankEntry = Nothing
                    bankentry.BLZ = vzeile(2).Trim(""""c)
                    bankentry.KreditInstitut = vzeile(6).Trim(""""c)
                    bankentry.PLZ_Ort = vzeile(12).Trim(""""c) & " " & vzeile(11).Trim(""""c)
                    bankentry.BIC = vzeile(18).Trim(""""c)
                    bankentry.Zweigstelle = vzeile(0) = "Filiale"
                    banken.Add((bankentry.BLZ & "/" & If(bankentry.Zweigstelle, "1", "0") & vzeile(1)), bankentry)

                Catch ex As Exception
                    'Zeilen, die keine Bank enthalten, duerfen hier aussortiert werden
                End Try
            End While
            sr.Close()

            ' Values come out in key order, which gives Item its BLZ-sorted list.
            Me.AddRange(banken.Values)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Item returns an entry with no BLZ when the code is unknown.
    ''' </summary>
    Public Overrides Function CheckBLZ(strBLZ As String) As Boolean
        Return Not String.IsNullOrEmpty(Item(strBLZ).BLZ)
    End Function

End Class

''' <summary>
''' Loads the embedded CH_Banks.txt, which is also used for LI.
''' </summary>
Public Class clBanksCH
    Inherits clBanks
    Sub New()
        Fill("CH_Banks.txt", enFileArt.EMBEDDED_RESSOURCE)

    End Sub

    Private Sub Fill(strFileName As String, FileArt As enFileArt)
        Try
            ' Fixed-width records: each group is one column of fixed width, so only lines of
            ' exactly the summed width match.
            Dim oRegex As New Regex("^(.{2})(.{5})(.{4})(.{5})(.{6})(.{5})(.{1})(.{8})(.{1})(.{1})(.{1})(.{15})(.{60})(.{35})(.{35})(.{10})(.{35})(.{18})(.{18})(.{5})(.{2})(.{12})(.{14})$")

            Dim banken As New SortedList(Of String, clBankEntry)
            Dim oSr = GetReader(strFileName, FileArt)

            While Not oSr.EndOfStream()
                Dim strOrigLine As String = oSr.ReadLine()
                Dim oMatch = oRegex.Match(strOrigLine)
                Try
                    Dim clBank As clBankEntry = Nothing

                    If CType(oMatch.Groups(4).Value.ToString.Trim, Object) Is CType(String.Empty, Object) Then
                        clBank.BLZ = oMatch.Groups(2).Value.ToString.Trim
                    Else
                        clBank.BLZ = oMatch.Groups(4).Value.ToString.Trim
                    End If
                    ' Five-digit padding makes stored codes line up with the padding in CheckBLZ
                    ' and GetBIC below.
                    clBank.BLZ = clBank.BLZ.PadLeft(5, "0"c)
                    clBank.KreditInstitut = oMatch.Groups(13).ToString.Trim
                    clBank.PLZ_Ort = oMatch.Groups(16).ToString.Trim & " " & oMatch.Groups(17).ToString.Trim
                    clBank.BIC = oMatch.Groups(23).ToString.Trim
                    ' A group 3 value of "000" marks the head office; any other value marks a
                    ' branch.
                    clBank.Zweigstelle = oMatch.Groups(3).ToString <> "000"

                    ' Sorting by BLZ and then group 3 puts "000" head offices before their
                    ' branches. The whole line is appended to keep keys unique, and a repeated
                    ' line throws and is skipped.
                    banken.Add(clBank.BLZ & "/" & oMatch.Groups(3).ToString & "/" & strOrigLine, clBank)

                Catch ex As Exception
                    'Zeilen, die keine Bank enthalten, duerfen hier aussortiert werden
                End Try
            End While

            oSr.Close()

            Me.AddRange(banken.Values)

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Padding lets short input such as "100" find the stored "00100".
    ''' </summary>
    Public Overrides Function CheckBLZ(strBLZ As String) As Boolean
        Return Not String.IsNullOrEmpty(Item(strBLZ.PadLeft(5, "0"c)).BLZ)
    End Function

    Public Overrides Function GetBIC(strBLZ As String) As String
        Return Item(strBLZ.PadLeft(5, "0"c)).BIC
    End Function

End Class
