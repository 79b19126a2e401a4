Option Strict Off

Imports mimevel.common.csharp
Imports System.Text

Public Class clElsterFT_FSA
    Inherits clStdFileReaderWriter

    Public Const VERSION As Double = 2.1 'Gültig ab Meldejahr 2016

    'Meldejahr
    Public ReportingYear As Integer

    'Kopfdaten (Absender)
    Public Sender As clElsterFT_FSA_Sender

    Public Institutes As System.Collections.Generic.List(Of clElsterFT_FSA_Institute)
    ''' <summary>
    ''' Appends CRLF after every record, making it 487 characters. LoadContent reads fixed
    ''' 485-character steps and cannot read such content back.
    ''' </summary>
    Public InsertNewLine As Boolean = False

    ''' <summary>
    ''' Sender stays Nothing, so the file is a single institute block without Kopfstellenvorsatz and
    ''' Kopfstellenendsatz.
    ''' </summary>
    Public Sub New(ByVal nReportingYear As Integer, ByVal oInstitute As clElsterFT_FSA_Institute)
        ReportingYear = nReportingYear 'Meldezeitraum, entspricht Meldejahr
        Institutes = New List(Of clElsterFT_FSA_Institute)
        Institutes.Add(oInstitute)
        Sender = Nothing
    End Sub

    Public Sub New(ByVal nReportingYear As Integer, ByVal oInstitutes As System.Collections.Generic.List(Of clElsterFT_FSA_Institute), _
                   ByVal oSender As clElsterFT_FSA_Sender)
        ReportingYear = nReportingYear 'Meldezeitraum, entspricht Meldejahr
        ' The list is referenced, not copied. Institutes added to it later are written too and
        ' counted in the Kopfstellenendsatz.
        Institutes = oInstitutes
        Sender = oSender
    End Sub

    ''' <summary>
    ''' Writes records in the order LoadContent expects: the optional Kopfstellenvorsatz, then for
    ''' each institute one Institutsvorsatz, its FSA records and one Institutssummensatz, then the
    ''' optional Kopfstellenendsatz. Returns String.Empty whenever any helper set an error.
    ''' </summary>
    Public Overrides Function CreateContent(ByVal bIsTest As Boolean) As String
        Try

            Dim sBuilder As New System.Text.StringBuilder

            'Error-Objekt leeren
            Errors.Clear()

            sBuilder.Append(CreateKopfstellenvorsatz())

            For Each oInstitute As clElsterFT_FSA_Institute In Institutes
                sBuilder.Append(CreateInstitutsvorsatz(oInstitute))
                sBuilder.Append(CreateFSASatzBlock(oInstitute))
                sBuilder.Append(CreateInstitutssummensatz(oInstitute))
            Next
            sBuilder.Append(CreateKopfstellenendsatz())

            ' The helpers record errors instead of throwing, so the assembled content is discarded
            ' here if any field check failed.
            If Errors.IsError() Then
                Errors.SetError(New MimevelError("BT-10172", "ElsterFT-FSA-Writer: Die ElsterFT-FSA-Datei wurde nicht erstellt!", _
                                "ElsterFT-FSA-Writer: the ElsterFT-FSA-file was not created!", Nothing))
            Else
                Return sBuilder.ToString()
            End If

        Catch ex As Exception
            Errors.SetError(New MimevelError("BT-10011", "ElsterFT-FSA-Writer: Programmfehler beim Erzeugen der ElsterFT-FSA-Datei!" & vbCrLf & _
                            "Exception: {0}", _
                            "ElsterFT-FSA-Writer: software-error at creating the ElsterFT-FSA-file!" & vbCrLf & _
                            "Exception: {0}", _
                            New Object() {ex.ToString()}))
        End Try

        ' Reached after an error or an exception; the reason is in Errors.
        Return String.Empty

    End Function

    ''' <summary>
    ''' Die Methode versucht den als Parameter übergebenen String als ElsterFT-FSA-Datei zu laden
    ''' </summary>
    ''' <param name="strContent">Beinhaltet den Inhalt der Datei</param>
    ''' <returns>True, wenn der String erfolgreich eingelesen wurde, andernfalls false</returns>
    ''' <remarks>Bei einem Fehler wird die Fehlermeldung über Errors.setError() gesetzt. Anschließend kann die Fehlermeldung 
    ''' über errors.getErrorText() abgerufen werden.</remarks>
    Public Overrides Function LoadContent(ByVal strContent As String) As Boolean
        Dim oInstitute As clElsterFT_FSA_Institute = Nothing 'Initialisierung mit Null
        ' -1 means nothing has been read yet, which lets an Institutsvorsatz open a file that has
        ' no Kopfstellenvorsatz.
        Dim nLastSatzart As Integer = -1 'ungültiger Wert
        Dim nRecordCounter As Integer = 0

        'Kopfdaten
        Errors.Clear()
        ' Created is reset so that the first Institutsvorsatz of a file without Kopfstellenvorsatz
        ' can set it. Every later Institutsvorsatz, Institutssummensatz and the Kopfstellenendsatz
        ' must carry the same date.
        Me.Created = Nothing
        Me.ReportingYear = 0
        Me.Sender = Nothing
        Institutes = New List(Of clElsterFT_FSA_Institute)

        'Datei zeilenweise einlesen
        For i As Integer = 0 To strContent.Length - 485 Step 485
            Dim strZeile As String = strContent.Substring(i, 485)

            ' Val of a non-digit character is 0, so such a record is routed to case 0. There it is
            ' rejected by BT-10012 or BT-10013, or by the Satzart check BT-10033. Digits 5 to 9
            ' match no case.
            Select Case Val(strZeile.Chars(0))
                Case 0
                    'Kopfstellenvorsatz lesen
                    If Sender IsNot Nothing Then
                        'Falls sich mehr als einmal ein Kopfstellenvorsatz in der Datei befindet wird eine Fehlermeldung erzeugt.
                        Errors.SetError(New MimevelError("BT-10012", "ElsterFT-FSA-Reader: Eine FSA-Datei darf maximal einen Kopfstellenvorsatz enthalten!", _
                                        "ElsterFT-FSA-Reader: a FSA-file must have only one 'Kopfstellenvorsatz'", Nothing))
                    ElseIf Institutes.Count > 0 Then
                        Errors.SetError(New MimevelError("BT-10013", "ElsterFT-FSA-Reader: Der Kopfstellenvorsatz der FSA-Datei muss vor dem Institutsvorsatz und vor den FSA-Datensätzen stehen!", _
                                        "ElsterFT-FSA-Reader: The Kopfstellenvorsatz of a FSA-flie must be bevore the 'Institutsvorsatz' and bevore the FSA-datasets!", Nothing))
                    Else
                        LoadKopfstellenvorsatz(strZeile)
                    End If
                Case 1
                    'Institutsvorsatz lesen
                    If nLastSatzart <> -1 AndAlso nLastSatzart <> 0 AndAlso nLastSatzart <> 3 Then
                        'ein Institutsvorsatz darf nur nach einem Kopfstellenvorsatz oder einem Institutssummensatz stehen
                        Errors.SetError(New MimevelError("BT-10014", "ElsterFT-FSA-Reader: Ein Institutsvorsatz darf nur nach einem Kopfstellenvorsatz oder einem Institutssummensatz stehen!", _
                                        "ElsterFT-FSA-Reader: An 'Institutsvorsatz' must be after a 'Kopfstellenvorsatz' or after an 'Institutssummensatz'!", Nothing))
                    Else
                        oInstitute = LoadInstitutsvorsatz(strZeile)
                        If oInstitute IsNot Nothing Then
                            Institutes.Add(oInstitute)
                        End If
                        ' The counter is per institute and 1-based, and serves as the record
                        ' number in error messages.
                        nRecordCounter = 0 'neues Institut -> Recordcounter zurücksetzen
                    End If
                Case 2
                    'FSA-Satz einlesen
                    If nLastSatzart <> 1 AndAlso nLastSatzart <> 2 Then
                        Errors.SetError(New MimevelError("BT-10015", "ElsterFT-FSA-Reader: Vor den FSA-Datensätzen muss ein Institutsvorsatz stehen!", _
                                        "ElsterFT-FSA-Reader: Bevore the FSA-batasets must be an 'Institutsvorsatz'!", Nothing))
                    Else
                        nRecordCounter += 1 'erster Satz fängt bei 1 an --> inkrementieren
                        ' LoadFSASatz returns Nothing only together with an error, which ends the
                        ' loop right after.
                        oInstitute.Data.Add(LoadFSASatz(strZeile, oInstitute, nRecordCounter))
                    End If
                Case 3
                    'Institutssummensatz einlesen
                    If nLastSatzart <> 2 Then
                        Errors.SetError(New MimevelError("BT-10016", "ElsterFT-FSA-Reader: Ein Institutssummensatz darf nur nach FSA-Datensätzen stehen!", _
                                        "ElsterFT-FSA-Reader: An 'Institutssummensatz' can only ba after FSA-datasetzt!", Nothing))
                    Else
                        LoadInstitutssummensatz(strZeile, oInstitute)
                    End If
                Case 4
                    'Kopfstellenendsatz lesen
                    If Sender Is Nothing Then
                        Errors.SetError(New MimevelError("BT-10017", "ElsterFT-FSA-Reader: Verwendung eines Kopfstellenendsatzes ohne Kopfstellenvorsatz nicht zulässig!", _
                                        "ElsterFT-FSA-Reader: the use of a 'Kopfstellenendsatzes' without a 'Kopfstellenvorsatz' is not allowed!", Nothing))
                    ElseIf nLastSatzart <> 3 Then
                        Errors.SetError(New MimevelError("BT-10018", "ElsterFT-FSA-Reader: Ein Kopfstellenendsatz darf nur nach einem Institutssummensatz stehen!", _
                                        "ElsterFT-FSA-Reader: a 'Kopfstellenendsatz' can only be after an 'Institutssummensatz'!", Nothing))
                    Else
                        LoadKopfstellenendsatz(strZeile)
                    End If
            End Select

            'zuletzt eingelesene Satzart merken
            nLastSatzart = Val(strZeile.Chars(0))

            'Ende des for-Durchlauf, wenn ein Fehler aufgetreten ist
            If Errors.IsError() Then
                ' Reading stops after the first record that set an error; later records are not
                ' checked.
                Exit For
            End If
        Next

        'class komplementieren
        If Not Errors.IsError() Then
            ' A file with a Kopfstellenvorsatz must end with the Kopfstellenendsatz. A file
            ' without one must end with an Institutssummensatz.
            If Sender IsNot Nothing AndAlso nLastSatzart <> 4 Then
                Errors.SetError(New MimevelError("BT-10019", "ElsterFT-FSA-Reader: Verwendung eines Kopfstellenvorsatzes ohne Kopfstellenendsatz nicht zulässig!", _
                                "ElsterFT-FSA-Reader: The use of a 'Kopfstellenvorsatzes' without a 'Kopfstellenendsatz' is not allowed!", Nothing))
            ElseIf Sender Is Nothing AndAlso nLastSatzart <> 3 Then
                Errors.SetError(New MimevelError("BT-10020", "ElsterFT-FSA-Reader: Institutssummensatz am Ende der Datei fehlt!", _
                                "ElsterFT-FSA-Reader: an 'Institutssummensatz' at is missing at the end of the file!", Nothing))
            End If
        End If


        'returncode
        Return Not Errors.IsError()
    End Function

    'Überprüft den Inhalt der Datei auf Gültigkeit.
    Public Overrides Function CheckContent(ByVal strContent As String) As Boolean
        ' True only if regenerating from the current state yields exactly strContent, character
        ' for character. A different InsertNewLine setting alone makes every record differ.
        ' CreateContent clears Errors first, so errors left by an earlier LoadContent do not count
        ' here.
        Return (strContent = CreateContent(True) AndAlso Not Errors.IsError())
    End Function

    Public Overrides Function GetDefaultEncoding() As String
        'Dateicodierung der Elster-Dateien ist ISO-8859-1
        Return "iso-8859-1"
    End Function

    Public Overrides Function GetFileTypeName() As String
        Return "ElsterFT-FSA"
    End Function

    ''' <summary>
    ''' Die Funktion zieht alle zulässigen ElsterFT-Zeichen des Strings heraus und gibt 
    ''' den zulässigen String zurück. Zulässig sind lediglich
    ''' Buchstaben von A-Z oder a-z (incl. Umlaute), die Ziffern 0-9 und die
    ''' folgenden Sonderzeichen: " ", ".", ",", "&", "-", "/", "+", "*", sowie "$"
    ''' </summary>
    ''' <param name="strStringToParse">Muss der zu parsende String übergeben werden.</param>
    ''' <returns>Gibt NULL wenn ein Fehler auftritt andernfalls das Ergebnis als String zurück.</returns>
    Public Shared Function ParseToElsterFTString(ByVal strStringToParse As String) As String
        Try
            Dim strResult As String = ""

            'Jeden "erlaubten" Char anhängen
            For Each strChar As String In strStringToParse
                ' Example: "Müller-Lüdenscheidt (GmbH)" becomes "Müller-Lüdenscheidt GmbH",
                ' "O'Neil" becomes "ONeil" and "José" becomes "Jos". Removing a character between
                ' spaces keeps both spaces, so "A @ B" gives "A  B".
                If ("abcdefghijklmnopqrstuvwxyzäöüABCDEFGHIJKLMNOPQRSTUVWXYZÄÖÜß0123456789 .,&-/+*$".Contains(strChar)) Then
                    strResult &= strChar
                End If
            Next

            'Führende und anschliessende Spaces entfernen 
            Return strResult.Trim()
        Catch ex As Exception
            ' A Nothing input throws inside For Each and ends here, so the caller gets Nothing,
            ' not an empty string.
            Return Nothing
        End Try
    End Function

