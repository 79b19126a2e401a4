' Shared helpers for the bank tools, gathered in one module whose members callers use without
' qualification. Two module-level caches are filled on first use and then reused: the IBAN country
' structures behind GetIBANStructure and the per-country clBanks instances behind AccountChecker.
' clAddress routes every text setter through Clean and derives its country name from the IBAN
' structure lookup. The bank-workday functions all rest on IsBankWorkDay:
' GetNextPossibleBankWorkDay snaps a date onto a workday, and ShiftDateByBankWorkDays and
' CountBankWorkDays step one calendar day at a time, counting only days it accepts. The remaining
' functions read embedded resources and format dates and padded strings.
Imports System.IO
Imports mimevel.common.Exceptions
Imports System.Reflection
Imports mimevel.common.vb
Imports System.ComponentModel
Imports mimevel.common.Types
Imports mimevel.common

Public Module mdBankToolGlobal

    Public Const SEPA_RAPIDMONEYTRANSFER As String = "URGP"
    Public Const LEER As String = "*LEER*"

    Public Const txtDEBanks As String = "DE_Banks.txt"
    Public Const txtATBanks As String = "AT_Banks.txt"
    Public Const txtCHBanks As String = "CH_Banks.txt"

    Public Const txtIBANRegistry As String = "IBANRegistry.txt"

    Public Enum enFileArt
        EMBEDDED_RESSOURCE
        FILE
    End Enum

    ''' <summary>
    ''' Stays Nothing until the first GetIBANStructure call creates it, after which every lookup
    ''' reuses the same instance.
    ''' </summary>
    Private mIBANStructures As clIBANCountries
    ''' <summary>
    ''' Returns Nothing for a country key that clIBANCountries does not contain, so callers must
    ''' check the result before using it.
    ''' </summary>
    ReadOnly Property GetIBANStructure(strCountry As String) As clIBANCountries.clIBANCountryStructure
        Get
            If mIBANStructures Is Nothing Then
                mIBANStructures = New clIBANCountries
            End If

            If mIBANStructures.ContainsKey(strCountry) Then
                Return mIBANStructures(strCountry)
            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' Every string setter passes its value through Clean before storing it, so a getter returns
    ''' the cleaned form rather than the text assigned. Birth is stored unchanged.
    ''' </summary>
    Class clAddress
        Dim BirthDate As Nullable(Of Date)
        Public Property Birth As Nullable(Of Date)
            Get
                Return BirthDate
            End Get
            Set(ByVal value As Nullable(Of Date))
                BirthDate = value
            End Set
        End Property

        Dim mName1 As String
        Property Name1 As String
            Get
                Return mName1
            End Get
            Set(ByVal value As String)
                mName1 = Clean(value)
            End Set
        End Property
        Dim mName2 As String
        Property Name2 As String
            Get
                Return mName2
            End Get
            Set(ByVal value As String)
                mName2 = Clean(value)
            End Set
        End Property
        Dim mStrasse As String
        Property Street As String
            Get
                Return mStrasse
            End Get
            Set(ByVal value As String)
                mStrasse = Clean(value)
            End Set
        End Property
        Dim mPLZ_Ort As String
        Property ZIP_Town As String
            Get
                Return mPLZ_Ort
            End Get
            Set(ByVal value As String)
                mPLZ_Ort = Clean(value)
            End Set
        End Property
        Dim Town As String
        Property Ort As String
            Get
                Return Town
            End Get
            Set(ByVal value As String)
                Town = Clean(value)
            End Set
        End Property
        Dim PostalCode As String
        Property PLZ As String
            Get
                Return PostalCode
            End Get
            Set(ByVal value As String)
                PostalCode = Clean(value)
            End Set
        End Property
        Dim LegalEntityIdentifier As String
        Property LEI As String
            Get
                Return LegalEntityIdentifier
            End Get
            Set(ByVal value As String)
                LegalEntityIdentifier = Clean(value)
            End Set
        End Property
        Dim mLänderkennzeichen As String
        Property CountryCode As String
            Get
                Return mLänderkennzeichen
            End Get
            Set(ByVal value As String)
                mLänderkennzeichen = Clean(value)
            End Set
        End Property

        ''' <summary>
        ''' Derived on each read and never stored: it returns Nothing when CountryCode is empty or
        ''' when GetIBANStructure has no entry for it.
        ''' </summary>
        ReadOnly Property Country As String
            Get
                If String.IsNullOrEmpty(CountryCode) Then Return Nothing
                Dim objIBANStruktur = GetIBANStructure(CountryCode)
                If objIBANStruktur IsNot Nothing Then
                    Return objIBANStruktur.Country
                Else
                    Return Nothing
                End If
            End Get
        End Property

        ''' <summary>
        ''' Declared Friend, so code in the same assembly can write this field directly and skip the
        ''' Clean call made by the TownAndCountry setter.
        ''' </summary>
        Friend mTownAndCountry As String
        Property TownAndCountry As String
            Get
                Return mTownAndCountry
            End Get
            Set(ByVal value As String)
                mTownAndCountry = Clean(value)
            End Set
        End Property

        Dim mOptionalForename As String
        Property OptionalForename As String
            Get
                Return mOptionalForename
            End Get
            Set(ByVal value As String)
                mOptionalForename = Clean(value)
            End Set
        End Property

        Dim mOptionalSurname As String
        Property OptionalSurname As String
            Get
                Return mOptionalSurname
            End Get
            Set(ByVal value As String)
                mOptionalSurname = Clean(value)
            End Set
        End Property

        Dim mCityOfBirth As String
        Property CityOfBirth As String
            Get
                Return mCityOfBirth
            End Get
            Set(ByVal value As String)
                mCityOfBirth = Clean(value)
            End Set
        End Property

        Dim mCountryOfBirth As String
        Property CountryOfBirth As String
            Get
                Return mCountryOfBirth
            End Get
            Set(ByVal value As String)
                mCountryOfBirth = Clean(value)
            End Set
        End Property

        ''' <summary>
        ''' Prefers the main name lines and falls back to the optional names only when Name1 and
        ''' Name2 together trim to nothing. For example, Name1 "Shop" and Name2 "" give "Shop".
        ''' Empty main lines with OptionalForename "A" and OptionalSurname "B" give "A B".
        ''' </summary>
        ReadOnly Property Name As String
            Get
                If Trim(Name1 & Name2) = "" Then
                    Return Trim(OptionalForename & " " & OptionalSurname)
                Else
                    Return Trim(Name1 & " " & Name2)
                End If
            End Get
        End Property

        ''' <summary>
        ''' With the default argument, a value in either the main or the optional names makes the
        ''' result False. Passing False makes only Name1 and Name2 count.
        ''' </summary>
        ReadOnly Property [NameEmpty](Optional ByVal bIncludeOptionalNames As Boolean = True) As Boolean
            Get
                If Trim(Name1 & Name2) <> "" Then Return False
                If bIncludeOptionalNames AndAlso Trim(OptionalForename & OptionalSurname) <> "" Then Return False

                Return True
            End Get
        End Property

        ''' <summary>
        ''' True when the named part is empty; Address-1 is the name line.
        ''' </summary>
        Public Function HasNot(strPart As String) As Boolean
            ' Any other value throws, including Nothing, which VB string comparison treats as an
            ' empty string.
            If strPart <> "Address-1" Then Throw New ArgumentException(strPart)
            Return NameEmpty()
        End Function

    End Class

    ''' <summary>
    ''' Extends the common tristate string with a free-form Type and an error list. Both CompareTo
    ''' overrides only forward to the base class, so ordering is unchanged.
    ''' </summary>
    Class clTristateString
        Inherits mimevel.common.clTristateString
        Implements IComparable, IComparable(Of mimevel.common.clTristateString)

        Public Overrides Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
            Return MyBase.CompareTo(obj)
        End Function

        Public Overrides Function CompareTo1(other As mimevel.common.clTristateString) As Integer Implements IComparable(Of mimevel.common.clTristateString).CompareTo
            Return MyBase.CompareTo1(other)
        End Function

        Dim _Type As String
        Public Property Type() As String
            Get
                Return _Type
            End Get
            Set(ByVal value As String)
                _Type = value
            End Set
        End Property

        ''' <summary>
        ''' SetError only appends and nothing here removes entries, so IsError stays True once any
        ''' error has been recorded.
        ''' </summary>
        Public mimevelErrors As New List(Of mimevel.common.csharp.MimevelError)

        Public Function IsError() As Boolean
            Return mimevelErrors.Count > 0
        End Function

        Public Sub SetError(xError As mimevel.common.csharp.MimevelError)
            mimevelErrors.Add(xError)
        End Sub

    End Class

    Public Enum enQSumType
        PRIMITIVE
        COMPLEX
    End Enum

    Public Enum enWeisungsschlüsselDTAZV
        LEER = 0
        BENONLY = 1
        CHEQUE = 2
        HOLD = 4
        PHON = 6
        TELE = 7
        PHONBEN = 9
        TELEBEN = 10
        CORPTRAD = 11
        INTRACOM = 12
        DEMGegenwertzahlung = 90
        EURGegenwertzahlung = 91
        BeträgeInAuftragswährung = 95
    End Enum

    Public Enum enKostenverrechnungsschlüsselDTAZV
        <Description("Gebühr geteilt")> GETEILTE_GEBÜHREN = 0
        <Description("Gebühr zul. AG")> ALL_GEBÜHREN_TO_AUFTRAGGEBER = 1
        <Description("Gebühr zul. Empf. (ab 2018 im EWR UNGÜLTIG)")> ALL_GEBÜHREN_TO_EMPFÄNGER = 2
    End Enum

    Public Enum enKennzeichenZahlungsartDTAZV
        STANDARDÜBERMITTLUNG = 0
        TELEXZAHLUNG = 10
        INTERNATIONALESTANDARDÜBERWEISUNG = 15 'kann nur von außen abgeleitet werden.
    End Enum

    ''' <summary>
    ''' Each member's value equals the count its name spells out, from 0 to 8, so a count in that
    ''' range converts directly to the matching member.
    ''' </summary>
    Public Enum enErweiterungskennzeichenDTAZV
        KEIN_MELDETEIL = 0
        MELDETEIL_EIN = 1
        MELDETEILE_ZWEI = 2
        MELDETEILE_DREI = 3
        MELDETEILE_VIER = 4
        MELDETEILE_FÜNF = 5
        MELDETEILE_SECHS = 6
        MELDETEILE_SIEBEN = 7
        MELDETEILE_ACHT = 8
    End Enum

    Public Enum enBundeslandDTAZV
        NONE = 0
        BADENWUERTTEMBERG = 13
        BAYERN = 11
        BERLIN = 1
        BRANDENBURG = 42
        BREMEN = 14
        HAMBURG = 24
        HESSEN = 12
        MECKLENBURGVORPOMMERN = 41
        NIEDERSACHSEN = 21
        NORDREIHNWESTFALEN = 22
        RHEINLADPFALZ = 31
        SAARLAND = 32
        SACHSEN = 44
        SACHSENANHALT = 43
        SCHLESWIGHOLSTEIN = 23
        THÜRINGEN = 45
    End Enum

    Public Enum enMeldeschlüssel
        MELDUNG_UNBESCHRÄNKT = 0
        MELDUNG_BESCHRÄNKT = 1
    End Enum

    ''' <summary>
    ''' Being a Structure, assigning or passing it copies every field, including the nested
    ''' AmendmentDetails, so changes to a copy do not reach the original.
    ''' </summary>
    Public Structure structMandateInfo
        Public MandateReference As String
        Public MandateSigned As Date
        Public AmendmentIndicator As Boolean
        Public Sequence As enSEPASequence
        Public Structure structAmdmntInfDtls
            Public OriginalMandateReference As String
            Public OriginalCreditorName As String
            Public OriginalCreditorId As String
            Public OriginalDebitorIBAN As String
            Public OriginalDebitorBIC As String
            Public OriginalDebitorSMNDA As String
        End Structure
        Public AmendmentDetails As structAmdmntInfDtls
        Public CreditorID As String
    End Structure

    ''' <summary>
    ''' The Description attributes hold readable texts that can be fetched through reflection. The
    ''' members themselves carry the implicit values 0 to 3 in declaration order.
    ''' </summary>
    Public Enum enSEPASequence
        <Description("First with current Mandate")> FRST
        <Description("Recurring with current Mandate")> RCUR
        <Description("Last")> FNAL
        <Description("one-off")> OOFF
    End Enum

    ''' <summary>
    ''' The deprecated members reuse the values 3, 4 and 5 of current members. Parsing either name
    ''' gives the same value, but ToString on such a value may return either name, so compare values
    ''' rather than names.
    ''' </summary>
    Public Enum enZahlungsverkehrsart
        LEER = 0
        DTAZV_UEBERWEISUNG = 3
        SEPA_UEBERWEISUNG = 4
        SEPA_LASTSCHRIFT = 5
        CSV_LASTSCHRIFT = 8
        CSV_UEBERWEISUNG = 9
        SEPA_EIL_UEBERWEISUNG = 10

        CSB_HU_LASTSCHRIFT = 11
        ABO_CZ_UEBERWEISUNG = 12
        ABO_CZ_LASTSCHRIFT = 13

        AXZ_UEBERWEISUNG = 14

        SECUPAY_PAYOUT = 101

        SECUPAY_PAYIN = 102

        '###################
        ' Deprecated Values
        '###################

        ''' <summary>
        ''' -> DTAZV_UEBERWEISUNG
        ''' </summary>
        DTA_ÜBERWEISUNG = 1
        ''' <summary>
        ''' -> SEPA_LASTSCHRIFT
        ''' </summary>
        DTA_LASTSCHRIFT = 2
        ''' <summary>
        ''' -> SEPA_LASTSCHRIFT
        ''' </summary>
        DTA_ABBUCHUNG = 7
        ''' <summary>
        ''' -> DTAZV_UEBERWEISUNG
        ''' </summary>
        DTAZV_ÜBERWEISUNG = 3
        ''' <summary>
        ''' -> SEPA_UEBERWEISUNG
        ''' </summary>
        SEPA_ÜBERWEISUNG = 4
        ''' <summary>
        ''' -> SEPA_LASTSCHRIFT
        ''' </summary>
        SEPA_LASTSCHRIFT_COR1 = 5
        ''' <summary>
        ''' Unterstützung der EDIFACT Codes
        ''' </summary>
        EDIFACT_LASTSCHRIFT = 6
    End Enum

    ''' <summary>
    ''' Members declared with Dim inside a Structure are Public, so all three fields are accessible
    ''' from outside.
    ''' </summary>
    Public Structure IBANStructurePart
        Dim PartLength As Integer
        Dim PartArt As String
        Dim CheckPattern As String
    End Structure

    Public Structure RemittanceInformation
        Public strZeile1 As String
        Public strZeile2 As String
        Public strZeile3 As String
        Public strZeile4 As String
    End Structure

