' Builds a lookup of IBAN country layouts keyed by country code, read once at construction from
' the embedded tab-separated registry text. Each registry line goes to the nested structure class.
' That class splits the format column into numbered parts. From them it derives the bank, branch
' and account lengths, the IBAN and BBAN lengths, the bank identifier position inside the BBAN,
' and anchored regular expressions for checking the bank and account segments. Any line that
' throws while being parsed or added is skipped silently, so the dictionary holds only the rows
' that went through.
Imports System.IO
Imports System.Text.RegularExpressions
Imports garveLin.Net.Tools
Imports mimevel.common.Exceptions

Public Class clIBANCountries : Inherits Dictionary(Of String, clIBANCountries.clIBANCountryStructure)

    Public Sub New()
        ' Datei einlesen und Standardprüfsummen und Prüfungen vorbelegen

        Dim msr As StreamReader = GetReader("IBANRegistry.txt", mdBankToolGlobal.enFileArt.EMBEDDED_RESSOURCE)
        ' Reads the stream one line at a time; each line becomes at most one entry.
        While Not msr.EndOfStream
            ' The Try covers both parsing and Add. A line with too few tab columns throws on
            ' indexing, and a repeated country code makes Add throw; either way the line is
            ' dropped and the first entry for that code is kept.
            Try
                Dim IBANCountryStructure = New clIBANCountryStructure(msr.ReadLine())
                Add(IBANCountryStructure.CountryCode, IBANCountryStructure)
            Catch ex As Exception

            End Try
        End While
        ' Reached once the loop ends, because failures inside the loop are caught per line.
        msr.Close()
    End Sub

    ''' <summary>
    ''' Parsed layout for one country. All public fields are filled by the constructor and nothing
    ''' recomputes them if they are changed later.
    ''' </summary>
    Public Class clIBANCountryStructure
        Public Property Country As String
        Public Property CountryCode As String
        Public CheckSum As String
        ''' <summary>
        ''' Element 0 is fixed at 1 and element 1 is set to the bank plus branch length, giving the
        ''' 1-based start and the end of the bank identifier within the BBAN.
        ''' </summary>
        Public BankIdentifierPositionBBAN(0 To 1) As Integer
        Public IBANStructure As String
        Public IBANefExample As String = ""

        Public BankIDLength As Integer
        Public BranchIDLength As Integer
        Public AccountCodeLength As Integer
        Public IBANLength As Integer
        Public BBANLength As Integer
        Public BankIDCheckPattern As String
        Public AccountCodeCheckPattern As String

        ''' <summary>
        ''' Expects a tab-separated line. Column 0 is the country name, 1 the country code, 11 the
        ''' structure and 13 an example IBAN; the other columns are ignored.
        ''' </summary>
        Public Sub New(ByVal strText As String)

            Dim strZeile() As String = strText.Split(CChar(vbTab))
            Dim strStructure As String = strZeile(11)

            Dim strTemp As String = ""

            Dim mtc As Match
            ' Matches each part token of the form length, '!', type letter, with a one- or
            ' two-digit length and a lowercase n, a, c or e. Text outside such tokens, such as a
            ' letter prefix, is not matched. For example, '2!n4!a6!n8!n' yields 2!n, 4!a, 6!n and
            ' 8!n.
            Dim regex As Regex = New Regex("\d?\d![nace]")
            For Each mtc In regex.Matches(strStructure)
                strTemp += mtc.ToString
            Next
            ' Only the concatenated tokens are kept, so any characters between them disappear from
            ' IBANStructure.
            IBANStructure = strTemp

            Country = strZeile(0)
            CountryCode = strZeile(1)
            IBANefExample = strZeile(13)

            Dim i As Integer = 0
            ' One entry per token, in order. Index 0 is the first token, and none of the length
            ' sums below use it.
            Dim lstParts(regex.Matches(strStructure).Count - 1) As mdBankToolGlobal.IBANStructurePart
            For Each mtc In regex.Matches(strStructure)
                Dim strStructTemp() As String = mtc.Value.Split("!"c)
                ' The digits before '!' become the part length, and the letter after it,
                ' upper-cased, becomes the part type.
                lstParts(i).PartLength = Integer.Parse(strStructTemp(0))
                lstParts(i).PartArt = strStructTemp(1).ToUpper()
                ' Each type gives a character class allowing 1 to PartLength characters, so a
                ' shorter segment still matches. An unknown type leaves CheckPattern as Nothing,
                ' which concatenates as empty text.
                Select Case lstParts(i).PartArt
                    Case "N"
                        lstParts(i).CheckPattern = "[0-9]{1," & lstParts(i).PartLength.ToString & "}"
                    Case "A"
                        lstParts(i).CheckPattern = "[A-Z]{1," & lstParts(i).PartLength.ToString & "}"
                    Case "E"
                        lstParts(i).CheckPattern = "[ ]{1," & lstParts(i).PartLength.ToString & "}"
                    Case "C"
                        lstParts(i).CheckPattern = "[0-9A-Za-z]{1," & lstParts(i).PartLength.ToString & "}"
                End Select
                i += 1
            Next

            BankIdentifierPositionBBAN(0) = 1
            ' The token count decides how parts 1 onward are grouped into bank, branch and account
            ' segments. With fewer than three tokens no case applies, so the lengths stay 0 and
            ' the patterns stay Nothing.
            Select Case lstParts.Length
                Case 3
                    BankIDLength = lstParts(1).PartLength
                    BranchIDLength = 0
                    AccountCodeLength = lstParts(2).PartLength
                    BankIdentifierPositionBBAN(1) = BankIDLength
                    ' The 4 covers the two-letter country code and the two check digits that
                    ' precede the BBAN in an IBAN. Tokens 2!n, 4!n, 8!n give an IBAN length of 4 +
                    ' 4 + 8 = 16 and a BBAN length of 12.
                    IBANLength = 4 + BankIDLength + AccountCodeLength
                    BBANLength = BankIDLength + AccountCodeLength
                    BankIDCheckPattern = "^" & lstParts(1).CheckPattern & "$"
                    AccountCodeCheckPattern = "^" & lstParts(2).CheckPattern & "$"
                Case 4
                    BankIDLength = lstParts(1).PartLength
                    ' For the listed codes, tokens 2 and 3 are joined into the account and no
                    ' branch is recorded; for the others, token 2 is the branch. For 2!n4!a6!n8!n
                    ' outside the list: bank 4, branch 6, account 8, identifier end 10, IBAN 22,
                    ' BBAN 18. Inside the list: bank 4, account 14, identifier end 4.
                    If (CountryCode.IsAnyOf("DK", "BE", "CZ", "FI", "MK", "ME", "NO", "RS", "SK", "SI", "SE", "CH", "TR")) Then
                        BranchIDLength = 0
                        AccountCodeLength = lstParts(2).PartLength + lstParts(3).PartLength
                        BankIdentifierPositionBBAN(1) = BankIDLength
                        BankIDCheckPattern = "^" & lstParts(1).CheckPattern & "$"
                        AccountCodeCheckPattern = "^" & lstParts(2).CheckPattern & lstParts(3).CheckPattern & "$"
                    Else
                        BranchIDLength = lstParts(2).PartLength
                        AccountCodeLength = lstParts(3).PartLength
                        BankIdentifierPositionBBAN(1) = BankIDLength + BranchIDLength
                        BankIDCheckPattern = "^" & lstParts(1).CheckPattern & lstParts(2).CheckPattern & "$"
                        AccountCodeCheckPattern = "^" & lstParts(3).CheckPattern & "$"
                    End If
                    IBANLength = 4 + BankIDLength + BranchIDLength + AccountCodeLength
                    BBANLength = BankIDLength + BranchIDLength + AccountCodeLength
                Case 5

                    BankIDLength = lstParts(1).PartLength
                    ' EE and IS put tokens 2 to 4 into the account. IT and SM join tokens 1 and 2
                    ' into the bank ID. Every other five-token layout takes token 2 as the branch
                    ' and tokens 3 and 4 as the account.
                    If CountryCode = "EE" OrElse CountryCode = "IS" Then
                        BranchIDLength = 0
                        AccountCodeLength = lstParts(2).PartLength + lstParts(3).PartLength + lstParts(4).PartLength
                        BankIdentifierPositionBBAN(1) = BankIDLength
                        BankIDCheckPattern = "^" & lstParts(1).CheckPattern & "$"
                        AccountCodeCheckPattern = "^" & lstParts(2).CheckPattern & lstParts(3).CheckPattern & lstParts(4).CheckPattern & "$"
                    ElseIf CountryCode = "IT" OrElse CountryCode = "SM" Then

                        BankIDLength = lstParts(1).PartLength + lstParts(2).PartLength
                        BranchIDLength = lstParts(3).PartLength
                        AccountCodeLength = lstParts(4).PartLength
                        BankIdentifierPositionBBAN(1) = BankIDLength + BranchIDLength
                        ' The bank check pattern also includes the branch token, so it spans
                        ' BankIDLength plus BranchIDLength characters.
                        BankIDCheckPattern = "^" & lstParts(1).CheckPattern & lstParts(2).CheckPattern & lstParts(3).CheckPattern & "$"
                        AccountCodeCheckPattern = "^" & lstParts(4).CheckPattern & "$"
                    Else
                        BranchIDLength = lstParts(2).PartLength
                        AccountCodeLength = lstParts(3).PartLength + lstParts(4).PartLength
                        BankIdentifierPositionBBAN(1) = BankIDLength + BranchIDLength
                        BankIDCheckPattern = "^" & lstParts(1).CheckPattern & lstParts(2).CheckPattern & "$"
                        AccountCodeCheckPattern = "^" & lstParts(3).CheckPattern & lstParts(4).CheckPattern & "$"
                    End If
                    IBANLength = 4 + BankIDLength + BranchIDLength + AccountCodeLength
                    BBANLength = BankIDLength + BranchIDLength + AccountCodeLength
                ' Six and seven tokens always give one bank token and one branch token, with every
                ' remaining token joined into the account.
                Case 6
                    BankIDLength = lstParts(1).PartLength
                    BranchIDLength = lstParts(2).PartLength
                    AccountCodeLength = lstParts(3).PartLength + lstParts(4).PartLength + lstParts(5).PartLength
                    BankIdentifierPositionBBAN(1) = BankIDLength + BranchIDLength
                    BankIDCheckPattern = "^" & lstParts(1).CheckPattern & lstParts(2).CheckPattern & "$"
                    AccountCodeCheckPattern = "^" & lstParts(3).CheckPattern & lstParts(4).CheckPattern & lstParts(5).CheckPattern & "$"
                    IBANLength = 4 + BankIDLength + BranchIDLength + AccountCodeLength
                    BBANLength = BankIDLength + BranchIDLength + AccountCodeLength
                Case 7
                    BankIDLength = lstParts(1).PartLength
                    BranchIDLength = lstParts(2).PartLength
                    AccountCodeLength = lstParts(3).PartLength + lstParts(4).PartLength + lstParts(5).PartLength + lstParts(6).PartLength
                    BankIdentifierPositionBBAN(1) = BankIDLength + BranchIDLength
                    BankIDCheckPattern = "^" & lstParts(1).CheckPattern & lstParts(2).CheckPattern & "$"
                    AccountCodeCheckPattern = "^" & lstParts(3).CheckPattern & lstParts(4).CheckPattern & lstParts(5).CheckPattern & lstParts(6).CheckPattern & "$"
                    IBANLength = 4 + BankIDLength + BranchIDLength + AccountCodeLength
                    BBANLength = BankIDLength + BranchIDLength + AccountCodeLength
                ' Only eight or more tokens reach this, because six and seven are matched above.
                ' The exception is caught by the reading loop, so the line is dropped.
                Case Is > 6
                    Throw New MimevelException("BT-10071", "clIBANCountryStructure:ParseIBANFormat Struktur zu lang", "clIBANCountryStructure:ParseIBANFormat structure to long")
            End Select
        End Sub ' New

    End Class ' clIBANCountryStructure



End Class ' clIBANCountries