#Region "######## create ElsterFT_FSA-content ########"

    ''' <summary>
    ''' Die Methode versucht — sofern ein Kopfstellenvorsatz gesetzt ist — den Kopfstellenvorsatz zu erzeugen.
    ''' </summary>
    ''' <returns>Gibt den String zurück, der den Kopfstellenvorsatz enthält 
    ''' oder einen Leerstring, wenn kein Kopfstellenvorsatz gesetzt ist.</returns>
    Private Function CreateKopfstellenvorsatz() As String
        ' Without a Sender the file has neither Kopfstellenvorsatz nor Kopfstellenendsatz.
        ' LoadContent accepts such a file when it ends with an Institutssummensatz.
        If Sender Is Nothing Then
            Return String.Empty
        Else

            Dim sBuilder As New Text.StringBuilder

            ' Layout: type 1 + date 8 + name 45 + street 63 + zip 5 + city 35 = 157, plus 328
            ' spaces = 485. The total holds only if each padded field has exactly its width.
            Try
                'Datensatzart
                sBuilder.Append("0")

                'Datum der Erstelung
                sBuilder.Append(Created.ToString("yyyyMMdd"))

                'Absender
                'Name bis Pos.53
                sBuilder.Append(PadRightWithEmptySpace(45, ParseToElsterFTString(Sender.Name)))

                'Straße bis Pos.116
                sBuilder.Append(PadRightWithEmptySpace(63, ParseToElsterFTString(Sender.Street)))

                'Plz
                If Not (IsNumeric(Sender.Zip) AndAlso Sender.Zip.Length = 5) Then
                    'Überprüfen ob die Kopfstellendaten numerisch sind und 5 Zeichen lange sind, andernfalls wird ein Fehler ausgelöst.
                    Errors.SetError(New MimevelError("BT-10021", "Kopfstellenvorsatz: Kopfstellen-PLZ ist nicht numerisch oder nicht genau 5 Zeichen lang!", _
                                    "Kopfstellenvorsatz: 'Kopfstelle'-zip ist not numeric and the length differs from 5!", Nothing))
                End If
                'Es werden max. die ersten 5 Stellen übernommen und mit Nullen aufgefüllt
                sBuilder.Append(Sender.Zip.PadLeft(5, Chr(Asc("0"))).Substring(0, 5))

                'Stadt bis Pos.156
                sBuilder.Append(PadRightWithEmptySpace(35, ParseToElsterFTString(Sender.City)))

                'Rest des Satzes mit Leerstellen auffüllen auf 485 Zeichen
                sBuilder.Append(PadRightWithEmptySpace(328, ""))


                ' The CRLF is not part of the 485 characters.
                If InsertNewLine Then
                    sBuilder.Append(vbCrLf)
                End If

            Catch ex As Exception
                Errors.SetError(New MimevelError("BT-10022", "Kopfstellenvorsatz: Programmfehler beim Erstellen des Kopfstellenvorsatzes!" & vbCrLf & _
                                "Exception: {0}", _
                                "Kopfstellenvorsatz: software-error at creating the 'Kopfstellenvorsatzes'" & vbCrLf & _
                                "Exception: {0}", _
                                New Object() {ex.ToString()}))
            End Try
            Return sBuilder.ToString()
        End If
    End Function

    ''' <summary>
    ''' Die Methode versucht einen Institutsvorsatz zu erzeugen. Die Recordlänge beträgt 485 Zeichen.
    ''' </summary>
    ''' <param name="oInstitute">Die Institutsdaten, aus denen der Institutsvorsatz erzeugt wird.</param>
    ''' <returns>Gibt den String zurück, der den Instituts- und Meldezeitraumvorsatz enthält.</returns>
    ''' <remarks>Ein Fehler wird ex. - siehe Errors.</remarks>
    Private Function CreateInstitutsvorsatz(ByVal oInstitute As clElsterFT_FSA_Institute) As String
        Dim sBuilder As New Text.StringBuilder

        ' Layout: 157 characters as in the Kopfstellenvorsatz with bank code in place of date,
        ' then year 4 → 161, date 8 → 169, "00" 2 → 171, plus 314 spaces = 485. The reader checks
        ' those two characters as Lieferungsnummer.
        Try
            'Datensatzart
            sBuilder.Append("1")

            'PseudoBankleitzahl
            If Not (IsNumeric(oInstitute.PseudoBankCode) AndAlso oInstitute.PseudoBankCode.Length = 8) Then
                Errors.SetError(New MimevelError("BT-10023", "Institutsvorsatz: Pseudo-Bankleitzahl ist nicht numerisch oder nicht genau 8 Zeichen lang!", _
                                "Institutsvorsatz: Pseudo-bankcode ist not nummeric and length differs from 8!", Nothing))
            End If
            'Es werden die Stellen übernommen und mit Nullen aufgefüllt
            sBuilder.Append(oInstitute.PseudoBankCode.PadLeft(8, Chr(Asc("0"))))

            'Name bis Pos.53
            sBuilder.Append(PadRightWithEmptySpace(45, ParseToElsterFTString(oInstitute.Name)))

            'Straße bis Pos.116
            sBuilder.Append(PadRightWithEmptySpace(63, ParseToElsterFTString(oInstitute.Street)))

            'PLZ
            If Not (IsNumeric(oInstitute.Zip) AndAlso oInstitute.Zip.Length = 5) Then
                Errors.SetError(New MimevelError("BT-10024", "Institutsvorsatz: Instituts-PLZ ist nicht numerisch oder nicht genau 5 Zeichen lang!", _
                                "Institutsvorsatz: institute-zip ist not nummeric and length differs from 5!", Nothing))
            End If
            'Es werden max. die ersten 5 Stellen übernommen und mit Nullen aufgefüllt
            sBuilder.Append(oInstitute.Zip.PadLeft(5, Chr(Asc("0"))).Substring(0, 5))

            'Ort - max. bis Pos.156 vorhandenen Daten übernehmen
            sBuilder.Append(PadRightWithEmptySpace(35, ParseToElsterFTString(oInstitute.City)))

            'Meldezeitraumvorsatz
            'Meldezeitraum wird dynamisch festgelegt
            If (Me.ReportingYear < 1900 OrElse Me.ReportingYear >= 2100) Then
                'Überprüfen ob das Meldejahr 4-stellig ist
                Errors.SetError(New MimevelError("BT-10025", "Institutsvorsatz: Ungültiger Meldezeitraum {0}! Der Meldezeitraum muss eine Jahreszahl zwischen 1900 und 2099 sein.", _
                                    "Institutsvorsatz invalid reportingperiod {0}! The Reportingperiod must be a year between 1900 and 2099.", _
                                    New Object() {Me.ReportingYear}))
            End If
            ' Example: 2016 gives "2016". Out-of-range years are flagged above, yet padding and
            ' Substring still force four characters, so 99 gives "0099".
            sBuilder.Append(Me.ReportingYear.ToString().PadLeft(4, Chr(Asc("0"))).Substring(0, 4))

            'Datum der Erstellung
            sBuilder.Append(Created.ToString("yyyyMMdd"))

            'Fixfeld "00"
            sBuilder.Append("00")

            'Rest des Satzes mit Leerstellen auffüllen auf 485 Zeichen
            sBuilder.Append(PadRightWithEmptySpace(314, ""))

            If InsertNewLine Then
                sBuilder.Append(vbCrLf)
            End If

        Catch ex As Exception
            Errors.SetError(New MimevelError("BT-10026", "InstitutsvorsatzWriter: Programmfehler beim Erstellen des Institutsvorsatzes!" & vbCrLf & _
                            "Exception: {0}", _
                            "InstitutsvorsatzWriter: software-error at creating the 'Institutsvorsatzes'!" & vbCrLf & _
                            "Exception: {0}", _
                            New Object() {ex.ToString()}))
        End Try

        Return sBuilder.ToString()
    End Function

    ''' <summary>
    ''' Die Methode versucht einen FSA-Satz Block zu erzeugen. Die Recordlänge beträgt jeweils 485 Zeichen.
    ''' </summary>
    ''' <param name="oInstitute">Validierte FSA-Datensätze eines Instituts.</param>
    ''' <returns>Gibt den String zurück, welcher die FSA-Datensätze eines Instituts enthält.</returns>
    Private Function CreateFSASatzBlock(ByVal oInstitute As clElsterFT_FSA_Institute) As String

        Dim sBuilder As New Text.StringBuilder()
        Dim nRecordCounter As Integer

        ' Field start indexes: type 0, Identifikator 1, bank code 2, blank 10, Rechtsform 32,
        ' TaxID 34, title 45, name 55, birth name 100, forename 145, birth date 180, NV amount
        ' 188, spouse TaxID 194, spouse title 205, spouse name 215, spouse birth name 260, spouse
        ' forename 305, spouse birth date 340, spouse NV 348, street 354, house number 407,
        ' supplement 412, zip 422, city 427, foreign zip 462, country 474, year 476,
        ' Freistellungsbetrag 480, end 485. LoadFSASatz reads the same offsets.
        Try
            'kontrolle ob Records vorhanden sind
            If oInstitute.Data.Count() = 0 Then
                Errors.SetError(New MimevelError("BT-10027", "Initialisierungsfehler: Es sind keine FSA-Datensätze vorhanden!", _
                                "Initializationerror: No FSA-datasets!", Nothing))
            End If

            ' IsError covers all earlier records and institutes too, so any earlier error also
            ' skips this block.
            If Not Errors.IsError() Then

                For Each oRecord As clElsterFT_FSA_Record In oInstitute.Data
                    nRecordCounter = nRecordCounter + 1

                    'Datensatzart
                    'max Pos.1
                    sBuilder.Append("2")

                    'Indikator
                    'max.Pos.2
                    If oRecord.Identifikator <> 1 AndAlso oRecord.Identifikator <> 9 Then
                        Errors.SetError(New MimevelError("BT-10070", "CreateFSASatzBlock: Indikator unterscheidet sich.", "CreateFSASatzBlock: Indikator differs.", Nothing))
                    End If
                    ' Only 1 or 9 pass the check. Substring keeps one character, so 12 would be
                    ' written as "1" after the error is set.
                    sBuilder.Append(oRecord.Identifikator.ToString().Substring(0, 1))

                    'Pseudo Bankleitzahl
                    'max.Pos.10
                    If Not (IsNumeric(oInstitute.PseudoBankCode) AndAlso oInstitute.PseudoBankCode.Length = 8) Then
                        Errors.SetErrorTrans("FSASatzWriter: Pseudo-Bankleitzahl ist nicht numerisch oder nicht genau 8 Zeichen lang!", nRecordCounter)
                    End If
                    'Es werden die Stellen übernommen und mit Nullen aufgefüllt
                    sBuilder.Append(oInstitute.PseudoBankCode.PadLeft(8, Chr(Asc("0"))))


                    'Blindfeld
                    'max.Pos.32
                    sBuilder.Append(PadRightWithEmptySpace(22, ""))

                    'Rechtsform
                    'max.Pos.34
                    sBuilder.Append(If(oRecord.IsCompany, "09", "01"))

                    'Steuer ID
                    'max.Pos.45
                    If Me.ReportingYear >= 2016 AndAlso String.IsNullOrEmpty(oRecord.TaxID) Then
                        Errors.SetErrorTrans("FSASatzWriter: Die Steuer-ID muss ab Meldejahr 2016 angegeben werden (Pflichtfeld)", nRecordCounter)
                    End If
                    sBuilder.Append(oRecord.TaxID.PadLeft(11, Chr(Asc("0"))))

                    'Titel
                    'max.Pos.55
                    sBuilder.Append(PadRightWithEmptySpace(10, ParseToElsterFTString(oRecord.AcademicTitle)))

                    'Name
                    'max.Pos.100
                    sBuilder.Append(PadRightWithEmptySpace(45, ParseToElsterFTString(oRecord.Name)))

                    'Geburtsname
                    'max.Pos.145
                    sBuilder.Append(PadRightWithEmptySpace(45, ParseToElsterFTString(oRecord.NameOfBirth)))

                    'Vorname
                    'Falls der empfangende in keiner juristische Person ist und kein Vorname vorhanden ist,
                    ' wird ein "X" als "Initial" ersetzt.
                    'max.Pos.180
                    sBuilder.Append(PadRightWithEmptySpace(35, ParseToElsterFTString(If(oRecord.IsCompany = True, "", If(String.IsNullOrEmpty(oRecord.Forename), "X", oRecord.Forename)))))

                    'Geburtsdatum
                    'max.Pos.188
                    If Not oRecord.IsCompany AndAlso oRecord.DateOfBirth = Nothing Then
                        Errors.SetErrorTrans("FSASatzWriter: Es wurde kein gültiges Geburtsdatum angegeben", nRecordCounter)
                    End If
                    ' Companies always get "00000000", even with a date set.
                    sBuilder.Append(If(oRecord.IsCompany OrElse oRecord.DateOfBirth = Nothing, "00000000", oRecord.DateOfBirth.ToString("yyyyMMdd")))

                    'NV-Betrag
                    'max.Pos.194
                    If oRecord.TypFSA = enElsterFSATyp.enNVBescheinigung AndAlso oRecord.ValueFSA < 0 OrElse oRecord.ValueFSA >= 10000 Then
                        Errors.SetErrorTrans(String.Format("FSASatzWriter: NV-Betrag {0} außerhalb des erlaubten Bereichs", oRecord.ValueFSA), nRecordCounter)
                    End If
                    ' Example: an NV amount of 1234.01 rounds up to 1235 and is written "001235".
                    ' A Freistellungsauftrag writes "000000" here, because its amount goes to the
                    ' last field.
                    sBuilder.Append(If(oRecord.TypFSA = enElsterFSATyp.enNVBescheinigung, CInt(Math.Ceiling(oRecord.ValueFSA)), 0).ToString().PadLeft(6, Chr(Asc("0"))).Substring(0, 6))

                    'Steuer ID für Ehepartner
                    'max.Pos.205
                    If Me.ReportingYear >= 2016 AndAlso Not String.IsNullOrEmpty(oRecord.NameSpouse) AndAlso String.IsNullOrEmpty(oRecord.TaxIDSpouse) Then
                        Errors.SetErrorTrans("FSASatzWriter: Die Steuer-ID muss ab Meldejahr 2016 angegeben werden (Pflichtfeld).", nRecordCounter)
                    End If
                    sBuilder.Append(oRecord.TaxIDSpouse.PadLeft(11, Chr(Asc("0"))))

                    'Titel des Ehepartners
                    'max.Pos.215
                    sBuilder.Append(PadRightWithEmptySpace(10, ParseToElsterFTString(oRecord.AcademicTitleSpouse)))

                    'Name des Ehepartners
                    'max.Pos.260
                    sBuilder.Append(PadRightWithEmptySpace(45, ParseToElsterFTString(oRecord.NameSpouse)))

                    'Geburtsname des Ehepartners
                    'max.Pos.305
                    sBuilder.Append(PadRightWithEmptySpace(45, ParseToElsterFTString(oRecord.NameOfBirthSpouse)))

                    'Vorname des Ehepartners:
                    'Falls der Ehepartner in keiner juristische Person ist und kein Vorname vorhanden ist,
                    ' wird ein "X" als "Initial" ersetzt.
                    'max.Pos.340
                    sBuilder.Append(PadRightWithEmptySpace(35, ParseToElsterFTString(If(String.IsNullOrEmpty(oRecord.NameSpouse), "", If(String.IsNullOrEmpty(oRecord.ForenameSpouse), "X", oRecord.ForenameSpouse)))))

                    'Geburtsdatum des Ehepartners
                    'max.Pos.348
                    sBuilder.Append(If(String.IsNullOrEmpty(oRecord.NameSpouse) OrElse oRecord.DateOfBirthSpouse = Nothing, "00000000", oRecord.DateOfBirthSpouse.ToString("yyyyMMdd")))

                    'NV-Betrag des Ehepartners (nicht unterstüzt! -> immer 0)
                    'max.Pos.354
                    sBuilder.Append(0.ToString().PadLeft(6, Chr(Asc("0"))).Substring(0, 6))

                    'Straße
                    'max.Pos.407
                    sBuilder.Append(PadRightWithEmptySpace(53, ParseToElsterFTString(If(String.IsNullOrEmpty(oRecord.Street), "X", oRecord.Street))))

                    'Hausnummer
                    'max.Pos.412
                    sBuilder.Append(PadRightWithEmptySpace(5, ParseToElsterFTString((""))))

                    'Address-Zusatz
                    'max.Pos.422
                    sBuilder.Append(PadRightWithEmptySpace(10, ParseToElsterFTString((""))))

                    'PLZ
                    'max.Pos.427
                    If oRecord.CountryCode.ToLower() = "de" AndAlso (Not IsNumeric(oRecord.Zip) OrElse oRecord.Zip.Length() <> 5) Then
                        Errors.SetErrorTrans("FSASatzWriter: PLZ ist nicht numerisch oder nicht genau 5 Zeichen lang.", nRecordCounter)
                    End If
                    ' A German zip fills the 5-digit field and the foreign field gets twelve
                    ' zeros; "1067" becomes "01067". The zip is not cut here, so only the check
                    ' above keeps it to 5 characters.
                    sBuilder.Append(If(oRecord.CountryCode.ToLower() = "de", oRecord.Zip.PadLeft(5, Chr(Asc("0"))), "".PadLeft(5, Chr(Asc("0")))))

                    'Ort
                    'max.Pos.462
                    sBuilder.Append(PadRightWithEmptySpace(35, ParseToElsterFTString(oRecord.City)))

                    'Postleitzahl (für nicht Deutsche Postleitzahlen)
                    'max.Pos.474
                    If Not oRecord.CountryCode.EqualsCI("de") AndAlso String.IsNullOrEmpty(oRecord.Zip) Then
                        Errors.SetErrorTrans("FSASatzWriter: ausländische PLZ wurde nicht angegeben.", nRecordCounter)
                    End If
                    ' Foreign zips are padded left with zeros and not filtered: "AB12" becomes
                    ' "00000000AB12", and LoadFSASatz reads it back with those zeros.
                    sBuilder.Append(If(Not oRecord.CountryCode.EqualsCI("de"), oRecord.Zip.PadLeft(12, Chr(Asc("0"))), "".PadLeft(12, Chr(Asc("0")))))

                    'Ländercode (Iso 3166-1 Alpha 2)
                    'max.Pos.476
                    sBuilder.Append(PadRightWithEmptySpace(2, ParseToElsterFTString(oRecord.CountryCode)))

                    'Meldezeitraum
                    'max.Pos.480
                    sBuilder.Append(Me.ReportingYear.ToString().PadLeft(4, Chr(Asc("0"))).Substring(0, 4))

                    'Freistellungsbetrag
                    'max.Pos.485
                    If oRecord.TypFSA = enElsterFSATyp.enFreistellungsauftrag AndAlso oRecord.ValueFSA < 0 OrElse oRecord.ValueFSA >= 10000 Then
                        Errors.SetErrorTrans(String.Format("FSASatzWriter: Freistellungsbetrag {0} außerhalb des erlaubten Bereichs", oRecord.ValueFSA), nRecordCounter)
                    End If
                    ' Example: 801 becomes "00801", and 9999.5 rounds up to 10000, which still
                    ' fits five digits. For an NV-Bescheinigung this field is "00000".
                    sBuilder.Append((If(oRecord.TypFSA = enElsterFSATyp.enFreistellungsauftrag, CInt(Math.Ceiling(oRecord.ValueFSA)), 0)).ToString().PadLeft(5, Chr(Asc("0"))).Substring(0, 5))

                    If InsertNewLine Then
                        sBuilder.Append(vbCrLf)
                    End If

                Next

            End If

        Catch ex As Exception
            Errors.SetError(New MimevelError("BT-10028", "FSASatzWriter: Programmfehler beim Erstellen des FSA-Satzes!" & vbCrLf & _
                            "Exception: {0}", _
                            "FSASatzWriter: software-error at creating a FSA-Satz!" & vbCrLf & _
                            "Exception: {0}", _
                            New Object() {ex.ToString()}))
        End Try

        Return sBuilder.ToString()
    End Function

    ''' <summary>
    ''' Die Methode versucht einen Institutssummensatz zu erzeugen.
    ''' </summary>
    ''' <param name="oInstitute">Instituts-Daten zu der Summierung.</param>
    ''' <returns>Gibt den String zurück, der den Institutsenddatensatz enthält.</returns>
    Private Function CreateInstitutssummensatz(ByVal oInstitute As clElsterFT_FSA_Institute) As String
        Dim sBuilder As New Text.StringBuilder

        ' Layout: 157 characters as in the Institutsvorsatz, year 4 → 161, record count 7 → 168,
        ' date 8 → 176, plus 309 spaces = 485. The fields are not checked again;
        ' CreateInstitutsvorsatz has already checked them for the same institute.
        Try
            'Datensatzart
            sBuilder.Append("3")

            'PseudoBankleitzahl -> PadLeft 8 Zeichen mit Nullen
            sBuilder.Append(oInstitute.PseudoBankCode.PadLeft(8, Chr(Asc("0"))))

            'Institutsname
            sBuilder.Append(PadRightWithEmptySpace(45, ParseToElsterFTString(oInstitute.Name)))

            'Straße
            sBuilder.Append(PadRightWithEmptySpace(63, ParseToElsterFTString(oInstitute.Street)))

            'Postleitzahl -> PadLeft mit Nullen
            sBuilder.Append(oInstitute.Zip.PadLeft(5, Chr(Asc("0"))))

            'Sitz des Instituts/Abteilung
            sBuilder.Append(PadRightWithEmptySpace(35, ParseToElsterFTString(oInstitute.City)))

            'Meldezeitraum
            sBuilder.Append(Me.ReportingYear.ToString().PadLeft(4, Chr(Asc("0"))).Substring(0, 4))

            'Anzahl der Datensätze
            sBuilder.Append(oInstitute.Data.Count.ToString().PadLeft(7, Chr(Asc("0"))).Substring(0, 7))

            'Datum der Erstellung
            sBuilder.Append(Me.Created.ToString("yyyyMMdd"))

            'Rest des Satzes mit Leerstellen auffüllen auf 485 Zeichen
            sBuilder.Append(PadRightWithEmptySpace(309, ""))

            If InsertNewLine Then
                sBuilder.Append(vbCrLf)
            End If

        Catch ex As Exception
            Errors.SetError(New MimevelError("BT-10029", "InstitutssummensatzWriter: Programmfehler beim Erstellen des Institutssummensatzes!" & vbCrLf & _
                            "Exception: {0}", _
                            "InstitutssummensatzWriter: software-error at creating the 'Institutssummensatzes'" & vbCrLf & _
                            "Exception: {0}", _
                            New Object() {ex.ToString()}))
        End Try

        Return sBuilder.ToString()
    End Function

    ''' <summary>
    ''' Die Methode versucht einen Kopfstellenendsatz zu erzeugen.
    ''' </summary>
    ''' <returns>Gibt den String zurück, der den Kopfstellenenddatensatz enthält 
    ''' oder einen Leerstring, wenn kein Kopfstellenendsatz gesetzt ist.</returns>
    Private Function CreateKopfstellenendsatz() As String

        If Sender Is Nothing Then
            Return String.Empty
        Else

            Dim sBuilder As New Text.StringBuilder

            ' Layout: 157 characters as in the Kopfstellenvorsatz, institute count 3 → 160, plus
            ' 325 spaces = 485.
            Try
                'Datensatzart
                sBuilder.Append("4")

                'Datum der Erstelung
                sBuilder.Append(Me.Created.ToString("yyyyMMdd"))

                'Absender
                'Name bis Pos.53
                sBuilder.Append(PadRightWithEmptySpace(45, ParseToElsterFTString(Sender.Name)))

                'Straße bis Pos.116
                sBuilder.Append(PadRightWithEmptySpace(63, ParseToElsterFTString(Sender.Street)))

                'Plz
                If Not (IsNumeric(Sender.Zip) AndAlso Sender.Zip.Length = 5) Then
                    'Überprüfen ob die Kopfstellendaten numerisch sind und 5 Zeichen lange sind, andernfalls wird ein Fehler ausgelöst.
                    Errors.SetError(New MimevelError("BT-10030", "Kopfstellenvorsatz: Kopfstellen-PLZ ist nicht numerisch oder nicht genau 5 Zeichen lang!", _
                                    "Kopfstellenvorsatz: Kopfstellen-zip is not numeric and length differs from 5!", Nothing))
                End If
                'Es werden max. die ersten 5 Stellen übernommen und mit Nullen aufgefüllt
                sBuilder.Append(Sender.Zip.PadLeft(5, Chr(Asc("0"))).Substring(0, 5))

                'Stadt bis Pos.156
                sBuilder.Append(PadRightWithEmptySpace(35, ParseToElsterFTString(Sender.City)))

                'Anzahl der Institute
                Dim strRecordCount As String = Me.Institutes.Count.ToString()
                'Anzahl ist links mit Nullen auf 3 Zeichen aufzufüllen und vom Inhalt die ersten 3 Zeichen zu nehmen
                sBuilder.Append(strRecordCount.PadLeft(3, Chr(Asc("0"))).Substring(0, 3))

                'Rest des Satzes mit Leerstellen auffüllen auf 485 Zeichen
                sBuilder.Append(PadRightWithEmptySpace(325, ""))


                If InsertNewLine Then
                    sBuilder.Append(vbCrLf)
                End If

            Catch ex As Exception
                Errors.SetError(New MimevelError("BT-10031", "Kopfstellenendsatz: Programmfehler beim Erstellen des Kopfstellenendsatzes!" & vbCrLf & _
                                "Exception: {0}", _
                                " Kopfstellenendsatz: software-error at creating the 'Kopfstellenendsatzes'" & vbCrLf & _
                                "Exception: {0}", _
                                New Object() {ex.ToString()}))
            End Try

            Return sBuilder.ToString()
        End If
    End Function