#Disable Warning IDE1006 ' Naming Styles
    Public Structure XMLValue
#Enable Warning IDE1006 ' Naming Styles
        Public nodeName As String
        Public nodeValue As String
    End Structure

#Region "Tools"
    ''' <summary>
    ''' Returns True on the first element that CompareTo rates equal to o. Nothing entries in v are
    ''' skipped, and an empty v yields False. For value types such as Date or DayOfWeek the Nothing
    ''' check on o never fires.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension>
    Public Function IsOneOf(Of T As IComparable)(ByVal o As T, ByVal ParamArray v() As T) As Boolean
        If o Is Nothing Then Return False
        For Each x In v
            If x Is Nothing Then Continue For
            If o.CompareTo(x) = 0 Then Return True
        Next x
        Return False
    End Function

    ''' <summary>
    ''' Both wrappers forward unchanged to mdCommonTools, letting code in this assembly call them
    ''' unqualified.
    ''' </summary>
    Public Function EliminateChars(ByVal str As String, ByVal strAllowedChars As String) As String
        Return mimevel.common.mdCommonTools.EliminateChars(str, strAllowedChars)
    End Function

    Public Function Clean(ByVal val As String) As String
        Return mimevel.common.mdCommonTools.Clean(val)
    End Function
#End Region

