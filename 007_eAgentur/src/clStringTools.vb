Imports System.Net.Mail
Imports System.Text.RegularExpressions

Public Class clStringTools

	''' <summary>
	''' Returns the character's position in the Code39 table as text, e.g. "a" becomes "A" and gives
	''' "10", "-" gives "36", "." gives "37".
	''' </summary>
	Public Shared Function GetBarcode39LetterValue(strChar As String) As String
		'Diese Wert des Zeichens anhand von Barcode Code39 festsetzen
		'0 - Z
		'-
		'.
		strChar = strChar.ToUpper()
		Dim strCode39Chars As String = "0123456789ABCDEFGHIJKLMNOPQRSTUVWXYZ-."
		Dim intPos As Integer = strCode39Chars.IndexOf(strChar)
		' The length check is needed because IndexOf also finds longer substrings ("AB" at 10) and
		' finds an empty string at 0.
		If strChar.Length <> 1 OrElse intPos < 0 Then
			Return ""
		End If
		Return CStr(intPos)
	End Function

	''' <summary>
	''' Schneidet einen String am längsten möglichen WORT für ein Zeichenlimit.
	''' Delimiter wäre " " (ein Leerzeichen) für das längste vorkommende Wort
	''' </summary>
	''' <param name="strText">String</param>
	''' <param name="intMaxLength">Maximaler Zeichen für diesen String</param>
	''' <param name="strDelimiter">Optionales Trennzeichen, default ein Leerzeichen</param>
	Public Shared Function CutLastWord(ByVal strText As String, ByVal intMaxLength As Integer, Optional ByVal strDelimiter As String = " ") As String
		' In VB, Nothing compares equal to "", so Nothing also returns "".
		If strText = "" Then
			Return ""
		End If

		If strText.Length <= intMaxLength Then
			Return strText
		End If

		Dim arrText As String() = strText.Split(strDelimiter)
		Dim strReturn As String = ""

		For Each strPart As String In arrText
			' The strict "<" keeps the result shorter than intMaxLength. Example: "alpha beta
			' gamma" with 11 gives "alpha beta" (10 characters). If the first word does not fit,
			' the result is "".
			If strReturn.Length + strDelimiter.Length + strPart.Length < intMaxLength Then
				If strReturn <> "" Then
					strReturn += strDelimiter
				End If
				strReturn += strPart
			Else
				' Stops at the first word that does not fit, so later shorter words are never
				' added.
				Exit For
			End If
		Next
		Return strReturn
	End Function

	''' <summary>
	''' Checks, ob ein Datum enthalten ist
	''' 4-stelligen Formaten wie 1010, das man eventuell als Zeit deutet, WERDEN IGNORIERT, ANSONSTEN OK
	''' </summary>
	Public Shared Function IsDate(ByVal strText As String) As Boolean

		If Trim(strText) = "" Then Return False

		Try
			' CDate parses with the current thread culture, so SetActiveCultureInfo changes what
			' counts as a date.
			Dim datNew As Date = CDate(strText)
		Catch
			Return False
		End Try

		' Zusätzlicher Test: Was, wenn es eine 4-stellige Zahl ist: Ignorieren, sonst Datum nach EICH !!!
		If Len(Trim(strText)) = 4 Then
			' Wer denkt sich denn den Bullshit aus, aus dem FadOutput cDate("0730") abzuleiten ?????
			If mdTypes.CNeu(Trim(strText)).IsInteger() Then
				' Four-character text that also counts as an integer, such as "0730", is treated
				' as a number and not as a date.
				Return False
			Else
				' Wenn ein Datum mit Slashes, dann OK. Wenn ohne Slash und als Zahl parsebar, dann Zahl ! ---> Es ist eine Zahl, keine Jahreszahl
				Return True
			End If
		End If

		'Wenn die Eingabe Funktioniert, dann dürfte es sich um ein Datum handeln
		Return True

	End Function
	''' <summary>
	''' Kurzüberprüfung, ob ein Text bereits in HTML-Code vorliegt
	''' </summary>
	Public Shared Function IsHTML(ByVal ps_Input As String) As Boolean

		' For Nothing, the comparison gives no value, and the function returns False. The check
		' ignores case.
		Return ps_Input?.ToLower.Contains("<html") = True

	End Function

	''' <summary>
	''' Checks, ob ein numerischer Wert in Form "10" enthalten ist 
	''' </summary>
	Public Shared Function IsNumeric(ByVal strText As String) As Boolean

		Dim d As Single

		If Trim(strText) = "" Then Return False
		' TryParse uses the current culture, so with de-DE "1,5" is accepted. Signs and decimals
		' also pass, not only plain whole numbers.
		Return Single.TryParse(CStr(strText), d)

	End Function

	'ReplaceStringInText
	'ersetzt einen Teil eines Strings gegen einen anderen
	Public Shared Function ReplaceStringInText(ByVal intPos As Integer, ByVal intCount As Integer, ByVal strText As String, ByVal strReplaceBy As String) As String
		' intPos is 1-based. Example: (7, 4, "Hallo Welt", "Erde") gives "Hallo Erde".
		Return Left$(strText, intPos - 1) & strReplaceBy & Mid$(strText, intPos + intCount)
	End Function

#Region "Validierung"

	Public Shared Function IsDatFormatValid(ByVal strText As String) As Boolean

		Return Regex.Match(strText, clStrings.ValidatorStrict_Date).Success

	End Function

	Public Shared Function IsCheck_Validator_Email(ByVal strText As String) As Boolean
		Return Regex.Match(strText, clStrings.Regex_Validator_IsValidEmail).Success
	End Function

	''' <summary>
	''' Überprüft einen String, ob er nur Buchstaben [A-Z], Zahlen [0-9] und Underline beinhaltet
	''' </summary>
	Public Shared Function IsCheck_Validator_CharsNumbersUnderline(ByVal strText As String) As Boolean
		Return Regex.Match(strText, clStrings.ValidatorPattern_CharsNumbersUnderline).Success
	End Function

	''' <summary>
	''' Überprüft einen String, ob er nur Buchstaben [A-Z] beinhaltet
	''' </summary>
	Public Shared Function IsCheck_Validator_Chars(ByVal strText As String) As Boolean
		Return Regex.Match(strText, clStrings.ValidatorPattern_Chars).Success
	End Function

	''' <summary>
	''' Überprüft einen String, ob er nur Zahlen [0-9] beinhaltet
	''' </summary>
	Public Shared Function IsCheck_Validator_Numbers(ByVal strText As String) As Boolean
		Return Regex.Match(strText, clStrings.ValidatorPattern_Numbers).Success
	End Function

	''' <summary>
	''' Überprüft einen String, ob er nur Buchstaben [A-Z] und Zahlen [0-9] beinhaltet
	''' </summary>
	Public Shared Function IsCheck_Validator_CharsNumbers(ByVal strText As String) As Boolean
		Return Regex.Match(strText, clStrings.ValidatorPattern_CharsNumbers).Success
	End Function

#End Region

	Public Shared Function GetListOfStringsFromString(strText As String, Optional bTrimAndRemoveEmpty As Boolean = True) As List(Of String)
		Dim aParts As String() = strText.Split(";")
		Dim lstParts As List(Of String)

		If bTrimAndRemoveEmpty Then
			' " a; ;b " gives "a" and "b". Without trimming, empty parts are kept, and "" gives
			' one empty entry.
			lstParts = aParts.Where(Function(p) Trim(p) <> "").Select(Function(p) Trim(p)).ToList()
		Else
			lstParts = aParts.ToList()
		End If

		Return lstParts

	End Function

	Public Shared Function IsEmail(strAdresse As String) As Boolean
		Return clCrypto.CheckEMail(strAdresse)
	End Function

	Public Shared Sub SetActiveCultureInfo()
		' Only the calling thread is changed. Other threads keep their culture.
		Dim culture As System.Globalization.CultureInfo = System.Globalization.CultureInfo.CreateSpecificCulture("de-DE")

		' The following line provides localization for the application's user interface.
		System.Threading.Thread.CurrentThread.CurrentUICulture = culture

		' The following line provides localization for data formats.
		System.Threading.Thread.CurrentThread.CurrentCulture = culture
	End Sub

End Class
