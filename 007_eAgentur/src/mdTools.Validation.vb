Imports System.Text.RegularExpressions

''' <summary>
''' Prüfungen von Kennnummern für die Eingabeprüfung (clControlValidator). Jede liefert True,
''' wenn die Nummer gültig ist, sonst False mit dem Grund in strMessage (Teil von mdTools).
''' </summary>
Partial Public Module mdTools

    ''' <summary>
    ''' ISIN: zwei Buchstaben Länderkennung, neun Zeichen, eine Prüfziffer (Luhn über die Ziffern,
    ''' Buchstaben als 10 bis 35). Leere Eingabe ist gültig.
    ''' </summary>
    Public Function IsValidISIN(ByVal strISIN As String, ByRef strMessage As String) As Boolean
        strMessage = ""
        If IsEmpty(strISIN) Then Return True
        strISIN = strISIN.Trim.ToUpperInvariant
        If Not Regex.IsMatch(strISIN, "^[A-Z]{2}[A-Z0-9]{9}[0-9]$") Then
            strMessage = _T("Eine ISIN besteht aus zwei Buchstaben, neun Buchstaben oder Ziffern und einer Prüfziffer.")
            Return False
        End If
        Dim strDigits As String = String.Concat(strISIN.Substring(0, 11).Select(Function(c) CharToNumber(c).ToString))
        Dim nSum As Integer = 0
        For i As Integer = 0 To strDigits.Length - 1
            ' Von rechts jede zweite Ziffer (beginnend mit der letzten) verdoppeln
            Dim n As Integer = AscW(strDigits(strDigits.Length - 1 - i)) - AscW("0"c)
            If i Mod 2 = 0 Then n *= 2
            nSum += n \ 10 + n Mod 10
        Next
        If (10 - nSum Mod 10) Mod 10 <> AscW(strISIN(11)) - AscW("0"c) Then
            strMessage = _T("Die Prüfziffer der ISIN stimmt nicht.")
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' LEI (ISO 17442): 18 Buchstaben oder Ziffern und zwei Prüfziffern; die Zahl aus allen
    ''' Zeichen (Buchstaben als 10 bis 35) ergibt modulo 97 den Rest 1.
    ''' </summary>
    Public Function IsValidLEI(ByVal strLEI As String, ByRef strMessage As String) As Boolean
        strMessage = ""
        strLEI = MakeText(strLEI).Trim.ToUpperInvariant
        If Not Regex.IsMatch(strLEI, "^[A-Z0-9]{18}[0-9]{2}$") Then
            strMessage = _T("Eine LEI besteht aus 18 Buchstaben oder Ziffern und zwei Prüfziffern.")
            Return False
        End If
        Dim nRest As Integer = 0
        For Each c As Char In strLEI
            For Each d As Char In CharToNumber(c).ToString
                nRest = (nRest * 10 + AscW(d) - AscW("0"c)) Mod 97
            Next
        Next
        If nRest <> 1 Then
            strMessage = _T("Die Prüfziffern der LEI stimmen nicht.")
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' WKN: sechs Ziffern oder Großbuchstaben ohne I und O. Leere Eingabe ist gültig.
    ''' </summary>
    Public Function IsValidWKN(ByVal strWKN As String, ByRef strMessage As String) As Boolean
        strMessage = ""
        If IsEmpty(strWKN) Then Return True
        If Not Regex.IsMatch(strWKN.Trim.ToUpperInvariant, "^[A-HJ-NP-Z0-9]{6}$") Then
            strMessage = _T("Eine WKN besteht aus sechs Ziffern oder Buchstaben (ohne I und O).")
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Zulassungsnummer für die FSAK-Meldung: nur Buchstaben und Ziffern. Leere Eingabe ist gültig.
    ''' </summary>
    Public Function IsValidFSAKAdmissionNo(ByVal strNo As String, ByRef strMessage As String) As Boolean
        strMessage = ""
        If IsEmpty(strNo) Then Return True
        If Not Regex.IsMatch(strNo.Trim, "^[A-Za-z0-9]+$") Then
            strMessage = _T("Die Zulassungsnummer darf nur Buchstaben und Ziffern enthalten.")
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Firmennummer der Bundesbank: nur Ziffern.
    ''' </summary>
    Public Function IsValidBBKCompanyNo(ByVal strNo As String, ByRef strMessage As String) As Boolean
        strMessage = ""
        If Not Regex.IsMatch(MakeText(strNo).Trim, "^[0-9]+$") Then
            strMessage = _T("Die Firmennummer der Bundesbank darf nur Ziffern enthalten.")
            Return False
        End If
        Return True
    End Function

    ''' <summary> Ziffer als 0 bis 9, Buchstabe A bis Z als 10 bis 35.
    ''' </summary>
    Private Function CharToNumber(ByVal c As Char) As Integer
        If Char.IsDigit(c) Then Return AscW(c) - AscW("0"c)
        Return AscW(c) - AscW("A"c) + 10
    End Function

End Module
