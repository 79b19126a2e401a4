Imports garveLin.Net.Tools

''' <summary>
''' Output for SEPA-Lastschrift from Ungaria
''' </summary>
''' <remarks>
''' erste Version
''' 
'''Positionssatz:
'''
'''1 	2 Buchungsart fest BESZED
'''3 0 fest
'''4 Creditor-ID 13 Kreditor-ID (vom Kreditor individuell reserviertes Feld)
'''17 
'''Datum 8 Aufgabedatum
'''25 0001 fest
'''29 Bankleitzahl 8 Bank-Code der bank Zahlungsempfänger
'''Kontonummer 16 Kontonummer des Zahlungsempfängers
'''45 Betrag 10 Betrag, wobei 11. Stelle fest „0“
'''55 Fälligkeitsdatum 8 Fälligkeitsdatum
'''63 LIZ 3 fest LIZ
'''66 Zahlungsempfänger 35 Name des Zahlungsempfänger (Kreditor)
'''101 Kunden-Konto-Nr. 35 optional, Vertragspartner-Konto-Nummer (intern)
'''136 Mandatsreferenz 35 Mandatsreferenz 
'''171 Erläuterung 70 Erläuterung
'''
'''Satzbeschreibung Positionssatz:
'''
'''01020	BESZED	 
'''031234567890123	202209012024120100015859003046780000000002000002Muster Absender GmbH                      
'''201	2	Buchungsart	2	fest „02” 
'''3	6	Laufende Satz-Nr.	6	Beginnend ab 000001 je Datei fortlaufend. 
'''9	8	Buchungsdatum	8	Datumsangabe in der Form JJJJMMTT 
'''17	10	Betrag	10	Eine Rechtsbündigkeit bei Beträgen ist zu wahren und niedrigste Stelle ist 0. Es können nur positive Beträge dargestellt werden. 
'''27	8	Empfänger-BLZ	8	Empfänger-Bankleitzahl Ist immer die Bank des Kreditors. 
'''35	16	Empfänger-Konto-Nr.	16	Empfänger-Kontonummer 
'''51	24	Mandatsreferenz	24	Eine von Debitor zu Kreditor vergebene eindeutige Mandatsnummer über einen individuellen Lastschriftauftrag. 
'''75	35	Empfängername	35	Zahlungsempfänger (Debitor) 
'''110	35	Kunden-Konto-Nr.	35	Kunden-Kontonummer 
'''145	35	Zahlungsträgername	35	Zahlungsträgername/Auftraggeber/Kreditor (siehe „ISO-Konformität“) 
'''180	70	Erläuterung	70	Erläuterung 
'''
'''Schlusssatz:
'''
'''126345678909999999999999999
'''1	2	Buchungsart	2	fest „03” 
'''3	6	Anzahl aller übrigen Sätze	6	Anzahl aller Buchungssätze und Erläuterungssätze 
'''9	16	Kontrollsumme	16	Kontrollsumme aller Buchungssätze, Summe aller Beträge in Feld B, Bestellfeld 04 
'''</remarks>
Public Class clPaymentCSB_HU
    Inherits clPaymentReaderWriter

    ''' <summary>
    ''' Gibt einen Hinweis aus, wenn in Abhängigkeit vom ausgewählten Fälligkeitsdatum ein Fehler aufgetreten ist
    ''' </summary>
    ''' <remarks></remarks>
    Private mError As Boolean = False

    ''' <summary>
    ''' Erzeugt einen Payment-Writer
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
        'Lastschrift wenn true
        Data.Zahlungsart = False
        Data.PaymentType = mdBankToolGlobal.enZahlungsverkehrsart.CSB_HU_LASTSCHRIFT
    End Sub

    ''' <summary>
    ''' Erzeugt einen Payment-Writer
    ''' </summary>
    ''' <param name="oData"></param>
    ''' <remarks></remarks>
    Public Sub New(oData As clPaymentFile)
        MyBase.New(oData)
        'Lastschrift wenn true
        Data.Zahlungsart = False
        Data.PaymentType = mdBankToolGlobal.enZahlungsverkehrsart.CSB_HU_LASTSCHRIFT
    End Sub

    ''' <summary>
    ''' In test mode the due date window is not checked and the file uses Data.ExecutionDate as it
    ''' stands.
    ''' </summary>
    Public Overrides Function CreateContent(bIsTest As Boolean) As String
        Dim strRet As String

        ' Header and records take the due date from this local copy, so a date entered in the
        ' prompt below never changes Data.ExecutionDate.
        Dim dtPaymentDate As Date = Data.ExecutionDate

        If Not bIsTest Then
            'Lastschriften min 5 Bankarbeitstage, max 10 Tage nach Einreichdatum
            Dim lMin As Integer = 5
            Dim lMax As Integer = 10
            ' The lower bound counts bank work days from today, but the upper bound is ten
            ' calendar days from today through AddDays.
            If mdBankToolGlobal.CountBankWorkDays(Today, Data.ExecutionDate) >= lMin AndAlso _
                Today.AddDays(lMax) >= Data.ExecutionDate Then
                'passt ins Zeitschema - NO ACTION
            Else
                Dim strInfo As String = String.Format("Die Fälligkeit einer Lastschrift-Datei muss {0} - {1} Bankarbeitstage nach Einreichung liegen.", lMin, lMax)

                strInfo &= vbNewLine & vbNewLine & "nächstmöglicher Fälligkeitszeitraum: " & vbNewLine
                strInfo &= mdBankToolGlobal.ShiftDateByBankWorkDays(Date.Today, lMin).ToString("dd.MM.yyyy")
                strInfo &= " - " & Today.AddDays(lMax).ToString("dd.MM.yyyy")
                strInfo &= vbNewLine & vbNewLine & "Datum der Lastschrift:"

                ' A cancelled InputBox returns an empty string, which fails TryParse and ends in
                ' the message below. The text is parsed with the current culture.
                If Date.TryParse(InputBox(strInfo, "Erstellung Lastschrift", Data.ExecutionDate.ToString("dd.MM.yyyy")), dtPaymentDate) Then
                    'do nothing...
                Else
                    MsgBox("Bitte geben Sie ein gültiges Datum ein!", MsgBoxStyle.Critical, "Erstellung Lastschrift")
                    ' Returns without setting Errors, so a caller sees only empty content.
                    Return String.Empty
                End If
            End If
        End If

        Dim sb As New Text.StringBuilder
        Try
            'Prüfungen
            If Data.CheckedTransactions.Count = 0 Then Errors.SetError(New mimevel.common.csharp.MimevelError("BT-10082", "Initialisierungsfehler: Es sind keine Transaktionen (modata.Transactions) vorhanden!", "Initializationerror: There are no transactions (modata.Transactions)!"))

            'Loop Prep
            Dim lTCount As Integer = 0
            Dim lSum As Integer = 0

            'Loop
            If Not Errors.IsError Then

                For Each oTrans As clPaymentTransaction In Data.CheckedTransactions
                    'Header nur einmal
                    If sb.Length = 0 Then
                        'new file / initialize
                        'write file-header (once)
                        'Record-Art
                        sb.Append("01")                                             '2
                        sb.Append("BESZED")                                         '6
                        sb.Append("0")                                              '1
                        ' Each text field is cut with Left and then padded, so it is always
                        ' exactly its width. For example, a 20-character ID becomes its first 13
                        ' characters.
                        sb.Append(Left(oTrans.Mandate.CreditorID, 13).PadRight(13, " "c))       '13
                        sb.Append(Date.Today.ToString("yyyyMMdd"))                              '8
                        sb.Append("0001")                                           '4
                        sb.Append(Data.BankAccount.BankCode.Value.PadLeft(8, "0"c))  '8
                        sb.Append(Data.BankAccount.AccountNo.Value.PadLeft(16, "0"c))  '16
                        sb.Append(dtPaymentDate.ToString("yyyyMMdd"))               '8
                        sb.Append("LIZ")                                            '3
                        sb.Append(Left(Data.BankAccount.HolderAddress.Name, 35).PadRight(35, " "c))  '35
                        ' Writes 70 spaces, leaving the explanation field blank. The header then
                        ' totals 174 characters.
                        sb.Append(Left("", 35).PadLeft(70, " "c))                                   '70
                        '------------------------------------------------------------------------------------
                        'Summe:                                                      '174
                        sb.Append(vbNewLine)
                    End If

                    ' Unchecked transactions and rejected transactions do not raise lTCount or
                    ' lSum, so record numbers stay gapless.
                    If oTrans.Checked Then

                        ' check transaction
                        If CheckTransaction(oTrans, lTCount) Then
                            'increase counter
                            lTCount += 1

                            'set sum
                            lSum += CInt(oTrans.Value)

                            'Record-Art
                            sb.Append("02")                                             '2
                            ' The record number is incremented before use, so it starts at 000001.
                            ' For example, record 7 gives "000007". Past six digits only the last
                            ' six remain.
                            sb.Append(Right("00000" & lTCount.ToString, 6))             '6
                            sb.Append(dtPaymentDate.ToString("yyyyMMdd"))               '8
                            ' An Integer has at most 10 digits, so a non-negative amount always
                            ' fits this field. The record totals 249 characters.
                            sb.Append(CInt(oTrans.Value).ToString.PadLeft(10, "0"c))    '10
                            sb.Append(oTrans.Bankcode.Value.PadLeft(8, "0"c))           '8
                            sb.Append(oTrans.AccountNo.Value.PadLeft(16, "0"c))         '16
                            sb.Append(Left(oTrans.Mandate.MandateReference, 24).PadRight(24, " "c))      '24
                            sb.Append(Left(oTrans.Name.Value, 35).PadRight(35, " "c))       '35
                            sb.Append(String.Empty.PadRight(35, " "c))                                   '35
                            sb.Append(Left(oTrans.Name.Value, 35).PadRight(35, " "c))       '35
                            sb.Append(Left("EREF: " & oTrans.EndToEndID, 70).PadRight(70, " "c))         '70
                            '-------------------------------------------------------------------------------
                            'Record Summe: 249
                            sb.Append(vbNewLine)

                        Else
                            'since errors are cached by errors.adderror, exceptions don't need to be handled....

                        End If
                    End If
                Next

                'write file-footer
                sb.Append("03")                                             '2
                sb.Append(Data.CheckedTransactions.Count.ToString.PadLeft(6, "0"c))                 '6
                ' The checksum is the sum of the rounded amounts actually written. For example,
                ' 120 and 35 give 0000000000000155.
                sb.Append(lSum.ToString.PadLeft(16, "0"c))                 '16
                '------------------------------------------------------------------------------------
                'Summe:                                                      '24
                sb.Append(vbNewLine)

            End If

        Catch ex As Exception
            ' The exception text fills the {0} placeholder in both language variants.
            Errors.SetError(New mimevel.common.csharp.MimevelError("BT-10083", _
                                                                 "ICSWriter: Programmfehler beim Erzeugen der ICS-Datei!" & vbNewLine & "Exception: {0}", _
                                                                 "ICSWriter: software-error at creating the ICS-file!" & vbNewLine & "Exception: {0}", _
                                                                 New Object() {ex.ToString}))
        End Try
        ' Anything appended before an exception is still returned, so callers have to check Errors
        ' as well as the text.
        strRet = sb.ToString

        Return strRet
    End Function

    Public Overrides Function LoadContent(strContent As String) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' prüft die Inhalte einer Upload-Datei (durch den Benutzer gewählt, eingestellt oder selbst und verlässt sich auf die importierten Classen)
    ''' </summary>
    ''' <param name="strContent"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function CheckContent(strContent As String) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Prüfung einer einzelnen Transaktion
    ''' </summary>
    ''' <param name="oPaymentTransaction"></param>
    ''' <param name="lID">per Index müsste die ID eigentlich bekannt sein...</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function CheckTransaction(oPaymentTransaction As clPaymentTransaction, lID As Integer) As Boolean
        ' Only accounts whose bank country code is exactly "HU" pass. The comparison is ordinal,
        ' so "hu" is rejected.
        Dim bLocalCheck As Boolean = True
        Dim bReturn As Boolean

        'local Transaction-Checks
        If Not String.Equals(oPaymentTransaction.moAccount.BankAddress.CountryCode, "HU") Then
            'Konto nicht in Ungarn
            Errors.SetErrorTrans("Initialisierungsfehler (Trans. " & lID.ToString & "): Lastschrift nur innerhalb Ungarns möglich!", lID)
            ' A rejected transaction is also set to Checked = False, so later passes over the same
            ' data skip it.
            bLocalCheck = False
        End If

        '--------------------------------------------------------------------------------------------------------------
        If Not bLocalCheck Then
            'Fehler in irgendeiner Transaktion - Gesamte Datei ungültig!
            oPaymentTransaction.Checked = False
            bReturn = False
        Else
            bReturn = True
        End If

        Return bReturn
    End Function


    Public Overrides Function IsFileOfType(ByVal oStream As IO.Stream) As Boolean
        ' This writer never claims a stream, so it is never picked for reading files.
        Return False
    End Function
End Class
