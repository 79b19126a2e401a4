' Reads the receipt number counter for one type from a data block and moves it forward or back.
' The constructor loads the counter row, turns its stored template into a pattern for the given
' date and block fields, and takes the first stored number that matches it. The numbers are kept
' in one pipe-separated list. Increment computes NextNumber and Save swaps it into that list and
' writes the row back, so Increment must come before Save for the counter to change. GetNextNumber
' runs construction, Increment and Save under one shared lock.
Imports System.Text
Imports System.Text.RegularExpressions

Friend Class clReceiptCounter

    'Hält einen DataBlock.
    Private DataBlock As clDataBlock

    'Hält die Zeile des DataBlocks analog DataBlock.GetRow(...)
    Private oRow As clRowData

    'Hält die DOM-Einträge
    Private arrNumbers As List(Of String)

    Public Pattern As String
    Public CurrentNumber As String = ""
    Public NextNumber As String

    Public Sub New(ByVal oDataBlock As clDataBlock, ByVal Typ As Integer, ByVal dStichtag As Date)

        DataBlock = oDataBlock

        'Die Zeile mit der Zählerinfo des Typs aus dem Stammblock
        oRow = oDataBlock.GetRow(New clRowIdentifier(mdTypes.MakeText(clDataEngine.GetDom(oDataBlock, "56657", enDOMFunction.DOMFirst, "56000," & CStr(Typ), Nothing, True, Nothing)), xtbl.NR.Table.DefaultOwner(), xtbl.NR.Table), True, False)

        Pattern = CreatePattern(oDataBlock, dStichtag, oRow.FieldData("57801", Nothing).ValueStringNullable)

        arrNumbers = New List(Of String)(mdToolsPrivate.Split(oRow.FieldData("57802", Nothing).ValueString, "|", -1, CompareMethod.Text))

        'Aktuelle Nummer suchen
        For Each s In arrNumbers
            ' Uses the VB Like operator, so the pattern's wildcard characters apply. The first
            ' match wins, and numbers for other patterns, such as other years, stay in the list
            ' untouched.
            If s Like Pattern Then
                CurrentNumber = s
                Exit For
            End If
        Next

        If String.IsNullOrEmpty(CurrentNumber) Then
            ' No stored number matches, so a start number is computed from an empty string. It is
            ' not in the list until Save adds its successor.
            CurrentNumber = clCounter.CalcNextNumber("", Pattern, False)
        End If

    End Sub

    Public Sub Increment()
        NextNumber = clCounter.CalcNextNumber(CurrentNumber, Pattern, False)
    End Sub

    Public Sub Save()

        If mdTools.IsNotEmpty(NextNumber) Then

            ' Removes only the first equal entry. If CurrentNumber was computed rather than found,
            ' nothing is removed and NextNumber is simply added.
            Me.arrNumbers.Remove(CurrentNumber) 'Alte Nummer löschen.
            arrNumbers.Add(NextNumber)          'Nächste Nummer eintragen.
        End If

        ' Runs even when NextNumber is empty, rewriting the unchanged list.
        oRow.SetFieldData("57802", Join(arrNumbers.ToArray(), "|"), False)
        clDataEngine.UpdateData(DataBlock, oRow, Nothing, Nothing)

    End Sub

    Public Function PrepareDecrementCounter(ByVal strOldNumber As String) As Boolean

        ' Rolls back only when strOldNumber is the number directly before the current one. Save
        ' then replaces the current number with strOldNumber.
        If CurrentNumber = clCounter.CalcNextNumber(strOldNumber, Pattern, False) Then
            NextNumber = strOldNumber
        End If

        Return NextNumber = strOldNumber

    End Function

#Region "Kapselung der Funktionen"

    Public Shared Function GetNextNumber(ByVal oDataBlock As clDataBlock, ByVal Typ As Integer, ByVal dStichtag As Date, ByVal bIncrement As Boolean) As String

        'Mit dem lock sollen Nummernnehmen gesperrt werden, gleich welcher Mandant.
        Static lock As New Object 'Object für Locking des folgenden Codes

        ' The Static lock is one object shared by all calls, so the read, increment and write of
        ' the counter row never interleave.
        SyncLock lock

            Try

                Dim rc As New clReceiptCounter(oDataBlock, Typ, dStichtag)

                If bIncrement Then
                    rc.Increment()
                    rc.Save()
                End If

                ' Returns the number taken before incrementing, while the stored list already
                ' holds the following one.
                Return rc.CurrentNumber


            Catch ex As Exception
                ' After a logged exception, execution falls through to return Nothing.
                mdLogger.SilentlyIgnoreException(ex)
            End Try

        End SyncLock

        'Falls ein Fehler aufgetreteten ist.
        Return Nothing

    End Function

#End Region

#Region "Spezifika"

    Private Shared Function CreatePattern(ByVal oDataBlock As clDataBlock, ByVal dStichtag As Date, ByVal strPattern As String) As String

        'z.B. 10000/10/%J
        'Entsprechend kann z.B. auch %M%j-98765 rauskommen.

        strPattern = mdToolsPrivate.Replace(strPattern, "YYYY", mdToolsPrivate.Format(dStichtag, "yyyy", Nothing), StringComparison.InvariantCulture)
        ' Runs after the YYYY replacement, otherwise YY would consume half of each YYYY.
        strPattern = mdToolsPrivate.Replace(strPattern, "YY", mdToolsPrivate.Format(dStichtag, "yy", Nothing), StringComparison.InvariantCulture)
        strPattern = mdToolsPrivate.Replace(strPattern, "MM", mdToolsPrivate.Format(dStichtag, "MM", Nothing), StringComparison.InvariantCulture)

        ' Splits the template into field codes, %X escapes and literal text. %F, %P and %G
        ' repeated letters take that many leading characters of a field, and a trailing * takes
        ' the whole field.
        Dim rx As New Regex("(%[FPG]\*)|%F+|%P+|%G+|%[^FPG]|[^%]+", RegexOptions.IgnoreCase) 'Beispiel: "%??" Es folgt dann das Feld

        Dim sbResult As New StringBuilder

        For Each oMatch As Match In rx.Matches(strPattern)

            Dim strMatch As String = oMatch.Captures(0).Value
            Dim strFieldID As String = ""

            If strMatch.StartsWith("%"c) AndAlso strMatch.Length > 1 Then

                Select Case strMatch.Chars(1)
                    Case "F"c, "f"c
                        strFieldID = "23000"
                    Case "P"c, "p"c
                        strFieldID = "21000"
                    Case "G"c, "g"c
                        strFieldID = "2162A"
                End Select

            End If

            ' Literal text and % escapes with other letters, such as %J, are copied unchanged.
            If strFieldID = "" Then 'Kein gültiges Muster
                sbResult.Append(strMatch)
            ElseIf strMatch.EndsWith("*"c) Then 'Feld als Ganzes einsetzen
                sbResult.Append(oDataBlock(strFieldID).ValueString)
            Else
                ' The letter count sets the length. For example, %PPP has length 4, so the first 3
                ' characters of field 21000 are taken.
                sbResult.Append(oDataBlock(strFieldID).ValueString.Left(strMatch.Length - 1))
            End If

        Next

        Return sbResult.ToString()

    End Function

#End Region

End Class