#End Region

#Region "######## load ElsterFT_FSA-content ########"

    'BasisDaten für den ElsterFT-FSA-Absender
    Public Class clElsterFT_FSA_Sender
        ''' <summary>
        ''' A Nothing Zip throws at PadLeft in the writer and is reported as a program error.
        ''' </summary>
        Public Property Name As String
        Public Property Street As String
        Public Property Zip As String
        Public Property City As String
    End Class

    'Institutsdaten für den InstitutsvorsatzType
    Public Class clElsterFT_FSA_Institute
        Public Property PseudoBankCode As String
        Public Property Name As String
        Public Property Street As String
        Public Property Zip As String
        Public Property City As String
        ''' <summary>
        ''' Created per instance. Records are written in list order, and the count goes into the
        ''' Institutssummensatz.
        ''' </summary>
        Public Property Data As New List(Of clElsterFT_FSA_Record)
    End Class

    'FSA-Datensatz
    Public Class clElsterFT_FSA_Record
        Public Property IsCompany As Boolean
        ''' <summary>
        ''' Decides which amount field receives ValueFSA. The default 0 selects neither, and both
        ''' are written as zeros.
        ''' </summary>
        Public Property TypFSA As clElsterFT_FSA.enElsterFSATyp
        Public Property Name As String
        Public Property Forename As String
        Public Property AcademicTitle As String
        Public Property NameOfBirth As String
        ''' <summary>
        ''' An unset date is Date.MinValue and is written as "00000000".
        ''' </summary>
        Public Property DateOfBirth As Date
        Public Property TaxID As String
        Public Property NameSpouse As String
        Public Property ForenameSpouse As String
        Public Property AcademicTitleSpouse As String
        Public Property NameOfBirthSpouse As String
        Public Property DateOfBirthSpouse As Date
        Public Property TaxIDSpouse As String
        Public Property Street As String
        Public Property Zip As String
        Public Property City As String
        Public Property CountryCode As String
        ''' <summary>
        ''' The writer rounds this up to whole units, e.g. 800.10 to 801.
        ''' </summary>
        Public Property ValueFSA As Decimal
        ''' <summary>
        ''' The writer accepts only 1 or 9.
        ''' </summary>
        Public Property Identifikator As Integer = 1 'standardmässig "1"
    End Class

    Public Enum enElsterFSATyp
        enFreistellungsauftrag = 1
        enNVBescheinigung = 2
    End Enum

    ''' <summary>
    ''' Methode versucht die Kopfstellendaten (ohne Bankdaten) aus der ElsterFT-FSA-Datei zu laden.
    ''' </summary>
    ''' <param name="strSatz">enthält die zu ladende Zeile.</param>
    ''' <returns>True, wenn die Daten erfolgreich geladen werden konnten, ansonsten wird false zurückgegeben.</returns>
    ''' <remarks>Ein Fehler wird ex. - siehe Errors.</remarks>
    Private Function LoadKopfstellenvorsatz(ByVal strSatz As String) As Boolean
        ' Sender is assigned before validation. A later failure leaves it partly filled, but
        ' LoadContent stops at that error.
        Sender = New clElsterFT_FSA_Sender

        '## Diese Funktion lädt die Basisdaten aus ElsterFT-FSA-Zeile ##

        'Prüfen, ob die Zeile richtig formattiert ist und die '0' als identifikator gelten soll
        'max. Satzlänge beträgt 485
        If strSatz.Length() < 158 OrElse strSatz.Length > 485 Then
            Errors.SetError(New MimevelError("BT-10032", "Kopfstellenvorsatz: Satzlänge {0} Zeichen! Der Satz muss zwischen 158 und 485 Zeichen enthalten.", _
                            "Kopfstellenvorsatz: Satzlength {0} characters! The Satz must have a length betweeen 158 and 485!", _
                            New Object() {strSatz.Length}))
            Return False
        End If

        'Die einzelnen Felder aus der Datei holen und die Daten setzen
        Try

            'Satzart prüfen
            'max. Pos.1
            If Not strSatz.Substring(0, 1).Equals("0") Then
                Errors.SetError(New MimevelError("BT-10033", "Kopfstellenvorsatz: Der Satz beginnt nicht mit der Satzart-Kennung 0!", _
                                "Kopfstellenvorsatz: The Satz does not start with the Satzart-Marker 0!", Nothing))
                Return False
            End If

            'Bestimmungsdatum (Datum des Datensatzes)
            'max. Pos.8
            MyBase.Created = Date.ParseExact(strSatz.Substring(1, 8), "yyyyMMdd", New Globalization.CultureInfo("de_DE"))


            '# Absender
            'Name bis Pos. 53
            'Wenn alle Zeichen von Anfang an Leerzeichen ergibt sich in der Datei Pos. 9-53 -> Länge 45 (9+45=54)
            Sender.Name = strSatz.Substring(9, 45).Trim()

            'Straße bis Pos 116
            'Wenn alle Zeichen von Anfang an Leerzeichen ergibt sich in der Datei Pos. 54-116 -> Länge 63 (54+63=117)
            Sender.Street = strSatz.Substring(54, 63).Trim()

            'Postleitzahl
            Sender.Zip = strSatz.Substring(117, 5)
            ' Only numeric is checked; Substring always yields exactly 5 characters.
            If Not IsNumeric(Sender.Zip) Then
                Errors.SetError(New MimevelError("BT-10034", "Kopfstellenvorsatz: Kopfstellen-PLZ ist nicht numerisch oder nicht genau 5 Zeichen lang!", _
                                "Kopfstellenvorsatz: Kopfstellen-zip is not numeric or length differs from 5!", Nothing))
                Return False
            End If

            'Sitz bis Pos. 156
            'Wenn alle Zeichen von Anfang an Leerzeichen ergibt sich in der Datei Pos. 122-156 -> Länge 35 (122+35=157)
            Sender.City = strSatz.Substring(122, 35).Trim()

        Catch ex As Exception
            Errors.SetError(New MimevelError("BT-10035", "Kopfstellenvorsatz: Programmfehler beim Laden des Kopfstellenvorsatzes!" & vbCrLf & _
                            "Exception: {0}", _
                            "Kopfstellenvorsatz: software-error at reading the 'Kopfstellenvorsatzes'!" & vbCrLf & _
                            "Exception: {0}", _
                            New Object() {ex.ToString()}))
            Return False
        End Try

        'Daten erfolgreich geladen
        Return True
    End Function

    ''' <summary>
    ''' Die Methode versucht einen Institutsvorsatz aus der ElsterFT-FSA-Datei in die Institutsklasse einzulesen.
    ''' </summary>
    ''' <param name="strSatz">enthält die zu ladende Zeile.</param>
    ''' <returns>Gibt das geladene Institut und null zurück, wenn ein Fehler auftritt.</returns>
    ''' <remarks>Die Satzlänge beträgt 130 bis 485 Zeichen</remarks>
    Private Function LoadInstitutsvorsatz(ByVal strSatz As String) As clElsterFT_FSA_Institute
        Dim oInstitute As New clElsterFT_FSA_Institute

        '## Diese Funktion lädt die Institutsdaten aus ElsterFT-FSA-Zeile ##

        'Prüfen, ob die Zeile richtig formattiert ist und die '1' als identifikator gelten soll
        'max. Satzlänge beträgt 485
        If strSatz.Length() < 130 OrElse strSatz.Length > 485 Then
            Errors.SetError(New MimevelError("BT-10036", "Institutsvorsatz: Satzlänge {0} Zeichen! Der Satz muss zwischen 130 und 485 Zeichen enthalten.", _
                            "Institutsvorsatz: Satzlength {0} characters! The Satz must have a length between 130 and 485 characters.", _
                            New Object() {strSatz.Length}))
            Return Nothing
        End If

        'Die einzelnen Felder aus der Datei holen und die Daten setzen
        Try
            'Satzart prüfen
            'max. Pos.1
            If Not strSatz.Substring(0, 1).Equals("1") Then
                Errors.SetError(New MimevelError("BT-10037", "Institutsvorsatz: Der Satz beginnt nicht mit der Satzart-Kennung 1!", _
                                "Institutsvorsatz: the Satz does not start with the Satzart-Kennung 1!", Nothing))
                Return Nothing
            End If


            ' # PseudoBankCode liegt zwischen Pos. 2-9
            oInstitute.PseudoBankCode = strSatz.Substring(1, 8)
            ' The error is recorded and the remaining fields are still read; LoadContent stops
            ' after this record.
            If Not IsNumeric(oInstitute.PseudoBankCode) Then
                Errors.SetError(New MimevelError("BT-10038", "Institutsvorsatz: Pseudo-Bankleitzahl ist nicht numerisch oder nicht genau 8 Zeichen lang!", _
                                "Institutsvorsatz: Pseudo-bankcode is not numeric or length differs from 8!", Nothing))
            End If

            ' # Klartextname des Instituts
            oInstitute.Name = strSatz.Substring(9, 45).Trim()

            ' # Straße
            oInstitute.Street = strSatz.Substring(54, 63).Trim()

            ' # Postleitzahl
            oInstitute.Zip = strSatz.Substring(117, 5)
            If Not IsNumeric(oInstitute.Zip) Then
                Errors.SetError(New MimevelError("BT-10039", "Institutsvorsatz: Instituts-PLZ ist nicht numerisch oder nicht genau 5 Zeichen lang!", _
                                "Institutsvorsatz: institute-zip is not numeric or length differs from 5!", Nothing))
            End If

            ' # Sitz
            oInstitute.City = strSatz.Substring(122, 35).Trim()

            ' # Meldezeitraum (4 Zeichen)
            ' Das Jahr sollte numerisch sein.
            If Not IsNumeric(strSatz.Substring(157, 4)) Then
                Errors.SetError(New MimevelError("BT-10040", "Institutsvorsatz: Ungültiger Meldezeitraum {0}! Der Meldezeitraum muss eine Jahreszahl zwischen 1900 und 2099 sein.", _
                                    "Institutsvorsatz: ivalid reportingperiod {0}! The reporting period must be a year between 1900 and 2099.", _
                                    New Object() {strSatz.Substring(157, 4)}))
            Else
                ' Option Strict Off converts the checked digits to Integer. Each Institutsvorsatz
                ' overwrites ReportingYear, and the following FSA records and Institutssummensatz
                ' are compared against it.
                Me.ReportingYear = strSatz.Substring(157, 4)
                If (Me.ReportingYear < 1900 OrElse Me.ReportingYear >= 2100) Then
                    Errors.SetError(New MimevelError("BT-10041", "Institutsvorsatz: Ungültiger Meldezeitraum {0}! Der Meldezeitraum muss eine Jahreszahl zwischen 1900 und 2099 sein.", _
                                        "Institutsvorsatz: ivalid reportingperiod {0}! The reporting period must be a year between 1900 and 2099.", New Object() {Me.ReportingYear}))
                End If
            End If

            ' # Datum der Erstellung (yyyyMMdd)
            Dim dtCreated As Date = Date.ParseExact(strSatz.Substring(161, 8), "yyyyMMdd", New Globalization.CultureInfo("de-DE"))
            ' Created <> Nothing means the Kopfstellenvorsatz or an earlier Institutsvorsatz has
            ' already set a date.
            If Me.Created <> Nothing AndAlso dtCreated <> Me.Created Then
                Errors.SetError(New MimevelError("BT-10042", "Institutsvorsatz: Erstellungsdatum ({0}) entspricht nicht dem Erstellungsdatum ({1}) eines vorangehenden Instituts- oder Kopfstellenvorsatzes.", _
                                "Institutsvorsatz: creationdate ({0}) is not equal to the creationdate ({1}) of the preceding 'Instituts-' or 'Kopfstellenvorsatzes'", New Object() {dtCreated, Me.Created}))
            End If
            Me.Created = dtCreated

            ' Lieferungsnummer
            'Nummer muss ganzzahlig sein!
            If Not IsNumeric(strSatz.Substring(169, 2)) Then
                Errors.SetError(New MimevelError("BT-10043", "Institutsvorsatz: Ungültiger Lieferungs-Nr {0}! Die Nummer der Lieferung muss eine Ganzzahl zwischen 0 und 99 sein.", _
                                    "Institutsvorsatz: ivalid 'Lieferungs-Nr' {0}! The number of the 'Lieferung' must a an integer between 0 and 99.", _
                                    New Object() {strSatz.Substring(169, 2)}))
            End If

        Catch ex As Exception
            Errors.SetError(New MimevelError("BT-10044", "Institutsvorsatz: Programmfehler beim Laden des Institutsvorsatzes!" & vbCrLf & _
                            "Exception: {0}", _
                            "Institutsvorsatz: software-error at loading the 'Institutsvorsatzes'" & vbCrLf & _
                            "Exception: {0}", _
                            New Object() {ex.ToString()}))
        End Try

        Return oInstitute

    End Function

    ''' <summary>
    ''' Die Methode versucht einen FSA-Satz aus der ElsterFT-FSA-Datei einzulesen.
    ''' </summary>
    ''' <param name="strSatz">enthält die zu ladende Zeile.</param>
    ''' <returns>Gibt den geladene FSA-Satz zurück (einen Record ausserhalb des Institute-Contexts), sonst wird null zurückgegeben.</returns>
    ''' <remarks>Die Satzlänge beträgt 485 Zeichen</remarks>
    Private Function LoadFSASatz(ByVal strSatz As String, ByVal oInstitute As clElsterFT_FSA_Institute, ByVal nFSASatzCounter As Integer) As clElsterFT_FSA_Record
        Dim oRecord As New clElsterFT_FSA_Record

        '## Diese Funktion lädt die FSA Datensatz aus ElsterFT-FSA-Zeile ##

        'Prüfen, ob die Zeile richtig formattiert ist und die '2' als identifikator gelten soll
        If strSatz.Length() <> 485 Then
            Errors.SetError(New MimevelError("BT-10045", "FSASatz: Satzlänge {0} Zeichen! Der Satz muss genau 485 Zeichen enthalten.", _
                            "FSASatz: lengt {0}! The length must be 485!", New Object() {strSatz.Length}))
            Return Nothing
        End If

        'Die einzelnen Felder aus der Datei holen und die Daten setzen
        Try
            'Satzart prüfen
            If Not strSatz.Substring(0, 1).Equals("2") Then
                Errors.SetError(New MimevelError("BT-10046", "FSASatz: Der Satz beginnt nicht mit der Satzart-Kennung 2!", _
                                "FSASatz: The Satz beginnt does not start with the Satzart-Kennung 2!", Nothing))
                Return Nothing
            End If

            'Indikator - Pos.2
            oRecord.Identifikator = Val(strSatz.Chars(1))

            'PseudoBankLeitzahl ermitteln - max.Pos.10
            'Validiert auf gleichheit mit dem institutsvorsatz bankleitzahl
            If Not oInstitute.PseudoBankCode.Equals(strSatz.Substring(2, 8)) Then
                Errors.SetErrorTrans("FSASatz: Pseudo-Bankleitzahl ist nicht identisch mit der BLZ aus dem Institutsvorsatz!", nFSASatzCounter)
            End If

            'Rechtsform
            'Validierung auf 01 und 09 laut Spec
            If Val(strSatz.Substring(32, 2)) <> 1 AndAlso Val(strSatz.Substring(32, 2)) <> 9 Then
                Errors.SetErrorTrans("FSASatz: Ungültige Rechtsform " + strSatz.Substring(32, 2) + "! Gültige Werte: 01 = natürliche Person, 09 = juristische Person", nFSASatzCounter)
            End If
            oRecord.IsCompany = (Val(strSatz.Substring(32, 2)) = 9)

            'Steuer ID - max.Pos.45
            If Me.ReportingYear >= 2016 AndAlso String.IsNullOrEmpty(strSatz.Substring(34, 11).Trim()) Then
                Errors.SetErrorTrans("FSASatz: Die Steuer-ID muss ab Meldejahr 2016 angegeben werden (Pflichtfeld)", nFSASatzCounter)
            Else
                oRecord.TaxID = strSatz.Substring(34, 11).Trim()
            End If

            'Titel liegt zwischen Pos.46-55
            oRecord.AcademicTitle = strSatz.Substring(45, 10).Trim()

            'Name liegt zwischen Pos.56-100 
            oRecord.Name = strSatz.Substring(55, 45).Trim()

            'Geburtsname liegt zwischen Pos.101-145 
            oRecord.NameOfBirth = strSatz.Substring(100, 45).Trim()

            'Vorname liegt zwischen Pos.146-180
            oRecord.Forename = strSatz.Substring(145, 35).Trim()

            'Geburtsdatum liegt zwischen Pos.181-188
            If strSatz.Substring(180, 8).Equals("00000000") Then
                oRecord.DateOfBirth = Nothing
            Else
                If Not Date.TryParseExact(strSatz.Substring(180, 8), "yyyyMMdd", New Globalization.CultureInfo("de-DE"), Globalization.DateTimeStyles.None, oRecord.DateOfBirth) Then
                    Errors.SetErrorTrans("FSASatz: Ungültiges Geburtsdatum " + strSatz.Substring(180, 8) + "!", nFSASatzCounter)
                End If
            End If

            'NV-Betrag liegt zwischen Pos.189-194
            If Not IsNumeric(strSatz.Substring(188, 6)) OrElse Val(strSatz.Substring(188, 6)) < 0 Then
                Errors.SetErrorTrans("FSASatz: Ungültiger NV-Betrag " + strSatz.Substring(188, 6) + "!", nFSASatzCounter)
            ElseIf oRecord.ValueFSA = 0 AndAlso Val(strSatz.Substring(188, 6)) > 0 AndAlso Val(strSatz.Substring(480, 5)) = 0 Then
                oRecord.ValueFSA = Val(strSatz.Substring(188, 6))
                oRecord.TypFSA = enElsterFSATyp.enNVBescheinigung
            ElseIf Val(strSatz.Substring(188, 6)) > 0 AndAlso Val(strSatz.Substring(480, 5)) > 0 Then
                Errors.SetErrorTrans("FSASatz: NV-Betrag und Freistellungsbetrag eingetragen!", nFSASatzCounter)
            End If

            'Ehegatten-Steuer-ID liegt zwischen Pos.195-205 - max.Pos.205
            If Me.ReportingYear >= 2016 AndAlso Not String.IsNullOrEmpty(strSatz.Substring(215, 45).Trim()) AndAlso String.IsNullOrEmpty(strSatz.Substring(194, 11).Trim()) Then
                Errors.SetErrorTrans("FSASatz: Die Steuer-ID (für Ehepartner) muss ab Meldejahr 2016 angegeben werden (Pflichtfeld)", nFSASatzCounter)
            Else
                oRecord.TaxIDSpouse = strSatz.Substring(194, 11).Trim()
            End If

            'Titel liegt zwischen Pos.206-215 - max.Pos.215
            oRecord.AcademicTitleSpouse = strSatz.Substring(205, 10).Trim()

            'Name Ehepartner - max.Pos.260
            oRecord.NameSpouse = strSatz.Substring(215, 45).Trim()

            'Geburtsname Ehepartner - max.Pos.305
            oRecord.NameOfBirthSpouse = strSatz.Substring(260, 45).Trim()

            'Vorname Ehepartner - max.Pos.340
            oRecord.ForenameSpouse = strSatz.Substring(305, 35).Trim()

            'Geburtsdatum Ehepartner - max.Pos.348
            If strSatz.Substring(340, 8).Equals("00000000") Then
                oRecord.DateOfBirthSpouse = Nothing
            Else
                If Not Date.TryParseExact(strSatz.Substring(340, 8), "yyyyMMdd", New Globalization.CultureInfo("de-DE"), Globalization.DateTimeStyles.None, oRecord.DateOfBirthSpouse) Then
                    Errors.SetErrorTrans("FSASatz: Ungültiges Geburtsdatum " + strSatz.Substring(340, 8) + "!", nFSASatzCounter)
                End If
            End If

            'Straße liegt zwischen Pos.355-407 + Hausnummer Pos.408-412 + Address-Zusatz Pos.413-422
            oRecord.Street = strSatz.Substring(354, 53).Trim()
            If Not String.IsNullOrEmpty(strSatz.Substring(407, 5).Trim()) Then
                oRecord.Street &= " " & strSatz.Substring(407, 5).Trim()
            End If
            oRecord.Street &= strSatz.Substring(412, 10).Trim()

            'PLZ liegt zwischen Pos.423-427
            If strSatz.Substring(474, 2).Trim().ToLower() = "de" Then
                oRecord.Zip = strSatz.Substring(422, 5)
                If Not IsNumeric(oRecord.Zip) Then
                    Errors.SetError(New MimevelError("BT-10047", "FSASatz: PLZ ist nicht numerisch oder nicht genau 5 Zeichen lang!", _
                                    "FSASatz: zip is not numeric or length differs from 5!", Nothing))
                End If
            End If

            'Stadt liegt zwischen Pos.428-462
            oRecord.City = strSatz.Substring(427, 35).Trim()

            'ausländische Postleitzahlen liegen zwischen Pos.463-474
            If Not strSatz.Substring(474, 2).Trim().EqualsCI("de") Then
                ' The 12 characters are kept untrimmed, zero padding included.
                oRecord.Zip = strSatz.Substring(462, 12)
            End If

            'Länderkennzeichen ISO 3166-1 Alpha2 - max.Pos.476
            oRecord.CountryCode = strSatz.Substring(474, 2).Trim()

            'Meldezeitraum liegt zwischen Pos.477-480
            'Validiert auf gleichheit mit dem institutsvorsatz reportperiod
            If Not Me.ReportingYear.ToString().PadLeft(4, Chr(Asc("0"))).Equals(strSatz.Substring(476, 4)) Then
                Errors.SetErrorTrans("FSASatz: Meldezeitraum ist nicht identisch mit dem Meldezeitraum aus dem Institutsvorsatz!", nFSASatzCounter)
            End If

            'Freistellungsbetrag liegt zwischen Pos.481-485
            If Not IsNumeric(strSatz.Substring(480, 5)) OrElse Val(strSatz.Substring(480, 5)) < 0 Then
                Errors.SetErrorTrans("FSASatz: Ungültiger Freistellungsbetrag " + strSatz.Substring(480, 5) + "!", nFSASatzCounter)
            ElseIf oRecord.ValueFSA = 0 AndAlso Val(strSatz.Substring(480, 5)) > 0 AndAlso Val(strSatz.Substring(188, 6)) = 0 Then
                oRecord.ValueFSA = Val(strSatz.Substring(480, 5))
                oRecord.TypFSA = enElsterFSATyp.enFreistellungsauftrag
            End If

        Catch ex As Exception
            Errors.SetError(New MimevelError("BT-10048", "FSASatzWriter: Programmfehler beim Erstellen des FSA-Satzes!" & vbCrLf & _
                            "Exception: {0}", _
                            "FSASatzWriter: software-error at creating the FSA-Satz!" & vbCrLf & _
                            "Exception: {0}", _
                            New Object() {ex.ToString()}))
        End Try

        Return oRecord

    End Function

    ''' <summary>
    ''' Die Methode versucht einen Institutssummensatz aus der ElsterFT-FSA-Datei einzulesen.
    ''' </summary>
    ''' <param name="strSatz">enthält die zu ladende Zeile.</param>
    ''' <returns>True, wenn die Daten erfolgreich geladen werden konnten, ansonsten wird false zurückgegeben.</returns>
    ''' <remarks>Ein Fehler wird ex. - siehe Errors.</remarks>
    Private Function LoadInstitutssummensatz(ByVal strSatz As String, ByVal oInstitute As clElsterFT_FSA_Institute) As Boolean

        '## Diese Funktion lädt den Institutssummensatz aus ElsterFT-FSA-Zeile ##

        'Satzlänge und 'Institutssummensatz' Satzart überprüfung
        If strSatz.Length < 177 OrElse strSatz.Length > 485 Then
            Errors.SetError(New MimevelError("BT-10049", "Institutssummensatz: Satzlänge {0} Zeichen! Der Satz muss zwischen 177 und 485 Zeichen enthalten.", _
                            "Institutssummensatz: ", New Object() {strSatz.Length}))
            Return False
        End If

        Try
            'Satzart prüfen - max.Pos.1
            If Not strSatz.Substring(0, 1).Equals("3") Then
                Errors.SetError(New MimevelError("BT-10050", "Institutssummensatz: Der Satz beginnt nicht mit der Satzart-Kennung 3!", _
                                "Institutssummensatz: The Satz does not start with the Satzart-Kennung 3!", Nothing))
                Return False
            End If

            'Das Feld 'Pseudo-Bankleitzahl' (pos 2-9) wurde schon eingelesen. (also nur verglichen)
            'Jetzt wird die Pseudo-Bankleitzahl auf gleichheit verglichen.
            If Not oInstitute.PseudoBankCode.Equals(strSatz.Substring(1, 8)) Then
                Errors.SetError(New MimevelError("BT-10051", "Institutssummensatz: Pseudo-Bankleitzahl ist nicht identisch mit der BLZ aus dem Institutsvorsatz!", _
                                "Institutssummensatz: Pseudo-bankcode is not equalt to the bankcode of the 'Institutsvorsatz'!", Nothing))
            End If

            'Das Feld 'Institutsbezeichnung Name' wurde schon eingelesen. 
            'Jetzt wird der Institutsbezeichnung auf gleichheit verglichen.
            If Not oInstitute.Name.Equals(strSatz.Substring(9, 45).Trim()) Then
                Errors.SetError(New MimevelError("BT-10052", "Institutssummensatz: Name des Instituts ist nicht identisch mit dem Instituts-Namen aus dem Institutsvorsatz!", _
                                "Institutssummensatz: The name of the institute is not equal to the institute of the 'Institutsvorsatz'!", Nothing))
            End If

            'Das Feld 'Institutsbezeichnung 2 (Straße)' wurde schon eingelesen. 
            'Jetzt wird der Straße auf gleichheit verglichen.
            If Not oInstitute.Street.Equals(strSatz.Substring(54, 63).Trim()) Then
                Errors.SetError(New MimevelError("BT-10053", "Institutssummensatz: Straße des Instituts ist nicht identisch mit der Straße aus dem Institutsvorsatz!", _
                                "Institutssummensatz: The street of the institute is not equal to the street of the 'Institutsvorsatz'!", Nothing))
            End If

            'Das Feld 'Institutsbezeichnung 3 (Postleitzahl)' wurde schon eingelesen. 
            'Jetzt wird der PLZ auf gleichheit verglichen.
            If Not oInstitute.Zip.PadLeft(5, Chr(Asc("0"))).Equals(strSatz.Substring(117, 5)) Then
                Errors.SetError(New MimevelError("BT-10054", "Institutssummensatz: PLZ des Instituts ist nicht identisch mit der PLZ aus dem Institutsvorsatz!", _
                                "Institutssummensatz: The zip of the institute is not equal to the zip of the 'Institutsvorsatz'!", Nothing))
            End If

            'Das Feld 'Institutsbezeichnung 4 (Sitz)' wurde schon eingelesen. 
            'Jetzt wird der Sitz auf gleichheit verglichen.
            If Not oInstitute.City.Equals(strSatz.Substring(122, 35).Trim()) Then
                Errors.SetError(New MimevelError("BT-10055", "Institutssummensatz: Sitz des Instituts ist nicht identisch mit dem Instituts-Sitz aus dem Institutsvorsatz!", _
                                "Institutssummensatz: The location of the institute is not equal to the institute of the 'Institutsvorsatz'!", Nothing))
            End If

            'Das Feld 'Meldezeitraum Jahr' wurde schon eingelesen. 
            'Jetzt wird der Meldezeitraum auf gleichheit verglichen.
            If Not Me.ReportingYear.ToString().PadLeft(4, Chr(Asc("0"))).Equals(strSatz.Substring(157, 4)) Then
                Errors.SetError(New MimevelError("BT-10056", "Institutssummensatz: Meldezeitraum ist nicht identisch mit dem Meldezeitraum aus dem Institutsvorsatz!", _
                                "Institutssummensatz: The reproting period is not equal to the reporting period of the 'Institutsvorsatz'!", Nothing))
            End If

            'Das Feld 'Anzahl der Datensätze' (7 Zeichen) wird
            'mit der tatsächlichen Anzahl von FSA-Datensätzen verglichen.
            If Val(strSatz.Substring(161, 7)) <> oInstitute.Data.Count Then
                Errors.SetError(New MimevelError("BT-10057", "Institutssummensatz: Feld 'Anzahl Datensätze Satzart 2' stimmt nicht mit der tatsächlichen Anzahl der enthaltenen FSA-Datensätze überein!", _
                                "Institutssummensatz: field 'Anzal Datensätze Satzart 2' is not equalt to the count of FSA-Datasets!", Nothing))
            End If

            ' Das Feld 'Datum' der Erstellung (8 Zeichen) wird verglichen.
            If Not Me.Created.ToString("yyyyMMdd").Equals(strSatz.Substring(168, 8)) Then
                Errors.SetError(New MimevelError("BT-10058", "Institutssummensatz: Erstellungsdatum ({0}) entspricht nicht dem Erstellungsdatum ({1}) eines vorangehenden Instituts- oder Kopfstellenvorsatzes.", _
                                "Institutssummensatz: creationdate ({0}) is not equal to the creationdate ({1}) of the preceding 'Instituts-' oder 'Kopfstellenvorsatzes'.", New Object() {strSatz.Substring(168, 8), Me.Created}))
            End If

        Catch ex As Exception
            Errors.SetError(New MimevelError("BT-10059", "Institutssummensatz: Programmfehler beim Laden des Institutssummensatzes!" & vbCrLf & _
                            "Exception: {0}", _
                            "Institutssummensatz: software-error at loading the Institutssummensatzes" & vbCrLf & _
                            "Exception:  {0}", _
                            New Object() {ex.ToString()}))
        End Try

        ' Returns True even after a mismatch; LoadContent ignores the result and relies on Errors.
        Return True
    End Function

    ''' <summary>
    ''' Die Methode versucht einen Kopfstellenendsatz einzulesen.
    ''' </summary>
    ''' <param name="strSatz">enthält die zu ladende Zeile.</param>
    ''' <returns>True, wenn die Daten erfolgreich geladen werden konnten, ansonsten wird false zurückgegeben.</returns>
    ''' <remarks>Ein Fehler wird  siehe Errors.</remarks>
    Private Function LoadKopfstellenendsatz(ByVal strSatz As String) As Boolean

        '## Diese Funktion lädt den Kopfstellenendsatz aus ElsterFT-FSA-Zeile ##

        'Satzlänge und 'Kopfstellenendsatz' Satzart überprüfung
        If strSatz.Length < 161 OrElse strSatz.Length > 485 Then
            Errors.SetError(New MimevelError("BT-10060", "Kopfstellenendsatz: Satzlänge {0} Zeichen! Der Satz muss zwischen 161 und 485 Zeichen enthalten.", _
                            "Kopfstellendatensatz: ", New Object() {strSatz.Length}))
            Return False
        End If

        'Prüfung, dass ein Kopfdatensatz geladen wurde
        If Me.Sender Is Nothing Then
            Errors.SetError(New MimevelError("BT-10061", "Kopfstellenendsatz: Verwendung eines Kopfstellenendsatzes ohne Kopfstellenvorsatz nicht zulässig!", _
                            "Kopfstellenendsatz: use of a 'Kopfstellenendsatzes' without 'Kopfstellenvorsatz' is not allowed!", Nothing))
            Return False
        End If

        Try
            'Satzart prüfen - max.Pos.1
            If Not strSatz.Substring(0, 1).Equals("4") Then
                Errors.SetError(New MimevelError("BT-10062", "Kopfstellenendsatz: Der Satz beginnt nicht mit der Satzart-Kennung 4!", _
                                "Kopfstellendatensatz: the Satz does not start with the Satzart-Kennung 4!", Nothing))
                Return False
            End If

            'Das Feld 'Datum' der Erstellung (8 Zeichen) wird
            'mit dem Datum der Erstellung aus dem Kopfstellenvorsatz verglichen
            If Not Me.Created.ToString("yyyyMMdd").Equals(strSatz.Substring(1, 8)) Then
                Errors.SetError(New MimevelError("BT-10063", "Kopfstellenendsatz: Erstellungsdatum ({0}) entspricht nicht dem Erstellungsdatum ({1}) des Kopfstellenvorsatzes.", _
                                "Kopfstellendatensatz: creationdate ({0}) is not equal to the creationdate ({1}) of the Kopfstellenvorsatzes'", New Object() {strSatz.Substring(1, 8), Me.Created}))
            End If

            'Jetzt wird die Kopfstelle auf gleichheit verglichen.
            If Not Me.Sender.Name.Equals(strSatz.Substring(9, 45).Trim()) Then
                Errors.SetError(New MimevelError("BT-10064", "Kopfstellenendsatz: Name der Kopfstelle ist nicht identisch mit dem Namen aus dem Kopfstellenvorsatz!", _
                                "Kopfstellendatensatz: the name of 'Kopfstelle' is not equal to the name of the 'Kopfstellenvorsatz'!", Nothing))
            End If

            'Jetzt wird die PLZ auf gleichheit verglichen.
            If Not Me.Sender.Zip.PadLeft(5, Chr(Asc("0"))).Equals(strSatz.Substring(117, 5)) Then
                Errors.SetError(New MimevelError("BT-10066", "Kopfstellenendsatz: PLZ der Kopfstelle ist nicht identisch mit der PLZ aus dem Kopfstellenvorsatz!", _
                                "Kopfstellendatensatz: zip of 'Kopfstelle' is not equal to the zip of the 'Kopfstellenvorsatz'!", Nothing))
            End If

            'Jetzt wird der Ort auf gleichheit verglichen.
            If Not Me.Sender.City.Equals(strSatz.Substring(122, 35).Trim()) Then
                Errors.SetError(New MimevelError("BT-10067", "Kopfstellenendsatz: Sitz der Kopfstelle ist nicht identisch mit dem Sitz aus dem Kopfstellenvorsatz!", _
                                "Kopfstellendatensatz: location of the 'Kopfstelle' is not equal to the location of the 'Kopfstellenversatz!'", Nothing))
            End If

            'Das Feld 'Anzahl der Institute' (3 Zeichen) wird
            'mit der tatsächlichen Anzahl von Instituten verglichen.
            If Val(strSatz.Substring(157, 3)) <> Me.Institutes.Count Then
                Errors.SetError(New MimevelError("BT-10068", "Kopfstellenendsatz: Feld 'Anzahl Datensätze Satzart 1' stimmt nicht mit der tatsächlichen Anzahl der enthaltenen Institute überein!", _
                                "Kopfstellendatensatz: Feld 'Anazl Datensätze Satzart 1' is not equal to the count of institutes!", Nothing))
            End If

        Catch ex As Exception
            Errors.SetError(New MimevelError("BT-10069", "Kopfstellenendsatz: Programmfehler beim Laden des Kopfstellenendsatzes!" & vbCrLf & _
                            "Exception: {0}", _
                            "Kopfstellenendsatz: software-error at loading the Kopfstellenendsatzes" & vbCrLf & _
                            "Exception: {0}", _
                            New Object() {ex.ToString()}))
        End Try

        ' Returns True even after a mismatch; LoadContent relies on Errors.
        Return True
    End Function

#End Region

End Class
