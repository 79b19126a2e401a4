' Converts between 40-hex-digit strings carrying a '0x' prefix and IBAN-shaped strings made of
' 'XE', two check digits and a base-36 BBAN. Encoding turns the hex into base 36 through the
' nested converter, then computes the check digits with mod 97-10 over the Prepare rearrangement.
' Decoding first verifies the prefix and checksum and throws on failure, then converts base 36
' back to zero-padded hex. IsIcap wraps Decode and reports the outcome as a Boolean.
Imports System.Numerics
Imports mimevel.common.Exceptions

Public Class clICAP

    ''' <summary>
    ''' Instance wrappers over the shared Encode and Decode; the class holds no state.
    ''' </summary>
    Public Function fromAddress(ByVal strAddress As String) As String
        Return clICAP.Encode(strAddress)
    End Function

    Public Function toAddress(ByVal strIBAN As String) As String
        Return clICAP.Decode(strIBAN)
    End Function


    '''''''''' Begin Code IBAN Hack
    Friend Const BASE36_ALPHABET As String = "0123456789ABCDEFGHIJKLMNOPQRSTUVWXYZ"
    Friend Const BASE32_ALPHABET As String = "0123456789ABCDEFGHIJKLMNOPQRSTUV"
    Friend Const RFC_4648_BASE32_ALPHABET As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZ234567"
    Friend Const BASE16_ALPHABET As String = "0123456789ABCDEF"

    ''' <summary>
    ''' Converts a string between two digit alphabets via a BigInteger, where a character's digit
    ''' value is its index in the alphabet.
    ''' </summary>
    Public Class clBaseConverter

        ''' <summary>
        ''' Target alphabet for Encode and source alphabet for Decode; strFromAlphabet has the
        ''' reverse roles.
        ''' </summary>
        Dim strToAlphabet As String = ""
        Dim strFromAlphabet As String = ""

        Public Sub New(ByVal strToAlphabet As String, ByVal strFromAlphabet As String)
            Me.strToAlphabet = strToAlphabet
            Me.strFromAlphabet = strFromAlphabet
        End Sub


        ' Ersetzung von toBase und fromBase von ICAP.js
        Public Function Encode(ByVal strCode As String) As String
            ' Upper-casing lets lowercase hex digits match the alphabets, which use capitals only.
            strCode = strCode.ToUpper
            Dim iCode As BigInteger = 0
            Dim iPs As BigInteger = 1

            ' Reads right to left, multiplying each digit value by a growing power of the source
            ' base; 'FF' in base 16 gives 15*1 + 15*16 = 255. A character missing from the
            ' alphabet has index -1 and lowers the value instead of failing.
            For i As Integer = strCode.Length - 1 To 0 Step -1
                iCode += strFromAlphabet.IndexOf(strCode.Chars(i)) * iPs
                iPs *= strFromAlphabet.Length
            Next

            Dim Alphabet() As Char = strToAlphabet.ToCharArray()
            Dim output As New Stack(Of Char)
            ' Repeated division produces target digits least significant first. Stack.ToArray
            ' returns the last pushed first, so the string reads most significant first: 255 gives
            ' 3, then 7, then '73'. A value of 0 yields an empty string, and leading zeros of the
            ' input are lost.
            While iCode <> 0
                output.Push(Alphabet(CInt(iCode Mod strToAlphabet.Length)))
                iCode /= strToAlphabet.Length
            End While

            Dim result As String = New String(output.ToArray())

            Return result

        End Function

        ''' <summary>
        ''' Mirror of Encode with the two alphabets swapped.
        ''' </summary>
        Public Function Decode(ByVal strCode As String) As String
            strCode = strCode.ToUpper
            Dim iCode As BigInteger = 0
            Dim iPs As BigInteger = 1

            For i As Integer = strCode.Length - 1 To 0 Step -1
                iCode += strToAlphabet.IndexOf(strCode.Chars(i)) * iPs
                iPs *= strToAlphabet.Length
            Next

            Dim Alphabet() As Char = strFromAlphabet.ToCharArray()
            Dim output As New Stack(Of Char)

            While iCode <> 0
                output.Push(Alphabet(CInt(iCode Mod strFromAlphabet.Length)))
                iCode /= strFromAlphabet.Length
            End While

            Dim result As String = New String(output.ToArray())
            Return result
        End Function

    End Class ' clBaseConverter 



    ' converts BBAN to String
    Public Shared Function Encode(ByVal strBBAN As String) As String
        ' The check digits are 98 minus the mod 97 remainder of the IBAN built with '00'
        ' placeholders, which makes the finished string leave remainder 1.
        strBBAN = EncodeBBAN(strBBAN)
        Dim strTemp As String = (98 - mod9710(Prepare("XE00" & strBBAN))).ToString()
        ' Prefixing '0' and keeping the last two characters pads one-digit results: a remainder of
        ' 95 gives 3, then '03'.
        strTemp = ("0" & strTemp)
        strTemp = strTemp.Substring(strTemp.Length - 2)
        strBBAN = "XE" & strTemp & strBBAN
        Return strBBAN
    End Function

    ' Decodes ICAP to bban string
    Public Shared Function Decode(ByVal strIBAN As String) As String
        ' The prefix test is case-sensitive, so 'xe' is rejected.
        If Not strIBAN.StartsWith("XE") Then
            Throw New MimevelException("BT-10072", "Falscher IBAN Prefix", "Wrong IBAN Prefix")
        End If
        ' A matching IBAN leaves remainder 1; any other remainder means the check digits do not
        ' fit the body.
        If mod9710(Prepare(strIBAN)) <> 1 Then
            ' Prüfsumme ist ungültig
            Throw New MimevelException("BT-10073", "Ungültige IBAN Prüfsumme", "Invalid Checksum IBAN")
        End If
        ' Everything after 'XE' and the two check digits is the base-36 BBAN.
        Return DecodeBBAN(strIBAN.Substring(4))
    End Function


    ' Encode BBAN
    Public Shared Function EncodeBBAN(ByVal strBBAN As String) As String
        Dim strENCBban As String
        ' Only a 42-character string starting with '0x' (40 hex digits) is accepted; anything else
        ' throws.
        If strBBAN.Length = 42 AndAlso strBBAN.StartsWith("0x") Then
            ' Laut alter bbddata-Serverdoku konnte ein bban in "0x" + base- konvertiert werden vorderer anteil wegwerfen

            Dim strBBANTemp As String
            ' Remove additional 0
            If strBBAN.Chars(2) = "0" AndAlso strBBAN.Chars(3) = "0" Then
                strBBANTemp = strBBAN.Substring(4)
            Else
                strBBANTemp = strBBAN.Substring(2)
            End If
            Dim bc As clBaseConverter = New clBaseConverter(BASE36_ALPHABET, BASE16_ALPHABET)
            strENCBban = bc.Encode(strBBANTemp)
        Else
            Throw New MimevelException("BT-10074", "Ungültige bban Länge", "Invalid bban length")
        End If
        Return strENCBban
    End Function

    ' Decode BBAN
    Public Shared Function DecodeBBAN(ByVal strBBAN As String) As String

        Dim strDecBban As String
        ' Accepts 30 or 31 base-36 characters. The decoded hex is left-padded to 40 digits,
        ' restoring leading zeros that the conversion drops.
        If (strBBAN.Length = 30 OrElse strBBAN.Length = 31) Then
            Dim strDec As String = ""
            Dim bc As clBaseConverter = New clBaseConverter(BASE36_ALPHABET, BASE16_ALPHABET)
            strDec = bc.Decode(strBBAN)
            strDec = strDec.PadLeft(40, "0"c)
            ' PadLeft never shortens, so longer results stay as they are; a 42-digit result
            ' starting with '00' is cut to 40.
            If (strDec.Length = 42) AndAlso (strDec.Chars(0) = "0") AndAlso (strDec.Chars(1) = "0") Then
                strDec = strDec.Substring(2)
            End If


            strDecBban = "0x" & strDec
        Else
            Throw New MimevelException("BT-10075", "Ungültige bban-Länge", "Invalid bban length")
        End If

        Return strDecBban
    End Function

    ' Mod 97-10 

    Public Shared Function mod9710(ByVal strInput As String) As Integer
        ' Works one decimal digit at a time and reduces after each step, so the running value
        ' stays below 979 and fits an Integer for any input length. Each character is treated as a
        ' digit; Prepare yields only digits when given capitals and digits.
        Dim ires As Integer = 0
        For i As Integer = 0 To strInput.Length - 1
            ires *= 10
            ires += AscW(strInput.Chars(i)) - AscW("0")
            ires = ires Mod 97
        Next
        Return ires
    End Function


    ' prepare
    Shared Function Prepare(ByVal strIBAN As String) As String
        ' Moves the first four characters to the end, then replaces each capital with its value 10
        ' to 35. X becomes 33 and E becomes 14, so a trailing 'XE00' turns into '331400'.
        ' Lowercase letters and other characters are copied unchanged.
        strIBAN = strIBAN.Substring(4) & strIBAN.Substring(0, 4)
        Dim Stellen() As Char = strIBAN.ToCharArray()
        Dim strWork As String = ""
        For i As Integer = 0 To Stellen.Length - 1
            Dim iAktuZeichen As Integer = AscW(Stellen(i))
            If iAktuZeichen >= AscW("A") AndAlso iAktuZeichen <= AscW("Z") Then
                strWork += ((iAktuZeichen - AscW("A")) + 10).ToString()
            Else
                strWork += Stellen(i)
            End If
        Next
        Return strWork
    End Function


    ''' <summary>
    ''' Any exception from Decode, including a bad length, prefix or checksum, results in False.
    ''' </summary>
    Public Shared Function IsIcap(ByVal strIBAN As String) As Boolean
        Try
            ' Decode wirft Exception wenn ungültig
            Decode(strIBAN)
            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function

    '''''''''' End Code für IBAN Hack
End Class