#Region "Bank workdays"
    ''' <param name="dDate">Das Datum des frühesten Auftrages</param>
    ''' <param name="nDirection">positiv oder neutral, wenn nur nach oben gezählt kann. Negativ, wenn nach unten gezählt wird</param>
    Public Function GetNextPossibleBankWorkDay(dDate As Date, Optional nDirection As Integer = 0) As Date
        ' Zero counts as forward. Math.Sign then reduces any magnitude to a single step, so -5
        ' behaves exactly like -1.
        If nDirection = 0 Then nDirection = 1

        nDirection = Math.Sign(nDirection)

        ' A date that is already a workday is returned unchanged. A Saturday searched forward
        ' moves to the following Monday, or further if that Monday is a holiday.
        While Not IsBankWorkDay(dDate)
            dDate = dDate.AddDays(nDirection)
        End While

        Return dDate
    End Function

    ''' <summary>
    ''' Errechnet das Schlußdatum für nDay Arbeitstage
    ''' </summary>
    ''' <param name="nShiftDays">die Anzahl Arbeitstage, um die das Schlußdatum erhöht wird. Kann auch negativ sein. Typischerweise jedoch positiv</param>
    Public Function ShiftDateByBankWorkDays(dDate As Date, nShiftDays As Integer) As Date
        ' First snaps onto a workday in the direction of the shift, with zero treated as forward.
        ' With nShiftDays 0 the result is therefore the next workday on or after dDate, not
        ' necessarily dDate itself.
        dDate = GetNextPossibleBankWorkDay(dDate, Math.Sign(nShiftDays))

        ' Each pass moves one calendar day, but the counter only moves toward zero on workdays.
        ' Weekends and holidays are stepped over without using up shift days.
        While nShiftDays <> 0
            dDate = dDate.AddDays(Math.Sign(nShiftDays))

            If IsBankWorkDay(dDate) Then
                nShiftDays -= Math.Sign(nShiftDays)
            End If

        End While

        Return dDate
    End Function

    ''' <summary>
    ''' Zählt die Tage zwischen Anfangs- und Enddatum; Enddatum wird mit eingezählt.
    ''' </summary>
    Public Function CountBankWorkDays(dStartDate As Date, dEndDate As Date) As Integer
        Dim nDays As Integer = 0

        ' Counts the workdays after dStartDate up to and including dEndDate, so the start day
        ' itself is never counted. Friday to the following Monday gives 1. A start on or after the
        ' end gives 0.
        While dStartDate < dEndDate
            dStartDate = dStartDate.AddDays(1)

            If IsBankWorkDay(dStartDate) Then nDays += 1
        End While

        Return nDays
    End Function

    ''' <summary>
    ''' Eine Überprüfung, ob ein Tag ein Werktag ist
    ''' </summary>
    ''' <remarks>Berücksichtigt die Bankfeiertage
    ''' Neujahr	01.01.
    ''' Karfreitag
    ''' Ostermontag
    ''' Erster Mai	1. Mai
    ''' Erster und zweiter Weihnachtsfeiertag(25. und 26. Dezember)
    ''' </remarks>
    Public Function IsBankWorkDay(dDate As Date) As Boolean
        ' Weekends are rejected first, before any holiday comparison.
        If IsOneOf(dDate.DayOfWeek, DayOfWeek.Saturday, DayOfWeek.Sunday) Then Return False
        ' Moving the date into the year 2000 lets one set of literals cover the fixed holidays of
        ' every year. Because 2000 is a leap year, 29 February survives the shift.
        Dim h2000 = dDate.AddYears(2000 - dDate.Year)
        ' The comparisons are exact, so they match only when dDate's time of day is midnight. The
        ' same applies to the Easter table lookups below.
        If IsOneOf(h2000, #1/1/2000#, #5/1/2000#, #12/25/2000#, #12/26/2000#) Then Return False

        ' Good Friday and Easter Monday move every year and are therefore listed per year. For
        ' years outside 2013 to 2039 only weekends and the four fixed dates are treated as
        ' non-workdays.
        Dim dtKarfreitage As Date() =
          {
            #3/29/2013#, #4/18/2014#, #4/3/2015#, #3/25/2016#, #4/14/2017#,
            #3/30/2018#, #4/19/2019#, #4/10/2020#, #4/2/2021#, #4/15/2022#,
            #4/7/2023#, #3/29/2024#, #4/18/2025#, #4/3/2026#, #3/26/2027#,
            #4/14/2028#, #3/30/2029#, #4/19/2030#, #4/11/2031#, #3/26/2032#,
            #4/15/2033#, #4/7/2034#, #3/23/2035#, #4/11/2036#, #4/3/2037#,
            #4/23/2038#, #4/8/2039#
          }

        Dim dtOstermontage As Date() =
          {
            #4/1/2013#, #4/21/2014#, #4/6/2015#, #3/28/2016#, #4/17/2017#,
            #4/2/2018#, #4/22/2019#, #4/13/2020#, #4/5/2021#, #4/18/2022#,
            #4/10/2023#, #4/1/2024#, #4/21/2025#, #4/6/2026#, #3/29/2027#,
            #4/17/2028#, #4/2/2029#, #4/22/2030#, #4/14/2031#, #3/29/2032#,
            #4/18/2033#, #4/10/2034#, #3/26/2035#, #4/14/2036#, #4/6/2037#,
            #4/26/2038#, #4/11/2039#
          }

        ' Array.IndexOf compares with Date equality, so a match needs the same calendar day and
        ' the same time of day.
        If Array.IndexOf(dtKarfreitage, dDate) >= 0 Then Return False
        If Array.IndexOf(dtOstermontage, dDate) >= 0 Then Return False

        Return True
    End Function

    ''' <summary>
    ''' Eine Funktion zum Testen der Daten
    ''' </summary>
    Public Sub TestBankWorkDays()
        ' Six workdays back from a Wednesday crosses one weekend and lands on the Tuesday of the
        ' previous week.
        If ShiftDateByBankWorkDays(#5/16/2012#, -6) <> #5/8/2012# Then Throw New MimevelException("Fehler")
        ' Three workdays back from a Wednesday skips the May holiday and the weekend before it,
        ' ending on a Thursday.
        If ShiftDateByBankWorkDays(#5/2/2012#, -3) <> #4/26/2012# Then Throw New MimevelException("Fehler")
        ' Three workdays back from a Friday stays within the week and reaches the Tuesday.
        If ShiftDateByBankWorkDays(#5/11/2012#, -3) <> #5/8/2012# Then Throw New MimevelException("Fehler")
    End Sub
#End Region

    ''' <summary>
    ''' Splits the IBAN by position: two country letters, two check digits, and everything from
    ''' index 4 as the account part. For "XX12ABC" that gives "XX", "12" and "ABC". The recalculated
    ''' checksum must equal the given digits as a string. Input is neither trimmed nor upper-cased,
    ''' so spaces stay in the account part. Fewer than four characters makes Substring throw.
    ''' </summary>
    Public Function CheckIBANForCheckSum(ByVal strIBAN As String) As Boolean
        'Eine statische Funktion, um nicht alle AccountChecker vorher zu ziehen
        Dim strLand = strIBAN.Substring(0, 2)
        Dim strKonto = strIBAN.Substring(4)
        Return clBanks.CalculateCheckSum(strLand, strKonto).Equals(strIBAN.Substring(2, 2))
    End Function

    ''' <summary>
    ''' Keyed by the exact country string with the default comparer, so "de" and "DE" would get
    ''' separate entries.
    ''' </summary>
    Dim moAccountCheckers As New Dictionary(Of String, clBanks)

    ReadOnly Property AccountChecker(ByVal strCountry As String) As clBanks
        Get
            ' The checker is created once per country and then reused. Whatever GetAccountChecker
            ' returns is stored, Nothing included, and is not requested again.
            If Not moAccountCheckers.ContainsKey(strCountry) Then
                moAccountCheckers.Item(strCountry) = clBanks.GetAccountChecker(strCountry)
            End If
            Return moAccountCheckers.Item(strCountry)
        End Get
    End Property

    Public Function GetReader(strFilename As String, FileArt As enFileArt) As StreamReader
        Dim oReader As StreamReader = Nothing
        Select Case FileArt
            Case enFileArt.EMBEDDED_RESSOURCE
                Dim strFehlermeldung As String = ""
                ' Searches the executing assembly first and then the assembly containing
                ' clBanksDE. The first resource whose lower-cased name equals the fixed prefix
                ' plus the lower-cased file name wins.
                For Each objAss In {Assembly.GetExecutingAssembly, GetType(clBanksDE).Assembly}
                    For Each strAssName As String In objAss.GetManifestResourceNames
                        strFehlermeldung += strAssName & "; "
                        If strAssName.ToLower = "garvelin.net.banktools." & strFilename.ToLower Then
                            Dim oStream As IO.Stream = objAss.GetManifestResourceStream(strAssName)
                            ' Resources are decoded as ISO-8859-1, so they must be stored in that
                            ' encoding for non-ASCII characters to read correctly.
                            Return New StreamReader(oStream, System.Text.Encoding.GetEncoding("iso-8859-1"))
                        End If
                    Next
                Next

            ' When no resource matches, control leaves the Select and the function returns
            ' Nothing, which callers must handle.
            Case enFileArt.FILE
                strFilename = "20080811_IBAN_Registry.txt"
                ' In the file branch, a missing file raises MimevelException instead of returning
                ' Nothing.
                If System.IO.File.Exists(strFilename) Then
                    oReader = New StreamReader(strFilename)
                Else
                    Throw New mimevel.common.Exceptions.MimevelException("Fehler: Die Datei existiert nicht!")
                End If
        End Select
        Return oReader
    End Function

    ''' <summary>
    ''' The result always has exactly nStringLength characters: shorter text is padded with spaces
    ''' and longer text is cut. For example, (5, "AB") gives "AB   " and (3, "ABCDE") gives "ABC".
    ''' Nothing is treated as empty, and a negative length throws.
    ''' </summary>
    Public Function PadRightWithEmptySpace(ByVal nStringLength As Integer, ByVal strStringToFill As String) As String
        If String.IsNullOrEmpty(strStringToFill) Then
            strStringToFill = ""
        End If
        Return strStringToFill.PadRight(nStringLength, " "c).Substring(0, nStringLength)
    End Function

    Public Function GetCurrentDateISO() As String
        ' The backslash-escaped hyphens are written literally, so the culture's date separator
        ' cannot replace them.
        Return Date.Today.ToString("yyyy\-MM\-dd")
    End Function

    Public Function GetDateISO(ByVal dVarDate As Date) As String
        Return dVarDate.ToString("yyyy\-MM\-dd")
    End Function

    ''' <summary>
    ''' Returns a fixed code through VB's implicit return variable, which is the function name.
    ''' </summary>
    Public Function dynamicContent() As String
        dynamicContent = "FDET"
    End Function

    Public Function GetCurrentDateTimeISO() As String
        ' The invariant culture keeps the colons literal. The millisecond part is always the
        ' appended constant ".000", never the real milliseconds.
        Return Date.Now.ToString("yyyy\-MM\-ddTHH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & ".000Z"
    End Function

    Public Function GetCurrentDateTimeISO(ByVal dVarDateTime As Date) As String
        Return dVarDateTime.ToString("yyyy\-MM\-ddTHH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & ".000Z"
    End Function

    ''' <summary>
    ''' Rearranges a yyyy-MM-dd string by fixed positions into dd.MM.yyyy, reading the year from
    ''' 0–3, the month from 5–6 and the day from 8–9. The input is not parsed or validated, and a
    ''' string shorter than ten characters makes Substring throw.
    ''' </summary>
    Public Function GetGermanDate(strDateISO As String) As String
        Return strDateISO.Substring(8, 2) & "." & strDateISO.Substring(5, 2) & "." & strDateISO.Substring(0, 4)
    End Function

End Module
