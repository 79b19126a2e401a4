Imports System.IO

''' <summary>
''' German banks from the embedded bank code list (fixed-width lines of 174 characters: BLZ,
''' head office or branch, name, postcode, town, short name, PAN, BIC, check digit method, ...).
''' Account numbers are checked by the method of their bank; a method this class does not know
''' is not checked.
''' </summary>
Public Class clBanksDE
    Inherits clBanks

    Sub New()
        Fill(txtDEBanks, enFileArt.EMBEDDED_RESSOURCE)
    End Sub

    Private Sub Fill(strFileName As String, FileArt As enFileArt)
        Dim banken As New SortedList(Of String, clBankEntry)
        Using sr As StreamReader = GetReader(strFileName, FileArt)
            While Not sr.EndOfStream
                Dim strLine As String = sr.ReadLine
                If strLine.Length < 158 Then Continue While
                Dim bankentry As clBankEntry = Nothing
                bankentry.BLZ = strLine.Substring(0, 8)
                bankentry.Zweigstelle = strLine.Substring(8, 1) <> "1"
                bankentry.KreditInstitut = strLine.Substring(9, 58).Trim
                bankentry.PLZ_Ort = strLine.Substring(67, 5) & " " & strLine.Substring(72, 35).Trim
                bankentry.BIC = strLine.Substring(139, 11).Trim
                bankentry.CheckTypeID = strLine.Substring(150, 2)
                If strLine.Length >= 174 Then bankentry.IBANCalculationMethode = strLine.Substring(168, 6)
                ' The record number keeps keys unique; the head office (1) sorts before its branches.
                banken.Add(bankentry.BLZ & "/" & If(bankentry.Zweigstelle, "1", "0") & strLine.Substring(152, 6), bankentry)
            End While
        End Using
        Me.AddRange(banken.Values)
    End Sub

    Public Overrides Function CheckBLZ(strBLZ As String) As Boolean
        Return Not String.IsNullOrEmpty(strBLZ) AndAlso Not String.IsNullOrEmpty(Item(strBLZ).BLZ)
    End Function

    Public Overrides Function CheckAccountNo(strBLZ As String, strAccountNo As String) As Boolean
        Dim oBank = Item(strBLZ)
        If String.IsNullOrEmpty(oBank.BLZ) OrElse String.IsNullOrEmpty(strAccountNo) Then Return False
        If strAccountNo.Length > 10 OrElse Not IsNumeric(strAccountNo) Then Return False
        Return CheckAccountNoByMethod(oBank.CheckTypeID, strAccountNo.PadLeft(10, "0"c))
    End Function

    ''' <summary>
    ''' strKonto has 10 digits, the check digit is the last one. The weights run from the digit
    ''' left of the check digit towards the left.
    ''' </summary>
    Public Shared Function CheckAccountNoByMethod(strMethod As String, strKonto As String) As Boolean
        Dim arrDigits = strKonto.Select(Function(c) Asc(c) - Asc("0"c)).ToArray()
        Dim nCheck As Integer = arrDigits(9)
        Dim fnSum = Function(arrWeights As Integer(), bCrossSum As Boolean) As Integer
                        Dim nSum As Integer = 0
                        For i As Integer = 0 To 8
                            Dim nProduct = arrDigits(8 - i) * arrWeights(i Mod arrWeights.Length)
                            nSum += If(bCrossSum, nProduct \ 10 + nProduct Mod 10, nProduct)
                        Next
                        Return nSum
                    End Function
        Select Case strMethod
            Case "00" ' modulus 10, weights 2,1,2,1,... with cross sums of the products
                Return (10 - fnSum({2, 1}, True) Mod 10) Mod 10 = nCheck
            Case "01" ' modulus 10, weights 3,7,1,...
                Return (10 - fnSum({3, 7, 1}, False) Mod 10) Mod 10 = nCheck
            Case "02" ' modulus 11, weights 2 to 9, a remainder of 1 is invalid
                Dim nRest = fnSum({2, 3, 4, 5, 6, 7, 8, 9}, False) Mod 11
                Return nRest <> 1 AndAlso If(nRest = 0, 0, 11 - nRest) = nCheck
            Case "06" ' modulus 11, weights 2 to 7, remainders 0 and 1 give 0
                Dim nRest = fnSum({2, 3, 4, 5, 6, 7}, False) Mod 11
                Return If(nRest <= 1, 0, 11 - nRest) = nCheck
            Case Else ' "09" and the methods not known here: no check
                Return True
        End Select
    End Function

End Class
